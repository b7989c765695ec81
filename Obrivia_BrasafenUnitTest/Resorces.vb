' Creates and removes sample rows for unit tests through OBRIVIA's EntityObject. The rows cover
' employees, courses and their related records, documents, news, views, access rights and
' reserves. Most constructors get a new key by querying max(key)+1 on the matching table, fill the
' remaining fields and call Insert(True); when Insert returns False they throw that entity's
' LastException. Where rows depend on each other, a child is built only after its parent's insert
' succeeds, and it copies the parent's generated key. Callers pass ids taken from earlier
' fixtures, such as NewEmployee.Employee("EmployeeId"), into later ones. Each fixture's Delete
' methods remove what it created, and the caller decides their order.
Imports OBRIVIA
Imports OBRIVIA.Objects
''' <summary>
''' Inserts a single employee row whose key is one above the current maximum. DeleteEmployee removes
''' that row again by the same key.
''' </summary>
Public Class NewEmployee
    ''' <summary>
    ''' Public so that other fixtures can read the generated EmployeeId from it, for example as
    ''' MainTeacher, Teacher or InsertedBy.
    ''' </summary>
    Public Employee As EntityObject

    ''' <summary>
    ''' Every other column gets a fixed value, so only the key and the two timestamps differ between
    ''' runs.
    ''' </summary>
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken)
        Employee = New EntityObject("emp_Employees", aConftoken)

        ' isnull turns the NULL max of an empty table into 0, so the first employee gets key 0. If
        ' the table's highest EmployeeId is 41, the new employee gets 42. The scalar result of
        ' ExecuteSql is stored in the field as is.
        Employee("EmployeeId") = Employee.DataManager.ExecuteSql("select isnull(max(EmployeeId)+1,0) from Employees")
        Employee("Name") = "Proves"
        Employee("FullName") = "Employee Proves"
        Employee("Gender") = "M"
        Employee("WPD") = 0
        Employee("Department") = 0
        Employee("Area") = 0
        Employee("Category") = 0
        Employee("GPRD") = 0
        Employee("Blocked") = 0
        Employee("InsertedBy") = 0
        Employee("UpdateBy") = 0
        Employee("Inserted") = DateTime.Now
        Employee("LastUpdate") = DateTime.Now
        ' Insert(True) reports failure through its Boolean result rather than by throwing, so the
        ' constructor rethrows the stored LastException to stop the caller.
        If Employee.Insert(True) = False Then Throw (Employee.LastException)
    End Sub


    Sub DeleteEmployee()
        ' The row is removed with a direct SQL delete keyed on the generated EmployeeId; a failed
        ' delete throws the data manager's LastException.
        Employee.DataManager.ExecuteSql("delete FROM Employees where EmployeeId =" & CLng(Employee("EmployeeId")))
        If Employee.DataManager.LastException IsNot Nothing Then Throw (Employee.DataManager.LastException)
    End Sub
End Class

