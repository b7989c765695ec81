Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports Newtonsoft.Json
Imports OBRIVIA.Constants
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.General
Imports Obrivia_BrasafenUnitTest.Testing

Namespace Obrivia_BrasafenUnitTest
''' <summary>The pages and the download handler of the running web application (scripts/start.sh), over HTTP.</summary>
<TestClass>
Public Class WebPages
    Inherits Testing.UnitTest
    Const ConfirmLink As String = "Confirm.aspx?code=confirm-newuser&userId=newuser"

    ''' <summary>The link's code confirms the seeded user's e-mail and sets its first password; texts and refusals come in the validation language (es-es).</summary>
    <TestMethod> Public Sub ConfirmSetsFirstPassword()
        Dim s As New WebSession()
        Try
            ResetNewUser()
            StringAssert.Contains(s.Send("GET", ConfirmLink, Nothing, Nothing), "Confirmar cuenta")
            Assert.AreEqual("text/html; charset=utf-8", s.LastHeaders("Content-Type"))
            StringAssert.Contains(s.Send("GET", "Confirm.aspx?userId=newuser", Nothing, Nothing), ConstMsgInvalidToken)
            StringAssert.Contains(Click(s, "Confirm.aspx?code=wrong&userId=newuser", "secret1"), "No se pudo confirmar el correo")
            Assert.AreEqual(False, Sql("SELECT [emailconfirmed] FROM [aspnetusers] WHERE [id] = 'newuser'"))
            StringAssert.Contains(Click(s, ConfirmLink, "abc"), "El enlace o la contrase")
            Assert.IsNull(Sql("SELECT [passwordhash] FROM [aspnetusers] WHERE [id] = 'newuser'"))
            ' The same link then takes a good password; another caller's calls don't count against this one.
            For i = 1 To 5
                Sql("INSERT INTO [blacklists_calls] ([listkind],[functionname],[caller]) VALUES ('Strict', @p0, '127.0.0.2')", ConstFuncConfirmSecureBypass)
            Next
            StringAssert.Contains(Click(s, ConfirmLink, "secret1"), "Su cuenta est")
            Assert.AreEqual(True, Sql("SELECT [emailconfirmed] FROM [aspnetusers] WHERE [id] = 'newuser'"))
            Assert.IsNotNull(WebSession.SignIn("newuser", "secret1"))
        Finally
            ResetNewUser()
        End Try
    End Sub

    ''' <summary>A plain request shows the default message and the encoded handler text; past the strict limit the click fails and the error page shows that error.</summary>
    <TestMethod> Public Sub ErrorPageShowsLastError()
        Dim s As New WebSession()
        Try
            Dim r = s.Send("GET", "ErrorPage.aspx?handler=" & Uri.EscapeDataString("1 < 2 & ""x"""), Nothing, Nothing)
            StringAssert.Contains(r, "The request could not be processed.")
            StringAssert.Contains(r, "1 &lt; 2 &amp; &quot;x&quot;")
            ResetNewUser()
            For i = 1 To 5
                Sql("INSERT INTO [blacklists_calls] ([listkind],[functionname],[caller]) VALUES ('Strict', @p0, '127.0.0.1')", ConstFuncConfirmSecureBypass)
            Next
            r = Click(s, ConfirmLink, "secret1")
            Assert.AreEqual(500, s.LastStatus)
            StringAssert.Contains(r, ConstMsgTooManyCalls)
            StringAssert.Contains(r, "at OBRIVIA.Confirm.CheckBlackList")
            Assert.AreEqual(False, Sql("SELECT [emailconfirmed] FROM [aspnetusers] WHERE [id] = 'newuser'"))
            Assert.AreEqual("Error", Sql("SELECT [severity] FROM [syserrors] WHERE [source] = @p0", ConstFuncConfirmSecureBypass))
        Finally
            Sql("DELETE FROM [syserrors] WHERE [source] = @p0", ConstFuncConfirmSecureBypass)
            ResetNewUser()
        End Try
    End Sub

    ''' <summary>A token serves its file as an attachment, inline for the viewer or as a thumbnail, signs in by access token; then the error paths.</summary>
    <TestMethod> Public Sub DownloadServesTokenFile()
        Dim s = WebSession.SignIn(), dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")), tok = Guid.NewGuid().ToString("N")
        Dim txt = Path.Combine(dir, "a.txt"), png = Path.Combine(dir, "b.png")
        Directory.CreateDirectory(dir)
        Try
            File.WriteAllText(txt, "hello")
            File.WriteAllBytes(png, Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAgAAAAECAIAAAA8r+mnAAAAEUlEQVR42mP4z8CAFTFQTwIAWl4f4Q122OMAAAAASUVORK5CYII="))
            Assert.AreEqual("hello", s.Send("GET", Link(New Download With {.Path = txt}), Nothing, Nothing))
            Assert.AreEqual("attachment; filename=a.txt", s.LastHeaders("Content-Disposition"))
            StringAssert.StartsWith(s.LastHeaders("Content-Type"), "application/octet-stream")
            Assert.IsNull(s.LastHeaders("Set-Cookie"))
            s.Send("GET", Link(New Download With {.Path = txt}, "&viewer=true"), Nothing, Nothing)
            Assert.AreEqual("inline; filename=a.txt", s.LastHeaders("Content-Disposition"))
            StringAssert.StartsWith(s.LastHeaders("Content-Type"), "text/plain")
            Dim r = s.Send("GET", Link(New Download With {.Path = png}, "&preview=true&size=2x4"), Nothing, Nothing), i = r.IndexOf("IHDR")
            Assert.AreEqual("4x2", AscW(r(i + 7)) & "x" & AscW(r(i + 11))) ' PNG width x height, was 8 x 4
            Sql("INSERT INTO [useraccesstokens] ([token],[userid]) VALUES (@p0, '1')", tok)
            s.Send("GET", Link(New Download With {.Path = txt}, "&access_token=" & tok), Nothing, Nothing)
            StringAssert.Contains(s.LastHeaders("Set-Cookie"), ".OBRIVIA=")
            Dim anonymous As New WebSession()
            anonymous.Send("GET", "Download.ashx?token=x", Nothing, Nothing)
            Assert.AreEqual(302, anonymous.LastStatus)
            StringAssert.Contains(anonymous.LastHeaders("Location"), "login.aspx?ReturnUrl=%2fDownload.ashx%3ftoken%3dx")
            s.Send("GET", "Download.ashx?token=x", Nothing, Nothing)
            Assert.AreEqual(404, s.LastStatus)
            s.Send("GET", Link(New Download With {.Path = Path.Combine(dir, "none.txt")}), Nothing, Nothing)
            Assert.AreEqual(404, s.LastStatus)
            s.Send("GET", Link(New Download With {.Path = txt, .ExpiredDate = Now.AddDays(-1), .DeleteAfterDownload = True}), Nothing, Nothing)
            Assert.AreEqual(500, s.LastStatus)
            Assert.IsFalse(File.Exists(txt))
        Finally
            Directory.Delete(dir, True)
            Sql("DELETE FROM [useraccesstokens] WHERE [token] = @p0", tok)
        End Try
    End Sub

    ''' <summary>No code → the directory's authorize address with the browser's state; its code and state sign a known mail in, register an unknown one first, and work once; a code asked for by another browser is refused; LogOut gives the sign-out script.</summary>
    <TestMethod> Public Sub AzureAuthSignsIn()
        Const Mail As String = "azure.user@localhost"
        Try
            Dim s As WebSession = Nothing, q As String = Nothing
            Dim authorize = Function()
                                s.Send("GET", "AzureAuth.aspx", Nothing, Nothing)
                                Return s.LastHeaders("Location")
                            End Function
            For Each m In {"admin@localhost", Mail}
                s = New WebSession()
                Dim a = authorize()
                StringAssert.StartsWith(a, "http://127.0.0.1:8085/obrivia/oauth2/v2.0/authorize?client_id=obrivia-portal&")
                q = DirectoryCode(a, m)
                s.Send("GET", "AzureAuth.aspx?" & q & "&ReturnUrl=%2fback.aspx", Nothing, Nothing)
                Assert.AreEqual("/back.aspx", s.LastHeaders("Location"))
                StringAssert.Contains(s.LastHeaders("Set-Cookie"), ".OBRIVIA=")
            Next
            Assert.AreEqual(True, Sql("SELECT [emailconfirmed] FROM [aspnetusers] WHERE [username] = @p0 AND [email] = @p0", Mail))
            StringAssert.Contains(s.Send("GET", "AzureAuth.aspx?" & q, Nothing, Nothing), ConstMsgInvalidLoginAzure)
            Dim v As New WebSession() ' opens a link with the code that s asked for
            StringAssert.Contains(v.Send("GET", "AzureAuth.aspx?" & DirectoryCode(authorize(), "admin@localhost"), Nothing, Nothing), ConstMsgInvalidLoginAzure)
            Assert.IsFalse(If(v.LastHeaders("Set-Cookie"), "").Contains(".OBRIVIA="))
            StringAssert.Contains(WebSession.SignIn().PostJson("Process/execProcessByName", "{""ProcessName"":""AzureAuth_LogOut""}"),
                                  "window.location.href = \u0027http://127.0.0.1:8085/obrivia/oauth2/v2.0/logout?client_id=obrivia-portal")
        Finally
            Sql("DELETE FROM [aspnetusers] WHERE [username] = @p0", Mail)
        End Try
    End Sub

    ''' <summary>The query (code, state) the directory stand-in sends back for the authorize address with login_hint mail.</summary>
    Private Shared Function DirectoryCode(authorize As String, mail As String) As String
        Dim req = CType(WebRequest.Create(authorize & "&login_hint=" & Uri.EscapeDataString(mail)), HttpWebRequest)
        req.AllowAutoRedirect = False
        Using resp = req.GetResponse()
            Return resp.Headers("Location").Split("?"c)(1)
        End Using
    End Function

    ''' <summary>Download.ashx address of d's token, URL-encoded once as Download.GetLink does (the handler URL-decodes the query value once more).</summary>
    Private Shared Function Link(d As Download, Optional query As String = "") As String
        Return "Download.ashx?token=" & Uri.EscapeDataString(New Encryption().Encrypt(JsonConvert.SerializeObject(d))) & query
    End Function

    ''' <summary>Gets the page, then posts it back as a click on MainButton with the password typed twice.</summary>
    Private Shared Function Click(s As WebSession, path As String, password As String) As String
        Dim form As New StringBuilder("__EVENTTARGET=MainButton&Password=" & password & "&ConfirmPassword=" & password)
        For Each m As Match In Regex.Matches(s.Send("GET", path, Nothing, Nothing), "<input type=""hidden"" name=""(?!__EVENTTARGET)([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form.Append("&" & m.Groups(1).Value & "=" & Uri.EscapeDataString(WebUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        Return s.Send("POST", path, form.ToString(), "application/x-www-form-urlencoded")
    End Function

    ''' <summary>The seeded user back to awaiting confirmation; its sign-ins and calls forgotten.</summary>
    Private Shared Sub ResetNewUser()
        Sql("UPDATE [aspnetusers] SET [emailconfirmed] = 0, [passwordhash] = NULL, [securitystamp] = 'confirm-newuser' WHERE [id] = 'newuser'")
        Sql("DELETE FROM [syslogins] WHERE [username] = 'newuser'")
        Sql("DELETE FROM [blacklists_calls] WHERE [functionname] = @p0", ConstFuncConfirmSecureBypass)
    End Sub

    ''' <summary>Runs SQL on the configuration database (parameters @p0, @p1, ...): its first value, or the rows affected.</summary>
    Private Shared Function Sql(text As String, ParamArray p As Object()) As Object
        Dim dm As New DataManager("ConfConnectionString"), b As New BaseCollection
        For i = 0 To p.Length - 1
            b.Add("p" & i, p(i))
        Next
        Try
            Dim v = dm.ExecuteSql(text, b)
            If dm.LastException IsNot Nothing Then Throw dm.LastException
            Return v
        Finally
            dm.Close()
        End Try
    End Function
End Class
End Namespace
