Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Configuration.Tokens
Namespace Obrivia_BrasafenUnitTest
''' <summary>Payroll, course and news processes, run by name or by the saves that the objects configuration hands them.</summary>
<TestClass>
Public Class ProcessesDocumentsCoursesNews
    Inherits Testing.UnitTest
    ''' <summary>
    ''' Conf holds the document, link and notice tables; Dat holds employees, courses, news and
    ''' evaluations.
    ''' </summary>
    Dim Conf As New DataManager("ConfConnectionString"), Dat As New DataManager("DataConnectionString")

    Private Function Run(name As String, e As IEntity, ParamArray kv() As Object) As ProcessManager.ProcessHelper
        ' Pairs key, value arguments as in the other test classes, dropping an odd trailing
        ' element, and runs the named process on the entity e.
        Return New ProcessManager(name, _conftoken).Run(e, Enumerable.Range(0, kv.Length \ 2).Select(Function(i) New KeyValuePairs(kv(2 * i), kv(2 * i + 1))).ToArray())
    End Function

    ''' <summary>Rows of a query: columns joined by "|", rows by ";".</summary>
    Private Function Rows(dm As DataManager, sql As String) As String
        ' For example, rows (a,1) and (b,2) give "a|1;b|2". A DBNull renders as empty, and no rows
        ' give "".
        Return String.Join(";", dm.DataTable(sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    Private Function Lst(g As IEnumerable(Of Object)) As String
        ' For example, {"x","y"} gives "('x','y')", ready for an SQL "in" clause.
        Return "('" & String.Join("','", g) & "')"
    End Function

    ''' <summary>New document (PDF) linked to an object; returns its DocGuid.</summary>
    Private Function Doc(name As String, Optional obj As String = "emp_Employee_Payroll", Optional id As Object = 1) As String
        ' The parameters are bound by name. By default the document is linked to
        ' emp_Employee_Payroll with id 1, which is where the payroll process looks.
        Dim p As New BaseCollection From {{"g", Guid.NewGuid().ToString()}, {"n", name}, {"o", obj}, {"i", id.ToString()}}
        ' Three rows per document: the document itself, its object link (values in table column
        ' order: guid, object, id) and one version whose Origin is 'PDF'.
        Conf.ExecuteSql("insert into Documents (DocGuid,Name) values (@g,@n); insert into Documents_Objects values (@g,@o,@i); insert into Documents_versions (DocGuid,Origin) values (@g,'PDF')", p)
        Return p("g")
    End Function

    Private Function DocState(g As String) As String
        ' Gives Name|Description|ObjectName|ObjectId. Description stays empty on a match and holds
        ' the reason when there is none.
        Return Rows(Conf, "select Name,Description,ObjectName,ObjectId from Documents d join Documents_Objects o on o.DocGuid=d.DocGuid where d.DocGuid='" & g & "'")
    End Function

    Private Function Docs(g As IEnumerable(Of Object)) As EntityCollection
        ' The collection handed to the payroll processes, one entity per DocGuid in g.
        Return New EntityCollection("Documents_object", "DocGuid in " & Lst(g), _conftoken)
    End Function

    <TestMethod> Public Sub PayrollByModeAndDelete()
        ' gs collects every document created, so the Finally block can remove them. f is the date
        ' the renamed documents carry.
        Dim emp As New NewEmployee(_conftoken), id = emp.Employee("EmployeeId"), gs As New List(Of Object), f = #3/1/2024#
        Try
            emp.Employee("FullName") = "Payroll " & id
            emp.Employee.Update(True)
            ' Adds an IDNumber of "X" plus the id, so mode 1 has a DNI to match.
            Dat.ExecuteSql("insert into Employees_PersonalData (EmployeeId,IDNumber) values (" & id & ",'X" & id & "')")
            ' keys and why are indexed by mode minus one. Mode 1 matches the DNI, mode 2 the
            ' FullName, and mode 3 "id" plus the EmployeeId.
            Dim keys = {"X" & id, "Payroll " & id, "id" & id}, why = {"DNI", "FullName", "EmployeeId"}
            For m = 1 To 3
                ' Part "N" fails, the key matches, "9" is skipped; "Q_zz" matches nothing.
                gs.Add(Doc("N_" & keys(m - 1) & "_9")) : gs.Add(Doc("Q_zz"))
                ' Only the two documents added in this pass are processed.
                Dim ph = Run("Emp_AddPayroll", Docs(gs.Skip(gs.Count - 2)), "Tipo", "T", "Fecha", f, "Mode", m)
                Assert.IsTrue(ph.Success)
                ' For example, mode 2 with id 42 expects "T_" & date & "_Payroll 42", then an
                ' empty description and a link moved to emp_Employee 42.
                Assert.AreEqual("T_" & f.ToShortDateString() & "_" & keys(m - 1) & "||emp_Employee|" & id, DocState(gs(gs.Count - 2)))
                ' The unmatched document keeps its name and link and gets a mode-specific
                ' description. In mode 3 that description ends with "ID".
                Assert.AreEqual("Q_zz|The document name doesn't have a valid " & why(m - 1) & " separated by _" & If(m = 3, "ID", "") & " |emp_Employee_Payroll|1", DocState(gs.Last))
            Next
            gs.Add(Doc("N_X" & id))
            ' Mode 7 is none of 1 to 3. The process still succeeds but warns, and the document is
            ' left untouched.
            Dim pu = Run("Emp_AddPayroll", Docs({gs.Last}), "Tipo", "T", "Fecha", f, "Mode", 7)
            Assert.AreEqual("True|Not mode selected", pu.Success & "|" & pu.WarningMessage)
            Assert.AreEqual("N_X" & id & "||emp_Employee_Payroll|1", DocState(gs.Last))
            ' The Delete process removes every document created in the test, as the count of 0
            ' confirms.
            Assert.IsTrue(Run("Emp_AddPayroll.Delete", Docs(gs)).Success)
            Assert.AreEqual("0", Rows(Conf, "select count(*) from Documents where DocGuid in " & Lst(gs)))
        Finally
            Conf.ExecuteSql("delete from Documents where DocGuid in " & Lst(gs))
            Dat.ExecuteSql("delete from Employees_PersonalData where EmployeeId=" & id)
            emp.DeleteEmployee()
        End Try
    End Sub

    <TestMethod> Public Sub CloneCourseByFlagsAndUpdateNotice()
        ' c, id and g start as Nothing, -1 and "", so the Finally block can run even if setup
        ' throws.
        Dim emp As New NewEmployee(_conftoken), eid = emp.Employee("EmployeeId"), c As NewCourseCategoryFolderAndArticle = Nothing, id = -1, g = ""
        Try
            c = New NewCourseCategoryFolderAndArticle(_conftoken, eid)
            id = c.CourseArticle("CourseId")
            Dim t As New NewCourseTimetable(_conftoken, id, eid), p As New NewCourseProgram(_conftoken, id, eid)
            ' A document linked to the course, which only the documents flag copies.
            g = Doc("C", "emp_Course", id)
            ' Documents only, then programme and timetable only.
            For Each fl In {({True, False, False}), ({False, True, True})}
                ' The first run copies documents only; the second copies programme and timetable
                ' only.
                Dim ph = Run("Emp_CloneCourses", c.CourseArticle, "AllClone", False, "Documments", fl(0), "Program", fl(1), "Timetable", fl(2))
                Assert.IsTrue(ph.Success)
                ' The clone just made is taken to be the highest CourseId.
                Dim n = Dat.GetValue("select max(CourseId) from Courses")
                StringAssert.Contains(ph.JSCode, "CourseId=" & n & "'")
                ' The title is copied, Status is 0 and OriginId is 2. The subqueries give the
                ' copied programme title and timetable description, or empty values when they were
                ' not copied.
                Assert.AreEqual("This is a course title|0|2|" & If(fl(1), "This is a program|This is a course timetable", "|"), Rows(Dat, "select Title,Status,OriginId,(select max(Title) from Courses_Program where CourseId=c.CourseId),(select max(Descrip) from Courses_TimeTable where CourseId=c.CourseId) from Courses c where CourseId=" & n))
                ' A count of 1 means the course document was linked to the clone; 0 means it was
                ' not.
                Assert.AreEqual(If(fl(0), "1", "0"), Rows(Conf, "select count(*) from Documents_Objects where ObjectName='emp_Course' and ObjectId='" & n & "'"))
            Next
            ' A course without programme and timetable (the first copy): a full clone copies none.
            Assert.IsTrue(Run("Emp_CloneCourses", New EntityObject("emp_Course", "CourseId=(select min(CourseId) from Courses where CourseId>" & id & ")", _conftoken), "AllClone", True).Success)
            ' The full clone of the documents-only copy is the newest course, and it has no
            ' programme or timetable rows.
            Assert.AreEqual("0|0", Rows(Dat, "select (select count(*) from Courses_Program p where p.CourseId=c.CourseId),(select count(*) from Courses_TimeTable t where t.CourseId=c.CourseId) from Courses c where CourseId=(select max(CourseId) from Courses)"))
            ' Without insert rights: refused, nothing copied.
            Dim rt As New ConfToken(_conftoken.Connections, "courses.reader")
            ' A token for "courses.reader" runs the full clone without insert rights.
            Dim pr = New ProcessManager("Emp_CloneCourses", rt).Run(New EntityObject("emp_Course", "CourseId=" & id, rt), {New KeyValuePairs("AllClone", True)})
            Assert.IsFalse(pr.Success)
            StringAssert.Contains(pr.LastException.Message, "credentials to insert")
            ' Four courses: the original plus the three clones made above. The refused run added
            ' none.
            Assert.AreEqual("4", Rows(Dat, "select count(*) from Courses where CourseId>=" & id))
            ' The portal's update runs UpdateCourses: the edit saved, the all-users notice posted.
            Dim e As New EntityObject("emp_Course", "CourseId=" & id, _conftoken)
            e("Title") = "Course renamed"
            ' The failure message is shown only if the update fails.
            Assert.IsTrue(e.Update(), e.LastException?.Message)
            Assert.AreEqual("Course renamed", Rows(Dat, "select Title from Courses where CourseId=" & id))
            ' The notice is keyed by ObjectWhere 'Courses.CourseId=' & id and is posted to all
            ' users.
            Assert.AreEqual("A course has been modified|Course renamed|True|emp_Course", Rows(Conf, "select Title,Message,AllUsers,ObjectName from sysnotice where ObjectWhere='Courses.CourseId=" & id & "'"))
        Finally
            Conf.ExecuteSql("delete from sysnotice where ObjectWhere='Courses.CourseId=" & id & "'")
            Conf.ExecuteSql("delete from Documents where DocGuid='" & g & "'")
            ' Removes the original, its clones and their programme and timetable rows, since they
            ' all have CourseId >= id.
            Dat.ExecuteSql(String.Format("delete from Courses where CourseId>={0}; delete from Courses_Program where CourseId>={0}; delete from Courses_TimeTable where CourseId>={0}", id))
            If c IsNot Nothing Then c.DeleteFolder() : c.DeleteCategory()
            emp.DeleteEmployee()
        End Try
    End Sub

    <TestMethod> Public Sub NewsNotices()
        ' T is the fixed start of a news notice, which is followed by "|" and the article title.
        Dim emp As New NewEmployee(_conftoken), nw As NewNews = Nothing, ws As New List(Of Object), T = "You have a new article you must read |"
        Try
            nw = New NewNews(_conftoken, emp.Employee("EmployeeId"))
            For Each ty In {1, 2}
                Dim a As New EntityObject("emp_News_Article", _conftoken)
                ' The NewsId is assigned explicitly, as one above the current maximum.
                a("NewsId") = Dat.GetValue("select max(NewsId)+1 from News_Articles")
                ' w is the ObjectWhere that ties notices to this article; sql reads its title.
                Dim w = "News_Articles.NewsId=" & a("NewsId"), sql = "select Title from News_Articles where NewsId=" & a("NewsId")
                ' A lambda, so each call re-reads the notices after the latest save.
                Dim notes = Function() Rows(Conf, "select Title,Message,AllUsers from sysnotice where ObjectWhere='" & w & "' order by NoticeId")
                ws.Add(w)
                a("Title") = "News " & ty : a("TypeId") = ty : a("CategoryId") = nw.NewsCategory("CategoryId") : a("Inserted") = Now
                Assert.IsTrue(a.Insert(), a.LastException?.Message) ' the portal's insert runs InsertNews
                Assert.AreEqual("News " & ty, Rows(Dat, sql))
                ' TypeId 1 posts one all-users notice; TypeId 2 posts none.
                Assert.AreEqual(If(ty = 1, T & "News 1|True", ""), notes())
                ' The update runs UpdateNews: only TypeId 1 posts a notice again.
                a("Title") = "Edited " & ty
                Assert.IsTrue(a.Update(), a.LastException?.Message)
                Assert.AreEqual("Edited " & ty, Rows(Dat, sql))
                ' A single row is expected. A second notice would show up as a second row after
                ' ";".
                Assert.AreEqual(If(ty = 1, T & "Edited 1|True", ""), notes()) ' its notice rewritten
            Next
        Finally
            Conf.ExecuteSql("delete from sysnotice where ObjectWhere in " & Lst(ws))
            ' The articles are removed before the category they belong to.
            If nw IsNot Nothing Then Dat.ExecuteSql("delete from News_Articles where CategoryId=" & nw.NewsCategory("CategoryId")) : nw.DeleteNewsCategory()
            emp.DeleteEmployee()
        End Try
    End Sub

    <TestMethod> Public Sub EvaluationQuestionResult()
        Dim emp As New NewEmployee(_conftoken), ev As NewPEvaluation = Nothing
        Try
            ev = New NewPEvaluation(_conftoken, emp.Employee("EmployeeId"))
            ' The Result column of the evaluation row, and the process name used twice below.
            Dim sql = "select Result from Performance_Evaluations where RedId=" & ev.Evaluation("RedId"), pn = "Emp_PerformanceEvaluations.UpdateQuestionResult"
            ' The process saves the "result" parameter to that row.
            Assert.IsTrue(Run(pn, ev.Evaluation, "result", "4").Success)
            Assert.AreEqual("4", Rows(Dat, sql))
            ' Too long for the column: failure, row kept.
            Assert.IsFalse(Run(pn, ev.Evaluation, "result", New String("x"c, 101)).Success)
            ' The failed run leaves the earlier value "4" in place.
            Assert.AreEqual("4", Rows(Dat, sql))
        Finally
            If ev IsNot Nothing Then ev.DeleteEvaluation()
            emp.DeleteEmployee()
        End Try
    End Sub
End Class
End Namespace