''' <summary>
''' Builds a chain of three rows: a course category, a folder inside that category, and a course
''' inside both. Each step depends on the previous insert having succeeded.
''' </summary>
Public Class NewCourseCategoryFolderAndArticle
    Public CourseCategory As EntityObject
    Public CourseFolder As EntityObject
    Public CourseArticle As EntityObject


    ''' <summary>
    ''' EmployeeId is written to the course's MainTeacher column, and DeleteCourse later depends on
    ''' that value.
    ''' </summary>
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)
        CourseCategory = New EntityObject("emp_Courses_Category", aConftoken)
        ' The same max+1 rule as the employee key applies here: an empty Courses_Categories table
        ' yields CategoryId 0.
        CourseCategory("CategoryId") = CourseCategory.DataManager.ExecuteSql("Select isnull(max(CategoryId)+1,0) from Courses_Categories")
        CourseCategory("Descrip") = "Course proves category"
        CourseCategory("InsertedBy") = 0
        CourseCategory("UpdateBy") = 0
        CourseCategory("Inserted") = DateTime.Now
        CourseCategory("LastUpdate") = DateTime.Now

        ' The nesting means a failed category insert throws at the outer Else before any folder is
        ' created, and in that case CourseFolder and CourseArticle stay Nothing.
        If CourseCategory.Insert(True) Then
            CourseFolder = New EntityObject("emp_Courses_Folder", aConftoken)
            CourseFolder("FolderId") = CourseFolder.DataManager.ExecuteSql("Select isnull(max(FolderId)+1,0) from Courses_Folders")
            ' The folder stores the category key that was just inserted, which links the two rows.
            CourseFolder("CategoryId") = CourseCategory("CategoryId")
            CourseFolder("Descrip") = "Course proves Folder"
            CourseFolder("InsertedBy") = 0
            CourseFolder("UpdateBy") = 0
            CourseFolder("Inserted") = DateTime.Now
            CourseFolder("LastUpdate") = DateTime.Now



            If CourseFolder.Insert(True) Then
                ' One captured time is used for the start date and also for the derived end dates,
                ' so they differ by exactly one day. A start at 10:00 on one day gives end and
                ' enrolment deadline at 10:00 the next day.
                Dim actualFecha = DateTime.Now()
                Dim plusDate = actualFecha.AddDays(1)

                CourseArticle = New EntityObject("emp_Course", aConftoken)
                CourseArticle("CourseId") = CourseArticle.DataManager.ExecuteSql("Select isnull(max(CourseId)+1,0) from Courses")
                ' The course carries both parent keys, the category from the outer level and the
                ' folder from the middle level.
                CourseArticle("CategoryId") = CourseCategory("CategoryId")
                CourseArticle("FolderId") = CourseFolder("FolderId")
                CourseArticle("Status") = 0
                CourseArticle("StartDate") = actualFecha
                CourseArticle("EndDateDate") = plusDate
                CourseArticle("EndInscripcionDate") = plusDate
                CourseArticle("MaxAtendants") = 20
                CourseArticle("Descrip") = "This is an example of a course description"
                CourseArticle("Address") = "Street Everingterras 123"
                CourseArticle("Type") = 0
                CourseArticle("MainTeacher") = EmployeeId ' EmployeeId
                CourseArticle("CourseContent") = "This is an example of a course, " &
    "This is an example of a course," &
    "This is an example of a course"
                CourseArticle("Title") = "This is a course title"
                CourseArticle("Price") = 10
                CourseArticle("InsertedBy") = -1
                CourseArticle("UpdateBy") = -1
                CourseArticle("Inserted") = DateTime.Now
                CourseArticle("LastUpdate") = DateTime.Now
                ' If the course insert fails, the category and folder rows inserted before it are
                ' still in the database when the exception leaves the constructor.
                If CourseArticle.Insert(True) = False Then Throw (CourseArticle.LastException)
            Else
                Throw (CourseFolder.LastException)
            End If

        Else
            Throw (CourseCategory.LastException)
        End If



    End Sub

    ''' <summary>
    ''' DeleteCategory, DeleteFolder and DeleteCourse are separate, so the caller decides the order
    ''' in which the three rows are removed.
    ''' </summary>
    Sub DeleteCategory()
        If CourseCategory.Delete(True) = False Then Throw (CourseCategory.LastException)
    End Sub
    Sub DeleteFolder()
        If CourseFolder.Delete(True) = False Then Throw (CourseFolder.LastException)
    End Sub
    Sub DeleteCourse()
        ' Deletes by MainTeacher instead of by CourseId, so every course in Courses with this
        ' teacher is removed, not only the one inserted here. No exception is checked after the
        ' call.
        CourseArticle.DataManager.ExecuteSql("delete Courses where MainTeacher=" & CLng(CourseArticle("MainTeacher")))
    End Sub

End Class


''' <summary>
''' Registers EmployeeId as an unconfirmed assistant of CourseId. The row's RegId key is one above
''' the current maximum.
''' </summary>
Public Class NewCourseAssistant
    Public Assistant As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, CourseId As Object, EmployeeId As Object)
        Assistant = New EntityObject("emp_Courses_Assistant", aConftoken)
        Assistant("RegId") = Assistant.DataManager.ExecuteSql("Select isnull(max(RegId)+1,0) from Courses_Assistants")
        Assistant("CourseId") = CourseId
        Assistant("EmployeeId") = EmployeeId
        Assistant("Confirmed") = False
        Assistant("InsertedBy") = 0
        Assistant("UpdateBy") = 0
        Assistant("Inserted") = DateTime.Now
        Assistant("LastUpdate") = DateTime.Now
        If Assistant.Insert(True) = False Then Throw (Assistant.LastException)
    End Sub
    Public Sub DeleteAssistant()
        If Assistant.Delete(True) = False Then Throw (Assistant.LastException)
    End Sub
