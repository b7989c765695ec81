' Creates an employee and passes its id to NewTeams, whose constructor does the team setup. Any
' exception fails the test through Assert.Fail. The finally block removes the team-employee links,
' then the team, then the employee.
Option Explicit On
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.SqlBuilder

Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Security.Websecurity
Imports OBRIVIA.Utilities.Json
Namespace Obrivia_BrasafenUnitTest
<TestClass>
Public Class AddTeams
    Inherits Testing.UnitTest
    Dim NewEmployee As NewEmployee
    Dim AddTeam As NewTeams
    <TestCategory("ExcludeTeams")>
    <TestMethod>
    Public Sub newTeam()
        Try
            AddNewEmployee()
            AddNewTeamAndMember(NewEmployee.Employee("EmployeeId"))
        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex, ""))
        Finally
            ' Runs whether the test passed or failed.
            CleanScenary()
        End Try

    End Sub

    Private Sub AddNewEmployee()
        NewEmployee = New NewEmployee(_conftoken)
    End Sub
    Private Sub AddNewTeamAndMember(EmployeeId)
        AddTeam = New NewTeams(_conftoken, EmployeeId)

    End Sub

    Private Sub CleanScenary()
        AddTeam.DeleteTeamsEmployees()
        AddTeam.DeleteTeams()
        NewEmployee.DeleteEmployee()
    End Sub
End Class
End Namespace
