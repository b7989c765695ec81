Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OBRIVIA.Data
Namespace Obrivia_BrasafenUnitTest
''' <summary>Portal modules over HTTP in the running web application; checks the rows and files they leave.</summary>
<TestClass>
Public Class WebModules
    Inherits Testing.UnitTest

    ''' <summary>
    ''' Shared, so one sign-in serves the whole class. J creates it on first use.
    ''' </summary>
    Private Shared web As Testing.WebSession
    ''' <summary>
    ''' "data" holds business rows such as holidays, teams and employees. "conf" holds documents,
    ''' chatter, images and menus.
    ''' </summary>
    Private data As New DataManager("DataConnectionString"), conf As New DataManager("ConfConnectionString")

    ''' <summary>Posts o as JSON; the parsed answer, whose HTTP status must be status.</summary>
    Private Function J(path As String, o As Object, Optional status As Integer = 200) As JToken
        If web Is Nothing Then web = Testing.WebSession.SignIn()
        Dim r = JToken.Parse(web.PostJson(path, JsonConvert.SerializeObject(o)))
        ' The answer text is the assertion message, so an unexpected status shows the server's
        ' error.
        Assert.AreEqual(status, web.LastStatus, r.ToString())
        Return r
    End Function

    ''' <summary>The call is refused (400) with a message containing text.</summary>
    Private Sub Fails(path As String, o As Object, text As String)
        ' A refused call must answer 400, with the text inside ErrorMessage.
        StringAssert.Contains(J(path, o, 400)("ErrorMessage"), text)
    End Sub

    Private Function B64(s As String) As String
        ' This gives the Base64 of the UTF-8 bytes, the form in which file contents are sent.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(s))
    End Function

    Private Function Holiday(emp As Object, status As Integer, type As Integer, reason As String) As Long
        Dim h = New AddHolidays(_conftoken, emp).Holidays
        ' Every holiday gets the same fixed date. Only status, type and reason differ between
        ' calls.
        h("EmployeeId") = emp : h("Date") = #1/2/2031# : h("StatusId") = status : h("Type") = type : h("Reason") = reason
        ' A failed insert rethrows the stored exception so the test stops with the real cause.
        If Not h.Insert(True) Then Throw h.LastException
        Return h("RegId")
    End Function

    ''' <summary>Deletes the documents (rows and files) of objectName's rows with an id in ids (SQL list).</summary>
    Private Sub DropDocs(objectName As String, ids As String)
        ' w is a shared FROM/WHERE tail selecting versions of documents attached to the given
        ' rows. It is used once to list files and once inside the delete's subquery. ids may be a
        ' literal list or a subquery.
        Dim w = " from documents_versions where DocGuid in (select DocGuid from documents_objects where ObjectName='" & objectName & "' and ObjectId in (" & ids & "))"
        For Each r As DataRow In conf.DataTable("select FilePath" & w).Rows
            ' Files are deleted first, while the version rows that give their paths still exist.
            File.Delete(_conftoken.MapDocumentPath(r(0).ToString()))
        Next
        conf.ExecuteSql("delete from documents where DocGuid in (select DocGuid" & w & ")")
    End Sub

    <TestMethod>
    Public Sub ChatterMessagesRepliesAttachments()
        ' sel is a subquery listing this employee's message ids. DropDocs uses it to find the
        ' messages' documents.
        Dim e As New NewEmployee(_conftoken), id = e.Employee("EmployeeId").ToString(), sel = "select MessageId from chatter_messages where ObjectId='" & id & "'"
        ' parent fills both DestinationParentMessage and MessageId, so the same builder makes new
        ' messages, replies and updates. A non-null att sends one file, att.txt, whose content is
        ' att.
        Dim msg = Function(o As String, text As String, parent As Object, att As String) New With {.DestinationObjectName = "emp_Employee", .DestinationObjectId = o,
            .DestinationParentMessage = parent, .MessageId = parent, .Content = text, .Attachments = If(att Is Nothing, Nothing, {New With {.Name = att & ".txt", .Base64 = B64(att)}})}
        Dim msgs = Function() J("Chatter/GetMessages", New With {.ObjectName = "emp_Employee", .ObjectId = id})
        Try
            Dim m = J("Chatter/SetMessage", msg(id, "Hi", Nothing, "one"))("MessageId")
            ' A reply is tied to message m.
            J("Chatter/SetMessage", msg(id, "Re", m, Nothing))
            Dim g = msgs(), doc As String = g(0)("Attachments")(0)("DocGuid")
            ' Only one top-level message is listed. The reply appears nested under its Replies.
            Assert.AreEqual("1 Hi one.txt Re", String.Join(" ", g.Count(), g(0)("Content"), g(0)("Attachments")(0)("Name"), g(0)("Replies")(0)("Content")))
            ' The stored file on disk holds exactly the attachment's content.
            Assert.AreEqual("one", File.ReadAllText(_conftoken.MapDocumentPath(conf.GetValue("select FilePath from documents_versions where DocGuid='" & doc & "'"))))
            J("Chatter/UpdateMessage", msg(id, "Hi!", m, "two"))  ' an attachment left out is removed, a new one stored
            g = msgs()
            ' After the update, only the new attachment remains.
            Assert.AreEqual("Hi! two.txt 1", String.Join(" ", g(0)("Content"), g(0)("Attachments")(0)("Name"), g(0)("Attachments").Count()))
            ' The left-out attachment's document row is deleted.
            Assert.IsNull(conf.GetValue("select 1 from documents where DocGuid='" & doc & "'"))
            Fails("Chatter/SetMessage", msg(id, " ", Nothing, Nothing), "The message is empty.")
            ' A row that does not exist is refused.
            Fails("Chatter/SetMessage", msg("-5", "x", Nothing, Nothing), "No row of 'emp_Employee'")
            ' A parent message that belongs to another row is refused.
            Fails("Chatter/SetMessage", msg("1", "x", m, Nothing), "not on this row")
            ' Two rows, the message and its reply, show that the refused calls stored nothing.
            Assert.AreEqual(2, CInt(conf.GetValue("select count(*) from chatter_messages where ObjectId='" & id & "'")))
        Finally
            ' Documents are removed before the messages, because sel finds them through the
            ' message rows.
            DropDocs("sysChatterMessage", sel)
            conf.ExecuteSql("delete from chatter_messages where ObjectId='" & id & "'")
            e.DeleteEmployee()
        End Try
    End Sub

    <TestMethod>
    Public Sub FileBrowserFoldersUploadsAndLimits()
        Dim e As New NewEmployee(_conftoken), id = e.Employee("EmployeeId").ToString()
        ' This is the employee's folder on disk, which the module creates and removes.
        Dim root = _conftoken.MapDocumentPath("EmployeeFiles/emp_Employee/" & id)
        Dim fb = Function(action As String, o As Object, st As Integer)
                     ' Converting to JObject lets the shared fields be added to any anonymous
                     ' payload.
                     Dim x = JObject.FromObject(o)
                     x("ObjectName") = "emp_Employee" : x("ObjectWhere") = "[EmployeeId] = " & id : x("ModuleName") = "emp_EmployeeFiles"
                     Return J("FileBrowser/" & action, x, st)
                 End Function
        ' Entries are formatted as Name:Size and joined with "|". An empty folder gives "".
        Dim list = Function(p As String) String.Join("|", fb("GetData", New With {.ActionType = "", .Path = p}, 200)("Entries").Select(Function(x) String.Join(":", x("Name"), x("Size"))))
        ' The upload comes in two chunks: "con" starts a partial upload and "tract" ends it,
        ' making "contract", 8 bytes.
        Dim part = New With {.DocumentName = "c.txt", .DocumentType = "", .Base64 = B64("con"), .DocAction = "upload", .PartialUpload = True, .CurrentPath = "Docs"}
        Dim append = New With {.DocumentName = "c.txt", .CurrentPath = "Docs", .Base64 = B64("tract"), .LastAppend = True}
        Try
            fb("GetData", New With {.ActionType = "newfolder", .NewFolderName = "Docs"}, 200)
            fb("SetDocument", part, 200)
            Assert.AreEqual("", list("Docs"))  ' an upload in progress is not listed
            fb("AppendToDocument", append, 200)
            ' A leading slash lists the same folder as "Docs".
            Assert.AreEqual("c.txt:8", list("/Docs"))
            Assert.AreEqual("contract", File.ReadAllText(Path.Combine(root, "Docs", "c.txt")))
            ' Sending the first chunk again after completion is refused, because the file exists.
            StringAssert.Contains(fb("SetDocument", part, 400)("ErrorMessage"), "already exists")
            Dim gz = Testing.WebSession.SignIn() ' a failed compressed action (a folder named as a file): the error page goes readable
            gz.Headers("Accept-Encoding") = "gzip"
            StringAssert.Contains(gz.PostJson("FileBrowser/GetData", JsonConvert.SerializeObject(New With {.ObjectName = "emp_Employee", .ObjectWhere = "[EmployeeId] = " & id, .ModuleName = "emp_EmployeeFiles", .ActionType = "newfolder", .NewFolderName = "c.txt", .Path = "Docs"})), "</html>")
            ' With no partial upload pending, an append is refused.
            StringAssert.Contains(fb("AppendToDocument", append, 400)("ErrorMessage"), "No upload")
            ' A path that climbs above the row's folder is refused.
            StringAssert.Contains(fb("GetData", New With {.ActionType = "", .Path = "Docs/../.."}, 400)("ErrorMessage"), "outside")
            fb("GetData", New With {.ActionType = "delete", .SelectedEntries = {"Docs"}}, 200)
            ' Deleting a selected folder removes it from disk.
            Assert.IsFalse(Directory.Exists(Path.Combine(root, "Docs")))
            Assert.IsTrue(CBool(fb("RemoveDocument", New With {.x = 0}, 200)("Removed")))
            ' RemoveDocument removes the row's whole folder.
            Assert.IsFalse(Directory.Exists(root))
        Finally
            ' The folder is deleted in cleanup in case the test stopped before RemoveDocument.
            If Directory.Exists(root) Then Directory.Delete(root, True)
            e.DeleteEmployee()
        End Try
    End Sub

    <TestMethod>
    Public Sub FunnelCountsStagesOfTheRows()
        Dim e As New NewEmployee(_conftoken), id = e.Employee("EmployeeId")
        ' html builds the funnel over this employee's holidays, narrowed by an extra condition.
        Dim html = Function(w As String) J("Funnel/GetHTML", New With {.ObjectWhere = "[EmployeeId] = " & id, .AdditionalWhere = w, .ModuleName = "emp_HolidaysFunnel", .PageName = "emp_List"}).ToString()
        Try
            ' Two holidays have status 2, type 0, and one has status 1, type 1.
            Holiday(id, 2, 0, "a") : Holiday(id, 2, 0, "b") : Holiday(id, 1, 1, "c")
            ' The regex is anchored, so the output must be exactly two links. The status-1 stage
            ' with 1 row is 50% wide and the status-2 stage with 2 rows is 100%, so widths follow
            ' the largest count. The first link's URL carries the StatusId = 1 filter.
            StringAssert.Matches(html(""), New Regex("^<div class=""flx-funnel""><a [^>]*width:50%"" href=""http://127.0.0.1:8080/Page/emp_List\?object=emp_Employees_Holidays&amp;where=[^""]*%5BStatusId%5D%20%3D%201%29"">1 <span class=""badge"">1</span></a>" &
                                                  "<a [^>]*width:100%""[^>]*>2 <span class=""badge"">2</span></a></div>$"))
            ' Only the status-1 row has type 1, so one stage remains.
            Assert.AreEqual(1, Regex.Matches(html("[Type] = 1"), "<a ").Count)  ' AdditionalWhere narrows the rows
            ' An unknown column is refused, with its name in lower case in the message.
            Fails("Funnel/GetHTML", New With {.ObjectWhere = "[Nope] = 1", .ModuleName = "emp_HolidaysFunnel"}, "nope")
        Finally
            data.ExecuteSql("delete from Employees_Holidays where EmployeeId=" & id)
            e.DeleteEmployee()
        End Try
    End Sub

    <TestMethod>
    Public Sub ImagesStoredReplacedOrderedZippedRemoved()
        Dim e As New NewEmployee(_conftoken), id = e.Employee("EmployeeId").ToString(), Im = "ImageRecognitionManager/"
        ' Every image is stored in class "faces" for this employee.
        Dim img = Function(name As String, content As String, ignore As Boolean) J(Im & "SetImage", New With {.ObjectName = "emp_Employee", .ObjectId = id, .Name = name, .Base64 = B64(content), .IgnoreIfExists = ignore, .imageClassId = "faces"})
        Dim upd = Function(i As Object, main As Boolean, order As Integer) J(Im & "UpdateImage", New With {.ImageId = i, .MainImage = main, .OrderNumber = order, .ObjectName = "emp_Employee"})
        ' This counts the documents still attached to the employee.
        Dim docs = "select count(*) from documents_objects where ObjectName='emp_Employee' and ObjectId='" & id & "'"
        Try
            Dim a = img("a.png", "A1", False)("ImageId"), b = img("b.png", "B1", False)("ImageId")
            ' With IgnoreIfExists, an existing name keeps its old content, A1, and reports Stored
            ' False.
            Assert.IsFalse(CBool(img("a.png", "A2", True)("Stored")))  ' kept
            ' Without IgnoreIfExists, the same name replaces the content with B2.
            img("b.png", "B2", False)  ' replaced
            upd(a, True, 2) : upd(b, True, 1)  ' b becomes the only main image
            Dim g = J(Im & "GetImages", New With {.ObjectId = id, .ObjectName = "emp_Employee", .imageClassId = "faces"})
            ' Images are listed by OrderNumber, so b (1) comes before a (2).
            Assert.AreEqual("b.png:True:B2|a.png:False:A1", String.Join("|", g.Select(Function(x) String.Join(":", x("Name"), x("MainImage"), Encoding.UTF8.GetString(Convert.FromBase64String(x("Base64")))))))
            ' Two documents remain, because replacing b deleted its old document.
            Assert.AreEqual(2, CInt(conf.GetValue(docs)))  ' the replaced file's document is gone
            Dim z = Encoding.ASCII.GetString(Convert.FromBase64String(J(Im & "DownloadAllImages", New With {.ObjectName = "emp_Employee", .ObjectId = id})("Base64")))
            ' The download is a zip, recognized by its "PK" start, with entries under the class
            ' folder.
            Assert.IsTrue(z.StartsWith("PK") AndAlso z.Contains("faces/a.png") AndAlso z.Contains("faces/b.png"), z)
            ' The image id is checked against the given object, so a wrong object finds no
            ' sysImage row.
            Fails(Im & "UpdateImage", New With {.ImageId = a, .MainImage = True, .OrderNumber = 0, .ObjectName = "emp_Team"}, "No row of 'sysImage'")
            ' "%" is not valid Base64, so the upload is refused.
            Fails(Im & "SetImage", New With {.ObjectName = "emp_Employee", .ObjectId = id, .Name = "c.png", .Base64 = "%"}, "not valid base64")
            Assert.AreEqual(2, CInt(J(Im & "RemoveAllImages", New With {.ObjectName = "emp_Employee", .ObjectId = id})("Removed")))
            ' The sum is zero only if neither documents nor image rows remain.
            Assert.AreEqual(0, CInt(conf.GetValue(docs)) + CInt(conf.GetValue("select count(*) from images where ObjectId='" & id & "'")))
        Finally
            ' The employee's documents and image rows are cleared in case removal failed.
            DropDocs("emp_Employee", "'" & id & "'")
            conf.ExecuteSql("delete from images where ObjectId='" & id & "'")
            e.DeleteEmployee()
        End Try
    End Sub

    <TestMethod>
    Public Sub KanbanColumnsSearchAndFilters()
        ' t starts as Nothing and is created inside Try, so cleanup deletes the team only if it
        ' exists.
        Dim a As New NewEmployee(_conftoken), b As New NewEmployee(_conftoken), ia = a.Employee("EmployeeId"), ib = b.Employee("EmployeeId"), t As NewTeams = Nothing
        ' k covers both employees' holidays, with an optional saved search and one filter.
        Dim k = Function(search As String, f As Object) J("Kanban/GetKanban", New With {.ObjectWhere = "[EmployeeId] in (" & ia & "," & ib & ")", .ModuleName = "emp_HolidaysKanban", .searchId = search, .filterValues = If(f Is Nothing, Nothing, {f})})
        Dim kf = Function(f As Object) New With {.ModuleName = "emp_HolidaysKanban", .filterValues = {f}}
        ' Card regids are sorted within each column, so the order inside a column does not affect
        ' the assertion.
        Dim cols = Function(x As JToken) String.Join("|", x("Columns").Select(Function(c) String.Join(":", c("Title"), String.Join(",", c("Cards").Select(Function(d) CLng(d("regid"))).OrderBy(Function(n) n)))))
        Try
            t = New NewTeams(_conftoken, ia)
            ' The team gets a name unique to this run, so the team filter matches only this
            ' employee.
            data.ExecuteSql("update Teams set Descrip='Team " & ia & "' where TeamId=" & t.Teams("TeamId"))
            ' r1 is employee a, status 2, type 0. r2 is a, status 1, type 1. r3 is b, status 2,
            ' type 1.
            Dim r1 = Holiday(ia, 2, 0, "Trip"), r2 = Holiday(ia, 1, 1, "Doctor"), r3 = Holiday(ib, 2, 1, "Trip home")
            ' Status 2 rows land in Pending and status 1 rows in Approved. Denied stays empty.
            Assert.AreEqual($"Pending:{r1},{r3}|Approved:{r2}|Denied:", cols(k(Nothing, Nothing)))
            Dim s = k("emp_HolidaysAbsences", Nothing)  ' saved search: absences
            ' The saved search keeps the type-1 rows. Its Count, 2, follows straight after the
            ' empty Denied column.
            Assert.AreEqual($"Pending:{r3}|Approved:{r2}|Denied:2", cols(s) & s("Search")("Count").ToString())
            ' Through the employee's team (EXISTS over Employees_Teams and Teams), and a text filter.
            Assert.AreEqual($"Pending:{r1}|Approved:{r2}|Denied:", cols(k(Nothing, New With {.ObjectPath = "emp_Employee_Team/emp_Team", .ObjectProperty = "Descrip", .FilterType = "equal", .Value = "Team " & ia})))
            ' "p h" occurs only in "Trip home", so r3 alone is kept.
            Assert.AreEqual($"Pending:{r3}|Approved:|Denied:", cols(k(Nothing, New With {.ObjectProperty = "Reason", .FilterType = "contains", .Value = "p h"})))
            Fails("Kanban/GetKanban", kf(New With {.ObjectProperty = "Reason", .FilterType = "like"}), "Unknown filter type 'like'")
            ' A path must relate to the holidays entity, directly or through a chain.
            Fails("Kanban/GetKanban", kf(New With {.ObjectPath = "emp_Team", .ObjectProperty = "Descrip", .FilterType = "equal"}), "'emp_Team' is not related to 'emp_Employees_Holidays'")
            ' The saved search belongs to another entity, so it is refused here.
            Fails("Kanban/GetKanban", New With {.ObjectName = "emp_Employees", .ModuleName = "emp_HolidaysKanban", .searchId = "emp_HolidaysAbsences"}, "no active saved search of 'emp_Employees'")
        Finally
            data.ExecuteSql("delete from Employees_Holidays where EmployeeId in (" & ia & "," & ib & ")")
            ' Team links are removed before the team itself.
            If t IsNot Nothing Then t.DeleteTeamsEmployees() : t.DeleteTeams()
            a.DeleteEmployee() : b.DeleteEmployee()
        End Try
    End Sub

    <TestMethod>
    Public Sub MenusTreeAddRelocateDelete()
        ' A fresh app name keeps these menus apart from any others. tree is declared first so its
        ' lambda can call itself.
        Dim app = "T" & Guid.NewGuid().ToString("N"), tree As Func(Of JToken, String) = Nothing
        ' Each node prints as Id[children], with the children printed the same way, recursively.
        tree = Function(l) String.Join(",", l.Select(Function(n) n("Id").ToString() & "[" & tree(n("Children")) & "]"))
        Dim move = Function(i As Object, o As String, p As Object) J("MenuManager/RelocateMenu", New With {.Id = i, .Order = o, .ParentId = p})
        Try
            Dim a = J("MenuManager/AddNew", New With {.AppName = app})("Id"), b = J("MenuManager/AddNew", New With {.AppName = app})("Id"), c = J("MenuManager/AddNew", New With {.AppName = app})("Id")
            ' b goes under a at position 0. c goes to the root (empty ParentId) at position 0,
            ' ahead of a.
            move(b, "0", a) : move(c, "0", "")
            Assert.AreEqual($"{c}[],{a}[{b}[]]", tree(J("MenuManager/GetAppMenus", New With {.AppName = app})))
            ' a cannot move under b, its own child.
            Fails("MenuManager/RelocateMenu", New With {.Id = a, .Order = "0", .ParentId = b}, "can't be moved under itself")
            J("MenuManager/DeleteMenu", New With {.MenuId = a})  ' with b
            ' A NodeId sum equal to c shows that c is the only node left.
            Assert.AreEqual(CLng(c), CLng(conf.GetValue("select sum(NodeId) from navigation_nodes where AppName='" & app & "'")))  ' only c is left
        Finally
            ' Every menu created under the app name is removed.
            conf.ExecuteSql("delete from navigation_nodes where AppName='" & app & "'")
        End Try
    End Sub

    <TestMethod>
    Public Sub OrgChartNodesByModule()
        Dim boss As New NewEmployee(_conftoken), w As New NewEmployee(_conftoken), b = boss.Employee("EmployeeId"), id = w.Employee("EmployeeId")
        ' Nodes are sorted by Id and printed as Id>ParentId:Title Url.
        Dim nodes = Function(where As String) String.Join("|", J("OrgChart/GetNodes", New With {.ObjectWhere = where, .ModuleName = "emp_OrgChart", .PageName = "emp_Card"}).
            OrderBy(Function(n) CLng(n("Id"))).Select(Function(n) String.Concat(n("Id"), ">", n("ParentId"), ":", n("Title"), " ", n("Url"))))
        Try
            ' The worker now reports to the boss and has a known title.
            data.ExecuteSql("update Employees set ResponsableId=" & b & ", FullName='Worker' where EmployeeId=" & id)
            ' The card link ends with the employee's id.
            Dim url = "http://127.0.0.1:8080/Page/emp_Card?object=emp_Employees&where=%5BEmployees%5D.%5BEmployeeId%5D%3D"
            ' The boss has no parent among these rows, so its ParentId is empty.
            Assert.AreEqual($"{b}>:Employee Proves {url}{b}|{id}>{b}:Worker {url}{id}", nodes("[EmployeeId] in (" & b & "," & id & ")"))
            Assert.AreEqual($"{id}>:Worker {url}{id}", nodes("[EmployeeId] = " & id))  ' a parent outside the rows: a root
            ' An unknown module is refused with an exact message.
            Fails("OrgChart/GetNodes", New With {.ModuleName = "emp_Nope"}, "Module 'emp_Nope' is not configured.")
        Finally
            ' Both employees are deleted whatever happens above.
            boss.DeleteEmployee() : w.DeleteEmployee()
        End Try
    End Sub
End Class
End Namespace
