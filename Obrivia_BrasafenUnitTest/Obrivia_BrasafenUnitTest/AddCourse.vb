' Runs one end-to-end course scenario: an employee is created, a course with its category, folder
' and article is built for that employee, and the employee is registered and confirmed as an
' assistant. A timetable, programme and documents are then added, a rating with a comment is
' recorded, and the course is cloned. Each step stores its fixture in a field, and later steps
' read ids such as EmployeeId and CourseId from those fields, so the steps must run in the order
' AddAssistant calls them. Each step driven by ProcessManager rethrows the process's LastException
' on failure, and the Finally block always runs CleanScenary.
Imports Obrivia_BrasafenUnitTest.Testing
Imports OBRIVIA.Processing
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting


Namespace Obrivia_BrasafenUnitTest
<TestClass()>
Public Class AddCourse
    Inherits UnitTest


    ''' <summary>
    ''' Each field stays Nothing until its step runs, and MSTest builds a fresh class instance for
    ''' each test method, so nothing carries over between runs.
    ''' </summary>
    Dim NewEmployee As NewEmployee
    Dim newCategoryFolderAndArticle As NewCourseCategoryFolderAndArticle
    Dim newAssitant As NewCourseAssistant
    Dim newTimeTable As NewCourseTimetable
    Dim newProgram As NewCourseProgram
    Dim newDocument As newCourseDocument
    Dim NewComment As NewComment

    <TestMethod(), TestCategory("ExcludeCourses")>
    Public Sub AddAssistant()
        ' Any exception from a step is caught and turned into one failure message that lists its
        ' inner exceptions, including a process LastException rethrown by a step.
        Try

            AnEmployeeWantsAssistCourse()
            ThenCreateTheCourse(Me.NewEmployee.Employee("EmployeeId"))
            ThenTheEmployeeAddToAssistence(newCategoryFolderAndArticle.CourseArticle("CourseId"), NewEmployee.Employee("EmployeeId"))
            FinallyTheEmployeeConfirmHisAssistence()
            TheEmployeeAddATimetalble(newCategoryFolderAndArticle.CourseArticle("CourseId"), Me.NewEmployee.Employee("EmployeeId"))
            TheEmployeeAddAProgram(newCategoryFolderAndArticle.CourseArticle("CourseId"), Me.NewEmployee.Employee("EmployeeId"))
            ' EmployeeId is passed before CourseId here, the reverse of the order used by the
            ' timetable and programme steps.
            TheEmployeeAddDocuments(Me.NewEmployee.Employee("EmployeeId"), newCategoryFolderAndArticle.CourseArticle("CourseId"))
            TheEmployeeValoratesAndAddComment()
            CloneAllTheCourse()

        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex))
        Finally
            CleanScenary()

        End Try

    End Sub

    Private Sub AnEmployeeWantsAssistCourse()
        NewEmployee = New NewEmployee(Me._conftoken)
    End Sub

    Private Sub ThenCreateTheCourse(ByVal EmployeeId As Object)
        newCategoryFolderAndArticle = New NewCourseCategoryFolderAndArticle(Me._conftoken, EmployeeId)
    End Sub

    Private Sub ThenTheEmployeeAddToAssistence(ByVal CourseId As Object, ByVal EmployeeId As Object)
        newAssitant = New NewCourseAssistant(Me._conftoken, CourseId, EmployeeId)
    End Sub

    Private Sub FinallyTheEmployeeConfirmHisAssistence()
        ' Confirms the assistant row that NewCourseAssistant created, identified by its RegId, and
        ' stamps LastUpdate and ConfirmedDate with the current time.
        Dim processm As New ProcessManager("pEmp_confirmation_CourseAssistance", Me._conftoken)
        Dim keysvaluesAssitant As KeyValuePairs() = {
            New KeyValuePairs() With {.Key = "RegId", .Value = newAssitant.Assistant("RegId")},
            New KeyValuePairs() With {.Key = "LastUpdate", .Value = DateTime.Now},
            New KeyValuePairs() With {.Key = "ConfirmedDate", .Value = DateTime.Now}
        }
        ' run returns a ProcessHelper instead of throwing, so a failed run is rethrown here; the
        ' test's Catch then reports it and cleanup still runs.
        Dim Confirmation As ProcessManager.ProcessHelper = processm.run(newAssitant.Assistant, keysvaluesAssitant)
        If Confirmation.Success = False Then
            Throw Confirmation.LastException
        End If
    End Sub

    Private Sub TheEmployeeAddATimetalble(ByVal CourseId As Object, ByVal EmployeeId As Object)
        newTimeTable = New NewCourseTimetable(Me._conftoken, CourseId, EmployeeId)
    End Sub

    Private Sub TheEmployeeAddAProgram(ByVal CourseId As Object, ByVal EmployeeId As Object)
        newProgram = New NewCourseProgram(Me._conftoken, CourseId, EmployeeId)
    End Sub

    Private Sub TheEmployeeAddDocuments(ByVal EmployeeId As Object, ByVal CourseId As Object)
        newDocument = New newCourseDocument(Me._conftoken, EmployeeId, CourseId)
    End Sub

    Private Sub TheEmployeeValoratesAndAddComment()
        Me.NewComment = New NewComment(Me._conftoken)
        ' The evaluation process runs against the fresh NewComment record, using the course and
        ' employee from the earlier steps and a fixed Satisfaction of 3.
        Dim processm As New ProcessManager("pEmp_evaluation_Course", Me._conftoken)
        Dim keysvaluesComment As KeyValuePairs() = {
            New KeyValuePairs() With {.Key = "CourseId", .Value = newCategoryFolderAndArticle.CourseArticle("CourseId")},
            New KeyValuePairs() With {.Key = "EmployeeId", .Value = NewEmployee.Employee("EmployeeId")},
            New KeyValuePairs() With {.Key = "Satisfaction", .Value = 3},
            New KeyValuePairs() With {.Key = "Comment", .Value = "This is a comment in a course XXXXX XXXXxxxx xxXXXXX Xxxxx"},
            New KeyValuePairs() With {.Key = "Inserted", .Value = DateTime.Now}
        }
        Dim comment1 As ProcessManager.ProcessHelper = processm.run(Me.NewComment.Comment, keysvaluesComment)
        If comment1.Success = False Then
            Throw comment1.LastException
        End If
    End Sub

    Private Sub CloneAllTheCourse()
        Dim processm As New ProcessManager("Emp_CloneCourses", Me._conftoken)
        ' AllClone is True while Documments, Program and Timetable are False; the key names,
        ' including Documments, are passed to the process exactly as written.
        Dim keysvaluesClone As KeyValuePairs() = {New KeyValuePairs() With {.Key = "AllClone", .Value = True},
                                                       New KeyValuePairs() With {.Key = "Documments", .Value = False},
                                                       New KeyValuePairs() With {.Key = "Program", .Value = False},
                                                       New KeyValuePairs() With {.Key = "Timetable", .Value = False}
                                                       }
        Dim NewCloneCourse As ProcessManager.ProcessHelper = processm.run(newCategoryFolderAndArticle.CourseArticle, keysvaluesClone)
        If NewCloneCourse.Success = False Then
            Throw NewCloneCourse.LastException
        End If
    End Sub

    ''' <summary>
    ''' Records created with the CourseId go first (with the rating and the clone's programme and
    ''' timetable, found by the main teacher that the clone keeps), then the course and its clone,
    ''' its article, folder and category, and the employee last. What a failed step never created
    ''' is skipped.
    ''' </summary>
    Private Sub CleanScenary()
        newDocument?.DeleteCourseDocuments()
        newTimeTable?.DeleteTimetable()
        newAssitant?.DeleteAssistant()
        If newCategoryFolderAndArticle IsNot Nothing Then
            ' Matches every course that shares this course's MainTeacher, which includes the
            ' clone. CLng writes the id as a plain number, so MainTeacher 42 yields where CourseId
            ' in (select CourseId from Courses where MainTeacher=42).
            Dim ids = " where CourseId in (select CourseId from Courses where MainTeacher=" & CLng(newCategoryFolderAndArticle.CourseArticle("MainTeacher")) & ")"
            ' These deletes must run before DeleteCourse below, because their subquery reads the
            ' Courses rows that DeleteCourse removes.
            newCategoryFolderAndArticle.CourseArticle.DataManager.ExecuteSql("delete from Courses_Evaluations" & ids & "; delete from Courses_Program" & ids & "; delete from Courses_TimeTable" & ids)
        End If
        newCategoryFolderAndArticle?.DeleteCourse()
        newCategoryFolderAndArticle?.CourseArticle.Delete(True)
        newCategoryFolderAndArticle?.DeleteFolder()
        newCategoryFolderAndArticle?.DeleteCategory()
        NewEmployee?.DeleteEmployee()
    End Sub
End Class
End Namespace