End Class


''' <summary>
''' Adds a timetable entry for CourseId, recording EmployeeId as both the inserting and the updating
''' user.
''' </summary>
Public Class NewCourseTimetable
    Public Timetable As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, CourseId As Object, EmployeeId As Object)
        Timetable = New EntityObject("emp_Courses_TimeTable", aConftoken)
        Timetable("CourseId") = CourseId
        ' Start and End each call DateTime.Now separately, so End equals Start or is a few ticks
        ' after it, giving a zero-length slot.
        Timetable("Start") = DateTime.Now
        Timetable("End") = DateTime.Now
        Timetable("Descrip") = "This is a course timetable"
        ' The RegId key is computed after the other fields are set. Nothing is sent to the
        ' database until Insert, so this order has no effect on the result.
        Timetable("RegId") = Timetable.DataManager.ExecuteSql("Select isnull(max(RegId)+1,0) from Courses_TimeTable")
        Timetable("InsertedBy") = EmployeeId
        Timetable("UpdateBy") = EmployeeId
        Timetable("Inserted") = DateTime.Now
        Timetable("LastUpdate") = DateTime.Now
        If Timetable.Insert(True) = False Then Throw (Timetable.LastException)
    End Sub
    Public Sub DeleteTimetable()
        If Timetable.Delete(True) = False Then Throw (Timetable.LastException)
    End Sub
End Class


''' <summary>
''' Adds a program entry for CourseId with EmployeeId as teacher, inserting user and updating user.
''' Its RegId is one above the current maximum in Courses_Program.
''' </summary>
Public Class NewCourseProgram
    Public Program As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, CourseId As Object, EmployeeId As Object)
        Program = New EntityObject("emp_Courses_Program", aConftoken)
        Program("RegId") = Program.DataManager.ExecuteSql("Select isnull(max(RegId)+1,0) from Courses_Program")
        Program("CourseId") = CourseId
        Program("Title") = "This is a program"
        Program("Descrip") = "xxxxxxxxxxxx xxxxxxxxxxxxxx xxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxx xxxxxxxxxxxxx "
        Program("Date") = DateTime.Now
        Program("Teacher") = EmployeeId
        Program("InsertedBy") = EmployeeId
        Program("UpdateBy") = EmployeeId
        Program("Inserted") = DateTime.Now
        Program("LastUpdate") = DateTime.Now
        If Program.Insert(True) = False Then Throw (Program.LastException)
    End Sub
    Public Sub DeleteProgram()
        If Program.Delete(True) = False Then Throw (Program.LastException)
    End Sub
End Class


