' Creates an employee and then a performance evaluation for that employee's EmployeeId, and fails
' the test with the formatted exception chain if either step throws. Cleanup deletes the
' evaluation before the employee it belongs to, and the ?. calls skip any fixture that a failed
' step never built.
Imports Obrivia_BrasafenUnitTest.Testing
Imports OBRIVIA.Processing
Imports OBRIVIA.Objects
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace Obrivia_BrasafenUnitTest
<TestClass()> Public Class AddEmployeeEvaluation
    Inherits UnitTest

    Dim Employee As NewEmployee
    Dim PerformanceEvaluation As NewPEvaluation

    <TestMethod(), TestCategory("EmployeeEvaluation")>
    Public Sub EmployeeEvaluation()
        Try


            AddNewEmployee()
            AddNewPerformanceEvaluation(Employee.Employee("EmployeeId"))

        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex))
        Finally
            CleanScenary()

        End Try
    End Sub

    Private Sub AddNewEmployee()
        Employee = New NewEmployee(Me._conftoken)
    End Sub

    Private Sub AddNewPerformanceEvaluation(ByVal EmployeeId As Object)
        PerformanceEvaluation = New NewPEvaluation(Me._conftoken, EmployeeId)
    End Sub

    Private Sub CleanScenary()
        PerformanceEvaluation?.DeleteEvaluation()
        Employee?.DeleteEmployee()
    End Sub

End Class
End Namespace
