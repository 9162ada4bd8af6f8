Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions

' A browser's side of the running site (SITE_URL, else http://127.0.0.1:8080): its cookies, the last page, postbacks.
Public Class Site
    Public Const PagePath As String = "/Insurance/DiagnoLinker.aspx"
    ''' <summary>
    ''' Controls inside the master page's placeholder post under this name prefix. Field adds it,
    ''' and callers of PostBack add it.
    ''' </summary>
    Public Const Prefix As String = "ctl00$DoctorContentPlaceHolder$"
    ''' <summary>
    ''' The running site's own database, which SiteTests seeds directly before each test.
    ''' </summary>
    Public Shared ReadOnly DatabaseFile As String = Path.Combine(TestDb.RepoRoot, "src", "App_Data", "cas.db")

    ''' <summary>
    ''' A single client with a cookie container keeps the session cookie from SignIn for later
    ''' requests. The 5-minute timeout covers slow page loads.
    ''' </summary>
    Private ReadOnly _client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {
        .BaseAddress = New Uri(If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")), .Timeout = TimeSpan.FromMinutes(5)}

    Public Property Html As String = ""
    Public Property Url As String = ""

    Public Function [Get](ByVal address As String) As String
        ' Blocks on the request. Answer records the final address after redirects, which is how a
        ' redirect to the sign-in page shows in Url.
        Return Answer(_client.GetAsync(address).Result)
    End Function

    Public Sub SignIn(ByVal page As String)
        [Get]("/Login.aspx?Page=" + page)
        ' PostBack skips submit inputs, so the button's name and value are added here, as a click
        ' would post them.
        PostBack("", "txtUserCode", "u1", "btnSignIn", "Sign in")
    End Sub

    ' Posts the last page's form as a browser does (its fields, the ticked boxes), with the named fields changed; Nothing leaves one out.
    Public Function PostBack(ByVal eventTarget As String, ByVal ParamArray changes() As String) As String
        Dim fields As New Dictionary(Of String, String)
        ' Only <input> tags are read, taking name, type and value from double-quoted attributes.
        For Each input As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim name As String = Attribute(input.Value, "name"), type As String = Attribute(input.Value, "type")
            If name = "" OrElse type = "submit" OrElse type = "button" OrElse type = "image" Then Continue For
            ' Radios and checkboxes are posted only when the tag contains "checked=", as a browser
            ' posts only ticked ones.
            If (type = "radio" OrElse type = "checkbox") AndAlso Not input.Value.Contains("checked=") Then Continue For
            fields(name) = WebUtility.HtmlDecode(Attribute(input.Value, "value"))
        Next
        fields("__EVENTTARGET") = eventTarget
        For i As Integer = 0 To changes.Length - 2 Step 2
            ' Changes apply in order, so a later pair for the same name wins. For example, ("x",
            ' Nothing) removes x from the post.
            If changes(i + 1) Is Nothing Then fields.Remove(changes(i)) Else fields(changes(i)) = changes(i + 1)
        Next
        Dim form As String = String.Join("&", fields.Select(Function(f) WebUtility.UrlEncode(f.Key) + "=" + WebUtility.UrlEncode(f.Value)))
        ' Posts back to the last page's address, so a redirected page posts to where it landed.
        Return Answer(_client.PostAsync(Url, New StringContent(form, Encoding.UTF8, "application/x-www-form-urlencoded")).Result)
    End Function

    ' Calls a WebMethod of the page as its script does; gives the answer's "d".
    Public Function CallMethod(ByVal name As String, ByVal json As String) As String
        Dim response As HttpResponseMessage = _client.PostAsync(PagePath + "/" + name, New StringContent(json, Encoding.UTF8, "application/json")).Result
        ' Takes whatever text lies between the first "d":" and the last quote. Escaped characters
        ' are returned as they stand.
        Return Regex.Match(response.Content.ReadAsStringAsync().Result, """d"":""(.*)""").Groups(1).Value
    End Function

    Public Function Field(ByVal name As String) As String
        Return WebUtility.HtmlDecode(Attribute(Regex.Match(Html, "<input[^>]*name=""" + Regex.Escape(Prefix + name) + """[^>]*>").Value, "value"))
    End Function

    Private Function Answer(ByVal response As HttpResponseMessage) As String
        Url = response.RequestMessage.RequestUri.ToString()
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        ' Needs whitespace before the attribute name and a double-quoted value, and gives "" when
        ' the attribute is absent.
        Return Regex.Match(tag, "\s" + name + "=""([^""]*)""").Groups(1).Value
    End Function
End Class