''' <summary>
''' Creates a document, links it to a course category and adds a first version, using three rows
''' that share one fixed DocGuid. Each row is inserted only if the one before it succeeded.
''' </summary>
Public Class newCourseDocument
    Public CourseDocuments As EntityObject
    Public CourseDocuments_Objects As EntityObject
    Public CourseDocuments_versions As EntityObject
    ''' <summary>
    ''' CategoryCourse is used both as the ObjectId of the link and as a folder name in the file
    ''' path. EmployeeId is used both as the document's Name and as the file name.
    ''' </summary>
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object, CategoryCourse As Object)
        CourseDocuments = New EntityObject("Document", aConftoken)
        ' The same literal GUID is written into all three rows, and it is what ties the document,
        ' its object link and its version together.
        CourseDocuments("DocGuid") = "500C567A-FD74-428A-B8AC-28A2B04886FF"
        CourseDocuments("Name") = EmployeeId
        CourseDocuments("CategoryId") = "sysdoc-generic"
        CourseDocuments("CreationDate") = DateTime.Now
        If CourseDocuments.Insert(True) Then
            CourseDocuments_Objects = New EntityObject("Document_Object", aConftoken)
            CourseDocuments_Objects("DocGuid") = "500C567A-FD74-428A-B8AC-28A2B04886FF"
            ' ObjectName names the entity type that ObjectId refers to, so the document is
            ' attached to a course category record.
            CourseDocuments_Objects("ObjectName") = "emp_Courses_Category"
            CourseDocuments_Objects("ObjectId") = CategoryCourse
            If CourseDocuments_Objects.Insert(True) Then
                CourseDocuments_versions = New EntityObject("Document_Version", aConftoken)
                CourseDocuments_versions("DocGuid") = "500C567A-FD74-428A-B8AC-28A2B04886FF"
                CourseDocuments_versions("Revision") = 0
                ' Built by string concatenation. With CategoryCourse 3 and EmployeeId 7, both
                ' FilePath and DownloadLink become ~/custom/documents/Payroll/3/7.png.
                CourseDocuments_versions("FilePath") = "~/custom/documents/Payroll/" & CategoryCourse & "/" & EmployeeId & ".png"
                CourseDocuments_versions("DownloadLink") = "~/custom/documents/Payroll/" & CategoryCourse & "/" & EmployeeId & ".png"
                CourseDocuments_versions("DocumentTypeName") = "diskfile"
                CourseDocuments_versions("InProgress") = 0
                CourseDocuments_versions("Origin") = "PNG"
                If CourseDocuments_versions.Insert(True) = False Then Throw (CourseDocuments_versions.LastException)
            Else
                Throw (CourseDocuments_Objects.LastException)
            End If
        Else
            Throw (CourseDocuments.LastException)
        End If
    End Sub
    ''' <summary>
    ''' The three delete methods act on separate rows, and the caller chooses which of them to run
    ''' and in what order.
    ''' </summary>
    Public Sub DeleteCourseDocuments()
        If CourseDocuments.Delete(True) = False Then Throw (CourseDocuments.LastException)
    End Sub
    Public Sub DeleteCourseDocuments_versions()
        If CourseDocuments_versions.Delete(True) = False Then Throw (CourseDocuments_versions.LastException)
    End Sub
    Public Sub DeleteCourseDocuments_Objects()
        If CourseDocuments_Objects.Delete(True) = False Then Throw (CourseDocuments_Objects.LastException)
    End Sub
End Class

''' <summary>
''' The constructor only creates an empty entity and inserts nothing. DeleteComment acts on whatever
''' field values the caller has put into the public Comment field.
''' </summary>
Public Class NewComment
    Public Comment As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken)
        Comment = New EntityObject("emp_Courses_Evaluation", aConftoken)
    End Sub
    Public Sub DeleteComment()
        If Comment.Delete(True) = False Then Throw (Comment.LastException)
    End Sub
End Class

''' <summary>
''' Like NewComment, the constructor creates the holiday entity without setting fields or inserting.
''' DeleteHoliday works on whatever the caller has filled into Holidays.
''' </summary>
Public Class AddHolidays
    Public Holidays As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)
        Holidays = New EntityObject("emp_Employee_Holiday", aConftoken)
    End Sub
    Public Sub DeleteHoliday()
        If Holidays.Delete(True) = False Then Throw (Holidays.LastException)
    End Sub
End Class

