' Builds a news scenario for one employee. An employee is created, then a NewNews object for that
' employee, and three processes then record a read, a like and a dislike of its article by the
' same employee. Each process runs through ProcessManager against NewNews.NewsArticle and rethrows
' the handler's LastException when Success is false, so the first failing step ends the test. The
' order matters because each step reads the NewNews and NewEmployee fields set by earlier calls.
' Cleanup deletes the article, the news category and the employee, skipping anything never
' created.
Option Explicit On
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.SqlBuilder
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Security.Websecurity
Imports OBRIVIA.Utilities.Json
Namespace Obrivia_BrasafenUnitTest
<TestClass>
Public Class AddNews
    Inherits Testing.UnitTest

    Dim NewEmployee As NewEmployee
    Dim NewNews As NewNews
    <TestCategory("ExcludeNews")>
    <TestMethod>
    Public Sub AddNewNewsViewsLikesDislikes()
        Try
            addNewEmployee()
            AddNewCategory(NewEmployee.Employee("EmployeeId"))
            EmployeeReadTheArticleNews(NewNews.NewsArticle("NewsId"), NewEmployee.Employee("EmployeeId"))
            EmployeeAddLikeInArticle(NewNews.NewsArticle("NewsId"), NewEmployee.Employee("EmployeeId"))
            EmployeeAddDislikeInArticle(NewNews.NewsArticle("NewsId"), NewEmployee.Employee("EmployeeId"))


        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex, ""))
        Finally
            CleanScenary()

        End Try
    End Sub
    Private Sub addNewEmployee()
        NewEmployee = New NewEmployee(_conftoken)
    End Sub
    Private Sub AddNewCategory(EmployeeId)
        NewNews = New NewNews(_conftoken, EmployeeId)
    End Sub
    Private Sub EmployeeReadTheArticleNews(NewsId, EmployeeId)
        Dim pr As New ProcessManager("pEmp_reads_News_Article", _conftoken)
        Dim kvp() As KeyValuePairs = {
            New KeyValuePairs() With {.Key = "NewsId", .Value = NewsId},
            New KeyValuePairs() With {.Key = "EmployeeId", .Value = EmployeeId},
            New KeyValuePairs() With {.Key = "FirstReadDate", .Value = DateTime.Now},
            New KeyValuePairs() With {.Key = "LastReadDate", .Value = DateTime.Now}
        }
        ' The article record is the process target and kvp supplies the ids. A failed run comes
        ' back as a handler with Success false instead of an exception, so it is rethrown here.
        Dim ph = pr.run(NewNews.NewsArticle, kvp, False)
        If Not ph.Success Then
            Throw ph.LastException
        End If
    End Sub
    Private Sub EmployeeAddLikeInArticle(NewsId, EmployeeId)
        Dim pr As New ProcessManager("pEmp_likes_News_Article", _conftoken)
        Dim kvp() As KeyValuePairs = {
            New KeyValuePairs() With {.Key = "NewsId", .Value = NewsId},
            New KeyValuePairs() With {.Key = "EmployeeId", .Value = EmployeeId}
         }
        Dim ph = pr.run(NewNews.NewsArticle, kvp, False)
        If Not ph.Success Then
            Throw ph.LastException
        End If
    End Sub
    Private Sub EmployeeAddDislikeInArticle(NewsId, EmployeeId)
        Dim pr As New ProcessManager("pEmp_noLikes_News_Article", _conftoken)
        Dim kvp() As KeyValuePairs = {
            New KeyValuePairs() With {.Key = "NewsId", .Value = NewsId},
            New KeyValuePairs() With {.Key = "EmployeeId", .Value = EmployeeId}
         }
        Dim ph = pr.run(NewNews.NewsArticle, kvp, False)
        If Not ph.Success Then
            Throw ph.LastException
        End If
    End Sub
    Private Sub CleanScenary()
        ' The article and category are removed before the employee, and each call is skipped if
        ' NewNews was never assigned.
        NewNews?.DeleteNewsArticle()
        NewNews?.DeleteNewsCategory()
        NewEmployee?.DeleteEmployee()
    End Sub
End Class
End Namespace
