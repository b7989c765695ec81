Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Testing
''' <summary>
''' An HTTP client of the running web application (scripts/start.sh) that keeps its cookies, signed in
''' through the login page.
''' </summary>
Public Class WebSession
    Public Const BaseUrl As String = "http://127.0.0.1:8080/"
    Public ReadOnly Cookies As New CookieContainer()
    Public LastStatus As Integer
    Public LastHeaders As WebHeaderCollection
    ''' <summary>Headers sent with every request (e.g. Authorization).</summary>
    Public ReadOnly Headers As New WebHeaderCollection()

    ''' <summary>Posts the login form with the page's hidden fields (returnUrl: the page's ReturnUrl); Nothing when the sign-in is refused.</summary>
    Public Shared Function SignIn(Optional user As String = "admin", Optional password As String = "obrivia", Optional returnUrl As String = Nothing) As WebSession
        Dim s As New WebSession()
        Dim path = "login.aspx" & If(returnUrl Is Nothing, "", "?ReturnUrl=" & Uri.EscapeDataString(returnUrl))
        Dim page = s.Send("GET", path, Nothing, Nothing)
        Dim form As New StringBuilder("UserName=" & Uri.EscapeDataString(user) & "&Password=" & Uri.EscapeDataString(password) & "&LoginButton=Sign+in")
        For Each m As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form.Append("&" & m.Groups(1).Value & "=" & Uri.EscapeDataString(WebUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        s.Send("POST", path, form.ToString(), "application/x-www-form-urlencoded")
        Return If(s.LastStatus = 302, s, Nothing)
    End Function

    ''' <summary>Sends a request without following redirects; returns the body and sets LastStatus.</summary>
    Public Function Send(method As String, path As String, body As String, contentType As String) As String
        Dim req = CType(WebRequest.Create(BaseUrl & path), HttpWebRequest)
        req.Method = method
        req.CookieContainer = Cookies
        req.AllowAutoRedirect = False
        req.Headers.Add(Headers)
        If body IsNot Nothing Then
            req.ContentType = contentType
            Dim bytes = Encoding.UTF8.GetBytes(body)
            Using st = req.GetRequestStream()
                st.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            LastStatus = CInt(resp.StatusCode)
            LastHeaders = resp.Headers
            Using r As New StreamReader(resp.GetResponseStream())
                Return r.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>Posts a JSON body.</summary>
    Public Function PostJson(path As String, json As String) As String
        Return Send("POST", path, json, "application/json")
    End Function
End Class
End Namespace