''' <summary>
''' Inserts a news category and then an article inside it, with EmployeeId recorded as the inserting
''' and updating user on both rows.
''' </summary>
Public Class NewNews
    Public NewsCategory As EntityObject
    Public NewsArticle As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)

        NewsCategory = New EntityObject("emp_News_Category", aConftoken)
        NewsCategory("CategoryId") = NewsCategory.DataManager.ExecuteSql("Select isnull(max(CategoryId)+1,0) from News_Categories")
        NewsCategory("Descrip") = "News Category 1"
        NewsCategory("InsertedBy") = EmployeeId
        NewsCategory("UpdateBy") = EmployeeId
        NewsCategory("Inserted") = DateTime.Now
        NewsCategory("LastUpdate") = DateTime.Now

        ' The article is created only after the category insert succeeds. If the category fails,
        ' NewsArticle stays Nothing and the category's LastException is thrown.
        If NewsCategory.Insert(True) Then
            Dim actualFecha = DateTime.Now()
            ' The article is published now and ends one day later. A PubDate of 09:30 today gives
            ' an EndDate of 09:30 tomorrow.
            Dim plusDate = actualFecha.AddDays(1)

            NewsArticle = New EntityObject("emp_News_Article", aConftoken)
            NewsArticle("NewsId") = NewsArticle.DataManager.ExecuteSql("Select isnull(max(NewsId)+1,0) from News_Articles")
            NewsArticle("Title") = "News Article 1"
            NewsArticle("Descrip") = "This is an example of news article, This is an example of news article, This is an example of news article."
            NewsArticle("PubDate") = actualFecha
            NewsArticle("EndDate") = plusDate
            NewsArticle("TypeId") = 1
            NewsArticle("StatusId") = 1
            ' The article carries the category key that was just generated, so deleting the
            ' category while the article still exists is left to the caller to sequence.
            NewsArticle("CategoryId") = NewsCategory("CategoryId")
            NewsArticle("InsertedBy") = EmployeeId
            NewsArticle("UpdateBy") = EmployeeId
            NewsArticle("Inserted") = DateTime.Now
            NewsArticle("LastUpdate") = DateTime.Now
            If NewsArticle.Insert(True) = False Then Throw (NewsArticle.LastException)
        Else
            Throw (NewsCategory.LastException)
        End If
    End Sub
    Public Sub DeleteNewsCategory()
        If NewsCategory.Delete(True) = False Then Throw (NewsCategory.LastException)
    End Sub

    Public Sub DeleteNewsArticle()
        If NewsArticle.Delete(True) = False Then Throw (NewsArticle.LastException)
    End Sub
End Class

''' <summary>
''' Builds a document library chain in three steps: a category, a folder inside it, and an article
''' inside both. Each step is taken only if the previous insert succeeded.
''' </summary>
Public Class NewDocuments
    Public DocumentCategory As EntityObject
    Public DocumentFolder As EntityObject
    Public DocumentArticle As EntityObject
    Public newView As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)

        DocumentCategory = New EntityObject("emp_Documents_Category", aConftoken)
        DocumentCategory("CategoryId") = DocumentCategory.DataManager.ExecuteSql("Select isnull(max(CategoryId)+1,0) from Documents_Categories")
        DocumentCategory("Descrip") = "Category"
        DocumentCategory("InsertedBy") = EmployeeId
        DocumentCategory("UpdateBy") = EmployeeId
        DocumentCategory("Inserted") = DateTime.Now
        DocumentCategory("LastUpdate") = DateTime.Now

        If DocumentCategory.Insert(True) Then
            DocumentFolder = New EntityObject("emp_Document_Folder", aConftoken)
            DocumentFolder("FolderId") = DocumentFolder.DataManager.ExecuteSql("Select isnull(max(FolderId)+1,0) from Documents_Folders")
            ' The folder is linked to its parent through the category key that was generated just
            ' above.
            DocumentFolder("CategoryId") = DocumentCategory("CategoryId")
            DocumentFolder("Descrip") = "Folfer"
            DocumentFolder("InsertedBy") = EmployeeId
            DocumentFolder("UpdateBy") = EmployeeId
            DocumentFolder("Inserted") = DateTime.Now
            DocumentFolder("LastUpdate") = DateTime.Now

            If DocumentFolder.Insert(True) Then

                DocumentArticle = New EntityObject("emp_Documents_Article", aConftoken)
                DocumentArticle("ArticleId") = DocumentArticle.DataManager.ExecuteSql("Select isnull(max(ArticleId)+1,0) from Documents_Articles")
                ' The article copies the folder key and the category key, so it stays consistent
                ' with both parent rows inserted in this constructor.
                DocumentArticle("FolderId") = DocumentFolder("FolderId")
                DocumentArticle("CategoryId") = DocumentCategory("CategoryId")
                DocumentArticle("Descrip") = "Article"
                DocumentArticle("FullText") = "This is a document aricle, This is a document article, This is a document atricle"
                DocumentArticle("InsertedBy") = EmployeeId
                DocumentArticle("UpdateBy") = EmployeeId
                DocumentArticle("Inserted") = DateTime.Now
                DocumentArticle("LastUpdate") = DateTime.Now

                ' A failure here throws the article's exception, but the category and folder rows
                ' already inserted remain in the database.
                If DocumentArticle.Insert(True) = False Then Throw (DocumentArticle.LastException)
            Else
                Throw (DocumentFolder.LastException)

            End If
        Else
            Throw (DocumentCategory.LastException)
        End If
    End Sub


    Public Sub DeleteDocumentCategory()
        If DocumentCategory.Delete(True) = False Then Throw (DocumentCategory.LastException)
    End Sub

    Public Sub DeleteDocumentFolder()
        If DocumentFolder.Delete(True) = False Then Throw (DocumentFolder.LastException)
    End Sub

    Public Sub DeleteDocumentArticle()
        If DocumentArticle.Delete(True) = False Then Throw (DocumentArticle.LastException)
    End Sub
