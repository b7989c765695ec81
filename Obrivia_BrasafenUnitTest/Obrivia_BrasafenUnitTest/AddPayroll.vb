' Creates an employee, a payroll for that employee and a collection batch, then runs the
' Emp_AddPayroll process on the batch's collection with the current date and Tipo 1. The steps run
' in sequence inside one Try, so a failure in any of them ends the test through Assert.Fail. The
' finally block then deletes the payroll document objects, the payroll documents and the employee.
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
Public Class AddPayroll
    Inherits Testing.UnitTest

    Dim Employee As NewEmployee
    Dim payroll As NewPayroll

    <TestCategory("ExcludePayroll")>
    <TestMethod>
    Public Sub Add()
        Try
            AddNewEmployee()
            AddNewPayroll(Employee.Employee("EmployeeId"))
            UploadPayroll()
        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex, ""))
        Finally

            CleanScenary()

        End Try
    End Sub
    Private Sub AddNewEmployee()
        Employee = New NewEmployee(_conftoken)
    End Sub
    Private Sub AddNewPayroll(EmployeeId)
        payroll = New NewPayroll(_conftoken, EmployeeId)
    End Sub

    ''' <summary>
    ''' Set only by UploadPayroll. It holds the batch whose Collection is the target of the payroll
    ''' process.
    ''' </summary>
    Dim collection As newCollectionBacth
    Private Sub UploadPayroll()
        collection = New newCollectionBacth(_conftoken)
        Dim pr4 As New ProcessManager("Emp_AddPayroll", _conftoken)

        Dim Kvp4() As KeyValuePairs = {
        New KeyValuePairs() With {.Key = "Fecha", .Value = DateTime.Now},
        New KeyValuePairs() With {.Key = "Tipo", .Value = 1}
      }
        ' Run reports failure through the returned handler, so LastException is rethrown when
        ' Success is false.
        Dim ph4 = pr4.Run(collection.Collection, Kvp4, True)


        If Not ph4.Success Then
            Throw ph4.LastException
        End If
    End Sub

    Private Sub CleanScenary()
        payroll.DeletePayrollDocuments_Objects()
        payroll.DeletePayrollDocuments()
        Employee.DeleteEmployee()
    End Sub
End Class
End Namespace
