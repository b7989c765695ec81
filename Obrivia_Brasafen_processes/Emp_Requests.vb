Imports Newtonsoft.Json
Imports OBRIVIA
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Objects

''' <summary>
''' Shared routines for the life of an employee request: inserting it, attaching actions to it,
''' moving it between statuses, and queueing outbox mails and in-app notices about each step.
''' </summary>
Public Class Emp_Requests

    ''' <summary>
    ''' Checks insert permission and runs pEmp_InsertRequest with the entity's fields. It then reads
    ''' back the new id and may queue script that opens the actions list. If the affected employee
    ''' has a responsible, it queues a mail and a notice to that person; otherwise it sets the
    ''' request to approved. It returns True only when every step after the insert succeeds.
    ''' </summary>
    Public Shared Function InsertRequest(Entity As EntityObject, ByVal Ret As Processing.ProcessManager.ProcessHelper) As Boolean
        ' The data connection holds Requests and Employees. The configuration connection on the
        ' next lines holds the outbox, notices and aspNetUsers. The Finally block closes both on
        ' every path, early returns included.
        Dim dbMng = New OBRIVIA.Data.DataManager("DataConnectionString")
        Dim trn = New OBRIVIA.Localization.Translator
        Dim dbMngConfig = New OBRIVIA.Data.DataManager("ConfConnectionString")

        Try
            ' A permission failure returns False with only LastException set; Ret.Success is left
            ' as the caller passed it.
            If Not Entity.CanInsert Then
                Ret.LastException = New Exceptions.LocalizedException("You do Not have enough credentials to insert this Object.", Exceptions.LocalizedException.SeverityTypes.Exception)
                Return False
            End If


            ' CLng throws when RequestType is blank or not numeric, and the Catch turns that into
            ' a failed result. Only the LoadActions column of this row is read, after the insert.
            Dim requestType As New EntityObject("emp_Request_Type", "TypeId = " & CLng(Entity("RequestType")), Ret.ConfToken, dbMng)

            ' The keys are passed by name to the stored procedure. The audit fields are sent
            ' exactly as they stand on the entity.
            Dim parameters = New BaseCollection
            parameters.Add("RequestType", Entity("RequestType"))
            parameters.Add("StatusId", Entity("StatusId"))
            parameters.Add("Deadline", Entity("Deadline"))
            parameters.Add("ExistingUser", Entity("ExistingUser"))
            parameters.Add("ReceiverEmployeeId", Entity("ReceiverEmployeeId"))
            parameters.Add("Name", Entity("Name"))
            parameters.Add("Area", Entity("Area"))
            parameters.Add("Department", Entity("Department"))
            parameters.Add("Observations", Entity("Observations"))

            parameters.Add("InsertedBy", Entity("InsertedBy"))
            parameters.Add("UpdatedBy", Entity("UpdatedBy"))
            parameters.Add("Inserted", Entity("Inserted"))
            parameters.Add("LastUpdate", Entity("LastUpdate"))


            If dbMng.ExecuteStored("pEmp_InsertRequest", parameters) Then

                Dim requestId = CInt(parameters("RequestId")) ' the procedure answers the new request's id
                If CBool(requestType("LoadActions")) Then
                    ' The script opens a modal list filtered by the request's area and passes the
                    ' new id as a default. For example, Area 3 and RequestId 57 give the filter
                    ' 'Areas.Area=3' and defaults {'RequestId':'57'}.
                    Ret.JSCode = "obrivia.nav.openPage('list','emp_Requests_Types_Actions_Areas','Areas.Area=" & Entity("Area") & "',`{'RequestId':'" & requestId & "'}`,'modal600x500', true, null);"
                End If

                ' The employee concerned is the receiver when one is set, otherwise the inserter.
                ' ChangeStatusRequest picks its user by the same rule.
                Dim user As Integer
                ' Send mail
                If Not Util.IsBlank(Entity("ReceiverEmployeeId")) Then
                    user = CInt(Entity("ReceiverEmployeeId"))
                Else
                    user = CInt(Entity("InsertedBy"))
                End If
                ' The full name is used in both the mail body and the notice message.
                Dim employeeName As String = CStr(dbMng.GetValue(String.Format("Select FullName from Employees where EmployeeId={0}", user), "FullName"))

                ' A blank ResponsableId sends the request straight to approved further down. A
                ' filled one triggers the mail and notice to that responsible.
                Dim respId = dbMng.GetValue(String.Format("Select ResponsableId from Employees where EmployeeId={0}", user), "ResponsableId")

                'Envio de mail: comprueba si el usuario que sube la request tiene responsable.
                If Not Util.IsBlank(respId) Then

                    ' Both entities go through the configuration connection, so they are written
                    ' there and not beside the request.
                    Dim notice As New EntityObject("sysNotice", Ret.ConfToken, dbMngConfig)
                    Dim outBox As New EntityObject("sysOutboxMail", Ret.ConfToken, dbMngConfig)
                    Dim pageUrl = URL.GeObjecttUrlByName("emp_InitPage")

                    ' Substring(1) drops the first character of the page URL before it is joined
                    ' to AppFullPath. An empty URL would throw here.
                    Dim href As String = Ret.ConfToken.AppFullPath + pageUrl.Substring(1)
                    outBox("Subject") = trn.Translate("You have a request pending approval")

                    ' The mail goes to the responsible's address taken from the Employees table.
                    outBox("To") = dbMng.GetValue(String.Format("select mail from employees where EmployeeId={0}", respId), Nothing)

                    ' The sender address is read late-bound from the smtp section of the
                    ' application configuration.
                    outBox("FromEmail") = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp").[From].ToString()
                    outBox("FromName") = "Brasafen"

                    ' The body places the employee name between two translated fragments and ends
                    ' with a link to the initial page.
                    outBox("Body") = "<h1 style='color:#1d92e5'>Brasafen</span> by <span style='color:#2DB7B0'>flexy</span>go</h1> 
                            <br>  <span>" & trn.Translate("You have received this email because ") & employeeName &
                        trn.Translate(" has made a request") &
                       "</span>
                               <div class='txt-info'><a href='" & href & "'>Ir a Brasafen </a></div>"

                    ' ObjectName and ObjectWhere tie the queued mail to the request row, for
                    ' example "Requests.RequestId=57".
                    outBox("Status") = 1
                    outBox("ObjectName") = "emp_Request"
                    outBox("ObjectWhere") = "Requests.RequestId=" & requestId


                    ' The notice is visible for seven days from now. It is addressed to chosen
                    ' users only, through the sysNoticeUser row added below.
                    notice("Title") = trn.Translate("Request pending approval")
                    notice("Message") = employeeName & trn.Translate(" has made a request")
                    notice("ReminderTime") = DateTime.Now
                    notice("ExpiryTime") = DateTime.Now.AddDays(7)
                    notice("AllUsers") = "false"
                    notice("AllUsersIsSent") = "false"
                    notice("MethodName") = "app"
                    notice("TypeId") = "object"
                    notice("PageName") = "emp_InitPage"
                    notice("TargetId") = "current"
                    notice("InsertDate") = Date.Now

                    ' The steps run in order: outbox mail, then notice, then notice-user link. A
                    ' failure at any step returns False with that entity's exception. The request
                    ' row and earlier inserts stay in place, since nothing here undoes them.
                    If outBox.Insert(True) Then


                        ' NoticeId is read from the notice after this insert and copied into the
                        ' link row.
                        If notice.Insert(True) Then
                            Dim noticeuser = New EntityObject("sysNoticeUser", Ret.ConfToken, dbMngConfig)

                            ' The responsible's employee id matches aspNetUsers.reference, and
                            ' this yields the login id the notice is attached to.
                            Dim userId = dbMngConfig.GetValue(String.Format("select id from aspNetUsers where reference={0}", respId), Nothing)

                            noticeuser("NoticeId") = notice("NoticeId")
                            noticeuser("UserId") = userId

                            If Not noticeuser.InsertProcess(noticeuser.TableName) Then
                                Ret.Success = False
                                Ret.LastException = noticeuser.LastException
                                Return False
                            End If

                        Else
                            Ret.Success = False
                            Ret.LastException = notice.LastException
                            Return False
                        End If

                    Else
                        Ret.Success = False
                        Ret.LastException = outBox.LastException
                        Return False
                    End If

                Else 'Si no tiene responsable la request pasa automaticaemnet a approved
                    ' With no responsible, no mail or notice is queued. The success message below
                    ' still says the request is pending validation.
                    dbMng.ExecuteSql("Update Requests set StatusId = 'approved' where RequestId =  " & requestId)
                End If


            Else
            ' When the procedure reports failure, the caller sees Success True with a warning
            ' message, but the function returns False.
            Ret.Success = True
                Ret.WarningMessage = trn.Translate("Error inserting request")
                Return False
            End If

            Ret.Success = True
            Ret.SuccessMessage = trn.Translate("Request pending validation")

            Return True
    Catch ex As System.Exception
            ' Any exception, including the CInt/CLng conversions above, ends here with Success
            ' False and the exception kept.
            Ret.Success = False
            Ret.LastException = ex
        Return False
    Finally
            If dbMng IsNot Nothing Then
                dbMng.Close()
            End If
            If dbMngConfig IsNot Nothing Then
                dbMngConfig.Close()
            End If

        End Try
    End Function



    ''' <summary>
    ''' Actions is expected as a comma-separated string of action ids, for example "4,7,9". Each id
    ''' becomes a row of a one-column table, which is sent with RequestId and Area to
    ''' pEmp_InsertActions.
    ''' </summary>
    Public Shared Function AddActions(Entity As EntityObject, ByVal Ret As Processing.ProcessManager.ProcessHelper, Actions As Object) As Boolean
        Dim dbMng = New OBRIVIA.Data.DataManager("DataConnectionString")
        Dim trn = New OBRIVIA.Localization.Translator

        Try
            If Not Util.IsBlank(Actions) Then
                ' Split is late-bound on an Object, so a non-string value fails at run time. An
                ' empty entry such as in "4,,7" makes Convert.ToInt32 throw, and the Catch reports
                ' it.
                Dim actions_Array As String() = Actions.Split(","c)
                Dim actions_Table As New DataTable
                ' The table has a single integer ActionId column. The procedure receives this
                ' shape as its Actions parameter.
                actions_Table.Columns.Add("ActionId", GetType(Integer))
                For Each act As String In actions_Array
                    actions_Table.Rows.Add(Convert.ToInt32(act))
                Next


                Dim parameters = New BaseCollection
                parameters.Add("RequestId", Entity("RequestId"))
                parameters.Add("Area", Entity("Area"))
                parameters.Add("Actions", actions_Table)

                If dbMng.ExecuteStored("pEmp_InsertActions", parameters) Then

                    Ret.Success = True
                    Ret.SuccessMessage = trn.Translate("Actions added")
                    Return True

                Else
                    ' As in InsertRequest, a procedure failure leaves Success True with a warning
                    ' and returns False.
                    Ret.Success = True
                    Ret.WarningMessage = trn.Translate("Error inserting actions")
                    Return False
                End If
            Else
                ' Blank input is a warning rather than an error, and nothing is written.
                Ret.Success = True
                Ret.WarningMessage = trn.Translate("No actions selected")
                Return False
            End If

        Catch ex As System.Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If dbMng IsNot Nothing Then
                dbMng.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Validates the requested transition and who may approve it. It then stores the new status
    ''' with the reply comments and sends the mails and notices that status calls for. Statuses
    ''' handled: managed, reopen, approved, denied.
    ''' </summary>
    Public Shared Function ChangeStatusRequest(Entity As EntityObject, ByVal Ret As Processing.ProcessManager.ProcessHelper, ByVal NewStatus As String, ByVal replyComments As String) As Boolean

        Dim dbMng = New OBRIVIA.Data.DataManager("DataConnectionString")
        Dim trn = New OBRIVIA.Localization.Translator

        Try
            ' The gate here is the entity's view permission.
            If Not Entity.CanView Then
                Ret.LastException = New Exceptions.LocalizedException("You do Not have enough credentials to update this Object.", Exceptions.LocalizedException.SeverityTypes.Exception)
                Return False
            End If


            'Check if current user address the request: if yes chnage status, if not, if its admin do it as well
            Dim user As Integer
            If Not Util.IsBlank(Entity("ReceiverEmployeeId")) Then
                user = CInt(Entity("ReceiverEmployeeId"))
            Else
                user = CInt(Entity("InsertedBy"))
            End If
            ' The employee's responsible is compared below with the current user's reference to
            ' decide who may approve.
            Dim respId = dbMng.GetValue(String.Format("Select ResponsableId from Employees where EmployeeId={0}", user), "ResponsableId")
            ' managed is allowed only from approved or managed, and reopen only from managed. For
            ' example, a pending request asked to become managed gets the warning and stays
            ' unchanged.
            If NewStatus = "managed" AndAlso Entity("StatusId") <> "approved" AndAlso Entity("StatusId") <> "managed" Then
                Ret.Success = True
                Ret.WarningMessage = trn.Translate("Request is not accepted")
                Return False
            ElseIf NewStatus = "reopen" AndAlso Entity("StatusId") <> "managed" Then
                Ret.Success = True
                Ret.WarningMessage = trn.Translate("Request is not managed")
                Return False
            ElseIf NewStatus = "approved" AndAlso respId <> Entity.ConfToken.UserSecurity.DefaultVars("currentReference") AndAlso Entity.ConfToken.UserSecurity.DefaultVars("currentRoleId") <> "admins" Then
                Ret.LastException = New Exceptions.LocalizedException("You do Not have enough credentials to update this Object.", Exceptions.LocalizedException.SeverityTypes.Exception)
                Return False
            End If


            ' reopen is stored as approved, so a reopened request can be managed again: managed,
            ' then reopen, gives approved.
            Entity("StatusId") = IIf(NewStatus = "reopen", "approved", NewStatus)
            Entity("replyComments") = replyComments
            ' If the update fails, the entity's own exception is returned after this block.
            If Entity.UpdateProcess() Then

                'En caso de aprobar y notificar a una diferente a la que realizó la request, mandar correo y notificaciones a las dos.
                If NewStatus = "approved" Then
                    ' Counts the notified rows for this request type that name an employee. A
                    ' Nothing RequestType is sent as DBNull.
                    Dim count As Integer = dbMng.GetValue("SELECT count(*) as Count FROM Requests_Types_Notifieds WHERE RequestType = @RequestType and Not EmployeeId is null", New List(Of System.Data.Common.DbParameter) From {New System.Data.SqlClient.SqlParameter("@RequestType", If(Entity("RequestType"), DBNull.Value))})
                    ' With no such employees, only the affected employee is mailed, and only if a
                    ' mail is on file. Otherwise every address listed for the type is mailed and
                    ' the listed employees get notices.
                    If count = 0 Then


                        ' Send mail
                        Dim mailTo = dbMng.GetValue(String.Format("Select mail from Employees where EmployeeId={0}", user))
                        If Not Util.IsBlank(mailTo) Then
                            SendMail(Entity("RequestId"), "This request has been aproved.", Entity("Observations"), replyComments, mailTo, Ret)

                        End If

                    Else
                        ' Send mail
                        Dim mailTo = dbMng.GetValue("SELECT SUBSTRING((SELECT  ';' + Email AS [text()] FROM Requests_Types_Notifieds WHERE RequestType = @RequestType FOR XML PATH ('')), 2, 1000) AS DDBB", New List(Of System.Data.Common.DbParameter) From {New System.Data.SqlClient.SqlParameter("@RequestType", If(Entity("RequestType"), DBNull.Value))})
                        ' The address list comes from FOR XML PATH joining each Email with a
                        ' leading ';'. SUBSTRING from 2 drops the first separator and keeps at
                        ' most 1000 characters, for example ';a;b' becomes 'a;b'.
                        SendMail(Entity("RequestId"), "Request has been aproved.", Entity("Observations"), replyComments, mailTo, Ret)

                        'send notices
                        SendNoticesForRequestType(Entity, "Request has been aproved.", Entity("Observations"), replyComments, Ret)

                    End If
                ElseIf NewStatus = "denied" Then
                    ' Send mail
                    Dim mailTo = dbMng.GetValue(String.Format("Select mail from Employees where EmployeeId={0}", user))
                    ' Denied and managed mail the affected employee without notices. reopen sends
                    ' nothing.
                    SendMail(Entity("RequestId"), "Request has been denied.", Entity("Observations"), replyComments, mailTo, Ret)
                    Ret.SuccessMessage = trn.Translate("Request denied")
                ElseIf NewStatus = "managed" Then
                    ' Send mail
                    Dim mailTo = dbMng.GetValue(String.Format("Select mail from Employees where EmployeeId={0}", user))
                    SendMail(Entity("RequestId"), "Request has been managed.", Entity("Observations"), replyComments, mailTo, Ret)
                    Ret.SuccessMessage = trn.Translate("Request managed")

                ElseIf NewStatus = "reopen" Then
                    Ret.SuccessMessage = trn.Translate("Request reopened")
                End If


                Ret.Success = Ret.LastException Is Nothing ' a mail or notice that failed leaves its exception
                Return Ret.Success
            End If

            Ret.LastException = Entity.LastException
            Return False

        Catch ex As System.Exception
            ' Exceptions from the mail and notice helpers also land here, since they run inside
            ' this Try.
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If dbMng IsNot Nothing Then
                dbMng.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Builds one notice carrying the translated title and the HTML-encoded observations and reply
    ''' comments, then inserts it. It then links the notice to each employee listed for the
    ''' request's type. Failures are recorded on ret and the loop carries on, so a later failure
    ''' overwrites an earlier exception.
    ''' </summary>
    Public Shared Sub SendNoticesForRequestType(request As EntityObject, title As String, observations As Object, replyComments As Object, ret As Processing.ProcessManager.ProcessHelper)


        Dim trn = New OBRIVIA.Localization.Translator
        ' No data manager is passed. The notice's own DataManager is later used for the
        ' aspNetUsers lookup.
        Dim notice = New EntityObject("sysNotice", ret.ConfToken)
        notice("Title") = trn.Translate(title)
        notice("Message") = "<span>" & trn.Translate(title) & "</span><br/>"

        If Not OBRIVIA.Utilities.General.Util.IsBlank(observations) Then
            ' Observations and comments are HTML-encoded because they are inserted into markup.
            ' The translated labels are not.
            notice("Message") &= "<h3>" & trn.Translate("Observations") & ": </h3> <span>" & System.Net.WebUtility.HtmlEncode(observations) & "</span><br/>"
        End If

        If Not OBRIVIA.Utilities.General.Util.IsBlank(replyComments) Then
            notice("Message") &= "<h3>" & trn.Translate("Reply Comments") & ": </h3> <span>" & System.Net.WebUtility.HtmlEncode(replyComments) & "</span><br/>"
        End If


        ' Same display settings as the notice in InsertRequest: seven days, chosen users only,
        ' opening the initial page.
        notice("ReminderTime") = DateTime.Now
        notice("ExpiryTime") = DateTime.Now.AddDays(7)
        notice("AllUsers") = "false"
        notice("AllUsersIsSent") = "false"
        notice("MethodName") = "app"
        notice("TypeId") = "object"
        notice("PageName") = "emp_InitPage"
        notice("TargetId") = "current"
        notice("InsertDate") = Date.Now

        If notice.Insert(True) Then
            ' The employee list is read through the request's data manager, with DBNull when
            ' RequestType is Nothing.
            Dim table = request.DataManager.DataTable("SELECT EmployeeId FROM Requests_Types_Notifieds WHERE RequestType = @RequestType and Not EmployeeId is null", New List(Of System.Data.Common.DbParameter) From {New System.Data.SqlClient.SqlParameter("@RequestType", If(request("RequestType"), DBNull.Value))})
            For Each row As DataRow In table.Rows
                Dim noticeuser = New EntityObject("sysNoticeUser", ret.ConfToken)
                ' Each listed employee id is mapped to a login id through aspNetUsers.reference.
                Dim userId = notice.DataManager.GetValue(String.Format("select id from aspNetUsers where reference={0}", row("EmployeeId")))

                noticeuser("NoticeId") = notice("NoticeId")
                noticeuser("UserId") = userId

                If Not noticeuser.InsertProcess(noticeuser.TableName) Then
                    ret.Success = False
                    ret.LastException = noticeuser.LastException
                End If
            Next
        Else
            ret.Success = False
            ret.LastException = notice.LastException

        End If

    End Sub


    ''' <summary>
    ''' Queues one outbox mail about a request to mailTo, which may hold several ';'-separated
    ''' addresses. The body has the translated message, the optional encoded observations and reply
    ''' comments, and a link to the initial page. Failure is reported only through ret.
    ''' </summary>
    Public Shared Sub SendMail(RequestId As String, message As String, observations As Object, replyComments As Object, mailTo As String, ret As Processing.ProcessManager.ProcessHelper)

        Dim trn = New OBRIVIA.Localization.Translator
        Dim outBox As New EntityObject("sysOutboxMail", ret.ConfToken)
        Dim pageUrl = URL.GeObjecttUrlByName("emp_InitPage")
        Dim href As String = ret.ConfToken.AppFullPath + pageUrl.Substring(1)
        outBox("Subject") = trn.Translate("Brasafen Request")
        ' The sender is the current user's email from the session defaults, not the configured
        ' smtp sender used in InsertRequest.
        outBox("FromEmail") = ret.ConfToken.UserSecurity.DefaultVars("currentUserEmail")
        outBox("To") = mailTo

        outBox("FromName") = "Brasafen"


        outBox("Body") = "<h1 style='color:#1d92e5'>Brasafen</span> by <span style='color:#2DB7B0'>flexy</span>go</h1>" &
                        "<br>"
        outBox("Body") &= "<span>" & trn.Translate(message) & "</span><br/>"

        If Not OBRIVIA.Utilities.General.Util.IsBlank(observations) Then
            outBox("Body") &= "<h3>" & trn.Translate("Observations") & ": </h3> <span>" & System.Net.WebUtility.HtmlEncode(observations) & "</span><br/><br/>"
        End If

        If Not OBRIVIA.Utilities.General.Util.IsBlank(replyComments) Then
            outBox("Body") &= "<h3>" & trn.Translate("Reply Comments") & ": </h3> <span>" & System.Net.WebUtility.HtmlEncode(replyComments) & "</span><br/><br/>"
        End If

        outBox("Body") &= "<div class='txt-info'><a href='" & href & "'>" & trn.Translate("Go to Brasafen") & "</a></div>"

        outBox("Status") = 1
        outBox("ObjectName") = "emp_Request"
        ' Links the mail to the request row, for example RequestId "57" gives
        ' "Requests.RequestId=57".
        outBox("ObjectWhere") = "Requests.RequestId=" & RequestId

        If Not outBox.Insert(True) Then
            ret.Success = False
            ret.LastException = outBox.LastException
        End If
    End Sub


End Class
