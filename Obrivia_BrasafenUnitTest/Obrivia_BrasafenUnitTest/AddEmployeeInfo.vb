' Creates an employee, attaches info to that employee's EmployeeId, and creates an experience
' record. The Finally block then deletes the info, the experience and the employee, in that order.
' The experience record is built from the token alone, not from the new employee's id.
Imports Obrivia_BrasafenUnitTest.Testing
Imports OBRIVIA.Processing
Imports OBRIVIA.Objects
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace Obrivia_BrasafenUnitTest
<TestClass()> Public Class AddEmployeeInfo
    Inherits UnitTest


    Dim Employee As NewEmployee
    Dim Info As NewEmployeeInfo
    Dim Experience As NewEmployeeExperience


    <TestMethod(), TestCategory("EmployeeInfo")>
    Public Sub AddInfo()
        Try


            AddNewEmployee()
            AddInfoEmployee(Employee.Employee("EmployeeId"))
            AddEmployeeExperience()

        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex))
        Finally
            CleanScenary()

        End Try

    End Sub

    Private Sub AddNewEmployee()
        Employee = New NewEmployee(Me._conftoken)
    End Sub

    Private Sub AddInfoEmployee(ByVal EmployeeId As Object)
        Info = New NewEmployeeInfo(Me._conftoken, EmployeeId)
    End Sub

    Private Sub AddEmployeeExperience()
        Experience = New NewEmployeeExperience(Me._conftoken)
    End Sub


    Private Sub CleanScenary()
        ' The ?. calls skip any record that a failed step never built.
        Info?.DeleteEmployeeInfo()
        Experience?.DeleteEmployeeExperience()
        Employee?.DeleteEmployee()

    End Sub

End Class
End Namespace