End Class

''' <summary>
''' Records that EmployeeId has read ArticleId once, with the first and last read dates set to now
''' and both like counters at 0. No key is queried here, so the row is identified only by the values
''' passed in.
''' </summary>
Public Class newView
    Public newView As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object, ArticleId As Object)

        newView = New EntityObject("emp_Documents_Read", aConftoken)
        newView("ArticleId") = ArticleId
        newView("EmployeeId") = EmployeeId
        newView("FirstReadDate") = DateTime.Now
        newView("LastReadDate") = DateTime.Now
        newView("ReadTimes") = 1
        newView("Likes") = 0
        newView("NoLikes") = 0

        If newView.Insert(True) = False Then Throw (newView.LastException)

    End Sub

    Public Sub DeletenewView()
        If newView.Delete(True) = False Then Throw (newView.LastException)
    End Sub
End Class


''' <summary>
''' Gives an area both view and edit rights on an article. EmployeeArea is written as the AreaId.
''' </summary>
Public Class newAreaAccess
    Public AreaAccess As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeArea As Object, ArticleId As Object)

        AreaAccess = New EntityObject("emp_Doc_Art_Area_Access", aConftoken)
        AreaAccess("ArticleId") = ArticleId
        AreaAccess("AreaId") = EmployeeArea
        AreaAccess("ArticleView") = True
        AreaAccess("Edit") = True

        If AreaAccess.Insert(True) = False Then Throw (AreaAccess.LastException)

    End Sub

    Public Sub DeleteAreaAccess()
        If AreaAccess.Delete(True) = False Then Throw (AreaAccess.LastException)
    End Sub
End Class

''' <summary>
''' Gives a single employee both view and edit rights on an article, the per-user counterpart of
''' newAreaAccess.
''' </summary>
Public Class newUserAccess
    Public UserAccess As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object, ArticleId As Object)

        UserAccess = New EntityObject("emp_Doc_Art_Employee_Access", aConftoken)
        UserAccess("ArticleId") = ArticleId
        UserAccess("EmployeeId") = EmployeeId
        UserAccess("ArticleView") = True
        UserAccess("Edit") = True

        If UserAccess.Insert(True) = False Then Throw (UserAccess.LastException)

    End Sub

    Public Sub DeleteUserAccesss()
        If UserAccess.Delete(True) = False Then Throw (UserAccess.LastException)
    End Sub
End Class

''' <summary>
''' Books resource 1 for the whole day for EmployeeId. The ReserveId key is one above the current
''' maximum in Reserves.
''' </summary>
Public Class NewReserves
    Public reserve As EntityObject
    Public Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)
        reserve = New EntityObject("emp_Reserve", aConftoken)
        reserve("ReserveId") = reserve.DataManager.ExecuteSql("Select isnull(max(ReserveId)+1,0) from Reserves")
        reserve("ReserveDate") = DateTime.Now
        reserve("AllDay") = True
        reserve("ResourceId") = 1
        reserve("EmployeeId") = EmployeeId
        reserve("InsertedBy") = EmployeeId
        ' This table's update column is spelled UpdatedBy, unlike the UpdateBy used by the other
        ' entities in this file.
        reserve("UpdatedBy") = EmployeeId
        reserve("Inserted") = DateTime.Now
        reserve("LastUpdate") = DateTime.Now

        If reserve.Insert(True) = False Then Throw (reserve.LastException)
    End Sub

    Public Sub DeleteReserve()
        If reserve.Delete(True) = False Then Throw (reserve.LastException)
    End Sub
End Class
