Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General

Namespace Obrivia_BrasafenUnitTest
''' <summary>Holiday processes: request, yearly totals, team validation and pending notices.</summary>
<TestClass>
Public Class ProcessesHolidays
    Inherits Testing.UnitTest
    ''' <summary>
    ''' D holds holidays, contracts and totals; C holds documents, users, mails and notices.
    ''' </summary>
    ReadOnly D As New DataManager("DataConnectionString"), C As New DataManager("ConfConnectionString")
    ''' <summary>
    ''' Every employee created through NewEmp is kept here, so Clean can remove them and all their
    ''' rows.
    ''' </summary>
    ReadOnly Emps As New List(Of NewEmployee)
    ''' <summary>
    ''' The common prefix of the team-validation process names.
    ''' </summary>
    Const T = "TeamHolidaysValidation."

    <TestMethod>
    Public Sub HolidayRequest()
        Try
            ' Two files are attached: one as a data URL, one as bare base64. Both must be decoded
            ' to the texts the loop below reads back.
            Dim e = NewEmp("Requester"), docs = "[{'Name':'a','Extension':'.txt','Base64':'data:text/plain;base64,aGk='},{'Name':'b','Extension':'.txt','Base64':'Ynll'}]"
            Dim r = Req(e, #3/1/2032#, #3/2/2032#, "09:00", "13:30", docs)
            Assert.AreEqual("Pending validation", r.SuccessMessage)
            Dim h = D.DataTable("select RegId, InitTime, EndTime, StatusId, UpdateBy from Employees_Holidays where EmployeeId=" & e & " order by Date")
            ' Row 1 is the second day. Skip(1) drops RegId, leaving the times, StatusId 2
            ' (pending) and UpdateBy 7 from the request.
            Assert.AreEqual("09:00:00|13:30:00|2|7", String.Join("|", h.Rows(1).ItemArray.Skip(1)))
            ' each file uploaded once (one version) and linked to both days
            Dim f = C.DataTable("select d.Name, v.FilePath, count(*) from Documents_Objects o join Documents d on d.DocGuid=o.DocGuid join Documents_Versions v on v.DocGuid=d.DocGuid where o.ObjectName='emp_Employee_Holiday' and o.ObjectId in ('" & h.Rows(0)(0) & "','" & h.Rows(1)(0) & "') group by d.Name, v.FilePath order by d.Name")
            For i = 0 To 1
                ' Grouping by name and path gives one row per stored version, and a count of 2
                ' means that version is linked to both days.
                Assert.AreEqual(2L, f.Rows(i)(2))
                ' MapDocumentPath turns the stored FilePath into a file on disk.
                Assert.AreEqual({"hi", "bye"}(i), IO.File.ReadAllText(_conftoken.MapDocumentPath(f.Rows(i)(1))))
            Next
            ' one time only (the other null): no times sent
            Req(e, #3/5/2032#, #3/5/2032#, "10:00", Nothing, Nothing)
            ' Because the second time is Nothing, the day is stored with both times null.
            Assert.AreEqual(1, CInt(D.GetValue("select count(*) from Employees_Holidays where InitTime is null and EndTime is null and EmployeeId=" & e)))
        Finally
            Clean()
        End Try
    End Sub

    <TestMethod>
    Public Sub FillHolidays()
        Try
            ' Employee c is given no contract.
            Dim a = NewEmp("Totals A"), b = NewEmp("Totals B"), c = NewEmp("Totals C")
            D.ExecuteSql("insert into Holidays_Totals (Year, DefaultTotalDays) values (2031, 22)")
            Contract(a, #7/1/2030#, Nothing, 22)
            ' The second contract of b starts in July 2031 with 0 days, so the year's default
            ' applies to it.
            Contract(b, #1/1/2029#, #6/30/2030#, 30) : Contract(b, #7/2/2031#, Nothing, 0)
            Hol(a, #9/2/2030#, 0, #9/6/2030#)
            ' StatusId 1 is the accepted state the team tests reach, so these five days (2 to 6
            ' September 2030) count as taken.
            D.ExecuteSql("update Employees_Holidays set StatusId=1 where EmployeeId=" & a)
            Dim ent As New EntityCollection("emp_Employees", "EmployeeId in (" & a & "," & b & "," & c & ")", _conftoken)
            Dim r = Run("Emp_TotalHolidays.FillHolidays", ent, "year", 2031)
            ' 22*364/365 = 21.94, rounded to 22. The carry-over is 22*183/365 = 11.03 minus 5,
            ' giving 6.
            Assert.AreEqual("22|6|0", Tot(a)) ' 22*364/365; carry-over 22*183/365 - 5 taken
            ' 14.96 + 10.97 = 25.93, rounded to 26.
            Assert.AreEqual("26|0|0", Tot(b)) ' 30*182/365 + 22*182/365 (0: default)
            ' c gets a row with Holidays null and is named in the report below.
            Assert.AreEqual("|0|0", Tot(c))
            Assert.AreEqual("Total holidays updated", r.SuccessMessage)
            StringAssert.Contains(r.JSCode, "Employee: Proves Totals C has no contracts<br>")
            ' Only employees without contracts are reported, so b does not appear.
            Assert.IsFalse(r.JSCode.Contains("Totals B"))
            ' no default days for the year: warning, nothing stored
            r = Run("Emp_TotalHolidays.FillHolidays", ent, "year", 1999)
            StringAssert.StartsWith(r.WarningMessage, "Please, inform default holidays")
            ' GetValue gives Nothing when no row exists.
            Assert.IsNull(D.GetValue("select 1 from Employees_Holidays_Totals where Year=1999 and EmployeeId=" & a))
        Finally
            ' Clean removes only per-employee rows, so the yearly default is removed here.
            D.ExecuteSql("delete from Holidays_Totals where Year=2031")
            Clean()
        End Try
    End Sub

    <TestMethod>
    Public Sub TeamAcceptDeny()
        Try
            Dim ent = Team(), e = ent("EmployeeId"), h0 = Hol(e, #3/1/2032#, 0), h1 = Hol(e, #3/2/2032#, 1)
            ' ValidationType 0 is the responsable's validation and 1 is HR's, as the flag each one
            ' sets shows.
            Run(T & "AcceptAll", ent, "ValidationType", 0)
            Assert.AreEqual("2|True||1|", S(h0)) ' holidays need HR too
            Assert.AreEqual("1|True||1|", S(h1)) ' absences only the responsable
            Run(T & "AcceptAll", ent, "ValidationType", 1)
            ' HR acceptance sets HHRRValidated and moves the holiday to status 1.
            Assert.AreEqual("1|True|True|1|", S(h0))
            Dim d1 = Hol(e, #3/3/2032#, 0)
            ' The quotes in the reason must be stored unchanged.
            Run(T & "DenyAll", ent, "ValidationType", 1, "DenyReason", "No 'way'")
            Assert.AreEqual("3||False|1|No 'way'", S(d1, "HHRRDenyReason"))
            Dim d2 = Hol(e, #3/4/2032#, 1)
            Run(T & "DenyAll", ent, "ValidationType", 0, "DenyReason", "No")
            Assert.AreEqual("3|False||1|No", S(d2, "DenyReason"))
            ' The deny runs left the already accepted holiday as it was.
            Assert.AreEqual("1|True|True|1|", S(h0))
            ' Mails and notices go to teame, the employee whose days were validated.
            Assert.AreEqual("4|4", Sent("teame"))
        Finally
            Clean()
        End Try
    End Sub

    <TestMethod>
    Public Sub TeamValidation()
        Try
            Dim e = Team()("EmployeeId"), a = Hol(e, #3/8/2032#, 0), b = Hol(e, #3/9/2032#, 0), c = Hol(e, #3/10/2032#, 1)
            Const P = T & "ChangeStatusPendingHolidays"
            ' RegId picks a single holiday. A responsable validation from the timeline returns no
            ' script.
            Dim r = Run(P, Nothing, "RegId", a, "Validation", True, "fromTimeline", True, "Validationtype", 0)
            Assert.AreEqual("2|True||1|", S(a))
            Assert.IsNull(r.JSCode)
            r = Run(P, Nothing, "RegId", a, "Validation", True, "fromTimeline", True, "Validationtype", 1)
            Assert.AreEqual("1|True|True|1|", S(a))
            ' HR validation from the timeline returns a script with the RegId and the new status.
            Assert.AreEqual("actualizarItemAceptado(" & a & ",1)", r.JSCode)
            r = Run(P, Nothing, "RegId", b, "Validation", False, "DenyReason", "Busy", "fromTimeline", True, "Validationtype", 1)
            Assert.AreEqual("3||False|1|Busy", S(b, "HHRRDenyReason"))
            Assert.AreEqual("actualizarItemDenegado(" & b & ",3)", r.JSCode)
            ' a user without update rights is refused
            Dim v = New ProcessManager(P, OBRIVIA.Web.GlobalVars.CreateConfToken("visitor1")).Run(Nothing, {New KeyValuePairs("RegId", c), New KeyValuePairs("Validation", True), New KeyValuePairs("Validationtype", 0)}, True)
            ' ProcessManager is used directly because Run would assert success. The holiday stays
            ' pending with neither flag set.
            Assert.IsFalse(v.Success) : Assert.AreEqual("2|||1|", S(c))
            ' the placeholder reason "DefaultValue" stores none
            Run(T & "ValidationHoliday", Nothing, "RegId", c, "Validation", False, "ValidationType", 0, "Reason", "DefaultValue")
            ' A "DefaultValue" reason leaves DenyReason empty.
            Assert.AreEqual("3|False||1|", S(c, "DenyReason"))
            Assert.AreEqual("4|4", Sent("teame"))
        Finally
            Clean()
        End Try
    End Sub

    <TestMethod>
    Public Sub SolicitedHolidays()
        Try
            Dim e = Team()("EmployeeId"), a = Hol(e, #3/15/2032#, 0), b = Hol(e, #3/16/2032#, 0)
            Run(T & "ValidationHoliday", Nothing, "RegId", b, "Validation", True, "ValidationType", 0)
            ' The message is compared as the process returns it.
            Assert.AreEqual("Proccess execute successfully.", Run(T & "SolicitedHolidays", Nothing).SuccessMessage)
            ' responsable: a awaits it; HR: b, validated by the responsable
            For Each u In {"teamr|15 Mar 2032|You have team holidays-absences pending approval", "teamh|16 Mar 2032|Employees holidays pending approval"}
                ' Each entry is user|date as shown in the mail|notice title.
                Dim x = u.Split("|"c)
                ' Mails waiting in the outbox (Status 1) for that user.
                Dim m = C.GetValue("select Body from sysOutboxMail where Status=1 and [To]='" & x(0) & "@test'")
                StringAssert.Contains(m, "Team Emp:")
                StringAssert.Contains(m, x(1))
                ' The notice title is found through the user's sysNoticeUser link.
                Assert.AreEqual(x(2), C.GetValue("select Title from sysNotice n join sysNoticeUser u on u.NoticeId=n.NoticeId where u.UserId='" & x(0) & "'"))
            Next
        Finally
            Clean()
        End Try
    End Sub

    ''' <summary>Runs a process by name with key, value pairs; it must succeed.</summary>
    Private Function Run(name As String, e As IEntity, ParamArray kv() As Object) As ProcessManager.ProcessHelper
        Dim l As New List(Of KeyValuePairs)
        ' Steps through the pairs. An odd trailing element is ignored.
        For i = 0 To kv.Length - 2 Step 2
            l.Add(New KeyValuePairs(kv(i), kv(i + 1)))
        Next
        Dim r = New ProcessManager(name, _conftoken).Run(e, l.ToArray(), True)
        ' The assertion message carries the process name and its last exception.
        Assert.IsTrue(r.Success, name & ": " & r.LastException?.Message)
        Return r
    End Function

    Private Function Req(e, d1, d2, t1, t2, docs) As ProcessManager.ProcessHelper
        ' RegId -1 asks for new rows. Type 0 is a holiday, and InsertedBy and UpdatedBy 7 are what
        ' later appear as UpdateBy.
        Return Run("Emp_Holidays.HolidayRequest", New AddHolidays(_conftoken, e).Holidays, "EmployeeId", e, "date1", d1, "date2", d2, "time1", t1, "time2", t2, "Reason", "Holiday request",
                   "Type", 0, "RegId", -1, "InsertedBy", 7, "UpdatedBy", 7, "Inserted", Now, "LastUpdate", Now, "document", docs)
    End Function

    ''' <summary>Pending days d to d2 (default d) by pEmp_Choose_holidays; the last RegId.</summary>
    Private Function Hol(e, d1, ty, Optional d2 = Nothing) As Integer
        ' With no d2 a single day is requested. The holidays are created pending.
        Run("pEmp_Choose_holidays", New AddHolidays(_conftoken, e).Holidays, "RegId", -1, "EmployeeId", e, "date1", d1, "date2", If(d2, d1), "Type", ty, "InsertedBy", 1, "UpdateBy", 1)
        ' For a range, only the highest RegId (the last row inserted) is returned.
        Return D.GetValue("select max(RegId) from Employees_Holidays where EmployeeId=" & e)
    End Function

    ''' <summary>StatusId|ResponsableValidated|HHRRValidated|UpdateBy|column x of a holiday.</summary>
    Private Function S(id, Optional x = "''") As String
        ' The default x "''" adds an empty column, which explains the trailing "|" in expectations
        ' such as "2|True||1|". Null flags render as empty.
        Return String.Join("|", D.DataTable("select StatusId, ResponsableValidated, HHRRValidated, UpdateBy, " & x & " from Employees_Holidays where RegId=" & id).Rows(0).ItemArray)
    End Function

    Private Function Tot(e) As String
        ' Fixed to 2031. Rows(0) throws when the employee has no totals row.
        Return String.Join("|", D.DataTable("select Holidays, HolidaysLastYears, Permissions from Employees_Holidays_Totals where Year=2031 and EmployeeId=" & e).Rows(0).ItemArray)
    End Function

    ''' <summary>Queued mails|notices of a user.</summary>
    Private Function Sent(u As String) As String
        ' Gives mails|notices, for example "4|4".
        Return C.GetValue("select count(*) from sysOutboxMail where Status=1 and [To]='" & u & "@test'") & "|" & C.GetValue("select count(*) from sysNoticeUser where UserId='" & u & "'")
    End Function

    Private Function NewEmp(name As String, Optional resp As Object = Nothing) As Object
        Dim n As New NewEmployee(_conftoken), e = n.Employee
        ' Registered before the update, so Clean removes the employee even when the update throws.
        Emps.Add(n)
        ' resp Nothing leaves the employee without a responsable.
        e("Surname") = name : e("FullName") = name : e("ResponsableId") = resp
        If Not e.Update() Then Throw e.LastException
        Return e("EmployeeId")
    End Function

    Private Sub Contract(e, s, en, days)
        Dim k = New NewContract(_conftoken, e).Contract
        ' An EndDate of Nothing leaves the contract open-ended.
        k("StartDate") = s : k("EndDate") = en : k("HolidaysNumber") = days
        If Not k.Update() Then Throw k.LastException
    End Sub

    ''' <summary>"Team Emp" under "Team Resp"; users teame, teamr and HR user teamh.</summary>
    Private Function Team() As EntityObject
        ' The employee named Team Emp reports to the responsable named Team Resp.
        Dim r = NewEmp("Team Resp"), e = NewEmp("Team Emp", r)
        ' Each entry is user id|employee reference|role. teamh has reference 0 and the hresources
        ' role.
        For Each u In {"teame|" & e & "|users", "teamr|" & r & "|users", "teamh|0|hresources"}
            Dim x = u.Split("|"c)
            C.ExecuteSql("insert into AspNetUsers (Id, UserName, Email, Reference, RoleId) values ('" & x(0) & "','" & x(0) & "','" & x(0) & "@test','" & x(1) & "','" & x(2) & "')")
        Next
        ' Index 1 is Team Emp only when Team makes the first NewEmp calls of the test.
        Return Emps(1).Employee
    End Function

    ''' <summary>Removes the employees, their holidays, files, contracts and totals, and the team users, mails and notices.</summary>
    Private Sub Clean()
        ' The ids of every employee created in the test, for the "in" clauses below.
        Dim ids = String.Join(",", Emps.Select(Function(n) n.Employee("EmployeeId")))
        ' Documents are removed per holiday before the holiday rows are deleted, because they are
        ' found through the holidays' RegIds.
        For Each h As DataRow In D.DataTable("select RegId from Employees_Holidays where EmployeeId in (" & ids & ")").Rows
            For Each o As DataRow In C.DataTable("select DocGuid from Documents_Objects where ObjectName='emp_Employee_Holiday' and ObjectId='" & h(0) & "'").Rows
                OBRIVIA.UI.DocumentManager.RemoveDocument(o(0), "emp_Employee_Holiday", h(0).ToString())
            Next
        Next
        For Each x In {"Employees_Holidays", "Employees_ContractData", "Employees_Holidays_Totals"}
            D.ExecuteSql("delete from " & x & " where EmployeeId in (" & ids & ")")
        Next
        ' In the pattern 'team_' the underscore stands for one character, so it matches the
        ' five-letter ids teame, teamr and teamh. Notices are found through their sysNoticeUser
        ' links before the users are deleted.
        C.ExecuteSql("delete from sysNotice where NoticeId in (select NoticeId from sysNoticeUser where UserId like 'team_'); delete from sysOutboxMail where UserId like 'team_'; delete from AspNetUsers where Id like 'team_'")
        Emps.ForEach(Sub(n) n.DeleteEmployee())
        ' Both connections are closed only after all cleanup has run.
        D.Close() : C.Close()
    End Sub
End Class
End Namespace
