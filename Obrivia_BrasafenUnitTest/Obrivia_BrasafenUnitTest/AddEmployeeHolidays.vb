' Creates an employee and a first holiday record for it, then runs a process that chooses holidays
' and one that deletes holidays, both against that first record's Holidays object. Each process
' failure is rethrown, so the test reports it together with its inner exceptions. CleanScenary
' then removes the employee.
Imports Obrivia_BrasafenUnitTest.Testing
Imports OBRIVIA.Processing
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General
Imports Microsoft.VisualStudio.TestTools.UnitTesting

Namespace Obrivia_BrasafenUnitTest
<TestClass()>
Public Class AddEmployeeHolidays
    Inherits UnitTest


    Dim Employee As NewEmployee
    Dim NewHolidays As AddHolidays
    Dim holiday As AddHolidays

    <TestMethod(), TestCategory("ExcludeEmployeeHolidays")>
    Public Sub AddHolidays()
        Try

            AddNewEmployee()
            AddFirstHoliday(Employee.Employee("EmployeeId"))
            ' Must follow AddFirstHoliday, because its process runs against holiday.Holidays.
            AddNewEmployeeHolidays(Me.Employee.Employee("EmployeeId"))
            DeleteOneHolidays(Me.Employee.Employee("EmployeeId"))

        Catch ex As Exception
            Assert.Fail(AsertFormatException(ex))
        Finally
            CleanScenary()

        End Try
    End Sub

    Private Sub AddNewEmployee()
        Employee = New NewEmployee(Me._conftoken)
    End Sub

    Private Sub AddFirstHoliday(ByVal EmployeeId As Object)
        holiday = New AddHolidays(Me._conftoken, EmployeeId)
    End Sub

    Private Sub AddNewEmployeeHolidays(ByVal EmployeeId As Object)
        Dim processm As New ProcessManager("pEmp_Choose_holidays", Me._conftoken)
        ' Start and end are both the current moment. The employee is its own inserter and updater,
        ' and ApprovedBy and ApprovedDate are left as Nothing.
        Dim keysvaluesHolidays As KeyValuePairs() = {
            New KeyValuePairs() With {.Key = "RegId", .Value = -1},
            New KeyValuePairs() With {.Key = "EmployeeId", .Value = EmployeeId},
            New KeyValuePairs() With {.Key = "date1", .Value = DateTime.Now},
            New KeyValuePairs() With {.Key = "date2", .Value = DateTime.Now},
            New KeyValuePairs() With {.Key = "Reason", .Value = "Holiday 1"},
            New KeyValuePairs() With {.Key = "Type", .Value = 1},
            New KeyValuePairs() With {.Key = "ApprovedBy", .Value = Nothing},
            New KeyValuePairs() With {.Key = "ApprovedDate", .Value = Nothing},
            New KeyValuePairs() With {.Key = "InsertedBy", .Value = EmployeeId},
            New KeyValuePairs() With {.Key = "UpdateBy", .Value = EmployeeId}
          }
        Dim Confirmation As ProcessManager.ProcessHelper = processm.run(holiday.Holidays, keysvaluesHolidays, True)
        If Confirmation.Success = False Then
            Throw Confirmation.LastException
        End If
    End Sub


    Private Sub DeleteOneHolidays(ByVal EmployeeId As Object)
        Dim processm As New ProcessManager("pEmp_Delete_holidays", Me._conftoken)
        ' FistDate and EndDate are read from separate DateTime.Now calls made after the choose
        ' step, so they are not the same values that step sent; the key names are passed exactly
        ' as written.
        Dim keysvaluesHolidays As KeyValuePairs() = {New KeyValuePairs() With {.Key = "EmployeeId", .Value = EmployeeId},
            New KeyValuePairs() With {.Key = "FistDate", .Value = DateTime.Now},
            New KeyValuePairs() With {.Key = "EndDate", .Value = DateTime.Now}
        }
        Dim Confirmation As ProcessManager.ProcessHelper = processm.run(holiday.Holidays, keysvaluesHolidays, True)
        If Confirmation.Success = False Then
            Throw Confirmation.LastException
        End If

    End Sub

    Private Sub CleanScenary()
        ' Called without ?., so it relies on AddNewEmployee having set Employee.
        Employee.DeleteEmployee()
    End Sub

End Class
End Namespace
