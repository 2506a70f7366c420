Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions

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

' A visitor of the pages: keeps its cookies, follows no redirect, and posts forms back as a browser would.
Public Class Browser

    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()})

    Public Function Open(path As String) As HttpResponseMessage
        Return Client.GetAsync(Url & "/" & path).Result
    End Function

    Public Function Html(path As String) As String
        Return Open(path).Content.ReadAsStringAsync().Result
    End Function

    ' Posts the page's form back with its hidden fields, each named field (by the end of its name) and the named button.
    Public Function PostBack(path As String, page As String, ParamArray fields As String()) As HttpResponseMessage
        Dim form = Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""").
            ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        Dim names = Regex.Matches(page, "name=""([^""]+)""").Select(Function(m) m.Groups(1).Value).ToList()
        For i = 0 To fields.Length - 1 Step 2
            Dim field = fields(i)
            form(names.First(Function(n) n.EndsWith("$" & field))) = fields(i + 1)
        Next
        Return Client.PostAsync(Url & "/" & path, New FormUrlEncodedContent(form)).Result
    End Function

    ' Opens the page, then posts its form back.
    Public Function Submit(path As String, ParamArray fields As String()) As HttpResponseMessage
        Return PostBack(path, Html(path), fields)
    End Function

End Class
