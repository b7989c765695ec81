Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.UI
Imports OBRIVIA.Utilities.General
Imports PH = OBRIVIA.Processing.ProcessManager.ProcessHelper
Namespace Obrivia_BrasafenUnitTest
''' <summary>HR notifications, health surveillance, suggestions and travels run by process name (a new suggestion by its insert); checks the rows, notices and queued mails they leave.</summary>
<TestClass>
Public Class ProcessesNotificationsTravels
    Inherits Testing.UnitTest
    ''' <summary>
    ''' Conf and Dat are data managers for the configuration and data databases. M and N hold the
    ''' last mail and notice ids recorded by Mark. MSTest creates a new class instance for each
    ''' test, so these fields are fresh in every test.
    ''' </summary>
    Dim Conf As New DataManager("ConfConnectionString"), Dat As New DataManager("DataConnectionString"), M, N As Object

    Private Function Run(name As String, ent As Object, ParamArray kv() As Object) As PH
        ' kv is read as name/value pairs: six values give three KeyValuePairs. The integer
        ' division drops an odd trailing value.
        Return New ProcessManager(name, _conftoken).Run(ent, Enumerable.Range(0, kv.Length \ 2).Select(Function(i) New KeyValuePairs(kv(2 * i), kv(2 * i + 1))).ToArray())
    End Function
    ' Mark: last mail and notice ids; Mails, Notices: rows after them; Clean deletes those.
    Private Sub Mark()
        ' isnull turns an empty table's null maximum into 0, so every row then counts as new.
        M = Conf.GetValue("select isnull(max(Id),0) from sysOutboxMail") : N = Conf.GetValue("select isnull(max(NoticeId),0) from sysNotice")
    End Sub
    Private Function Mails() As DataTable
        Return Conf.DataTable("select * from sysOutboxMail where Id>" & M & " order by Id")
    End Function
    Private Function Notices() As DataTable
        ' The left join gives one row per notice-user link. A notice with no linked user still
        ' appears once, with a null UserId.
        Return Conf.DataTable("select n.*, u.UserId from sysNotice n left join sysNoticeUser u on u.NoticeId=n.NoticeId where n.NoticeId>" & N)
    End Function
    Private Sub Clean()
        ' Only rows after the marks are deleted, so mail and notices present before the test are
        ' kept.
        Conf.ExecuteSql("delete from sysOutboxMail where Id>" & M) : Conf.ExecuteSql("delete from sysNotice where NoticeId>" & N) : Conf.Close() : Dat.Close()
    End Sub
    Private Function HR(c As String) As String()
        Return Col(Conf.DataTable("select Id, Email from AspNetUsers where RoleId='hresources'"), c)
    End Function
    Private Shared Function Col(t As DataTable, c As String) As String()
        ' DBNull becomes an empty string through ToString.
        Return t.Rows.Cast(Of DataRow).Select(Function(r) r(c).ToString).ToArray
    End Function
    Private Function Num(sql As String) As Integer
        Return CInt(Dat.GetValue(sql))
    End Function
    Private Shared Sub Ok(r As PH)
        Assert.IsTrue(r.Success, r.LastException?.Message)
    End Sub
    Private Shared Sub Warned(r As PH, text As String)
        ' The message must match exactly, and the exception must be a LocalizedException of
        ' Warning severity; DirectCast throws for any other type.
        Assert.AreEqual(text, r.LastException?.Message) : Assert.AreEqual(LocalizedException.SeverityTypes.Warning, DirectCast(r.LastException, LocalizedException).Severity)
    End Sub
    ' One mail to all HR users, one notice linked to each.
    Private Sub ToHR(ml As DataTable, nt As DataTable)
        ' The HR addresses may appear in any order, split on ";". Notices must give exactly one
        ' linked row per HR user id.
        Assert.AreEqual(1, ml.Rows.Count) : CollectionAssert.AreEquivalent(HR("Email"), ml.Rows(0)("To").Split(";"c)) : CollectionAssert.AreEquivalent(HR("Id"), Col(nt, "UserId"))
    End Sub

    <TestMethod> Public Sub HHRRNotifications()
        Dim E As NewEmployee = Nothing, O, C As NewContract, Q = "select count(*) from Employees_ContractData where Iban=", X = "Emp_HHRRNotifications.ExpiredContracts", P = "Emp_HHRRNotifications.ChangeBankAccount"
        Mark()
        Try
            ' No contract ends soon yet, so the run succeeds and queues nothing.
            Ok(Run(X, Nothing)) : Assert.AreEqual(0, Mails.Rows.Count + Notices.Rows.Count) ' none ending: nothing sent
            E = New NewEmployee(_conftoken) : O = New NewContract(_conftoken, E.Employee("EmployeeId")) : C = New NewContract(_conftoken, 1)
            ' An end date five days ahead makes contract C one that the expiry process reports.
            C.Contract("EndDate") = Now.AddDays(5) : Assert.IsTrue(C.Contract.Update())
            Ok(Run(X, Nothing)) : ToHR(Mails, Notices) : StringAssert.Contains(Mails.Rows(0)("Body"), "Admin Obrivia")
            ' New marks are taken here, so later counts see only what the bank-account change
            ' queues.
            Clean() : Mark()
            Dim Id = C.Contract("ContractId"), r = Run(P, O.Contract, "Iban", "ES11") ' not the user's contract
            Assert.IsFalse(r.Success) : Assert.AreEqual(0, Num(Q & "'ES11'"))
            r = Run(P, C.Contract) ' all blank
            Ok(r) : Assert.AreEqual("No new data was inserted", r.WarningMessage) : Assert.AreEqual(0, Mails.Rows.Count)
            ' The bank data parameters are IBAN, entity, office, check digits and number; the mail
            ' body shows them as "1111 2222 33 4444".
            Ok(Run(P, C.Contract, "Iban", "ES12", "BankNumberEntity", "1111", "BankNumberOffice", "2222", "BankNumberCD", "33", "BankNumber", "4444"))
            Assert.AreEqual(1, Num(Q & "'ES12' and BankNumber='4444' and ContractId=" & Id))
            Dim nt = Notices()
            ToHR(Mails, nt) : StringAssert.Contains(Mails.Rows(0)("Body"), "CUENTA: 1111 2222 33 4444") : Assert.AreEqual("Employees_ContractData.ContractId=" & Id, nt.Rows(0)("ObjectWhere"))
            ' HR users are moved to another role, so the expiry run finds none and queues no new
            ' mail.
            Conf.ExecuteSql("update AspNetUsers set RoleId='hr-off' where RoleId='hresources'")
            r = Run(X, Nothing) ' no HR user
            Assert.IsFalse(r.Success) : Warned(r, "No employees with human resources role found") : Assert.AreEqual(1, Mails.Rows.Count)
        Finally
            ' Roles are restored first. The null-conditional calls skip contracts or the employee
            ' that were never created.
            Conf.ExecuteSql("update AspNetUsers set RoleId='hresources' where RoleId='hr-off'") : C?.DeleteContract() : O?.DeleteContract() : E?.DeleteEmployee() : Clean()
        End Try
    End Sub

    <TestMethod> Public Sub HealthSurveillances()
        Dim H As New EntityObject("emp_Health_Surveillances_Employee", _conftoken)
        ' A negative surveillance id keeps this row apart from real ones. It is inserted before
        ' Try, so a failed insert leaves nothing to clean up.
        H("SurveillanceId") = -11 : H("EmployeeId") = 1 : Assert.IsTrue(H.Insert(True))
        ' W selects the document links of this entity's RegId, and S selects the rows of
        ' surveillance -11.
        Dim W = " from Documents_Objects where ObjectName='" & H.Name & "' and ObjectId='" & H("RegId") & "'", S = " from Health_Surveillances_Employees where SurveillanceId=-11"
        Try
            ' Rejecting stores ResultId -1 and saves the one file in Docs as a document linked to
            ' the entity. The next checks expect its name "report" and its file content "OK".
            Ok(Run("Emp_Health_Surveillances.RejectSubscriptionEmployee", H, "SurveillanceId", -11, "EmployeeId", 1, "Docs", "[{""name"":""report"",""extension"":"".txt"",""base64"":""data:application/vnd.ms-excel.sheet.macroEnabled.12;base64,T0s=""}]"))
            Assert.AreEqual(1, Num("select count(*)" & S & " and ResultId=-1"))
            Dim d = Conf.DataTable("select d.DocGuid, Name, FilePath from Documents d join Documents_Versions v on v.DocGuid=d.DocGuid and d.DocGuid in (select DocGuid" & W & ")").Rows(0)
            Dim F = _conftoken.MapDocumentPath(d("FilePath")) : Assert.AreEqual("report", d("Name")) : Assert.AreEqual("OK", IO.File.ReadAllText(F))
            Ok(Run("Emp_Health_Surveillances.CancelSubscriptionEmployee", H, "SurveillanceId", -11, "EmployeeId", 1))
            ' Cancelling removes the surveillance rows, the document row and the file on disk.
            Assert.AreEqual(0, Num("select count(*)" & S)) : Assert.AreEqual(0, CInt(Conf.GetValue("select count(*) from Documents where DocGuid='" & d("DocGuid") & "'"))) : Assert.IsFalse(IO.File.Exists(F))
        Finally
            ' Any documents still linked are removed here, in case an assertion failed before the
            ' cancel.
            For Each x As DataRow In Conf.DataTable("select DocGuid" & W).Rows : DocumentManager.RemoveDocument(x(0), H.Name, H("RegId")) : Next
            Dat.ExecuteSql("delete" & S) : Clean()
        End Try
    End Sub

    <TestMethod> Public Sub SuggestionsMailbox()
        ' The title carries a new Guid, so W matches only this test's row.
        Dim S As New EntityObject("emp_Suggestions_Mailbox", _conftoken), T = "Idea " & Guid.NewGuid.ToString, W = " from Suggestions_Mailbox where Title='" & T & "'"
        Dim A As New NewEmployee(_conftoken), U = "sg-" & Guid.NewGuid.ToString ' the author; his portal user id is text
        A.Employee("Mail") = "author@localhost" : Assert.IsTrue(A.Employee.Update())
        ' The portal user is linked to the author through Reference, which holds the employee id,
        ' and shares the author's mail.
        Conf.ExecuteSql("insert into AspNetUsers (Id, UserName, Email, Reference, RoleId) values ('" & U & "', '" & U & "', 'author@localhost', '" & A.Employee("EmployeeId") & "', 'employees')")
        S("EmployeeId") = A.Employee("EmployeeId") : S("Title") = T : S("Descrip") = "<More light>" : S("StatusId") = "pending"
        Mark()
        Try
            ' Inserting through the entity runs NewSuggestion. The description's angle brackets
            ' are stored as given, then HTML-encoded in the mail body.
            Assert.IsTrue(S.Insert(), S.LastException?.Message) : Assert.AreEqual(1, Num("select count(*)" & W & " and Descrip='<More light>'")) ' the portal's insert runs NewSuggestion
            Dim ml = Mails() ' one mail and one notice per HR user
            ' Unlike ToHR, each HR user here gets a separate mail, carrying their UserId.
            CollectionAssert.AreEquivalent(HR("Email"), Col(ml, "To")) : CollectionAssert.AreEquivalent(HR("Id"), Col(ml, "UserId"))
            CollectionAssert.AreEquivalent(HR("Id"), Col(Notices, "UserId")) : StringAssert.Contains(ml.Rows(0)("Body"), "&lt;More light&gt;")
            Assert.AreEqual("Suggestions_Mailbox.SuggestionId =" & Num("select SuggestionId" & W), Notices.Rows(0)("ObjectWhere")) ' the new suggestion's
            ' The suggestion is reloaded by title, so the process works on the stored row and its
            ' id.
            S = New EntityObject("emp_Suggestions_Mailbox", "Title='" & T & "'", _conftoken)
            ' Each case gives the new status, the text expected in the mail heading (Nothing means
            ' no h4 heading) and the expected success message. For "read", both are Nothing, and
            ' the body must contain the comment instead.
            For Each c In {({"accepted", "ACCEPTED", "Suggestion approved."}), ({"Denied", "DENIED", "Suggestion denied."}), ({"read", Nothing, Nothing})}
                Dim r = Run("Emp_SuggestionsMailbox.ChangueStatusSuggestion", S, "NewStatus", c(0), "Comments", "why " & c(0))
                Ok(r) : Assert.AreEqual(c(2), r.SuccessMessage)
                Assert.AreEqual(1, Num("select count(*)" & W & " and StatusId='" & c(0) & "' and Comments='why " & c(0) & "'"))
                Dim m = Mails.Rows.Cast(Of DataRow).Last ' to the author
                Assert.AreEqual("author@localhost", m("To")) : Assert.AreEqual(c(1) IsNot Nothing, m("Body").Contains("<h4")) : StringAssert.Contains(m("Body"), If(c(1), "why"))
            Next
            ' Each of the three status changes adds a notice for the author's user, so U appears
            ' three times.
            CollectionAssert.AreEquivalent(HR("Id").Concat({U, U, U}).ToArray, Col(Notices, "UserId")) ' and the author's user
        Finally
            Dat.ExecuteSql("delete" & W) : Conf.ExecuteSql("delete from AspNetUsers where Id='" & U & "'") : A.DeleteEmployee() : Clean()
        End Try
    End Sub

    Private Function Travel(nm As String, dep As Date, arr As Date) As PH
        ' The travel is an unsaved entity; applicant 1, status 1 and the dates are passed as
        ' process parameters.
        Return Run("Emp_RequestTravel", New EntityObject("emp_Travel", _conftoken), "Description", nm, "StatusId", 1, "Applicant", 1, "Inserted", Now, "Departure", dep, "Arrival", arr)
    End Function
    ' Sets the travelsManager setting; without a value, reads it.
    Private Function TM(Optional v As String = Nothing) As Object
        ' This reads the current setting; a value passed in, even "", is written instead.
        If v Is Nothing Then Return Dat.GetValue("select Content from Settings where IdSettings='travelsManager'")
        Return Dat.ExecuteSql("update Settings set Content='" & v & "' where IdSettings='travelsManager'")
    End Function

    <TestMethod> Public Sub Travels()
        ' Dates seven years ahead keep these travels clear of existing ones. Mgr keeps the current
        ' manager so Finally can restore it.
        Dim D = Today.AddYears(7), Nm = "Trip " & Guid.NewGuid.ToString, W = " from Travels where Name='" & Nm & "'", Mgr = TM(), E As New NewEmployee(_conftoken), G As String = Nothing, T = 0
        Mark()
        Try
            Warned(Travel(Nm, D.AddDays(2), D), "Arrival date cannot be previous to departure date") : Assert.AreEqual(0, Num("select count(*)" & W))
            Dim r = Travel(Nm, D, D.AddDays(3)) : T = Num("select TravelId" & W)
            Dim ml = Mails(), nt = Notices(), P = "Emp_Travels.ChangeTravelStatus", S = "select StatusId from Travels where TravelId=" & T
            Ok(r)
            CollectionAssert.AreEqual({"admin@localhost"}, Col(ml, "To")) : StringAssert.Contains(ml.Rows(0)("Body"), "Admin Obrivia has requested a travel")
            CollectionAssert.AreEqual({"1"}, Col(nt, "UserId")) : Assert.AreEqual("Travels.TravelId=" & T, nt.Rows(0)("ObjectWhere"))
            E.Employee("Mail") = "mate@localhost" : Assert.IsTrue(E.Employee.Update())
            Dat.ExecuteSql("insert into Travels_Mates (TravelId, EmployeeId) values (" & T & ", 1), (" & T & ", " & E.Employee("EmployeeId") & ")")
            ' Employee 1 already travels from D to D+3, so a trip from D-1 to D+9 overlaps it and
            ' nothing new is stored.
            Warned(Travel(Nm, D.AddDays(-1), D.AddDays(9)), "You are already travelling on these dates") : Assert.AreEqual(1, Num("select count(*)" & W))
            Dim Tr As New EntityObject("emp_Travel", "TravelId=" & T, _conftoken)
            ' The document is attached to the travel, so approving it sends the file with the
            ' mail; G is kept for cleanup.
            G = DocumentManager.SetDocumentFLX("emp_Travel", T, "plan.txt", "diskfile", "T0s=", confToken:=_conftoken).docGuid
            TM("-1") ' not the travels manager
            ' With the manager set to -1 the change is refused and the status stays 1.
            Assert.IsFalse(Run(P, Tr, "NewStatus", 2).Success) : TM(Mgr) : Assert.AreEqual(1, Num(S))
            ' Status 3 saves without queuing any mail: the count stays at the request mail.
            Ok(Run(P, Tr, "NewStatus", 3)) : Assert.AreEqual(3, Num(S)) : Assert.AreEqual(1, Mails.Rows.Count)
            Ok(Run(P, Tr, "NewStatus", 2)) : Assert.AreEqual(2, Num(S))
            Dim m = Mails.Rows(1) ' to the mates, with the travel's document
            CollectionAssert.AreEquivalent({"admin@localhost", "mate@localhost"}, m("To").Split(";"c))
            Dim a = Conf.DataTable("select * from sysOutboxMailAttachment where MailId=" & m("Id")).Rows(0)
            ' The attachment keeps the name with the extension upper-cased, and its file holds the
            ' document's content.
            Assert.AreEqual("plan.TXT", a("FileName")) : Assert.AreEqual("OK", IO.File.ReadAllText(a("Path")))
            TM("")
            r = Travel(Nm, D.AddDays(10), D.AddDays(11)) ' no travels manager: stored, not sent
            ' With an empty manager setting the travel is still stored, with a warning, and no
            ' mail is queued.
            Ok(r) : Warned(r, "Travel manager not found. Inform it in settings") : Assert.AreEqual(2, Num("select count(*)" & W)) : Assert.AreEqual(2, Mails.Rows.Count)
            TM(Mgr) : Dat.ExecuteSql("delete" & W) ' meanwhile deleted: the status can't be saved, nothing is sent
            ' Once the travels are deleted the status cannot be saved, so the change fails and
            ' queues nothing.
            Assert.IsFalse(Run(P, Tr, "NewStatus", 2).Success) : Assert.AreEqual(2, Mails.Rows.Count)
        Finally
            ' The manager setting is restored before anything else, since later tests read it.
            TM(Mgr) : If G IsNot Nothing Then DocumentManager.RemoveDocument(G, "emp_Travel", T)
            Dat.ExecuteSql("delete from Travels_Mates where TravelId in (select TravelId" & W & ")") : Dat.ExecuteSql("delete" & W) : E.DeleteEmployee() : Clean()
        End Try
    End Sub
End Class
End Namespace
