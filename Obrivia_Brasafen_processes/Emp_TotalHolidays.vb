' Fills each listed employee's holiday-total record for one year, using contract data and a
' default set for the whole year. FillHolidays reads that default once. For every employee without
' a usable record it then builds one, with a carry-over from the previous year and an entitlement
' for the current year. GetTotalHolidays computes both figures by prorating each contract's
' HolidaysNumber over the days the contract covers in the year. Its return value also carries
' outcomes: 0 when nothing is counted, -2 for a total outside 0 to 50 and -1 after an exception;
' FillHolidays collects notes for 0 and -2 into a message shown in a dialog.
Imports OBRIVIA.Data
Imports OBRIVIA.Localization
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Security

Public Class Emp_TotalHolidays

    ''' <summary>
    ''' Returns True with Ret.Success set in every path except missing insert rights, a -1 from
    ''' GetTotalHolidays or an exception; problems with a single employee only add a line to msg and
    ''' do not stop the loop.
    ''' </summary>
    Public Shared Function FillHolidays(Entity As EntityCollection, Ret As ProcessHelper, year As Integer) As Boolean
        Dim Data As New DataManager("DataConnectionString", False)
        Dim Tr As New Translator
        Dim msg As String = ""
        Try
            If Entity.CanInsert = False Then
                Ret.LastException = New LocalizedException("You do Not have enough credentials to insert this Object.", LocalizedException.SeverityTypes.Information)
                Return False
            End If
            If Entity.Count > 0 Then
                ' Year totals are looked up by year alone; a blank DefaultTotalDays counts as 0,
                ' which takes the warning branch below and processes no employee.
                Dim yearTotals As New EntityObject("emp_Holidays_Totals", "year=" & year, Ret.ConfToken)
                Dim defaultHol As Integer = IIf(IsBlank(yearTotals("DefaultTotalDays")), 0, yearTotals("DefaultTotalDays"))
                If defaultHol <> 0 Then
                    For Each ent As EntityObject In Entity
                        Dim holTotal As New EntityObject("emp_Employee_Holiday_Total", "EmployeeId='" & ent("EmployeeId").ToString & "' and Year= " & year, Ret.ConfToken)
                        ' Only employees with no record for this year, or with a record whose
                        ' Holidays is 0, are built; existing non-zero totals are left alone.
                        If IsBlank(holTotal("EmployeeId")) OrElse holTotal("Holidays") = 0 Then
                            holTotal("EmployeeId") = ent("EmployeeId")
                            holTotal("Year") = year
                            ' Counts the previous year's Employees_Holidays rows with Type 0 and
                            ' StatusId 1; when the count is 0 the carry-over branch is skipped and
                            ' HolidaysLastYears becomes 0.
                            Dim lastYearHolidaysTaken = Data.GetValue(String.Format("Select count(*) from Employees_Holidays where Type=0  and year(date) = {1}-1 and EmployeeId={0} and StatusId=1", ent("EmployeeId"), year))
                            If lastYearHolidaysTaken <> 0 Then
                                ' A -1 means GetTotalHolidays caught an exception and already
                                ' stored it in Ret, so the whole run stops; records inserted for
                                ' earlier employees remain.
                                If GetTotalHolidays(ent("EmployeeId"), year - 1, defaultHol, Ret) <> -1 Then
                                    If GetTotalHolidays(ent("EmployeeId"), year - 1, defaultHol, Ret) = 0 Then
                                        ' The name check keeps each employee to one line in msg,
                                        ' even when both the previous and the current year report
                                        ' the same problem.
                                        If msg.IndexOf(ent("Name") & " " & ent("Surname")) = -1 Then
                                            msg = msg & Tr.Translate("Employee: ") & ent("Name") & " " & ent("Surname") & Tr.Translate(" has no contracts") & vbCrLf
                                        End If
                                    ElseIf GetTotalHolidays(ent("EmployeeId"), year - 1, defaultHol, Ret) = -2 Then
                                        If msg.IndexOf(ent("Name") & " " & ent("Surname")) = -1 Then
                                            msg = msg & Tr.Translate("Employee: ") & ent("Name") & " " & ent("Surname") & Tr.Translate(", error getting totals") & vbCrLf
                                        End If
                                    Else
                                        ' Carry-over is last year's entitlement minus the counted
                                        ' rows, e.g. an entitlement of 22 with 15 rows gives 7.
                                        holTotal("HolidaysLastYears") = GetTotalHolidays(ent("EmployeeId"), year - 1, defaultHol, Ret) - lastYearHolidaysTaken
                                    End If
                                Else
                                    Return False
                                End If
                            Else
                                holTotal("HolidaysLastYears") = 0
                            End If

                            ' Same result handling for the current year; on 0 or -2, Holidays is
                            ' left unset but the record is still inserted below with Permissions
                            ' 0.
                            If GetTotalHolidays(ent("EmployeeId"), year, defaultHol, Ret) <> -1 Then
                                If GetTotalHolidays(ent("EmployeeId"), year, defaultHol, Ret) = 0 Then
                                    If msg.IndexOf(ent("Name") & " " & ent("Surname")) = -1 Then
                                        msg = msg & Tr.Translate("Employee: ") & ent("Name") & " " & ent("Surname") & Tr.Translate(" has no contracts") & vbCrLf
                                    End If

                                Else
                                    If GetTotalHolidays(ent("EmployeeId"), year, defaultHol, Ret) = -2 Then
                                        If msg.IndexOf(ent("Name") & " " & ent("Surname")) = -1 Then
                                            msg = msg & Tr.Translate("Employee: ") & ent("Name") & " " & ent("Surname") & Tr.Translate(", error getting totals") & vbCrLf
                                        End If
                                    Else
                                        holTotal("Holidays") = GetTotalHolidays(ent("EmployeeId"), year, defaultHol, Ret)
                                    End If
                                End If
                            Else
                                Return False
                            End If

                            holTotal("Permissions") = 0
                            holTotal.Insert(True)
                        End If
                    Next
                Else
                    ' With no default configured, the run reports success with a warning instead
                    ' of an error.
                    Ret.Success = True
                    Ret.WarningMessage = Tr.Translate("Please, inform default holidays in Other -> Master Tables -> Parammeters")
                    Return True
                End If
            End If

            ' An empty msg, which includes the case of an empty Entity, means every employee was
            ' handled without notes.
            If IsBlank(msg) Then
                Ret.SuccessMessage = Tr.Translate("Total holidays updated")
                Ret.Success = True
                Return True
            End If
            ' Notes do not make the run fail: they are shown in a sweetModal dialog while success
            ' is still reported, and CRLF separators become <br> after encoding so they render as
            ' line breaks.
            Ret.JSCode = "($).sweetModal({
                            title: `<h1 class='text-center txt-primary'>Error</h1>`,
                            content: `<div class='text-justify'>" + EncodeModalText(msg).Replace(vbCrLf, "<br>") + "<div>`
                            });"
            Ret.SuccessMessage = Tr.Translate("Total holidays updated")
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If Data IsNot Nothing Then
                Data.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The text is HTML-encoded, then backslash, backtick and dollar become entities because it is
    ''' placed inside a JavaScript template literal, where they would act as an escape, the end of
    ''' the literal or the start of an interpolation.
    ''' </summary>
    Private Shared Function EncodeModalText(text As String) As String
        Return System.Net.WebUtility.HtmlEncode(text).Replace("\", "&#92;").Replace("`", "&#96;").Replace("$", "&#36;")
    End Function

    ''' <summary>
    ''' Rows come in StartDate order so the next row can supply a missing EndDate and the previous
    ''' row can supply the allowance before a contract that starts in aYear. Each counted span adds
    ''' HolidaysNumber, or adefaultHol when that is blank or 0, times its day count over 365.
    ''' Example: a single open contract with 24 days that starts 183 days before 31 December of
    ''' aYear adds 24 * 183 / 365 ≈ 12.03, returned as 12.
    ''' </summary>
    Private Shared Function GetTotalHolidays(aEmployeeId As Integer, aYear As Integer, adefaultHol As Integer, ByRef aRet As ProcessHelper) As Integer
        Dim Data As New DataManager("DataConnectionString", False)
        Dim Tr As New Translator
        Dim total As Double = 0
        Try
            Dim holPerContract
            Dim dt As DataTable = Data.DataTable("select Employees_ContractData.* from Employees_ContractData where EmployeeId=" & aEmployeeId & "order by StartDate ASC")
            For Each rowDr As DataRow In dt.Rows
                ' A missing EndDate is filled only in the in-memory table. Before the last row it
                ' takes the next contract's StartDate when that falls in aYear, otherwise 31
                ' December of aYear+1; the last contract ends on 31 December of aYear.
                If IsBlank(rowDr("EndDate")) Then
                    If (dt.Rows.IndexOf(rowDr) + 1) <> dt.Rows.Count Then
                        If dt.Rows(dt.Rows.IndexOf(rowDr) + 1)("StartDate").Year = aYear Then
                            rowDr("EndDate") = dt.Rows(dt.Rows.IndexOf(rowDr) + 1)("StartDate")
                        Else
                            rowDr("EndDate") = Convert.ToDateTime(aYear + 1 & "-12-31")
                        End If
                    Else
                        rowDr("EndDate") = Convert.ToDateTime(aYear & "-12-31")
                    End If
                End If

                If rowDr("StartDate").Year = aYear Then
                    ' For the first contract that starts in aYear (total still 0) and is not the
                    ' earliest row, the previous contract's allowance is prorated from 1 January
                    ' up to this StartDate.
                    If dt.Rows.IndexOf(rowDr) > 0 And total = 0 Then
                        holPerContract = Data.GetValue(String.Format("Select HolidaysNumber from Employees_ContractData where ContractId={0}", dt.Rows(dt.Rows.IndexOf(rowDr) - 1)("ContractId")))

                        If Not IsBlank(holPerContract) AndAlso holPerContract <> 0 Then
                            total += holPerContract * (DateDiff(DateInterval.Day, Convert.ToDateTime(aYear & "-01-01"), CType(rowDr("StartDate"), Date)) / 365)
                        Else
                            total += adefaultHol * (DateDiff(DateInterval.Day, Convert.ToDateTime(aYear & "-01-01"), CType(rowDr("StartDate"), Date)) / 365)
                        End If
                    End If

                    ' A contract starting in aYear counts up to its EndDate when that is in aYear,
                    ' otherwise up to 31 December.
                    If rowDr("EndDate").Year = aYear Then
                        holPerContract = Data.GetValue(String.Format("Select HolidaysNumber from Employees_ContractData where ContractId={0}", rowDr("ContractId")))
                        If Not IsBlank(holPerContract) AndAlso holPerContract <> 0 Then
                            total += holPerContract * (DateDiff(DateInterval.Day, CType(rowDr("StartDate"), Date), CType(rowDr("EndDate"), Date)) / 365)
                        Else
                            total += adefaultHol * (DateDiff(DateInterval.Day, CType(rowDr("StartDate"), Date), CType(rowDr("EndDate"), Date)) / 365)
                        End If
                    Else
                        holPerContract = Data.GetValue(String.Format("Select HolidaysNumber from Employees_ContractData where ContractId={0}", rowDr("ContractId")))
                        If Not IsBlank(holPerContract) AndAlso holPerContract <> 0 Then
                            total += holPerContract * (DateDiff(DateInterval.Day, CType(rowDr("StartDate"), Date), Convert.ToDateTime(aYear & "-12-31")) / 365)
                        Else
                            total += adefaultHol * (DateDiff(DateInterval.Day, CType(rowDr("StartDate"), Date), Convert.ToDateTime(aYear & "-12-31")) / 365)
                        End If
                    End If
                ElseIf rowDr("EndDate").Year = aYear Then
                    holPerContract = Data.GetValue(String.Format("Select HolidaysNumber from Employees_ContractData where ContractId={0}", rowDr("ContractId")))
                    If Not IsBlank(holPerContract) AndAlso holPerContract <> 0 Then
                        total += holPerContract * (DateDiff(DateInterval.Day, Convert.ToDateTime(aYear & "-01-01"), CType(rowDr("EndDate"), Date)) / 365)
                    Else
                        total += adefaultHol * (DateDiff(DateInterval.Day, Convert.ToDateTime(aYear & "-01-01"), CType(rowDr("EndDate"), Date)) / 365)
                    End If
                End If
            Next
            ' Totals outside 0 to 50 are reported as -2; otherwise Math.Round rounds halves to the
            ' even neighbour, so 12.5 gives 12.
            If total < 0 OrElse total > 50 Then
                Return -2
            Else

                Return Int(Math.Round(total))

            End If
        Catch ex As Exception
            ' Only the message of the caught exception is kept, and the -1 tells FillHolidays to
            ' abort.
            aRet.Success = False
            aRet.LastException = New Exception(ex.Message)
            Return -1
        Finally
            Data.Close()
        End Try
    End Function

End Class
