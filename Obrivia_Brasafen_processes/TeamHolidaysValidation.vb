Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Security
Imports System.Text
Imports OBRIVIA.Localization
Imports OBRIVIA.Utilities.General
Imports System.Configuration

''' <summary>
''' Handles responsable (ValidationType 0) and HHRR (ValidationType 1) approval of employee holiday
''' and absence requests, and notifies the people involved. A request is pending at StatusId 2,
''' approved at 1 and denied at 3. UpdateHolidayStatus works out that status from the holiday type's
''' required validations and the answers recorded so far; AcceptAll and ValidationHoliday save its
''' result, while DenyAll writes denials straight to the table with SQL. After a status change,
''' SendChangeStatusMail writes an outbox mail, a notice and a notice-user link for the employee.
''' SolicitedHolidays sends reminders to HHRR users and responsables who have requests waiting.
''' Every public method reports back through the ByRef ProcessHelper's Success, LastException and
''' message fields rather than by throwing.
''' </summary>
Public Class TeamHolidaysValidation

    ''' <summary>
    ''' Approves, for the chosen validation type, every pending request of the employee in Entity
    ''' that this validator has not answered yet, then mails the employee once if any request's
    ''' status moved.
    ''' </summary>
    Public Shared Function AcceptAll(Entity As EntityObject, ByRef Ret As ProcessHelper, ValidationType As Integer) As Boolean
        Try
            Dim CurrentReference = Ret.ConfToken.UserSecurity.Reference.ToString()
            Dim Entities As EntityCollection
            Dim strFilter As String = ""
            Dim PreviusStatus
            Dim StatusChange As Boolean = False
            ' With 0 only requests with no responsable answer are picked, with 1 only those with
            ' no HHRR answer; any other value adds no extra filter.
            If ValidationType = 0 Then
                strFilter = " AND Employees_Holidays.ResponsableValidated is null"
            ElseIf ValidationType = 1 Then
                strFilter = " AND Employees_Holidays.HHRRValidated is null"
            End If
            Entities = New EntityCollection("emp_Employees_Holidays", "Employees_Holidays.EmployeeId = " & Entity("EmployeeId") & " AND Employees_Holidays.StatusId = 2" & strFilter, Ret.ConfToken)
            ' CanUpdate is checked once on the collection, before any row is touched, so lacking
            ' permission changes nothing.
            If Entities.CanUpdate Then
                For Each item As EntityObject In Entities
                    PreviusStatus = item.Item("StatusId")
                    ' Each item is passed through UpdateHolidayStatus with Validation True, so it
                    ' becomes approved only when every validation its type requires is in place.
                    ' For example, a type needing both validations that is approved here by the
                    ' responsable alone stays at status 2.
                    item = UpdateHolidayStatus(ValidationType, True, CurrentReference, item)
                    Dim NewStatus = item.Item("StatusId")

                    ' The status is compared before and after to decide whether the employee gets
                    ' a mail. A request that stays pending is still saved, but on its own it does
                    ' not trigger the mail.
                    If PreviusStatus <> NewStatus Then
                        StatusChange = True
                    End If
                    ' The loop stops at the first failed update, and rows already updated earlier
                    ' in the loop stay saved.
                    If Not item.Update(True) Then
                        Ret.LastException = item.LastException
                        Ret.Success = False
                        Return False
                    End If
                Next
                ' The mail is sent once for the whole batch. A mail failure only changes the
                ' message; the method still returns True.
                If StatusChange Then
                    Ret.SuccessMessage = "Status changed."
                    If Not SendChangeStatusMail(Entity.Item("EmployeeId").ToString(), Ret) Then
                        Ret.SuccessMessage = "Status changed but error sending mail."
                    End If
                End If
            Else
                Ret.Success = False
                Ret.LastException = New ArgumentException("Insuficient permissions to do this action")
                Return False
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Denies, for the chosen validation type, every request of the employee that is at status 2.
    ''' It uses one SQL UPDATE per call instead of loading entities, so the holiday type rules in
    ''' UpdateHolidayStatus are not consulted.
    ''' </summary>
    Public Shared Function DenyAll(Entity As EntityObject, ByRef Ret As ProcessHelper, DenyReason As String, ValidationType As Integer) As Boolean
        Try
            Dim trans As New Translator()
            Dim CurrentReference = Ret.ConfToken.UserSecurity.Reference.ToString()
            ' Single quotes are doubled so the reason fits inside the quoted SQL literal. For
            ' example, O'Neil becomes O''Neil.
            Dim safeDenyReason As String = Replace(DenyReason, "'", "''")
            ' The responsable branch fills DenyReason, ApprovedBy and ApprovedDate; the HHRR
            ' branch fills the HHRRDenyReason, HHRRApprovedBy and HHRRApprovedDate columns. Both
            ' set the status to 3 and UpdateBy to the current user's reference.
            If ValidationType = 0 Then
                Entity.DataManager.ExecuteSql(String.Format("Update Employees_Holidays set StatusId=3, ResponsableValidated = 0, LastUpdate=getDate(), ApprovedBy={1},ApprovedDate=GETDATE(),UpdateBy={1}, DenyReason='{2}' where EmployeeId={0} and StatusId=2", Entity("EmployeeId").ToString(), CurrentReference, safeDenyReason))
            ElseIf ValidationType = 1 Then
                Entity.DataManager.ExecuteSql(String.Format("Update Employees_Holidays set StatusId=3, HHRRValidated = 0, LastUpdate=getDate(), HHRRApprovedBy={1},HHRRApprovedDate=GETDATE(),UpdateBy={1}, HHRRDenyReason='{2}' where EmployeeId={0} and StatusId=2", Entity("EmployeeId").ToString(), CurrentReference, safeDenyReason))
            End If

            ' ExecuteSql failures are detected through the DataManager's LastException rather than
            ' by an exception.
            If Not Entity.DataManager.LastException Is Nothing Then
                Ret.Success = False
                Ret.LastException = Entity.DataManager.LastException
                Return False
            End If
            Ret.SuccessMessage = trans.Translate("Status changed", eTranslation_Areas.WebServer)

            ' As in AcceptAll, a failed mail keeps Success True and only swaps the message for the
            ' translated warning.
            If Not SendChangeStatusMail(Entity.Item("EmployeeId").ToString(), Ret) Then
                Ret.SuccessMessage = trans.Translate("Status changed but an error ocurred sending mail", eTranslation_Areas.WebServer)
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validates a single request through ValidationHoliday, then reloads it to read the stored
    ''' status. When called from the timeline, it hands the browser a script call for that status.
    ''' </summary>
    Public Shared Function ChangeStatusPendingHolidays(RegId As Integer, Validation As Boolean, EmployeeId As Integer, DenyReason As String, fromTimeline As Boolean, Validationtype As Integer, ByRef Ret As ProcessHelper) As Boolean

        Try
            ' ValidationHoliday has already filled Ret when it fails, so nothing is added here.
            If Not ValidationHoliday(RegId, Validation, Validationtype, Ret, DenyReason) Then Return False
            Dim holiday As EntityObject = New EntityObject("emp_Employee_Holiday", "Employees_Holidays.RegId = " & RegId, Ret.ConfToken)
            Dim Status = holiday.Item("StatusId")
            ' Only status 3 and status 1 produce script. For RegId 15 denied, JSCode becomes
            ' actualizarItemDenegado(15,3); a request still at status 2 leaves JSCode untouched.
            If (fromTimeline) Then
                If (Status = 3) Then
                    Ret.JSCode = "actualizarItemDenegado(" & RegId.ToString() & "," & Status.ToString() & ")"
                ElseIf (Status = 1) Then
                    Ret.JSCode = "actualizarItemAceptado(" & RegId.ToString() & "," & Status.ToString() & ")"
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

    ''' <summary>
    ''' Entry point for the reminder run. It builds a shared footer, then calls the HHRR sender
    ''' first and the responsable sender second, passing both the same two DataManagers.
    ''' </summary>
    Public Shared Function SolicitedHolidays(Entity As EntityObject, ByRef Ret As ProcessHelper) As Boolean
        Dim trans As New OBRIVIA.Localization.Translator(Ret.ConfToken.UserSecurity.CultureId)
        Dim subject As String = ""
        Dim conf As DataManager = New DataManager("ConfConnectionString")
        Dim appData As DataManager = New DataManager("DataConnectionString")
        Try
            ' The pathApplication setting decides the footer: blank gives a bold paragraph,
            ' anything else wraps the same translated text in a link to that path.
            Dim path = appData.GetValue("select Content from Settings where IdSettings='pathApplication'")
            If (Util.IsBlank(path)) Then
                subject = "<p><b>" + trans.Translate("Please validate the requests", eTranslation_Areas.WebServer) + "</b></p>"
            Else
                subject = "<a href='" & path & "'><b>" & trans.Translate("Please validate the requests", eTranslation_Areas.WebServer) & "</b></a>"
            End If
            ' Both senders run even if the first one fails, because each result is stored before
            ' the combined test.
            Dim hhrrSent = SendPendingHolidaysNotificationsToHHRR(appData, conf, trans, subject, Ret)
            Dim responsableSent = SendPendingHolidaysResponsable(appData, conf, trans, subject, Ret)

            If (hhrrSent AndAlso responsableSent) Then
                Ret.Success = True
                Ret.SuccessMessage = trans.Translate("Proccess execute successfully.")
                Return True
            Else
                ' The branches exclude each other, so when both senders fail only the HHRR warning
                ' is set.
                If (Not hhrrSent) Then
                    Ret.WarningMessage = trans.Translate("Process execute with errors on HHRR notification.")
                ElseIf (Not responsableSent) Then
                    Ret.WarningMessage = trans.Translate("Process execute with errors on Responsable notification.")
                End If
                Ret.Success = False
                Return False
            End If

        Catch ex As Exception
            Ret.Success = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends each responsable one mail, one notice and one notice-user link listing their team
    ''' members whose requests still wait for responsable validation. It returns False at the first
    ''' failed insert.
    ''' </summary>
    Private Shared Function SendPendingHolidaysResponsable(data As DataManager, conf As DataManager, t As Translator, link As String, ByRef Ret As ProcessHelper) As Boolean
        Dim UserId As String = ""
        Dim UserMail As String = ""
        Dim builder As StringBuilder = New StringBuilder()
        Dim employeeName = ""
        Try


            ' Groups every status 2 request by the employee's ResponsableId. The totals column
            ' counts the team's pending requests of all types and is used only in the notice text.
            Dim ResponsablesTable As DataTable = data.DataTable("select distinct e.ResponsableId, count(RegId) as totals from Employees_Holidays eh 
                                                            inner join Employees e on e.EmployeeId=eh.EmployeeId 
                                                            where eh.StatusId=2 group by e.ResponsableId")
            For Each ResponsableRow As DataRow In ResponsablesTable.Rows


                ' Employees without a responsable fall into a group with a blank ResponsableId,
                ' which is skipped.
                If IsBlank(ResponsableRow("ResponsableId")) Then
                    Continue For
                End If

                ' Returns one row per employee of this responsable whose pending request has a
                ' type needing responsable validation and no responsable answer yet. In the dates
                ' column, FOR XML PATH concatenates ", " plus each date in style 106 (day, short
                ' month, year), and SUBSTRING from position 2 drops the leading comma and keeps at
                ' most 1000 characters.
                Dim PendingEmployeesTable As DataTable = data.DataTable($"select distinct FullName, SUBSTRING(
	                                                    (SELECT  ', ' + CONVERT(nvarchar, date, 106) as [text()] 
	                                                    FROM Employees_Holidays eh1 
	                                                    inner join Holidays_Types ht on ht.[Type] = eh1.[Type]
	                                                    inner join Employees e on e.EmployeeId=eh1.EmployeeId 
	                                                    where eh1.StatusId=2 and e.ResponsableId={ResponsableRow("ResponsableId")} and eh1.EmployeeId = eh2.EmployeeId  and ht.ResponsableValidation = 1
	                                                    FOR XML PATH ('')), 2, 1000) as dates,
	                                                    (select count(*) 
		                                                    from Employees_Holidays eh3 
		                                                    left join Employees on eh3.EmployeeId=Employees.EmployeeId
		                                                    inner join Holidays_Types ht on ht.[Type] = eh3.[Type]
		                                                    where eh3.StatusId=2 and Employees.ResponsableId={ResponsableRow("ResponsableId")} and ht.ResponsableValidation = 1) as total 
                                                    from Employees_Holidays eh2 
                                                    inner join Employees e on e.EmployeeId=eh2.EmployeeId 
                                                    inner join Holidays_Types ht on ht.[Type] = eh2.[Type]
                                                    where eh2.StatusId=2 and e.ResponsableId={ResponsableRow("ResponsableId")} and ht.ResponsableValidation = 1 and eh2.ResponsableValidated is null")
                ' The builder is shared across loop iterations, so it is cleared to keep one
                ' responsable's list out of the next mail.
                builder.Clear()


                For Each PendingEmployeeRow As DataRow In PendingEmployeesTable.Rows
                    ' employeeName ends holding the last listed employee, and it is used only when
                    ' exactly one employee row exists.
                    builder.AppendLine("<p style='color:#2a968b; font-weight:600;' class='callout'>" & PendingEmployeeRow("FullName") & ":  " & PendingEmployeeRow("dates") & "</p>")
                    employeeName = PendingEmployeeRow("FullName")
                Next
                ' The responsable's mail address and user Id come from the configuration
                ' database's AspNetUsers row whose Reference equals ResponsableId.
                UserMail = conf.GetValue($"select email from AspNetUsers where Reference = {ResponsableRow("ResponsableId")}")
                UserId = conf.GetValue(String.Format("select Id from AspNetUsers where Reference=" & ResponsableRow("ResponsableId")))
                'Generate Mail
                Dim omail = New EntityObject("sysOutboxMail", Ret.ConfToken)
                omail("FromName") = "Info Brasafen"
                ' The sender address is the From value of the application's
                ' system.net/mailSettings/smtp section, and it is checked for blank before
                ' anything is inserted.
                omail("FromEmail") = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp").From.ToString()
                omail("To") = UserMail
                omail("Subject") = t.Translate("Brasafen - pendding holiday-absences validations")
                omail("Body") = "<h1 style='color:#1d92e5'>Brasafen</span> by <span style='color:#2DB7B0'>flexy</span>go</h1> 
                            <br><p>" & t.Translate("You have received this email because the following employees have holidays or absences requests pending approval") & "</p>" & builder.ToString() & link
                omail("UserId") = UserId
                omail("SendDate") = Date.Now
                omail("Status") = 1
                ' The mail object is always built, but nothing is written unless there is at least
                ' one pending employee, a recipient address and a sender address. A responsable
                ' who fails these checks is skipped silently.
                If PendingEmployeesTable.Rows.Count > 0 AndAlso Not IsBlank(UserMail) _
                   AndAlso Not IsBlank(omail.Item("FromEmail")) Then

                    If omail.Insert(True) Then
                        'Generate notice to corresponding user

                        Dim notice = New EntityObject("sysNotice", Ret.ConfToken)
                        notice("Title") = t.Translate("You have team holidays-absences pending approval")
                        ' Pieces are concatenated with no extra separators. For 2 employee rows
                        ' and totals 5, the parts are "2", " employees have ", "5", "
                        ' holidays-absences " and " pending approval".
                        notice("Message") = PendingEmployeesTable.Rows.Count & IIf(PendingEmployeesTable.Rows.Count = 1, employeeName & t.Translate(" has "), t.Translate(" employees have ")) & ResponsableRow("totals") & IIf(PendingEmployeesTable.Rows.Count = 1, t.Translate(" holiday-absence "), t.Translate(" holidays-absences ")) & t.Translate(" pending approval")
                        notice("ReminderTime") = Date.Now
                        notice("AllUsers") = "false"
                        notice("MethodName") = "app"
                        notice("TypeId") = "page"
                        notice("PageTypeId") = "list"
                        notice("PageName") = "emp_InitPage"
                        notice("TargetId") = "current"
                        ' The notice expires seven days after it is created.
                        notice("ExpiryTime") = Date.Now.AddDays(7)
                        notice("InsertDate") = Date.Now
                        If notice.Insert(True) Then
                            'Create noticeUser
                            Dim noticeUser = New EntityObject("sysNoticeUser", Ret.ConfToken)
                            ' NoticeId is read from the notice after its Insert, so the link row
                            ' points at the notice just written.
                            noticeUser("NoticeId") = notice("NoticeId")
                            noticeUser("UserId") = UserId
                            ' Returning here leaves the mail and notice already inserted for this
                            ' responsable, and later responsables get nothing.
                            If Not noticeUser.Insert(True) Then
                                Ret.LastException = noticeUser.LastException
                                Ret.Success = False
                                Return False
                            End If
                        Else
                            Ret.LastException = notice.LastException
                            Ret.Success = False
                            Return False
                        End If
                    Else
                        Ret.LastException = omail.LastException
                        Ret.Success = False
                        Return False
                    End If
                End If
            Next
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            ' Both DataManagers belong to the caller, SolicitedHolidays, yet they are closed here
            ' when this method ends.
            If data IsNot Nothing Then
                data.Close()
            End If
            If conf IsNot Nothing Then
                conf.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For every AspNetUsers row with RoleId hresources, sends the same list of requests awaiting
    ''' HHRR validation as a mail, a notice and a notice-user link. The steps match the responsable
    ''' sender.
    ''' </summary>
    Public Shared Function SendPendingHolidaysNotificationsToHHRR(data As DataManager, conf As DataManager, t As Translator, link As String, ByRef Ret As ProcessHelper) As Boolean
        Dim HHRRId As String = ""
        Dim HHRRMail As String = ""
        Dim builder As StringBuilder = New StringBuilder()
        Try
            ' HHRR recipients are found by role in the configuration database, not by any link to
            ' employees, so every such user sees the same list.
            Dim HHRRTable As DataTable = conf.DataTable("select Email, Id from AspNetUsers where RoleId  = 'hresources'")
            For Each HHRRRow As DataRow In HHRRTable.Rows

                ' A pending request is listed when its type needs HHRR validation and either the
                ' type also needs responsable validation and the responsable has approved
                ' (ResponsableValidated = 1), or the type needs no responsable validation. The
                ' dates column uses the same FOR XML PATH concatenation as the responsable query.
                Dim PendingEmployeesTable As DataTable = data.DataTable("select distinct FullName, SUBSTRING(
                    (SELECT  ', ' + CONVERT(nvarchar, date, 106) as [text()] 
                    from Employees_Holidays eh1 
                    inner join Employees e on e.EmployeeId=eh1.EmployeeId 
                    inner join Holidays_Types ht on ht.[Type] = eh1.[Type]
                    where eh1.StatusId=2  and eh1.EmployeeId = eh2.EmployeeId AND (HT.HHRRValidation = 1 and ((HT.ResponsableValidation = 1 and eh1.ResponsableValidated=1) or (HT.ResponsableValidation = 0)))
                    FOR XML PATH ('')), 2, 1000) as dates
                    ,(select count(*) from Employees_Holidays eh3 
                    left join Employees on eh3.EmployeeId=Employees.EmployeeId
                    inner join Holidays_Types ht on eh3.[Type] = ht.[Type]
                    where eh3.StatusId=2 AND (HT.HHRRValidation = 1 and ((HT.ResponsableValidation = 1 and eh2.ResponsableValidated=1) or (HT.ResponsableValidation = 0)))
                    ) as total
                    from Employees_Holidays eh2 
                    inner join Employees e on e.EmployeeId=eh2.EmployeeId 
                    inner join Holidays_Types ht on eh2.[Type] = ht.[Type]
                    where eh2.StatusId=2 AND (HT.HHRRValidation = 1 and ((HT.ResponsableValidation = 1 and eh2.ResponsableValidated=1) or (HT.ResponsableValidation = 0)))")
                builder.Clear()


                For Each PendingEmployeeRow As DataRow In PendingEmployeesTable.Rows
                    builder.AppendLine("<p style='color:#2a968b; font-weight:600;' class='callout'>" & PendingEmployeeRow("FullName") & ":  " & PendingEmployeeRow("dates") & "</p>")
                Next
                ' The user Id and Email are taken directly from the role query's row.
                HHRRId = HHRRRow("Id")
                HHRRMail = HHRRRow("Email")
                'Generate Mail
                Dim omail = New EntityObject("sysOutboxMail", Ret.ConfToken)
                omail("FromName") = "Info Brasafen"
                omail("FromEmail") = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp").From.ToString()
                omail("To") = HHRRMail
                omail("Subject") = t.Translate("Brasafen - pendding holiday-absences validations")
                omail("Body") = "<h1 style='color:#1d92e5'>Brasafen</span> by <span style='color:#2DB7B0'>flexy</span>go</h1> 
                            <br><p>" & t.Translate("You have received this email because the following employees have holidays or absences requests pending approval") & "</p>" & builder.ToString() & link
                omail("UserId") = HHRRId
                omail("SendDate") = Date.Now
                omail("Status") = 1
                ' The same three conditions as for responsables gate the inserts: at least one
                ' employee row, a recipient address and a sender address.
                If PendingEmployeesTable.Rows.Count > 0 AndAlso Not IsBlank(HHRRMail) _
                   AndAlso Not IsBlank(omail.Item("FromEmail")) Then

                    If omail.Insert(True) Then
                        'Generate notice to corresponding user

                        Dim notice = New EntityObject("sysNotice", Ret.ConfToken)
                        notice("Title") = t.Translate("Employees holidays pending approval")
                        notice("Message") = t.Translate("Pending holidays to approval ")
                        notice("ReminderTime") = Date.Now
                        notice("AllUsers") = "false"
                        notice("MethodName") = "app"
                        notice("TypeId") = "page"
                        notice("PageTypeId") = "list"
                        notice("PageName") = "emp_InitPage"
                        notice("TargetId") = "current"
                        notice("ExpiryTime") = Date.Now.AddDays(7)
                        notice("InsertDate") = Date.Now
                        ' Unlike the responsable notice, the message is a fixed translated text
                        ' with no counts.
                        If notice.Insert(True) Then
                            'Create noticeUser
                            Dim noticeUser = New EntityObject("sysNoticeUser", Ret.ConfToken)
                            noticeUser("NoticeId") = notice("NoticeId")
                            noticeUser("UserId") = HHRRId
                            If Not noticeUser.Insert(True) Then
                                Ret.LastException = noticeUser.LastException
                                Ret.Success = False
                                Return False
                            End If
                        Else
                            Ret.LastException = notice.LastException
                            Ret.Success = False
                            Return False
                        End If
                    Else
                        Ret.LastException = omail.LastException
                        Ret.Success = False
                        Return False
                    End If
                End If
            Next
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            ' As in the responsable sender, the caller's DataManagers are closed here.
            If data IsNot Nothing Then
                data.Close()
            End If
            If conf IsNot Nothing Then
                conf.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Records one validator's answer on a single request, sets the resulting status, stores or
    ''' clears the deny reason, saves the request and mails the employee.
    ''' </summary>
    Public Shared Function ValidationHoliday(RegId As Integer, Validation As Boolean, ValidationType As Integer, ByRef Ret As ProcessHelper, Optional Reason As Object = "") As Boolean
        Try

            Dim trans As New Translator()
            Dim CurrentReference = Ret.ConfToken.UserSecurity.Reference.ToString()

            ' The request is loaded by RegId, and CanUpdate on that entity is the permission
            ' check.
            Dim holiday As EntityObject = New EntityObject("emp_Employee_Holiday", "Employees_Holidays.RegId = " & RegId, Ret.ConfToken)
            If (holiday.CanUpdate) Then
                holiday = UpdateHolidayStatus(ValidationType, Validation, CurrentReference, holiday)
                ' HHRR answers use HHRRDenyReason; any other ValidationType uses DenyReason.
                Dim ReasonField = If(ValidationType = 1, "HHRRDenyReason", "DenyReason") ' the reason of the one who validates
                ' A reason is kept only when the request ends up denied and Reason is not the
                ' literal "DefaultValue", and a blank reason is stored as DBNull. In every other
                ' case the field is cleared, so approving a request wipes that validator's earlier
                ' reason.
                If holiday.Item("StatusId") = 3 AndAlso Reason <> "DefaultValue" Then
                    holiday.Item(ReasonField) = If(IsBlank(Reason), DBNull.Value, Reason)
                Else
                    holiday.Item(ReasonField) = DBNull.Value
                End If
                ' A failed update is reported through the entity's LastException, and no mail is
                ' sent.
                If holiday.Update(True) Then
                    ' A mail failure does not undo the saved update; the method still returns True
                    ' with a warning message.
                    If SendChangeStatusMail(holiday.Item("EmployeeId").ToString(), Ret) Then
                        Ret.SuccessMessage = "Mail sent"
                    Else
                        Ret.SuccessMessage = trans.Translate("Status changed, but Error ocurred sending mail.", eTranslation_Areas.WebServer)
                    End If
                    Ret.Success = True
                    Return True
                End If
                Ret.Success = False
                Ret.LastException = holiday.LastException
                Return False
            End If

            Ret.Success = False
            Ret.LastException = New ArgumentException("Insuficient permissions to do this action")
            Return False
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies one validator's answer to the holiday entity and recomputes StatusId, without
    ''' saving; callers call Update themselves. Exceptions are rethrown, and the DataManager it
    ''' opens is closed in Finally.
    ''' </summary>
    Private Shared Function UpdateHolidayStatus(ValidationType As Integer, Validation As Boolean, currentReference As String, Entity As EntityObject) As EntityObject
        Dim Data = New DataManager("DataConnectionString")
        Try
            ' These two flags on the holiday type say whether HHRR and responsable validation are
            ' required for it.
            Dim holidayHHRRValidation = Data.GetValue($"SELECT HHRRValidation FROM Holidays_Types WHERE [Type] = {Entity.Item("Type")}")
            Dim holidayResponsableValidation = Data.GetValue($"SELECT ResponsableValidation FROM Holidays_Types WHERE [Type] = {Entity.Item("Type")}")
            Dim isApprovedByHHRR = False
            Dim isApprovedByResponsable = False

            ' Only ValidationType 1 or 0 records an answer, an approver and a date; any other
            ' value still stamps UpdateBy and LastUpdate and recomputes the status.
            If (ValidationType = 1) Then
                Entity.Item("HHRRValidated") = Validation
                Entity.Item("HHRRApprovedBy") = currentReference
                Entity.Item("HHRRApprovedDate") = Date.Now
            ElseIf (ValidationType = 0) Then
                Entity.Item("ResponsableValidated") = Validation
                Entity.Item("ApprovedBy") = currentReference
                Entity.Item("ApprovedDate") = Date.Now
            End If

            Entity.Item("UpdateBy") = currentReference
            Entity.Item("LastUpdate") = Date.Now


            ' A blank answer counts as not approved. Denial is tested separately below, so "not
            ' answered" and "answered False" are kept apart.
            If (Not IsBlank(Entity.Item("HHRRValidated"))) Then
                isApprovedByHHRR = Entity.Item("HHRRValidated")
            End If

            If (Not IsBlank(Entity.Item("ResponsableValidated"))) Then
                isApprovedByResponsable = Entity.Item("ResponsableValidated")
            End If

            ' Approval is checked first: each required validation must be True, and a step the
            ' type does not require counts as met. Otherwise, any recorded False answer denies the
            ' request; otherwise it stays pending. For a type needing both: responsable True with
            ' HHRR blank gives 2, adding HHRR True gives 1, and HHRR False gives 3.
            If ((isApprovedByHHRR OrElse Not holidayHHRRValidation) AndAlso (isApprovedByResponsable OrElse Not holidayResponsableValidation)) Then
                'cambio estado a Aprobado
                Entity.Item("StatusId") = 1
            ElseIf ((Not IsBlank(Entity.Item("HHRRValidated")) AndAlso Not Entity.Item("HHRRValidated")) OrElse (Not IsBlank(Entity.Item("ResponsableValidated")) AndAlso Not Entity.Item("ResponsableValidated"))) Then
                'cambio estado a Denegado
                Entity.Item("StatusId") = 3
            Else
                'Dejo pendiente de aprobación
                Entity.Item("StatusId") = 2
            End If

            Return Entity
        Catch ex As Exception
            Throw
        Finally
            If Data IsNot Nothing Then
                Data.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes an outbox mail, a notice and a notice-user link telling the employee whose
    ''' AspNetUsers Reference matches EmployeeId that their holiday status changed. It returns True
    ''' only when all three inserts succeed.
    ''' </summary>
    Private Shared Function SendChangeStatusMail(EmployeeId As String, ByRef Ret As ProcessHelper) As Boolean

        Dim link = ""
        Dim trans As New Translator()
        Dim conf As New DataManager("ConfConnectionString")
        Dim appData As DataManager = New DataManager("DataConnectionString")
        Dim Id
        Dim Mail
        ' The footer link comes from the same pathApplication setting as the reminder footer, with
        ' a different translated text.
        Dim path = appData.GetValue("select Content from Settings where IdSettings='pathApplication'")
        If (Util.IsBlank(path)) Then
            link = "<p><b>" + trans.Translate("Changes on holiday status", eTranslation_Areas.WebServer) + "</b></p>"
        Else
            link = "<a href='" & path & "'><b>" & trans.Translate("Changes on holiday status", eTranslation_Areas.WebServer) & "</b></a>"
        End If

        ' If several users share the Reference, the last row wins. With no row, Id and Mail stay
        ' Nothing and no mail is written.
        Dim dtEmployee As DataTable = conf.DataTable($"select Id, Email from AspNetUsers where Reference={EmployeeId}")
        For Each row As DataRow In dtEmployee.Rows
            Id = row("Id")
            Mail = row("Email")
        Next
        ' Both DataManagers are closed before the entity inserts, since only the lookups above use
        ' them.
        conf.Close()
        appData.Close()

        Dim Outboxmail = New EntityObject("sysOutboxMail", Ret.ConfToken)
        Outboxmail("FromName") = "Info Brasafen"
        Outboxmail("FromEmail") = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp").From.ToString()
        Outboxmail("To") = Mail
        Outboxmail("Subject") = trans.Translate("Brasafen - Changes on your holidays status")
        Outboxmail("Body") = "<h1 style='color:#1d92e5'>Brasafen</span><span style='color: black;font-size: smaller;'>by </span><span style='color:#2DB7B0'>flexy</span><span style='color:black'>Go</span></h1>
                                            <br><p>" + trans.Translate("You have received this email because your holidays status has changed, please check it.", eTranslation_Areas.WebServer) + "</p>" + link
        Outboxmail("UserId") = Id
        Outboxmail("SendDate") = Date.Now
        Outboxmail("Status") = 1

        ' AndAlso short-circuits, so Insert runs only when both addresses are present. Any false
        ' condition falls through to return False, which callers report as a mail error.
        If Not IsBlank(Mail) _
              AndAlso Not IsBlank(Outboxmail.Item("FromEmail")) _
              AndAlso Outboxmail.Insert(True) Then
            'Generate notice to corresponding user

            Dim notice = New EntityObject("sysNotice", Ret.ConfToken)
            notice("Title") = trans.Translate("Changes on holiday status", eTranslation_Areas.WebServer)
            notice("Message") = trans.Translate("Please check the changes on your holidays.", eTranslation_Areas.WebServer)
            notice("ReminderTime") = Date.Now
            notice("AllUsers") = "false"
            notice("MethodName") = "app"
            notice("TypeId") = "page"
            notice("PageTypeId") = "list"
            ' The notice opens the page with this fixed identifier rather than the initial page
            ' used in reminders.
            notice("PageName") = "977664E3-F790-4BAB-861C-607CA1424A3C"
            notice("TargetId") = "current"
            notice("ExpiryTime") = Date.Now.AddDays(7)
            notice("InsertDate") = Date.Now
            ' As in the reminder senders, the link row takes the NoticeId read after the notice's
            ' Insert.
            If notice.Insert(True) Then
                Dim noticeUser = New EntityObject("sysNoticeUser", Ret.ConfToken)
                noticeUser("NoticeId") = notice.Item("NoticeId")
                noticeUser("UserId") = Id
                If Not noticeUser.Insert(True) Then
                    Ret.LastException = noticeUser.LastException
                    Ret.Success = False
                    Return False
                End If
            Else
                Ret.LastException = notice.LastException
                Ret.Success = False
                Return False
            End If
            Ret.Success = True
            Return True
        End If
        ' Reached when there is no recipient address, no sender address, or the mail insert fails.
        ' Ret is left untouched here.
        Return False

    End Function

End Class
