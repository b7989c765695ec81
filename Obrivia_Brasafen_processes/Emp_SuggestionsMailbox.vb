' Runs a suggestions mailbox: a new suggestion alerts human-resources users, and a status change
' alerts the employee who made it. Both paths build the same HTML card from the HTML-encoded title
' and description, with the title linked to the suggestion's view when a link exists. For each
' recipient they queue a sysOutboxMail row, create a sysNotice pointing at the suggestion, and
' bind that notice to the user with a sysNoticeUser row. Each insert runs only after the one
' before it succeeds. The first failed insert returns False with Ret.LastException set, and both
' connections are closed in Finally.
Imports System.Configuration
Imports System.Net
Imports System.Reflection
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Localization
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Utilities
Imports Newtonsoft.Json

Public Class Emp_SuggestionsMailbox

    ''' <summary>
    ''' Checks insert permission, then saves the entity's fields through pEmp_InsertSuggestion.
    ''' Recipients are the distinct AspNetUsers with role hresources or profile HHRR_Profile. A
    ''' recipient row missing either a user name or an email is skipped silently.
    ''' </summary>
    Public Shared Function [NewSuggestion](ByVal Entity As EntityObject, ByVal Ret As ProcessHelper) As Boolean
        Dim DmConf As DataManager = New DataManager("ConfConnectionString")
        Dim DmData As DataManager = New DataManager("DataConnectionString")
        Dim _TR As Translator = New Translator()
        ' Title and description are encoded so user text is shown as text in the mail body rather
        ' than read as HTML.
        Dim _Title As String = WebUtility.HtmlEncode(CStr(Entity("Title")))
        Dim _description As String = WebUtility.HtmlEncode(CStr(Entity("Descrip")))
        Try
            If Not Entity.CanInsert Then
                Ret.LastException = New LocalizedException("You do Not have enough credentials to insert this Object.", LocalizedException.SeverityTypes.Exclamation)
                Return False
            End If

            Dim BaseCol As New General.BaseCollection
            BaseCol.Add("EmployeeId", Entity("EmployeeId"))
            BaseCol.Add("Title", Entity("Title"))
            BaseCol.Add("Descrip", Entity("Descrip"))
            BaseCol.Add("TypeId", Entity("TypeId"))
            BaseCol.Add("StatusId", Entity("StatusId"))
            BaseCol.Add("Public", Entity("Public"))
            BaseCol.Add("Comments", Entity("Comments"))
            BaseCol.Add("CreatedDate", Entity("CreatedDate"))

            If DmData.ExecuteStored("pEmp_InsertSuggestion", BaseCol) Then
                ' The procedure answers the new SuggestionId, which the link and the notice filter name.
                Entity("SuggestionId") = BaseCol("SuggestionId")
                'Send email to HRR
                Dim _Tabel As Data.DataTable = DmConf.DataTable("select distinct Id, Email, UserName, Reference from AspNetUsers
                    where RoleId = 'hresources' or ProfileName = 'HHRR_Profile'")

                ' The view link for emp_Suggestion_Mailbox is filtered by the new SuggestionId.
                ' Its first character is dropped before it is appended to the application's full
                ' path.
                Dim _Link As String = General.URL.GeObjecttUrlByName("23A583D5-9CAE-49C2-94C8-675FAD631D80", "emp_Suggestion_Mailbox", "SuggestionId=" & Entity("SuggestionId"), "")
                Dim _FuLLLink As String = Ret.ConfToken.AppFullPath & _Link.Substring(1)

                Dim description As String
                Dim Title As String

                ' A non-blank link wraps the encoded title in an anchor. Otherwise the title is a
                ' plain heading.
                If General.Util.IsBlank(_FuLLLink) Then
                    Title = "<h3 style='margin-bottom: 20px'>" + _Title + "</h3>"
                Else
                    Title = "<h3 style='margin-bottom: 20px; cursor: pointer;'><a href='" & _FuLLLink & "'>" & _Title & "</a></h3>"
                End If

                description = Title + "<p>" + _description + "</p>"

                ' For each usable recipient, the steps run in order: mail, then notice, then
                ' notice-user link. Only after all three succeed does Continue For move on to the
                ' next recipient.
                For Each _Row As Data.DataRow In _Tabel.Rows
                    If Not General.Util.IsBlank(_Row("UserName")) AndAlso Not General.Util.IsBlank(_Row("Email")) Then
                        Dim EntityMail As EntityObject
                        EntityMail = New EntityObject("sysOutboxMail", Ret.ConfToken)
                        EntityMail("FromName") = "Info Brasafen"
                        ' The sender address is read, late-bound, from the From value of the
                        ' system.net/mailSettings/smtp configuration section.
                        EntityMail("FromEmail") = ConfigurationManager.GetSection("system.net/mailSettings/smtp").From.ToString
                        EntityMail("To") = _Row("Email")
                        EntityMail("Subject") = _TR.Translate("New pendding suggestion.", eTranslation_Areas.Custom)
                        EntityMail("Body") = "<h1 style='color:#1d92e5'>Brasafen</span> <span style='color: black;font-size: smaller;'>by </span> <span style='color:#2DB7B0'>flexy</span><span style='color:black'>Go</span></h1>
                                        <br><p>" & _TR.Translate("You have received this email because there are new suggestions which need your attention.", eTranslation_Areas.Custom) & "</p> 
                                         <div style='padding: 15px;border: 1px solid #ffffff00;width: fit-content;margin: 30px;border-radius: 5px;box-shadow: 2px 2px 5px #999;text-align: justify;'>" & description & "</div>"

                        ' The mail row is tied to the recipient's AspNetUsers Id and queued with
                        ' the current time as SendDate and Status 1.
                        EntityMail("UserId") = _Row("Id")
                        EntityMail("SendDate") = Date.Now
                        EntityMail("Status") = 1

                        If EntityMail.InsertProcess(EntityMail.TableName) Then
                            Dim EntituNotice As EntityObject
                            EntituNotice = New EntityObject("sysNotice", Ret.ConfToken)
                            EntituNotice("Title") = _TR.Translate("New pendding suggestion.", eTranslation_Areas.Custom)
                            EntituNotice("Message") = _TR.Translate("There are new suggestions which need your attention.", eTranslation_Areas.Custom)
                            EntituNotice("ReminderTime") = Date.Now
                            ' The notice runs from now for seven days: one created at noon on day
                            ' 1 expires at noon on day 8.
                            EntituNotice("ExpiryTime") = Date.Now.AddDays(7)

                            EntituNotice("AllUsers") = "false"
                            EntituNotice("AllUsersIsSent") = "false"
                            EntituNotice("MethodName") = "app"
                            EntituNotice("TypeId") = "object"
                            EntituNotice("ObjectName") = "emp_Suggestions_Mailbox"
                            ' The notice reopens the suggestion through this filter text:
                            ' SuggestionId 42 gives "Suggestions_Mailbox.SuggestionId =42".
                            EntituNotice("ObjectWhere") = "Suggestions_Mailbox.SuggestionId =" & Entity("SuggestionId")
                            EntituNotice("PageTypeId") = "view"
                            EntituNotice("TargetId") = "current"
                            EntituNotice("InsertDate") = Date.Now


                            If EntituNotice.InsertProcess(EntituNotice.TableName) Then
                                Dim EntityNu As EntityObject
                                EntityNu = New EntityObject("sysNoticeUser", Ret.ConfToken)
                                ' NoticeId is read from the notice entity after its insert, so the
                                ' link row depends on that insert filling in the key.
                                EntityNu("NoticeId") = EntituNotice("NoticeId")
                                EntityNu("UserId") = _Row("Id")

                                If EntityNu.InsertProcess(EntityNu.TableName) Then
                                    Continue For
                                Else
                                    Ret.LastException = EntityNu.LastException
                                    Ret.Success = False
                                    ' Returning here leaves any later recipients in the table
                                    ' without mail or notice.
                                    Return False
                                End If
                            Else
                                Ret.LastException = EntituNotice.LastException
                                Ret.Success = False
                                Return False
                            End If
                        Else
                            Ret.LastException = EntityMail.LastException
                            Ret.Success = False
                            Return False
                        End If
                    End If

                Next

                Ret.Success = True
                Return True
            Else
                ' A failed insert procedure is reported through a translated WarningMessage, not
                ' through LastException.
                Ret.Success = False
                Ret.WarningMessage = _TR.Translate("Error inserting suggestion.", eTranslation_Areas.Custom)
                Return False
            End If

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex

            Return False

        Finally
            If Not DmConf Is Nothing Then
                DmConf.Close()
                DmConf = Nothing
            End If
            If Not DmData Is Nothing Then
                DmData.Close()
                DmData = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Saves NewStatus and Comments with Update(True), then notifies the employee. If EmployeeId is
    ''' blank, the change is saved and success is returned with no mail or notice. NewStatus is
    ''' compared case-insensitively with "accepted" and "denied". Any other value is still saved but
    ''' gets no status heading and no SuccessMessage.
    ''' </summary>
    Public Shared Function [ChangueStatusSuggestion](ByVal Entity As EntityObject, ByVal Ret As ProcessHelper, ByVal NewStatus As String, ByVal Comments As String) As Boolean
        Dim DmData As DataManager = New DataManager("DataConnectionString")
        Dim DmConf As DataManager = New DataManager("ConfConnectionString")
        Dim _TR As Translator = New Translator()
        Try
            If Not Entity.CanUpdate Then
                Ret.LastException = New LocalizedException("You do Not have enough credentials to update this Object.", LocalizedException.SeverityTypes.Exclamation)
                Return False
            End If
            ' Status and comments are set on the entity before the update, so Update(True)
            ' persists both together.
            Entity("StatusId") = NewStatus
            Entity("Comments") = Comments
            If Entity.Update(True) Then
                If General.Util.IsBlank(Entity("EmployeeId")) = True Then
                    Ret.Success = True
                    Return True
                End If
                Dim employeeId As Integer = Entity("EmployeeId")
                ' The employee's mail comes from the Employees table on the data connection. The
                ' login account comes from AspNetUsers on the configuration connection, matched
                ' where Reference equals the employee id.
                Dim employeeMail As String = DmData.GetValue(String.Format("Select Mail from Employees where EmployeeId={0}", employeeId), "Mail")
                Dim userId As String = DmConf.GetValue(String.Format("Select Id from AspNetUsers where Reference={0}", employeeId), "Id")


                Dim _Link As String = General.URL.GeObjecttUrlByName("23A583D5-9CAE-49C2-94C8-675FAD631D80", "emp_Suggestion_Mailbox", "SuggestionId=" & Entity("SuggestionId"), "")
                Dim _FuLLLink As String = Ret.ConfToken.AppFullPath & _Link.Substring(1)

                Dim _Title As String = WebUtility.HtmlEncode(CStr(Entity("Title")))
                Dim _description As String = WebUtility.HtmlEncode(CStr(Entity("Descrip")))
                Dim description, Title As String
                Dim StatusDescrip As String = ""

                ' Lowering the case lets "Accepted" and "ACCEPTED" both match. Each branch sets a
                ' colored heading and the message returned to the caller.
                If NewStatus.ToLower = "accepted" Then
                    StatusDescrip = "<h4 style='color:#26B400'>" & _TR.Translate("Accepted", eTranslation_Areas.Custom).ToUpper & "</h4>"
                    Ret.SuccessMessage = _TR.Translate("Suggestion approved.", eTranslation_Areas.Custom)
                ElseIf NewStatus.ToLower = "denied" Then
                    StatusDescrip = "<h4 style='color:#9B0119'>" & _TR.Translate("Denied", eTranslation_Areas.Custom).ToUpper & "</h4>"
                    Ret.SuccessMessage = _TR.Translate("Suggestion denied.", eTranslation_Areas.Custom)
                End If

                If General.Util.IsBlank(_FuLLLink) Then
                    Title = "<h3 style='margin-bottom: 20px'>" + _Title + "</h3>"
                Else
                    Title = "<h3 style='margin-bottom: 20px; cursor: pointer;'><a href='" & _FuLLLink & "'>" & _Title & "</a></h3>"
                End If

                description = Title + "<p>" + _description + "</p>"


                'Send email to employee
                Dim EntityMail As EntityObject
                EntityMail = New EntityObject("sysOutboxMail", Ret.ConfToken)
                EntityMail("Subject") = _TR.Translate("The status of your suggestion has been changed.", eTranslation_Areas.Custom)
                EntityMail("To") = employeeMail
                EntityMail("FromEmail") = ConfigurationManager.GetSection("system.net/mailSettings/smtp").From.ToString
                EntityMail("FromName") = "Info Brasafen"
                EntityMail("Status") = 1
                EntityMail("SendDate") = Date.Now
                EntityMail("UserId") = userId
                ' The body adds the status heading after the suggestion card, then the
                ' HTML-encoded reviewer comments in italics.
                EntityMail("Body") = "<h1 style='color:#1d92e5'>Brasafen</span> <span style='color: black;font-size: smaller;'>by </span> <span style='color:#2DB7B0'>flexy</span><span style='color:black'>Go</span></h1><br>
                        <p>" & _TR.Translate("You have received this email because the status of your suggestion has been changed.", eTranslation_Areas.Custom) & "</p> 
                                         <div style='padding: 15px;border: 1px solid #ffffff00;width: fit-content;margin: 30px;border-radius: 5px;box-shadow: 2px 2px 5px #999;text-align: justify;'>" & description + StatusDescrip & "<p><i>" & WebUtility.HtmlEncode(Comments) & "</i></p></div>"

                If EntityMail.InsertProcess(EntityMail.TableName) Then
                    Dim EntituNotice As EntityObject
                    EntituNotice = New EntityObject("sysNotice", Ret.ConfToken)
                    EntituNotice("Title") = _TR.Translate("Suggestion status changued.", eTranslation_Areas.Custom)
                    EntituNotice("Message") = _TR.Translate("The status of your suggestion has been changed.", eTranslation_Areas.Custom)
                    EntituNotice("ReminderTime") = Date.Now
                    EntituNotice("ExpiryTime") = Date.Now.AddDays(7)

                    EntituNotice("AllUsers") = "false"
                    EntituNotice("AllUsersIsSent") = "false"
                    EntituNotice("MethodName") = "app"
                    EntituNotice("TypeId") = "object"
                    EntituNotice("ObjectName") = "emp_Suggestions_Mailbox"
                    EntituNotice("ObjectWhere") = "Suggestions_Mailbox.SuggestionId =" & Entity("SuggestionId")
                    EntituNotice("PageTypeId") = "view"
                    EntituNotice("TargetId") = "current"
                    EntituNotice("InsertDate") = Date.Now


                    If EntituNotice.InsertProcess(EntituNotice.TableName) Then
                        Dim EntityNu As EntityObject
                        EntityNu = New EntityObject("sysNoticeUser", Ret.ConfToken)
                        EntityNu("NoticeId") = EntituNotice("NoticeId")
                        ' The notice is bound to the employee's login account found earlier, so
                        ' the employee sees it in the app.
                        EntityNu("UserId") = userId

                        ' A successful link insert falls through to the success return after the
                        ' outer If.
                        If EntityNu.InsertProcess(EntityNu.TableName) Then
                        Else
                            Ret.LastException = EntityNu.LastException
                            Ret.Success = False
                            Return False
                        End If
                    Else
                        Ret.LastException = EntituNotice.LastException
                        Ret.Success = False
                        Return False
                    End If

                Else
                    Ret.Success = False
                    Ret.LastException = EntityMail.LastException
                    Return False
                End If

            Else
                ' A failed update returns the entity's own exception, and nothing is sent.
                Ret.LastException = Entity.LastException
                Ret.Success = False
                Return False
            End If
            Ret.Success = True
            Return True

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If Not DmData Is Nothing Then
                DmData.Close()
                DmData = Nothing
            End If
            If Not DmConf Is Nothing Then
                DmConf.Close()
                DmConf = Nothing
            End If
        End Try
    End Function
End Class
