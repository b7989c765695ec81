' Copies an existing reservation a given number of times at day, week or month steps, after
' checking the target dates for overlaps on the same resource. One SQL query lists the clashing
' dates, and if it returns any text the process stops with that text as the error. Otherwise a
' single INSERT built from UNIONed SELECTs writes all the copies at once.
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Localization
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Objects.Settings

Public Class Emp_RepeatReserves

	Public Shared Function Repeat(ByVal Entity As EntityObject, ByVal ReserveId As Integer, ByVal ReserveDate As Date, ByVal Mode As Integer, ByVal Cant As Integer, ByVal noWeekend As Boolean, ByRef Ret As ProcessManager.ProcessHelper) As Boolean
		Try
			' {0} is the source ReserveId and {1} the quoted target dates. An existing reservation
			' clashes when it starts or ends strictly inside the source's time span or covers it
			' entirely, and STUFF drops the comma in front of the first date.
			Dim sql As String = "SELECT 'El proceso entra en conflicto con otras reservas los días ' + " &
                " STUFF(" &
                "( select ', ' + convert (varchar,c.ReserveDate,103) " &
                "from(select * from Reserves where ReserveId = {0}) r " &
                "inner join Reserves_Resources rr on rr.ResourceId=r.ResourceId " &
                "INNER JOIN Reserves c On c.ReserveId>0 where c.ResourceId = r.ResourceId " &
                "AND c.ReserveDate in ({1}) " &
                "and ( (c.InitDate >r.InitDate And c.InitDate < r.EndDate) " &
                "Or (c.EndDate > r.InitDate And c.EndDate < r.EndDate) " &
                "Or (c.InitDate <= r.InitDate And c.EndDate >= r.EndDate)) " &
                "For XML PATH ('')), 1, 1, '') AS list"

			Dim res As Object
			Dim listDates As String = ""
			Dim c As Integer = 1


			Dim sqlInsert = "insert into Reserves (ReserveId,ReserveDate,InitDate,EndDate,AllDay,ResourceId,EmployeeId,Type,InsertedBy,UpdatedBy,Inserted,LastUpdate)"
			Dim sqlSelect As String = ""

			Dim IsWeekend As Boolean = False
			' Ids are handed out in loop order, starting from the current highest ReserveId plus
			' one, one per step, including skipped weekend days.
			Dim NextId As Integer = CInt(Entity.DataManager.GetValue("select ISNULL(MAX(ReserveId)+1, 1) from Reserves", Nothing))

			  While c <= Cant

				Select Case Mode
				 Case 0 'days
					' Mode 0 uses day offsets from ReserveDate, and it is the only mode that looks
					' at weekends.
					Dim DiaSemana As DayOfWeek = DateAdd(DateInterval.Day, c, ReserveDate).DayOfWeek
					If DiaSemana >= DayOfWeek.Monday AndAlso DiaSemana <= DayOfWeek.Friday Then
					 IsWeekend = False
					Else
					 IsWeekend = True
					End If

					' A skipped weekend day raises Cant so the number of copies stays as asked: a
					' Friday source with Cant 2 skips Saturday and Sunday and copies to Monday and
					' Tuesday.
					If noWeekend And IsWeekend = True Then
					 Cant = Cant + 1
					 c = c + 1
					 NextId = NextId + 1
					 Continue While
					Else
					 ' The inserted date is offset from the stored ReserveDate of the source row,
					 ' while the conflict dates come from the ReserveDate argument.
					 sqlSelect = sqlSelect & " UNION Select " & NextId & " ,DateAdd(DAY," & c & ", ReserveDate) as ReserveDate,InitDate,EndDate,AllDay,ResourceId,EmployeeId,Type," & Entity.ConfToken.UserSecurity.Reference & "," & Entity.ConfToken.UserSecurity.Reference & ",getdate(),getdate() from [Reserves] where ReserveId=" & ReserveId
					 listDates = listDates & "'" & DateAdd(DateInterval.Day, c, ReserveDate).ToString("yyyyMMdd") & "'" & ","
					End If


				 Case 1 'weeks
					sqlSelect = sqlSelect & " UNION Select " & NextId & " , DateAdd(WEEK," & c & ", ReserveDate) as ReserveDate,InitDate,EndDate,AllDay,ResourceId,EmployeeId,Type," & Entity.ConfToken.UserSecurity.Reference & "," & Entity.ConfToken.UserSecurity.Reference & ",getdate(),getdate() from [Reserves] where ReserveId=" & ReserveId
					listDates = listDates & "'" & DateAdd(DateInterval.WeekOfYear, c, ReserveDate).ToString("yyyyMMdd") & "'" & ","

				 Case 2 'months
					sqlSelect = sqlSelect & " UNION Select " & NextId & " , DateAdd(MONTH," & c & ", ReserveDate) as ReserveDate,InitDate,EndDate,AllDay,ResourceId,EmployeeId,Type," & Entity.ConfToken.UserSecurity.Reference & "," & Entity.ConfToken.UserSecurity.Reference & ",getdate(),getdate() from [Reserves] where ReserveId=" & ReserveId
					listDates = listDates & "'" & DateAdd(DateInterval.Month, c, ReserveDate).ToString("yyyyMMdd") & "'" & ","

				End Select

			c = c + 1
			NextId = NextId + 1

			End While

			' This strips the trailing comma; with Cant below 1 the list is empty and Substring
			' throws, which the Catch reports.
			sql = String.Format(sql, ReserveId, listDates.Substring(0, listDates.Length - 1))
			res = Entity.DataManager.GetValue(sql, Nothing)

			If Util.IsBlank(res) = False Then
				Throw New ArgumentException(res.ToString)
			Else
				' This drops the leading " UNION" (six characters) from the first SELECT.
				sqlInsert = sqlInsert & sqlSelect.Substring(6, sqlSelect.Length - 6)
				Entity.DataManager.ExecuteSql(sqlInsert)

				If Not Entity.DataManager.LastException Is Nothing Then
					Throw New LocalizedException("The are conflicts with other reservations ", Entity.DataManager.LastException.Message)
				End If

			End If

			Ret.Success = True
			Return True
		Catch ex As Exception
			Ret.Success = False
			Ret.LastException = ex
			Return False
		End Try
	End Function


End Class
