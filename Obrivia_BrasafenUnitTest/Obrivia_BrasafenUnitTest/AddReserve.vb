' Creates an employee and a reserve for them, then runs the Emp_RepeatReserves process three times
' on that same reserve, with Mode 2, 1 and 0 in that order. Every run passes the reserve id, the
' current time, Cant 1 and noWeekend True, and a run whose handler reports failure rethrows its
' LastException. Cleanup deletes every Reserves row with the employee's id through a direct SQL
' statement, not just the original reserve, and then deletes the employee.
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
Public Class AddReserve
    Inherits Testing.UnitTest

    Dim reserves As NewReserves
    Dim NewEmployee As NewEmployee
    <TestCategory("ExcludeReserves")>
    <TestMethod>
    Public Sub newReserve()
        Try
            AddNewEmployee()

            AddNewReserve(NewEmployee.Employee("EmployeeId"))
            RepeatReserveMonthly()
            RepeatReserveWeekly()
            RepeatReserveDaily()

        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex, ""))
        Finally
            ' Cleanup needs the employee id, so it is skipped entirely when the employee was never
            ' created.
            If NewEmployee IsNot Nothing Then CleanScenary(NewEmployee.Employee("EmployeeId"))
        End Try
    End Sub
    Private Sub AddNewEmployee()
        NewEmployee = New NewEmployee(_conftoken)
    End Sub
    Private Sub AddNewReserve(EmployeeId)
        reserves = New NewReserves(_conftoken, EmployeeId)
    End Sub
    ''' <summary>
    ''' Differs from the other two repeat methods only in Mode, which is 0 here, 1 in the weekly one
    ''' and 2 in the monthly one.
    ''' </summary>
    Private Sub RepeatReserveDaily()

        Dim PR As New ProcessManager("Emp_RepeatReserves", _conftoken)
        Dim Kvp() As KeyValuePairs = {
          New KeyValuePairs() With {.Key = "ReserveId", .Value = reserves.reserve("ReserveId")},
          New KeyValuePairs() With {.Key = "ReserveDate", .Value = DateTime.Now},
          New KeyValuePairs() With {.Key = "Mode", .Value = 0},
          New KeyValuePairs() With {.Key = "Cant", .Value = 1},
          New KeyValuePairs() With {.Key = "noWeekend", .Value = True}
        }
        ' reserves.reserve is both the source of ReserveId and the target of the process.
        Dim ph = PR.Run(reserves.reserve, Kvp, False)
        If Not ph.Success Then
            Throw ph.LastException
        End If
    End Sub
    Private Sub RepeatReserveWeekly()
        Dim PR As New ProcessManager("Emp_RepeatReserves", _conftoken)
        Dim Kvp() As KeyValuePairs = {
          New KeyValuePairs() With {.Key = "ReserveId", .Value = reserves.reserve("ReserveId")},
          New KeyValuePairs() With {.Key = "ReserveDate", .Value = DateTime.Now},
          New KeyValuePairs() With {.Key = "Mode", .Value = 1},
          New KeyValuePairs() With {.Key = "Cant", .Value = 1},
          New KeyValuePairs() With {.Key = "noWeekend", .Value = True}
        }
        Dim ph = PR.Run(reserves.reserve, Kvp, False)
        If Not ph.Success Then
            Throw ph.LastException
        End If
    End Sub
    Private Sub RepeatReserveMonthly()
        Dim PR As New ProcessManager("Emp_RepeatReserves", _conftoken)
        Dim Kvp() As KeyValuePairs = {
          New KeyValuePairs() With {.Key = "ReserveId", .Value = reserves.reserve("ReserveId")},
          New KeyValuePairs() With {.Key = "ReserveDate", .Value = DateTime.Now},
          New KeyValuePairs() With {.Key = "Mode", .Value = 2},
          New KeyValuePairs() With {.Key = "Cant", .Value = 1},
          New KeyValuePairs() With {.Key = "noWeekend", .Value = True}
        }
        Dim ph = PR.Run(reserves.reserve, Kvp, False)
        If Not ph.Success Then
            Throw ph.LastException
        End If
    End Sub
    Private Sub CleanScenary(EmployeeId)
        ' The id is concatenated into the SQL text, so EmployeeId 42 gives delete Reserves where
        ' EmployeeId=42. If reserves is Nothing the statement is skipped, but the employee is
        ' still deleted.
        reserves?.reserve.DataManager.ExecuteSql("delete Reserves where EmployeeId=" & EmployeeId)
        NewEmployee.DeleteEmployee()
    End Sub
End Class
End Namespace
