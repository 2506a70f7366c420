Imports System.Net
Imports System.Net.Http

' The site that the README's test command started; SITE_URL names it.
Public Module Site

    Public ReadOnly Url As String = Environment.GetEnvironmentVariable("SITE_URL")

    Private ReadOnly Anonymous As New HttpClient()

    Public Function GetText(path As String) As String
        Return Anonymous.GetStringAsync(Url & "/" & path).Result
    End Function

    Public Function PostForm(path As String, ParamArray fields As String()) As String
        Dim form As New List(Of KeyValuePair(Of String, String))
        For i = 0 To fields.Length - 1 Step 2
            form.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return Anonymous.PostAsync(Url & "/" & path, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Function

    Public Function Q(value As String) As String
        Return Uri.EscapeDataString(value)
    End Function

End Module
