Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OBRIVIA.Data
Namespace Obrivia_BrasafenUnitTest
''' <summary>Mail module over HTTP, on scripts/mailbox.sh's mailbox: INBOX uid 1 Alice, 2 Bob (attachment), 3 Carol (unread); Archive 1 (-0500).</summary>
<TestClass>
Public Class WebMail
    Inherits Testing.UnitTest

    ''' <summary>
    ''' Shared, so one sign-in serves every test of the class. J creates it on first use.
    ''' </summary>
    Private Shared web As Testing.WebSession
    ''' <summary>
    ''' Tests use this connection to change the mail account row and to inspect or clear stored mail
    ''' headers.
    ''' </summary>
    Private conf As New DataManager("ConfConnectionString")

    ''' <summary>Posts o to Mail/action; the parsed answer, whose HTTP status must be status.</summary>
    Private Function J(action As String, o As Object, Optional status As Integer = 200) As JToken
        ' The session is created lazily because a Shared field cannot use the instance's setup.
        If web Is Nothing Then web = Testing.WebSession.SignIn()
        Dim r = JToken.Parse(web.PostJson("Mail/" & action, JsonConvert.SerializeObject(o)))
        ' The answer text is the assertion message, so a wrong status shows the server's error.
        Assert.AreEqual(status, web.LastStatus, r.ToString())
        Return r
    End Function

    Private Sub Fails(action As String, o As Object, text As String)
        ' A refused call must answer 400 with the text inside its ErrorMessage.
        StringAssert.Contains(J(action, o, 400)("ErrorMessage").ToString(), text)
    End Sub

    Private Function Uids(a As JToken) As String
        ' Uid values are joined in answer order, so "3,2" also checks sorting. An empty answer
        ' gives "".
        Return String.Join(",", a.Select(Function(h) h("Uid").ToString()))
    End Function

    <TestMethod>
    Public Sub MailConfigAndMailsOfTheRowsAddress()
        Dim e As New NewEmployee(_conftoken)
        Try
            ' Update must succeed before the config can pick up the row's new mail address.
            e.Employee("Mail") = "bob@payroll.example" : Assert.IsTrue(e.Employee.Update())
            Dim c = J("GetMailConfig", New With {.ModuleName = "emp_Mail", .ObjectWhere = "[EmployeeId] = " & e.Employee("EmployeeId").ToString()})
            ' The config resolves the folder, page size and account, and takes the mail address
            ' from the employee row.
            Assert.AreEqual("INBOX 20 bob@payroll.example 1143 admin@localhost", String.Join(" ", c("Folder"), c("PageSize"), c("MailAddress"), c("Account")("Port"), c("Account")("UserName")))
            Assert.IsFalse(c.ToString().Contains("obrivia-mail"), "no password")
            ' Listing by the row's address finds only uid 2.
            Assert.AreEqual("2", Uids(J("GetMails", New With {.MailAddress = c("MailAddress")})))
            Fails("GetMailConfig", New With {.ModuleName = "emp_Nope"}, "not configured")
        Finally
            e.DeleteEmployee()
        End Try
    End Sub

    <TestMethod>
    Public Sub MailFoldersAndWrongPassword()
        ' The server's folder names are listed in order, INBOX then Archive.
        Assert.AreEqual("INBOX,Archive", String.Join(",", J("GetMailFolders", New Object)))
        Try
            ' The wrong password is restored in Finally, because every other test signs in to the
            ' mailbox with the stored one.
            conf.ExecuteSql("update mail_accounts set password = 'wrong' where userid = '1'")
            Fails("GetMailFolders", New Object, "refused the account's user name or password")
        Finally
            conf.ExecuteSql("update mail_accounts set password = 'obrivia-mail' where userid = '1'")
        End Try
    End Sub

    <TestMethod>
    Public Sub GetMailsAfterUidWithFilters()
        ' Without filters, all three INBOX uids come back in ascending order.
        Assert.AreEqual("1,2,3", Uids(J("GetMails", New Object)))
        ' Uid acts as an exclusive lower bound: after 1 with page size 1 gives 2, and after 3
        ' gives nothing.
        Assert.AreEqual("2", Uids(J("GetMails", New With {.Uid = 1, .PageSize = 1})))
        Assert.AreEqual("", Uids(J("GetMails", New With {.Uid = 3})))
        ' Address and subject match on partial text.
        Assert.AreEqual("2", Uids(J("GetMails", New With {.MailAddress = "bob@", .Subject = "payroll"})))
        ' Filters combine, and each pair here narrows the result to a single message.
        Assert.AreEqual("3", Uids(J("GetMails", New With {.Body = "safety", .MailDateMin = "2025-04-01"})))
        Assert.AreEqual("1", Uids(J("GetMails", New With {.Seen = True, .MailDateMax = "2025-03-03"})))
        Dim a = J("GetMails", New With {.Folder = "Archive"})(0) ' sent at 23:30 -0500: 04:30 UTC the next day
        ' The date is converted to UTC before formatting, so the result does not depend on the
        ' test machine's time zone.
        Assert.AreEqual("Christmas lunch 2024-12-02 04:30", a("Subject").ToString() & " " & CDate(a("MailDate")).ToUniversalTime().ToString("yyyy-MM-dd HH:mm"))
        Fails("GetMails", New With {.Folder = "Nope"}, "The folder 'Nope' does not exist.")
        Fails("GetMails", New With {.MailDateMin = "soon"}, "is not a date")
    End Sub

    <TestMethod>
    Public Sub DownloadedHeadersPageFromTheDatabase()
        Try
            ' The two answer values are consistent with "stored now" and "still left": 3 headers
            ' with page size 2 give "2 1", then "1 0", then "0 0". The folder name matches without
            ' regard to case.
            Assert.AreEqual("2 1", String.Join(" ", J("DownloadMails", New With {.Folder = "INBOX", .PageSize = 2}).Values()))
            Assert.AreEqual("1 0", String.Join(" ", J("DownloadMails", New With {.Folder = "inbox"}).Values()))
            Assert.AreEqual("0 0", String.Join(" ", J("DownloadMails", New With {.Folder = "inbox"}).Values()))
            ' Headers are stored per user and folder, one row per uid.
            Assert.AreEqual("1 2 3", String.Join(" ", conf.DataTable("select uid from mail_headers where userid = '1' and folder = 'INBOX' order by uid").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
            ' The body is stored with the header, which lets later header queries filter on it.
            StringAssert.Contains(conf.GetValue("select body from mail_headers where userid = '1' and uid = 2"), "payslip")
            ' Headers come from the database newest first. Page 1 of size 2 holds only uid 1, so
            ' pages count from zero.
            Assert.AreEqual("3,2", Uids(J("GetMailHeaders", New With {.PageSize = 2})))
            Assert.AreEqual("1", Uids(J("GetMailHeaders", New With {.Page = 1, .PageSize = 2})))
            ' The body filter ignores case. Equal minimum and maximum dates select a single day.
            Assert.AreEqual("2", Uids(J("GetMailHeaders", New With {.Body = "PAYSLIP", .MailDateMin = "2025-03-31", .MailDateMax = "2025-03-31"})))
            Assert.AreEqual("1", Uids(J("GetMailHeaders", New With {.Seen = True, .MailAddress = "alice"})))
            Fails("DownloadMails", New With {.Folder = "Nope"}, "The folder 'Nope' does not exist.")
        Finally
            ' Stored headers are cleared so the download counts above hold on every run.
            conf.ExecuteSql("delete from mail_headers where userid = '1'")
        End Try
    End Sub

    <TestMethod>
    Public Sub GetMailReadsBodyAndAttachmentsAndMarksItRead()
        ' The badge counts unread INBOX messages, and only one is unread initially.
        Assert.AreEqual(1, CInt(J("GetMailBadgeValue", New Object)))
        Dim m = J("GetMail", New With {.MessageId = "payroll-march@payroll.example", .Mode = "text"})
        Assert.AreEqual("Your payslip of March is attached. payslip.txt", m("Body").ToString() & " " & m("Attachments")(0)("Name").ToString())
        ' The attachment comes back as Base64 of its file bytes.
        Assert.AreEqual("Net pay: 1,000.00 EUR", Encoding.UTF8.GetString(Convert.FromBase64String(m("Attachments")(0)("Base64"))))
        Try
            Dim c = J("GetMail", New With {.MessageId = "course-welcome@training.example", .Mode = "html"})
            StringAssert.Contains(c("Body").ToString(), "<b>safety course</b>")
            ' Reading the unread message in html mode marks it read, so the badge drops to 0.
            Assert.AreEqual(0, CInt(J("GetMailBadgeValue", New Object)))
            Fails("GetMail", New With {.MessageId = "payroll-march@payroll.example", .Mode = "pdf"}, "Unknown mode 'pdf'")
            Fails("GetMail", New With {.MessageId = "nobody@nowhere", .Mode = "text"}, "No message 'nobody@nowhere'")
        Finally ' Carol's message unread again, straight over IMAP
            ' Raw IMAP commands restore the unread flag that GetMail removed, which the badge test
            ' needs on its next run.
            Using t As New TcpClient("127.0.0.1", 1143), s = t.GetStream(), w As New StreamWriter(s), r As New StreamReader(s)
                w.Write("a LOGIN admin@localhost obrivia-mail" & vbCrLf & "b SELECT INBOX" & vbCrLf & "c UID STORE 3 -FLAGS (\Seen)" & vbCrLf & "d LOGOUT" & vbCrLf)
                w.Flush()
                ' ReadToEnd returns once LOGOUT closes the connection. "c OK" confirms the flag
                ' was removed.
                StringAssert.Contains(r.ReadToEnd(), "c OK")
            End Using
        End Try
    End Sub
End Class
End Namespace
