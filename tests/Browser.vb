Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' A patron's browser on the site that host/start runs: it keeps the session cookie, posts a page's
''' form back with its hidden fields, its text boxes and the button's name, and reads the redirect.
''' </summary>
Public Class Browser

    Private Shared ReadOnly site As New Uri("http://127.0.0.1:8080/")
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer})
    Private page As String
    Public Html As String

    ''' <summary>
    ''' Opens the page, following the site's redirects.
    ''' </summary>
    Public Function Open(ByVal path As String) As String
        Return Read(client.GetAsync(New Uri(site, path)).Result, path)
    End Function

    ''' <summary>
    ''' Posts the open page's form with the named button and the given name and value pairs, and
    ''' returns the page that the site's redirects end on, which is then open.
    ''' </summary>
    Public Function Submit(ByVal button As String, ParamArray fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input type=""(?:hidden|text)""[^>]*>")
            form(Attribute(input.Value, "name")) = Attribute(input.Value, "value")
        Next
        form(button) = Attribute(Regex.Match(Html, "<input type=""submit"" name=""" & Regex.Escape(button) & """[^>]*>").Value, "value")
        For index As Integer = 0 To fields.Length - 1 Step 2
            form(fields(index)) = fields(index + 1)
        Next
        Dim response As HttpResponseMessage = client.PostAsync(New Uri(site, page), New FormUrlEncodedContent(form)).Result
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Read(response, page)
        Return page
    End Function

    Private Function Read(ByVal response As HttpResponseMessage, ByVal path As String) As String
        If response.StatusCode = HttpStatusCode.Found Then Return Open(response.Headers.Location.OriginalString)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        page = path.TrimStart("/"c)
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    ''' <summary>
    ''' Whether the open page shows the control: the site renders no hidden control.
    ''' </summary>
    Public Function Shows(ByVal id As String) As Boolean
        Return Html.Contains(" id=""" & id & """")
    End Function

    ''' <summary>
    ''' What the text box shows.
    ''' </summary>
    Public Function Value(ByVal id As String) As String
        Return Attribute(Regex.Match(Html, "<input[^>]* id=""" & id & """[^>]*>").Value, "value")
    End Function

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value)
    End Function

End Class
