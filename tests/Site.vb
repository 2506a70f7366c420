Imports System.Net
Imports System.Net.Http
Imports System.Text.Json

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

    ' A handler's JSON answer, each row's values as text.
    Public Function Rows(path As String) As List(Of Dictionary(Of String, String))
        Dim result As New List(Of Dictionary(Of String, String))
        For Each row In JsonSerializer.Deserialize(Of List(Of Dictionary(Of String, JsonElement)))(GetText(path))
            result.Add(row.ToDictionary(Function(c) c.Key, Function(c) c.Value.ToString()))
        Next
        Return result
    End Function

    Public Function Q(value As String) As String
        Return Uri.EscapeDataString(value)
    End Function

End Module
