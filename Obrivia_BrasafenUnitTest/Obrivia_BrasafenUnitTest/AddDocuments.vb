' Runs one document scenario: an employee and a document with its category, folder and article are
' created, and the employee then views, likes and dislikes the article. Access is granted both to
' the employee and to the employee's area. The view, like and dislike processes all run against
' the record held by initView, and each process failure is rethrown so the Catch in NewDocuments
' reports it. CleanScenary removes the access rows, the view, the article, the folder, the
' category and the employee, in that order, and skips any field that a failed step left as
' Nothing.
Imports Obrivia_BrasafenUnitTest.Testing
Imports OBRIVIA.Processing
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace Obrivia_BrasafenUnitTest
<TestClass()>
Public Class AddDocuments
    Inherits UnitTest

    Dim NewEmployee As NewEmployee
    ''' <summary>
    ''' Holds the category, folder and article; DocumentArticle("ArticleId") feeds the view, like,
    ''' dislike and access steps.
    ''' </summary>
    Dim Documents As NewDocuments
    Dim initView As newView
    Dim Area As newAreaAccess
    Dim User As newUserAccess
    <TestMethod(), TestCategory("ExcludeDocuments")>
    Public Sub NewDocuments()
        Try

            AddNewEmployee()
            AddNewDocumentsCategoryFolderAndArticle(NewEmployee.Employee("EmployeeId"))
            ' The newView record of this first view is the row the view, like and dislike processes
            ' below run against, so it must exist before them.
            AddFirstViewDocument(NewEmployee.Employee("EmployeeId"), Documents.DocumentArticle("ArticleId"))
            AddNewViewDocument()
            AddLike()
            AddDislike()
            ' User access is keyed by EmployeeId, while area access on the next line uses the
            ' employee's Area value, so both come from the same employee record.
            AddUserSecurity(NewEmployee.Employee("EmployeeId"), Documents.DocumentArticle("ArticleId"))
            AddAreaSecurity(Me.NewEmployee.Employee("Area"), Me.Documents.DocumentArticle("ArticleId"))

        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex))
        Finally
            CleanScenary()

        End Try
    End Sub



    Private Sub AddNewEmployee()
        NewEmployee = New NewEmployee(Me._conftoken)
    End Sub

    Private Sub AddNewDocumentsCategoryFolderAndArticle(ByVal EmployeeId As Object)
        Documents = New NewDocuments(Me._conftoken, EmployeeId)
    End Sub

    Private Sub AddFirstViewDocument(ByVal EmployeeId As Object, ByVal ArticleId As Object)
        initView = New newView(Me._conftoken, EmployeeId, ArticleId)
    End Sub

    Private Sub AddNewViewDocument()
        ' Records a further read of the same article by the same employee, with LastReadDate
        ' stamped at the current time.
        Dim processm As New ProcessManager("pEmp_ViewsArticles", Me._conftoken)
        Dim keysvaluesArticles As KeyValuePairs() = {
            New KeyValuePairs() With {.Key = "ArticleId", .Value = Me.Documents.DocumentArticle("ArticleId")},
            New KeyValuePairs() With {.Key = "EmployeeId", .Value = Me.NewEmployee.Employee("EmployeeId")},
            New KeyValuePairs() With {.Key = "LastReadDate", .Value = DateTime.Now}
          }
        Dim NewView1 As ProcessManager.ProcessHelper = processm.run(Me.initView.newView, keysvaluesArticles)
        If NewView1.Success = False Then
            Throw NewView1.LastException
        End If
    End Sub

    ''' <summary>
    ''' AddLike and AddDislike send the same two keys and differ only in the process name, so both
    ''' run against initView's record, one after the other.
    ''' </summary>
    Private Sub AddLike()
        Dim processm As New ProcessManager("pEmp_Likearticle", Me._conftoken)
        Dim keysvaluesArticles As KeyValuePairs() = {
            New KeyValuePairs() With {.Key = "ArticleId", .Value = Me.Documents.DocumentArticle("ArticleId")},
            New KeyValuePairs() With {.Key = "EmployeeId", .Value = Me.NewEmployee.Employee("EmployeeId")}
        }
        Dim Likea1 As ProcessManager.ProcessHelper = processm.run(Me.initView.newView, keysvaluesArticles)
        If Likea1.Success = False Then
            Throw Likea1.LastException
        End If

    End Sub

    Private Sub AddDislike()
        Dim processm As New ProcessManager("pEmp_disLikeArticle", Me._conftoken)
        Dim keysvaluesArticles As KeyValuePairs() = {
            New KeyValuePairs() With {.Key = "ArticleId", .Value = Me.Documents.DocumentArticle("ArticleId")},
            New KeyValuePairs() With {.Key = "EmployeeId", .Value = Me.NewEmployee.Employee("EmployeeId")}
        }
        Dim Dislikea1 As ProcessManager.ProcessHelper = processm.run(Me.initView.newView, keysvaluesArticles)
        If Dislikea1.Success = False Then
            Throw Dislikea1.LastException
        End If

    End Sub

    Private Sub AddUserSecurity(ByVal EmployeeId As Object, ByVal ArticleId As Object)
        User = New newUserAccess(Me._conftoken, EmployeeId, ArticleId)
    End Sub

    Private Sub AddAreaSecurity(ByVal EmployeeArea As Object, ByVal ArticleId As Object)
        Area = New newAreaAccess(Me._conftoken, EmployeeArea, ArticleId)
    End Sub


    ''' <summary>
    ''' Access rows and the view are removed before the article, and the folder and category after
    ''' it; the employee goes last, after the fixtures that were built from its values.
    ''' </summary>
    Private Sub CleanScenary()
        User?.DeleteUserAccesss()
        Area?.DeleteAreaAccess()
        initView?.DeletenewView()
        Documents?.DeleteDocumentArticle()
        Documents?.DeleteDocumentFolder()
        Documents?.DeleteDocumentCategory()
        NewEmployee?.DeleteEmployee()
    End Sub
End Class
End Namespace
