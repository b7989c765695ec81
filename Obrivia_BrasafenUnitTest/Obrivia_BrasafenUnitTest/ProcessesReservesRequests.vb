Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Configuration.Tokens
Namespace Obrivia_BrasafenUnitTest
''' <summary>Repeated reserves and requests: rows, notices and queued mails.</summary>
<TestClass>
Public Class ProcessesReservesRequests
    Inherits Testing.UnitTest

    Private data As New DataManager("DataConnectionString"), conf As New DataManager("ConfConnectionString")

    Private Function Run(name As String, tok As ConfToken, ent As IEntity, ParamArray kv() As Object) As ProcessManager.ProcessHelper
        Return New ProcessManager(name, tok).Run(ent, Enumerable.Range(0, kv.Length \ 2).Select(Function(i) New KeyValuePairs(kv(2 * i), kv(2 * i + 1))).ToArray())
    End Function

    ''' <summary>First column joined by "|", dates as yyyy-MM-dd.</summary>
    Private Function Col(dm As DataManager, sql As String) As String
        Return String.Join("|", dm.DataTable(sql).Rows.Cast(Of DataRow).Select(Function(r) If(TypeOf r(0) Is Date, CDate(r(0)).ToString("yyyy-MM-dd"), r(0).ToString())))
    End Function

    ''' <summary>A booking of resource 1 on day d, h1 to h2 o'clock (on a fixed day: copies keep the times).</summary>
    Private Function Book(emp As Object, d As Date, h1 As Double, h2 As Double) As EntityObject
        Dim r = New NewReserves(_conftoken, emp).reserve
        r("ReserveDate") = d : r("AllDay") = False : r("InitDate") = #1/1/2000#.AddHours(h1) : r("EndDate") = #1/1/2000#.AddHours(h2)
        If Not r.Update() Then Throw r.LastException
        Return r
    End Function

    <TestMethod>
    Public Sub RepeatReserveSkipsWeekendsAndRefusesClashes()
        Dim emp As New NewEmployee(_conftoken), id = emp.Employee("EmployeeId"), f = #1/3/2031#  ' a Friday
        Dim dates = Function() Col(data, "select ReserveDate from Reserves where EmployeeId=" & id & " order by ReserveDate")
        Try
            Dim r = Book(id, f, 10, 11)
            Dim rep = Function(m, c, w) Run("Emp_RepeatReserves", _conftoken, r, "ReserveId", r("ReserveId"), "ReserveDate", f, "Mode", m, "Cant", c, "noWeekend", w)
            Dim ph = rep(0, 2, True)
            Assert.IsTrue(ph.Success, ph.LastException?.Message)
            Assert.AreEqual("2031-01-03|2031-01-06|2031-01-07", dates())  ' weekend skipped, still two copies
            Assert.IsTrue(rep(0, 1, False).Success)
            Assert.AreEqual("2031-01-03|2031-01-04|2031-01-06|2031-01-07", dates())  ' not asked: Saturday booked
            ' Weekly x3: the 10th (10:30-11:30) and 24th (9-10:30) overlap 10-11; the 17th (11-12) only touches it.
            Book(id, f.AddDays(7), 10.5, 11.5) : Book(id, f.AddDays(14), 11, 12) : Book(id, f.AddDays(21), 9, 10.5)
            Dim before = dates()
            ph = rep(1, 3, False)
            Dim msg = ph.LastException.Message
            Assert.IsFalse(ph.Success) : StringAssert.StartsWith(msg, "El proceso entra en conflicto con otras reservas los días ")
            StringAssert.Contains(msg, "10/01/2031") : StringAssert.Contains(msg, "24/01/2031") : Assert.IsFalse(msg.Contains("17/01/2031"))
            Assert.AreEqual(before, dates())  ' nothing inserted
        Finally
            data.ExecuteSql("delete Reserves where EmployeeId=" & id) : data.Close()
            emp.DeleteEmployee()
        End Try
    End Sub

    ''' <summary>An employee named RqT{id}x (mail too) with responsable resp.</summary>
    Private Function Emp(resp As Object) As NewEmployee
        Dim e As New NewEmployee(_conftoken), n = "RqT" & e.Employee("EmployeeId") & "x"
        e.Employee("FullName") = n : e.Employee("Mail") = n & "@localhost" : e.Employee("ResponsableId") = resp
        If Not e.Employee.Update() Then Throw e.Employee.LastException
        Return e
    End Function

    ''' <summary>A user (role employees) for e, and its token.</summary>
    Private Function User(e As NewEmployee) As ConfToken
        conf.ExecuteSql("insert into aspnetusers (id, username, email, reference, roleid, cultureid) values (@n, @n, @m, @r, 'employees', 'en-gb')",
                        New BaseCollection From {{"n", "rq" & e.Employee("EmployeeId")}, {"m", e.Employee("Mail")}, {"r", CStr(e.Employee("EmployeeId"))}})
        Return OBRIVIA.Web.GlobalVars.CreateConfToken("rq" & e.Employee("EmployeeId"))
    End Function

    ''' <summary>Files a request of type t by e (observations = e's name) as tok's user through the new-request form, whose insert runs InsertRequest; its id.</summary>
    Private Function Req(e As NewEmployee, t As Integer, tok As ConfToken, ByRef js As String) As Object
        Dim q As New EntityObject("emp_Request_New", tok)
        q("RequestType") = t : q("StatusId") = "pending" : q("Area") = 0 : q("Observations") = e.Employee("FullName")
        q("InsertedBy") = e.Employee("EmployeeId") : q("UpdatedBy") = e.Employee("EmployeeId")
        Assert.IsTrue(q.Insert(), q.LastException?.Message)
        js = q.LastReturnValues.JSCode
        Return data.GetValue("select max(RequestId) from Requests where InsertedBy=" & e.Employee("EmployeeId"))
    End Function

    Private Function Status(id As Object) As String
        Return Col(data, "select StatusId from Requests where RequestId=" & id)
    End Function

    ''' <summary>Recipients of the queued mails with ObjectWhere where and text in the body.</summary>
    Private Function Mails(where As String, text As String) As String
        Return Col(conf, "select [To] from sysOutboxMail where ObjectName='emp_Request' and ObjectWhere='" & where & "' and Body like '%" & text & "%' order by Id")
    End Function

    Private Function Notices(user As String, message As String) As Integer
        Return conf.GetValue("select count(*) from sysNotice n join sysNoticeUser u on u.NoticeId=n.NoticeId where u.UserId='" & user & "' and Message like '" & message & "'")
    End Function

    Private Function Chg(tok As ConfToken, id As Object, st As String) As ProcessManager.ProcessHelper
        Return Run("Emp_Requests.ChangeStatusRequest", tok, New EntityObject("emp_Request", "RequestId=" & id, tok), "NewStatus", st, "replyComments", "Reply <" & st & ">")
    End Function

    <TestMethod>
    Public Sub RequestsInsertActionsAndStatus()
        Dim r = Emp(Nothing), e = Emp(r.Employee("EmployeeId")), n = Emp(Nothing), ph As ProcessManager.ProcessHelper = Nothing, js As String = Nothing
        Dim em = e.Employee("Mail"), fn = e.Employee("FullName"), eid = e.Employee("EmployeeId"), rUser = "rq" & r.Employee("EmployeeId")
        Try
            Dim rTok = User(r), eTok = User(e)
            ' Filed by e's user (role employees), with a responsable: pending; mail, notice and notice user for him; type 2 loads actions.
            Dim q2 = Req(e, 2, eTok, js)
            StringAssert.Contains(js, "'emp_Requests_Types_Actions_Areas','Areas.Area=0',`{'RequestId':'" & q2 & "'}`")
            Assert.AreEqual("pending", Status(q2))
            Assert.AreEqual(r.Employee("Mail"), Mails("Requests.RequestId=" & q2, fn & " has made a request"))
            Assert.AreEqual(1, Notices(rUser, fn & " has made a request"))
            ' Without a responsable: approved at once, nothing sent; type 1 loads no actions.
            Dim qn = Req(n, 1, _conftoken, js)
            Assert.IsNull(js) : Assert.AreEqual("approved", Status(qn)) : Assert.AreEqual("", Mails("Requests.RequestId=" & qn, ""))
            ' AddActions: the list is stored with the request's area; none warns and adds nothing.
            Dim ent As New EntityObject("emp_Request", "RequestId=" & q2, _conftoken)
            Assert.IsTrue(Run("Emp_Requests.AddActions", _conftoken, ent, "Actions", "3,5").Success)
            ph = Run("Emp_Requests.AddActions", _conftoken, ent, "Actions", "")
            Assert.AreEqual("No actions selected", ph.WarningMessage)
            Assert.AreEqual("3:0|5:0", Col(data, "select cast(ActionId as varchar) + ':' + cast(Area as varchar) from Requests_Actions where RequestId=" & q2 & " order by ActionId"))
            ' Type 2: only the responsable (or an admin) approves; the notified people get the mail and a notice.
            Dim w2 = "Requests.RequestId=" & q2
            Assert.IsFalse(Chg(eTok, q2, "approved").Success) : Assert.AreEqual("pending", Status(q2))
            Assert.IsTrue(Chg(rTok, q2, "approved").Success) : Assert.AreEqual("approved", Status(q2))
            Assert.AreEqual("admin@localhost;hr.requests@localhost", Mails(w2, "Request has been aproved.")) ' the second, a mail only
            Assert.AreEqual(1, Notices("1", "%" & fn & "%Reply &lt;approved&gt;%"))
            Assert.AreEqual("Request is not managed", Chg(rTok, q2, "reopen").WarningMessage)
            Assert.IsTrue(Chg(rTok, q2, "managed").Success) : Assert.AreEqual("managed", Status(q2)) : Assert.AreEqual(em, Mails(w2, "Request has been managed."))
            Assert.IsTrue(Chg(rTok, q2, "reopen").Success) : Assert.AreEqual("approved", Status(q2))
            ' Type 1 (nobody notified): managed only once approved; an admin approves, the requester is mailed; denied.
            Dim q1 = Req(e, 1, eTok, js), w1 = "Requests.RequestId=" & q1
            Assert.AreEqual("Request is not accepted", Chg(_conftoken, q1, "managed").WarningMessage) : Assert.AreEqual("pending", Status(q1))
            Assert.IsTrue(Chg(_conftoken, q1, "approved").Success) : Assert.AreEqual(em, Mails(w1, "This request has been aproved."))
            Assert.IsTrue(Chg(_conftoken, q1, "denied").Success) : Assert.AreEqual("denied", Status(q1)) : Assert.AreEqual(em, Mails(w1, "Reply &lt;denied&gt;"))
        Finally
            Dim ids = " in (select RequestId from Requests where InsertedBy in (" & eid & "," & n.Employee("EmployeeId") & "))", m = "'%" & fn & "%'"
            data.ExecuteSql("delete from Requests_Actions where RequestId" & ids) : data.ExecuteSql("delete from Requests where RequestId" & ids)
            conf.ExecuteSql("delete from sysOutboxMail where Body like " & m) : conf.ExecuteSql("delete from sysNotice where Message like " & m)
            conf.ExecuteSql("delete from aspnetusers where id in ('" & rUser & "','rq" & eid & "')")
            For Each x In {e, n, r} : x.DeleteEmployee() : Next
            data.Close() : conf.Close()
        End Try
    End Sub
End Class
End Namespace
