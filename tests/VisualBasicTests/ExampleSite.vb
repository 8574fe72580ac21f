Imports System.Collections.Specialized
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

' The example site's control page, which the README's test command serves with example/serve.
Module ExampleSite
    ReadOnly Url As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("EXAMPLE_PORT"), "8080") & "/Default.aspx"

    Function GetPage(Optional ByVal userAgent As String = Nothing) As String
        Using client As New WebClient
            If userAgent IsNot Nothing Then client.Headers(HttpRequestHeader.UserAgent) = userAgent
            Return client.DownloadString(Url)
        End Using
    End Function

    ' Posts the page's form back with the values of its named inputs, one of them changed.
    Function PostBack(ByVal page As String, ByVal changedName As String, ByVal changedValue As String) As String
        Dim form As New NameValueCollection
        For Each input As Match In Regex.Matches(page, "<input [^>]*>")
            Dim name As String = Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value
            If name <> "" Then form(name) = WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        If changedName IsNot Nothing Then form(changedName) = changedValue
        Using client As New WebClient
            Return Encoding.UTF8.GetString(client.UploadValues(Url, form))
        End Using
    End Function
End Module
