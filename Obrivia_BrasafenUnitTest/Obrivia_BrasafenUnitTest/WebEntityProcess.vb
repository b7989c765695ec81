Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General
Imports Obrivia_BrasafenUnitTest.Testing
Namespace Obrivia_BrasafenUnitTest
''' <summary>Entity and process API, webhooks, login page over HTTP.</summary>
<TestClass>
Public Class WebEntityProcess
    Inherits Testing.UnitTest

    ''' <summary>
    ''' These constants serve both as JSON keys and as SQL fragments. Every holiday a test creates
    ''' carries Mine (InsertedBy=-77), so each Finally block can remove exactly those rows with one
    ''' WHERE clause and leave all other holidays alone.
    ''' </summary>
    Private Const Obj = "ObjectName", Whr = "ObjectWhere", Props = "Properties", Hol = "emp_Employee_Holiday", Hols = "emp_Employees_Holidays", Mine = "InsertedBy=-77", Er = "ErrorMessage"
    ''' <summary>
    ''' Each instance of the class signs in once. J posts through this session, while tests that
    ''' need another role sign in separately and pass that session to JIn.
    ''' </summary>
    Private web As WebSession = WebSession.SignIn()
    ''' <summary>
    ''' "data" reads and clears business tables such as Employees_Holidays, Reserves and Requests.
    ''' "conf" reads configuration tables such as Templates, AspNetUsers, Objects_ViewLog and
    ''' sysLogins. This lets assertions check what the server actually stored, not only what it
    ''' answered.
    ''' </summary>
    Private data As New DataManager("DataConnectionString"), conf As New DataManager("ConfConnectionString")

    ''' <summary>Posts name/value pairs as JSON to path (no "/": an Entity action); the parsed answer.</summary>
    Private Function JIn(ws As WebSession, path As String, ParamArray nv() As Object) As JToken
        Return JToken.Parse(ws.PostJson(If(path.Contains("/"), path, "Entity/" & path), JsonConvert.SerializeObject(Kv(nv).ToDictionary(Function(k) k.Key, Function(k) k.Value))))
    End Function

    Private Function J(path As String, ParamArray nv() As Object) As JToken
        ' This is shorthand for JIn on the class's own signed-in session.
        Return JIn(web, path, nv)
    End Function

    ''' <summary>Properties or process parameters: name, value, ...</summary>
    Private Function Kv(ParamArray a() As Object) As KeyValuePairs()
        ' Items are paired by position: a(0) with a(1), a(2) with a(3), and so on. Integer
        ' division drops a trailing unpaired item, so five arguments give two pairs. The resulting
        ' array is also passed as a value inside the outer list, for Properties or ProcessParams.
        Return Enumerable.Range(0, a.Length \ 2).Select(Function(i) New KeyValuePairs(a(2 * i), a(2 * i + 1))).ToArray()
    End Function

    Private Function Txt(ParamArray t() As Object) As String
        ' Several results are joined with single spaces so that one expected string can check them
        ' all in a single assertion.
        Return String.Join(" ", t)
    End Function

    ''' <summary>Three holidays (Type 1, 0, 1; 1-3 April 2031) marked InsertedBy -77; first id.</summary>
    Private Function Holidays() As Object
        For i = 1 To 3
            ' Type is i Mod 2, which gives 1, 0, 1 for i = 1, 2, 3. The two Type=1 rows are what
            ' the filter, count and delete checks later rely on.
            J("Insert", Obj, Hol, Props, Kv("EmployeeId", 1, "Date", "2031-04-0" & i, "Type", i Mod 2, "InsertedBy", -77))
        Next
        ' This returns the lowest RegId among the marked rows as an Object, which callers
        ' concatenate straight into WHERE texts.
        Return data.GetValue("SELECT MIN(RegId) FROM Employees_Holidays WHERE " & Mine)
    End Function

    <TestMethod>
    Public Sub EntityCrud()
        ' The Finally block removes marked holidays even if an assertion fails halfway through, so
        ' the next test starts without stray rows.
        Try
            ' Read-only StatusId and non-editable ApprovedBy are skipped; date and time converted.
            Dim w = J("Insert", Obj, Hol, Props, Kv("EmployeeId", 1, "Date", "2031-03-04T00:00:00Z", "InitTime", "09:30", "InsertedBy", -77, "StatusId", 1, "ApprovedBy", 5))(Whr).ToString()
            ' The ObjectWhere in the Insert answer identifies the new row. It is reused directly
            ' as the SQL WHERE for database reads and for the later Update, Read and Delete calls.
            Dim row = data.DataTable("SELECT * FROM Employees_Holidays WHERE " & w).Rows(0)
            ' StatusId 1 was sent but 2 is stored, and ApprovedBy 5 was sent but the column is
            ' null. InitTime "09:30" is stored as a time with seconds, and the date keeps only its
            ' day.
            Assert.AreEqual("2 True 09:30:00 2031-03-04", Txt(row("StatusId"), IsDBNull(row("ApprovedBy")), row("InitTime"), CDate(row("Date")).ToString("yyyy-MM-dd")))
            ' A date SQL Server can't hold (before 1753) is refused as SqlClient does: nothing stored (the count below).
            StringAssert.Contains(J("Insert", Obj, Hol, Props, Kv("EmployeeId", 1, "Date", "0001-01-01", "InsertedBy", -77))(Er).ToString(), "SqlDateTime overflow")
            ' Only InitTime is checked after this update. The empty Reason just travels along with
            ' it.
            J("Update", Obj, Hol, Whr, w, Props, Kv("InitTime", "10:15", "Reason", ""))
            Dim p = J("Read", Obj, Hol, Whr, w)(Props)
            ' StatusId is still 2 after the update, which shows that fields not sent keep their
            ' values.
            Assert.AreEqual("10:15:00 2", Txt(p("inittime")("Value"), p("StatusId")("Value")))
            ' Hour 25 is outside a valid time, and the conversion error comes back verbatim in
            ' ErrorMessage.
            Assert.AreEqual("Invalid TimeSpan format", J("Update", Obj, Hol, Whr, w, Props, Kv("InitTime", "25:99"))(Er).ToString())
            J("Delete", Obj, Hol, Whr, w)
            ' GetValue gives Nothing when no row matches, so a null result proves the row is gone.
            Assert.IsNull(data.GetValue("SELECT 1 FROM Employees_Holidays WHERE " & w))
            ' A collection deletes only a selection.
            Holidays()
            ' An empty ObjectWhere on the collection is refused rather than being treated as
            ' "every row".
            Assert.AreEqual("No items selected.", J("Delete", Obj, Hols, Whr, "")(Er).ToString())
            J("Delete", Obj, Hols, Whr, Mine & " AND Type=1")
            ' Types were 1, 0, 1, so deleting Type=1 removes two rows and leaves one. The count of
            ' 1 also confirms that the refused date insert stored nothing.
            Assert.AreEqual(1, CInt(data.GetValue("SELECT COUNT(*) FROM Employees_Holidays WHERE " & Mine)))
        Finally
            data.ExecuteSql("DELETE FROM Employees_Holidays WHERE " & Mine)
        End Try
    End Sub

    <TestMethod>
    Public Sub EntityRightsGuidUsersScript()
        ' The visitor session is signed in independently of the class session. w uses the
        ' bracketed table.column form the entity expects.
        Dim g = "6F9619FF-8B86-D011-B42D-00C04FC964FF", vis = WebSession.SignIn("visitor", "visitor"), e = "emp_Employee", w = "[Employees].[EmployeeId]=1"
        Try
            ' A role without rights is refused.
            Dim errs = {JIn(vis, "Read", Obj, e, Whr, w), JIn(vis, "Insert", Obj, "emp_Team", Props, Kv("TeamId", -77)),
                        JIn(vis, "Update", Obj, e, Whr, w, Props, Kv("Phone", "1")), JIn(vis, "Delete", Obj, e, Whr, w)}
            ' All four operations (read, insert, update, delete) must fail with the same exact
            ' permission text.
            Assert.IsTrue(errs.All(Function(x) x(Er).ToString() = "You do not have permission to perform this action."))
            ' A Guid text becomes a Guid; a malformed one is refused.
            J("Insert", Obj, "sysTemplate", Props, Kv("TemplateId", g, "ObjectName", e, "TypeId", "webtest"))
            ' The stored value is compared with the lower-case form of the Guid text that was
            ' sent.
            Assert.AreEqual(g.ToLower(), conf.GetValue("SELECT CAST(TemplateId AS varchar(36)) FROM Templates WHERE TypeId='webtest'"))
            ' "x1" cannot be read as a Guid, so the error message must mention Guid.
            StringAssert.Contains(J("Insert", Obj, "sysTemplate", Props, Kv("TemplateId", "x1"))(Er).ToString(), "Guid")
            ' Users may be created here (no [ONLYONFLEXYWORK]); the read-only hash is kept out.
            Dim u = J("Insert", Obj, "flxUsers", Props, Kv("Id", "webtest-u", "UserName", "webtestu", "PasswordHash", "x"))(Props)
            ' The answer has a "username" value but no PasswordHash entry. ISNULL turns the null
            ' column into 'none', so the hash sent was neither stored nor echoed.
            Assert.AreEqual("webtestu False none", Txt(u("username")("Value"), u("PasswordHash") IsNot Nothing, conf.GetValue("SELECT ISNULL(PasswordHash, 'none') FROM AspNetUsers WHERE Id='webtest-u'")))
            ' The insert process's script comes back (a request type loading actions).
            data.ExecuteSql("INSERT INTO Requests_Types (TypeId, Descrip, LoadActions) VALUES (-77, 'webtest', 1)")
            Dim js = J("Insert", Obj, "emp_Request_New", Props, Kv("RequestType", -77, "Area", 0, "InsertedBy", 1))("JSCode").ToString()
            ' The script must embed the new request's RequestId, which is read back from the
            ' database by its type -77.
            StringAssert.Contains(js, "'RequestId':'" & data.GetValue("SELECT RequestId FROM Requests WHERE RequestType=-77").ToString() & "'")
        Finally
            ' Cleanup spans both connections, because the templates and users live in the
            ' configuration database.
            conf.ExecuteSql("DELETE FROM Templates WHERE TypeId='webtest'; DELETE FROM AspNetUsers WHERE Id='webtest-u'")
            data.ExecuteSql("DELETE FROM Requests WHERE RequestType=-77; DELETE FROM Requests_Types WHERE TypeId=-77")
        End Try
    End Sub

    <TestMethod>
    Public Sub ProcessesViewsAndCounts()
        Try
            ' h is the first marked RegId. e holds the arguments for reading employee 1, and card
            ' is e plus ViewName Card.
            Dim h = Holidays(), w = "[Employees_Holidays].[RegId]=" & h, e = {Obj, "emp_Employee", Whr, "EmployeeId=1"}, card = e.Concat({"ViewName", "Card"}).ToArray()
            Dim n = J("GetProcesses", Obj, Hol, Whr, w)
            ' The inner Txt joins the node types into "0 1 2 3". The assertion expects four
            ' enabled nodes in that order, with the second node carrying the row's ObjectWhere
            ' unchanged.
            Assert.AreEqual("0 1 2 3 True " & w, Txt(Txt(n.Select(Function(x) x("NodeType")).ToArray()), n.All(Function(x) CBool(x("Enabled"))), n(1)(Whr)))
            Dim vis = WebSession.SignIn("visitor", "visitor")
            ' For a role without rights, Options "edit" gives a disabled first node rather than an
            ' error.
            Assert.IsFalse(CBool(JIn(vis, "GetProcesses", Obj, Hol, Whr, w, "Options", "edit")(0)("Enabled")))
            Assert.AreEqual("You do not have permission to perform this action.", JIn(vis, "GetView", Obj, "flxUsers", Whr, "username='admin'")(Er).ToString()) ' a whole row, as its read
            n = J("GetProcesses", Obj, Hols, Whr, Mine, "Options", "delete")
            ' Single throws unless exactly one node comes back. Its type is 2, and it names the
            ' collection.
            Assert.AreEqual("2 " & Hols, Txt(n.Single()("NodeType"), n(0)(Obj)))
            ' A collection's pages, order, filter and descriptions; a named view's columns.
            Assert.AreEqual(CLng(h), CLng(J("GetView", Obj, Hols, Whr, Mine, "Page", "1", "PageSize", "2", "OrderBy", "Date DESC").Single()("regid")))
            Dim r = J("GetView", Obj, Hols, Whr, Mine, "Filter", "Type=1", "WithDescrips", True)
            ' Type=1 leaves two of the three rows. WithDescrips adds *_descrip columns holding
            ' lookup texts.
            Assert.AreEqual("2 Absence Admin Obrivia", Txt(r.Count(), r(0)("type_descrip"), r(0)("employeeid_descrip")))
            ' Index 2 needs at least three rows. The Calendar view's rows carry exactly these four
            ' columns, in this order.
            Assert.AreEqual("regid employeeid date type", Txt(CType(J("GetView", Obj, Hols, Whr, Mine, "ViewName", "Calendar")(2), JObject).Properties().Select(Function(x) x.Name).ToArray()))
            ' An entity's row, whole or through a view; each read is logged.
            Dim logs = CInt(conf.GetValue("SELECT COUNT(*) FROM Objects_ViewLog"))
            ' The Card view's row has three properties.
            Assert.AreEqual("Obrivia 3", Txt(J("GetView", e)(0)("surname"), J("GetView", card)(0).Count()))
            Assert.AreEqual(logs + 2, CInt(conf.GetValue("SELECT COUNT(*) FROM Objects_ViewLog")))
            Dim c = "GetViewCount"
            ' The counts are 3 for all marked rows, 2 for the Calendar view filtered to Type=1,
            ' and 1 for employee 1's card.
            Assert.AreEqual("3 2 1", Txt(J(c, Obj, Hols, Whr, Mine), J(c, Obj, Hols, Whr, Mine, "ViewName", "Calendar", "Filter", "Type=1"), J(c, card)))
        Finally
            ' The marked holidays are deleted whatever happens above.
            data.ExecuteSql("DELETE FROM Employees_Holidays WHERE " & Mine)
        End Try
    End Sub

    <TestMethod>
    Public Sub TemplatesColumnsAndConfig()
        Try
            Dim h = Holidays()
            ' Column names come back without any row and match the Calendar columns seen through
            ' GetView.
            Assert.AreEqual("regid employeeid date type", Txt(J("GetViewColumnsNames", Obj, Hols, "ViewName", "Calendar").ToArray()))
            Dim t = J("GetTemplateByType", Obj, Hols, Whr, Mine, "TemplateType", "calendar", "PageSize", "2", "OrderBy", "Date")
            ' A calendar template uses the Calendar view. PageSize 2 keeps two rows, and ascending
            ' date order puts the first-inserted row, h, first with its bracketed ObjectWhere.
            Assert.AreEqual("Calendar 2 [Employees_Holidays].[RegId]=" & h.ToString(), Txt(t("Template")("DataViewName"), t("TemplateData").Count(), t("TemplateData")(0)(Whr)))
            ' This looks up the employee entity's stored view template so it can be fetched by id.
            Dim id = conf.GetValue("SELECT CAST(TemplateId AS varchar(36)) FROM Templates WHERE ObjectName='emp_Employee' AND TypeId='view'")
            Assert.AreEqual("Admin Obrivia", J("GetTemplateById", Obj, "emp_Employee", Whr, "EmployeeId=1", "TemplateId", id)("TemplateData")(0)("fullname").ToString())
            ' Each call misses a different required parameter, and the messages arrive in the
            ' order the calls are made.
            Assert.AreEqual("templateType was not provided. objectName parameter was not provided. templateId was not provided.", Txt(
                J("GetTemplateByType", Obj, Hols)(Er), J("GetTemplateById", "TemplateId", id)(Er), J("GetTemplateById", Obj, Hols)(Er)))
            Dim cf = J("getConfig", Obj, Hols)
            ' The collection's config reports the single-item entity name. StatusId is flagged
            ' ClientReadOnly, which is the field Insert ignored.
            Assert.AreEqual(Hol & " True", Txt(cf(Obj), cf(Props).Single(Function(x) x("PropertyName").ToString() = "StatusId")("ClientReadOnly")))
        Finally
            data.ExecuteSql("DELETE FROM Employees_Holidays WHERE " & Mine)
        End Try
    End Sub

    <TestMethod>
    Public Sub ExecProcessByName()
        ' id is the new reserve's key, and d is today's date without a time.
        Dim rv = New NewReserves(_conftoken, 1).reserve, id = rv("ReserveId"), d = Date.Today, x = "Process/execProcessByName", pn = "ProcessName"
        ' p is a flat name/value list reused by two runs. Its first two items alone name the
        ' process for getProcessInfoByName.
        Dim p = {pn, "Emp_RepeatReserves", Obj, "emp_Reserve", Whr, "ReserveId=" & id, "ProcessParams", Kv("ReserveId", id, "ReserveDate", d, "Mode", 1, "Cant", 1)}
        Try
            ' The reserve gets today's date and a 9:00–10:00 slot, and is saved before the process
            ' copies it.
            rv("ReserveDate") = d : rv("InitDate") = d.AddHours(9) : rv("EndDate") = d.AddHours(10) : rv.Update(True)
            ' On an entity: a copy a week later, the row's confirmation and dialog closing (it has a target); no token.
            Dim r = J(x, p)
            ' The expected flags are success, the fixed message, CloseParamWindow True, Refresh
            ' False, and no ConfToken entry.
            Assert.AreEqual("True The operation finished correctly. True False False", Txt(r("Success"), r("SuccessMessage"), r("CloseParamWindow"), r("Refresh"), r("ConfToken") IsNot Nothing))
            ' Exactly one newer reserve must exist a week after d. The date is formatted
            ' yyyy-MM-dd for the SQL comparison.
            Assert.AreEqual(1, CInt(data.GetValue("SELECT COUNT(*) FROM Reserves WHERE ReserveId > " & id & " AND ReserveDate = '" & d.AddDays(7).ToString("yyyy-MM-dd") & "'")))
            ' A second run is refused, and its message contains the target date in dd/MM/yyyy
            ' form.
            StringAssert.Contains(J(x, p)(Er).ToString(), d.AddDays(7).ToString("dd/MM/yyyy"))
            ' No object: a stored process.
            J(x, pn, "pEmp_ViewsArticles", "ProcessParams", Kv("ArticleId", -77, "EmployeeId", 1))
            ' One run of the stored process records exactly one read.
            Assert.AreEqual(1, CInt(data.GetValue("SELECT ReadTimes FROM Documents_Reads WHERE ArticleId=-77")))
            ' A container on a collection runs, never refreshing whatever its row says.
            r = J(x, pn, "pEmp_reloadPage", Obj, "emp_Travels", Whr, "1=1")
            Assert.AreEqual("True False", Txt(r("Success"), r("Refresh")))
            ' The entity process reports TargetId "current". An unknown name fails differently
            ' when run and when its info is requested.
            Assert.AreEqual("current The process pEmp_Nope did not finish correctly. The process could not be retrieved.", Txt(J("Process/getProcessInfoByName", p.Take(2).ToArray())("TargetId"),
                J(x, pn, "pEmp_Nope")("Message"), J("Process/getProcessInfoByName", pn, "pEmp_Nope")("Message")))
        Finally
            ' ">=" removes the created reserve together with any copies, which have higher ids.
            data.ExecuteSql("DELETE FROM Reserves WHERE ReserveId >= " & id & "; DELETE FROM Documents_Reads WHERE ArticleId=-77")
        End Try
    End Sub

    <TestMethod>
    Public Sub WebHooks()
        ' The highest outbox and notice ids are recorded first (0 when a table is empty) so
        ' cleanup deletes only rows added by this test. ws starts without credentials.
        Dim mail = conf.GetValue("SELECT ISNULL(MAX(Id), 0) FROM sysOutboxMail"), notice = conf.GetValue("SELECT ISNULL(MAX(NoticeId), 0) FROM sysNotice"), ws As New WebSession()
        ' go posts a fixed JSON body and returns the answer text. The status is read afterwards
        ' from LastStatus.
        Dim go = Function(path As String) ws.Send("POST", path, "{""event"":1}", "application/json")
        Try
            ' A contract ending in five days and a user whose role is hresources are set up for
            ' the notification to find.
            data.ExecuteSql("INSERT INTO Employees_ContractData (ContractId, EmployeeId, EndDate) VALUES (-77, 1, DATEADD(day, 5, GETDATE()))")
            conf.ExecuteSql("INSERT INTO AspNetUsers (Id, UserName, Email, RoleId) VALUES ('wh-hr', 'whhr', 'whhr@localhost', 'hresources')")
            go("webhook/wh_contracts") ' no credentials
            ' The status is captured before credentials are added.
            Dim s = ws.LastStatus
            ' This adds HTTP Basic credentials for the admin account. Later calls on this session
            ' send them.
            ws.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("admin:obrivia"))
            ' A webhook name that does not exist is refused with 401 even with valid credentials.
            go("webhook/wh_unknown")
            Assert.AreEqual("401 401 True", Txt(s, ws.LastStatus, JToken.Parse(go("webhook/wh_contracts"))("Success")))
            ' Only mail newer than the recorded id is checked, and its recipients must include the
            ' hresources user's address.
            StringAssert.Contains(conf.GetValue("SELECT [To] FROM sysOutboxMail WHERE Id > " & mail & " AND Subject = 'Next contract completions'").ToString(), "whhr@localhost")
            ' A guest webhook needs the stored domain in the domain header (refused without it).
            ws = New WebSession()
            ws.Headers("LimitedToDomain") = "api.Partner.Example.com"
            Dim ok = JToken.Parse(go("webhook/guest/wh_guest"))("Success")
            ws.Headers("LimitedToDomain") = "other.org"
            go("webhook/guest/wh_guest")
            ' The status for the wrong domain is captured before the header is removed.
            s = ws.LastStatus
            ws.Headers.Remove("LimitedToDomain")
            go("webhook/guest/wh_guest")
            Assert.AreEqual("True 401 401", Txt(ok, s, ws.LastStatus))
        Finally
            data.ExecuteSql("DELETE FROM Employees_ContractData WHERE ContractId=-77")
            ' Only notices and mails newer than the recorded ids are removed.
            conf.ExecuteSql("DELETE FROM AspNetUsers WHERE Id='wh-hr'; DELETE FROM sysOutboxMail WHERE Id > " & mail & "; DELETE FROM sysNotice WHERE NoticeId > " & notice)
        End Try
    End Sub

    <TestMethod>
    Public Sub LoginPage()
        ' The baseline id lets the query below see only the two sign-ins made here.
        Dim n = conf.GetValue("SELECT ISNULL(MAX(Id), 0) FROM sysLogins")
        ' Signing in with a return path answers with a redirect whose Location ends with that
        ' path.
        StringAssert.EndsWith(WebSession.SignIn("admin", "obrivia", "/Entity/getConfig").LastHeaders("Location"), "/Entity/getConfig")
        ' With a wrong password, SignIn returns Nothing instead of a session.
        Assert.IsNull(WebSession.SignIn("admin", "wrong"))
        ' Ordering by Id lists the two new login records in the order the attempts were made.
        Assert.AreEqual("Success Failure", Txt(conf.DataTable("SELECT Result FROM sysLogins WHERE Id > " & n & " ORDER BY Id").Rows.Cast(Of DataRow)().Select(Function(x) x(0)).ToArray()))
    End Sub
End Class
End Namespace
