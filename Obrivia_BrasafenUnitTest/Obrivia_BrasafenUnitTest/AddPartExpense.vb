' Creates an employee and then a parts record for that employee's id, and fails the test with the
' formatted exception if either step throws. The finally block deletes the part line, the part and
' the employee in that order, skipping any object that was never created.
Option Explicit On
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.SqlBuilder

Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Security.Websecurity
Imports OBRIVIA.Utilities.Json
Imports OBRIVIA.Utilities
Namespace Obrivia_BrasafenUnitTest
<TestClass>
Public Class AddPartExpense
    Inherits Testing.UnitTest

    Dim Part As NewParts
    Dim Employee As NewEmployee

    <TestCategory("ExcludePartExpenses")>
    <TestMethod>
    Public Sub addPartExpense()
        Try

            AddNewEmployee()
            AddPart(Employee.Employee("EmployeeId"))

        Catch ex As Exception
            ' Assert.Fail throws, yet the finally block below still runs the cleanup.
            Assert.Fail(AsertFormatException(ex, ""))
        Finally
            CleanScenary()
        End Try

    End Sub
    Private Sub AddNewEmployee()
        Employee = New NewEmployee(_conftoken)
    End Sub
    Private Sub AddPart(EmployeeId)
        Part = New NewParts(_conftoken, EmployeeId)
    End Sub
    Private Sub CleanScenary()
        Part?.DeletePartLine()
        Part?.DeletePart()
        Employee?.DeleteEmployee()
    End Sub
End Class
End Namespace
