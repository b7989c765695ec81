' Stand-in for the Azure directory (Microsoft identity platform): OAuth 2.0 authorization-code sign-in on this machine.
Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization

''' <summary>HTTP server on 127.0.0.1 (arguments: port, client id, client secret) with paths ending in /authorize, /token, /userinfo and /logout.</summary>
Module AzureDirectory
    Private ReadOnly Codes As New ConcurrentDictionary(Of String, String()) ' code → mail, redirect uri
    Private ReadOnly Tokens As New ConcurrentDictionary(Of String, String) ' access token → mail
    Private ClientId, Secret As String

    Sub Main(args As String())
        ClientId = args(1)
        Secret = args(2)
        HttpStandIn.Serve(args(0), AddressOf Handle, Sub(c, ex) Answer(c, 500, "text/plain", ex.Message))
    End Sub

    Private Sub Handle(c As HttpListenerContext)
        Dim q = c.Request.QueryString, path = c.Request.Url.AbsolutePath
        If path.EndsWith("/authorize") Then
            If q("client_id") <> ClientId OrElse String.IsNullOrEmpty(q("redirect_uri")) Then Answer(c, 400, "text/plain", "unknown client_id or no redirect_uri") : Return
            ' The directory's sign-in: login_hint names the account, else a form asks for it.
            If String.IsNullOrEmpty(q("login_hint")) Then
                ' Unlike the Microsoft sign-in page, this form asks for no password: whatever
                ' e-mail is typed, or passed as login_hint, is signed in.
                Dim f As New StringBuilder("<html><body><form method=""get"">")
                For Each k As String In q.AllKeys
                    f.AppendFormat("<input type=""hidden"" name=""{0}"" value=""{1}"" />", HttpUtility.HtmlAttributeEncode(k), HttpUtility.HtmlAttributeEncode(q(k)))
                Next
                Answer(c, 200, "text/html", f.Append("<input name=""login_hint"" placeholder=""e-mail"" /><button>Sign in</button></form></body></html>").ToString())
                Return
            End If
            Dim code = Guid.NewGuid().ToString("N")
            Codes(code) = {q("login_hint"), q("redirect_uri")}
            ' The client's state comes back beside the code, as OAuth 2.0 asks.
            Redirect(c, q("redirect_uri") & If(q("redirect_uri").Contains("?"), "&", "?") & "code=" & code & If(q("state") Is Nothing, "", "&state=" & Uri.EscapeDataString(q("state"))))
        ElseIf path.EndsWith("/token") Then
            ' The code is exchanged once, by the client it was issued to, for the redirect uri it was issued with.
            Dim f = Form(c.Request), v As String() = Nothing
            If f("grant_type") <> "authorization_code" OrElse f("client_id") <> ClientId OrElse f("client_secret") <> Secret OrElse
               Not Codes.TryRemove(If(f("code"), ""), v) OrElse v(1) <> f("redirect_uri") Then
                Answer(c, 400, "application/json", Json(New Dictionary(Of String, Object) From {{"error", "invalid_grant"}}))
                Return
            End If
            Dim token = Guid.NewGuid().ToString("N")
            Tokens(token) = v(0)
            ' Tokens stay valid until the process ends, although expires_in says 3600. No id_token
            ' is returned, though the real token endpoint can issue one.
            Answer(c, 200, "application/json", Json(New Dictionary(Of String, Object) From {{"access_token", token}, {"token_type", "Bearer"}, {"expires_in", 3600}}))
        ElseIf path.EndsWith("/userinfo") Then
            Dim auth = If(c.Request.Headers("Authorization"), ""), mail As String = Nothing
            If Not auth.StartsWith("Bearer ") OrElse Not Tokens.TryGetValue(auth.Substring(7), mail) Then
                Answer(c, 401, "application/json", Json(New Dictionary(Of String, Object) From {{"error", "invalid_token"}}))
                Return
            End If
            ' The real platform gives an opaque subject id as sub. Here sub is the e-mail itself,
            ' and name is the part before the @.
            Answer(c, 200, "application/json", Json(New Dictionary(Of String, Object) From {{"sub", mail}, {"name", mail.Split("@"c)(0)}, {"mail", mail}, {"email", mail}}))
        ElseIf path.EndsWith("/logout") Then
            Redirect(c, q("post_logout_redirect_uri"))
        Else
            Answer(c, 404, "text/plain", "not found")
        End If
    End Sub

    ''' <summary>The posted fields, multipart or URL-encoded.</summary>
    Private Function Form(r As HttpListenerRequest) As NameValueCollection
        Dim body = New StreamReader(r.InputStream, Encoding.UTF8).ReadToEnd()
        If Not If(r.ContentType, "").StartsWith("multipart/form-data") Then Return HttpUtility.ParseQueryString(body)
        Dim f As New NameValueCollection()
        For Each m As Match In Regex.Matches(body, "name=""([^""]*)""[^\r\n]*\r\n(?:[^\r\n]+\r\n)*\r\n(.*?)\r\n--", RegexOptions.Singleline)
            f(m.Groups(1).Value) = m.Groups(2).Value
        Next
        Return f
    End Function

    Private Function Json(d As Dictionary(Of String, Object)) As String
        Return New JavaScriptSerializer().Serialize(d)
    End Function

    Private Sub Redirect(c As HttpListenerContext, url As String)
        c.Response.Redirect(url)
        c.Response.Close()
    End Sub

    Private Sub Answer(c As HttpListenerContext, status As Integer, type As String, text As String)
        Dim b = Encoding.UTF8.GetBytes(text)
        c.Response.StatusCode = status
        c.Response.ContentType = type
        c.Response.OutputStream.Write(b, 0, b.Length)
        c.Response.Close()
    End Sub
End Module
