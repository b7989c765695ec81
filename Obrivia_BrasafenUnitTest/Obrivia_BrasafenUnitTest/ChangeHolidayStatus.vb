' Takes one employee's holiday through a sequence of processes: choose a holiday for today, set
' its status to 3, set it to 2, then delete holidays in today's range. Each step builds its own
' ProcessManager with a named process and runs it against holiday.Holidays with key/value
' parameters. It rethrows LastException on failure, so the first failing step ends the test.
' AddNewHolidays and both status changes each replace the holiday field with a fresh AddHolidays
' for the same employee, and DeleteOneHolidays uses whichever one was assigned last. Cleanup
' removes only the employee.
Option Explicit On
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.SqlBuilder
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Security.Websecurity
Imports OBRIVIA.Processing

Namespace Obrivia_BrasafenUnitTest
<TestClass>
Public Class ChangeHolidayStatus
    Inherits Testing.UnitTest
    Dim Employee As NewEmployee

    Dim holiday As AddHolidays
    <TestCategory("ChangeHolidayStatus")>
    <TestMethod>
    Public Sub ChangeStatus()
        Try

            AddNewEmployee()
            AddNewHolidays(Employee.Employee("EmployeeId"))
            ChangeTheHolidayStatus(Employee.Employee("EmployeeId"))
            ChangeForDeleted(Employee.Employee("EmployeeId"))
            DeleteOneHolidays(Employee.Employee("EmployeeId"))

        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex, ""))
        Finally
            CleanScenary()
        End Try
    End Sub
    Private Sub AddNewEmployee()
        Employee = New NewEmployee(_conftoken)
    End Sub
    Private Sub AddNewHolidays(EmployeeId)
        holiday = New AddHolidays(_conftoken, EmployeeId)
        Dim pr4 As New ProcessManager("pEmp_Choose_holidays", _conftoken)
        Dim Kvp1() As KeyValuePairs = {
        New KeyValuePairs() With {.Key = "RegId", .Value = -1},
        New KeyValuePairs() With {.Key = "EmployeeId", .Value = EmployeeId},
        New KeyValuePairs() With {.Key = "date1", .Value = DateTime.Now},
        New KeyValuePairs() With {.Key = "date2", .Value = DateTime.Now},
        New KeyValuePairs() With {.Key = "Reason", .Value = "Holiday 1"},
        New KeyValuePairs() With {.Key = "Type", .Value = 1},
        New KeyValuePairs() With {.Key = "ApprovedBy", .Value = EmployeeId},
        New KeyValuePairs() With {.Key = "ApprovedDate", .Value = DateTime.Now},
        New KeyValuePairs() With {.Key = "InsertedBy", .Value = EmployeeId},
        New KeyValuePairs() With {.Key = "UpdateBy", .Value = EmployeeId}
       }
        Dim ph4 = pr4.Run(holiday.Holidays, Kvp1, True)
        If Not ph4.Success Then
            Throw ph4.LastException
        End If
    End Sub
    ''' <summary>
    ''' Sets StatusId 3 for the employee's holidays between FirstDate and EndDate, which are both
    ''' the current time.
    ''' </summary>
    Private Sub ChangeTheHolidayStatus(EmployeeId)
        holiday = New AddHolidays(_conftoken, EmployeeId)
        Dim pr4 As New ProcessManager("pEmp_Change_Status_holidays", _conftoken)
        Dim Kvp2() As KeyValuePairs = {
        New KeyValuePairs() With {.Key = "EmployeeId", .Value = EmployeeId},
        New KeyValuePairs() With {.Key = "FirstDate", .Value = DateTime.Now},
        New KeyValuePairs() With {.Key = "EndDate", .Value = DateTime.Now},
        New KeyValuePairs() With {.Key = "StatusId", .Value = 3},
        New KeyValuePairs() With {.Key = "LastUpdate", .Value = DateTime.Now},
        New KeyValuePairs() With {.Key = "UpdateBy", .Value = EmployeeId}
       }
        Dim ph4 = pr4.Run(holiday.Holidays, Kvp2, True)
        If Not ph4.Success Then
            Throw ph4.LastException
        End If
    End Sub
    Private Sub DeleteOneHolidays(EmployeeId)
        Dim pr4 As New ProcessManager("pEmp_Delete_holidays", _conftoken)
        Dim Kvp6() As KeyValuePairs = {
            New KeyValuePairs() With {.Key = "EmployeeId", .Value = EmployeeId},
            New KeyValuePairs() With {.Key = "FistDate", .Value = DateTime.Now},
            New KeyValuePairs() With {.Key = "EndDate", .Value = DateTime.Now}
           }

        ' Uses the holiday object assigned by ChangeForDeleted, the last method to set it before
        ' this one runs.
        Dim ph4 = pr4.Run(holiday.Holidays, Kvp6, True)
        If Not ph4.Success Then
            Throw ph4.LastException
        End If
    End Sub
    ''' <summary>
    ''' Identical to ChangeTheHolidayStatus except that StatusId is 2. The test runs this method
    ''' second, right after the change to 3.
    ''' </summary>
    Private Sub ChangeForDeleted(EmployeeId)
        holiday = New AddHolidays(_conftoken, EmployeeId)
        Dim pr4 As New ProcessManager("pEmp_Change_Status_holidays", _conftoken)
        Dim Kvp3() As KeyValuePairs = {
            New KeyValuePairs() With {.Key = "EmployeeId", .Value = EmployeeId},
            New KeyValuePairs() With {.Key = "FirstDate", .Value = DateTime.Now},
            New KeyValuePairs() With {.Key = "EndDate", .Value = DateTime.Now},
            New KeyValuePairs() With {.Key = "StatusId", .Value = 2},
            New KeyValuePairs() With {.Key = "LastUpdate", .Value = DateTime.Now},
            New KeyValuePairs() With {.Key = "UpdateBy", .Value = EmployeeId}
           }

        Dim ph4 = pr4.Run(holiday.Holidays, Kvp3, True)
        If Not ph4.Success Then
            Throw ph4.LastException
        End If
    End Sub
    Private Sub CleanScenary()
        Employee.DeleteEmployee()

    End Sub
End Class
End Namespace
