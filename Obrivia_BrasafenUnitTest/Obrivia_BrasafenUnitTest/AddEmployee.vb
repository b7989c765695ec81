' Creates one employee through NewEmployee and deletes it again in CleanScenary, which the Finally
' block runs whether or not creation succeeded; any exception becomes a formatted test failure.
Imports Obrivia_BrasafenUnitTest.Testing
Imports OBRIVIA.Processing
Imports OBRIVIA.Objects
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace Obrivia_BrasafenUnitTest
<TestClass()>
Public Class AddEmployee
    Inherits UnitTest

    Dim Employee As NewEmployee


    <TestMethod(), TestCategory("ExcludeEmployee")>
    Public Sub NewEmployee()
        Try

            AddNewEmployee()

        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex))
        Finally
            CleanScenary()

        End Try

    End Sub


    Private Sub AddNewEmployee()
        Employee = New NewEmployee(Me._conftoken)

    End Sub


    Private Sub CleanScenary()
        Employee.DeleteEmployee()
    End Sub

End Class
End Namespace
