' Creates an employee, then a contract for that employee's id, and fails the test if either step
' throws. The finally block removes whatever was created, the contract before the employee.
Option Explicit On
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.SqlBuilder

Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Security.Websecurity
Imports OBRIVIA.Utilities.Json
Namespace Obrivia_BrasafenUnitTest
<TestClass>
Public Class AddContractData
    Inherits Testing.UnitTest
    Dim Employee As NewEmployee
    Dim Contract As NewContract
    <TestCategory("ExcludeContractData")>
    <TestMethod>
    Public Sub add()
        Try
            AddNewEmployee()
            AddContract(Employee.Employee("EmployeeId"))
        Catch ex As Exception
            ' Assert.Fail throws, but the finally block still runs, so records from a failed run
            ' are removed as well.
            Assert.Fail(AsertFormatException(ex, ""))
        Finally
            CleanScenary()
        End Try
    End Sub
    Private Sub AddNewEmployee()
        Employee = New NewEmployee(_conftoken)
    End Sub
    Private Sub AddContract(EmployeeId)
        Contract = New NewContract(_conftoken, EmployeeId)
    End Sub
    Private Sub CleanScenary()
        ' The null-conditional calls skip any object whose constructor threw or never ran.
        Contract?.DeleteContract()
        Employee?.DeleteEmployee()
    End Sub
End Class
End Namespace
