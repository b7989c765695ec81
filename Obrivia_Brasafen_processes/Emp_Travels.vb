' Handles employee travel requests and status changes, reporting each outcome through the
' ProcessHelper's Success, SuccessMessage and LastException fields instead of throwing.
' RequestTravels validates the dates, rejects trips that overlap the current user's existing ones,
' and inserts the travel. It then creates an in-app notice, an outbox mail and a notice-recipient
' row for the employee named in the travelsManager setting. ChangeTravelStatus lets only that same
' manager change a travel's status; for status 2 it queues a mail to the travel's mates with the
' travel's documents attached. Each call opens its own data and configuration DataManagers and
' closes both in Finally.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web
''' <summary>
''' Has only shared functions and keeps no state between calls.
''' </summary>
Public Class Emp_Travels


    ''' <summary>
    ''' Returns True only when the travel, notice, mail and notice-recipient rows are all inserted.
    ''' Entity is used only for its CanUpdate check, and Applicant only for the name shown in the
    ''' mail body.
    ''' </summary>
    Public Shared Function RequestTravels(Entity As EntityObject, Ret As ProcessManager.ProcessHelper, ByVal Description As String, ByVal StatusId As Integer, ByVal Applicant As Integer, ByVal Inserted As Date, ByVal Client As Object, ByVal IdClient As Object, ByVal Departure As Date, ByVal Arrival As Date, Tcheck As Boolean, Hcheck As Boolean, Rcheck As Boolean, ByVal Tcomment As Object, ByVal Hcomment As Object, ByVal Rcomment As Object, ByVal MainComment As String) As Boolean
        Dim DM As New DataManager("DataConnectionString", False)
        Dim ConfDM As New DataManager("ConfConnectionString", False)
        Dim T As New OBRIVIA.Localization.Translator
        Try
            If (Entity.CanUpdate = False) Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("You do Not have enough credentials to update this Object.", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If

            ' Equal dates pass, so a same-day trip is accepted.
            If Arrival < Departure Then
                Ret.Success = True
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(T.Translate("Arrival date cannot be previous to departure date", OBRIVIA.Localization.eTranslation_Areas.Global), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If

            ' The overlap check and the InsertedBy and UpdateBy fields use the logged-in user's
            ' reference, not Applicant.
            Dim IdUser As String = Ret.ConfToken.UserSecurity.Reference
            ' Matches a stored trip if either new endpoint falls inside it or the new trip
            ' encloses it. For a new trip from day 10 to day 12: a stored 11–15 matches through
            ' Arrival, a stored 9–20 matches through Departure, and a stored 11–11 matches only
            ' through the enclosing clause.
            Dim sqlSelect As String = "SELECT DISTINCT 1 
                       FROM Travels 
                       LEFT JOIN Travels_Mates ON Travels.TravelId = Travels_Mates.TravelId 
                       WHERE EmployeeId=@EmployeeId
                             AND (((CONVERT(DATETIME, @Departure) BETWEEN DepartureDate And ArrivalDate) OR (CONVERT(DATETIME, @Arrival) BETWEEN DepartureDate And ArrivalDate)) 
                                 OR (CONVERT(DATETIME, @Departure) < DepartureDate AND CONVERT(DATETIME, @Arrival) > ArrivalDate))"
            Dim SelectParams As New List(Of DbParameter) From {
                New SqlParameter("@EmployeeId", IdUser),
                New SqlParameter("@Departure", Departure),
                New SqlParameter("@Arrival", Arrival)}
            Dim CheckExisting As Object = DM.GetValue(sqlSelect, SelectParams)
            ' The query yields 1 or no row, so any other result lets the request continue.
            If CheckExisting = 1 Then
                Ret.Success = True
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(T.Translate("You are already travelling on these dates", OBRIVIA.Localization.eTranslation_Areas.Global), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If

            Dim oEmpTravel As New EntityObject("emp_Travel", Ret.ConfToken)
            ' The next id is one above the current maximum, e.g. 41 gives 42; on an empty table
            ' ISNULL gives 1.
            oEmpTravel("TravelId") = DM.GetValue(String.Format("select ISNULL(MAX(TravelId)+1, 1) from Travels"))
            oEmpTravel("Name") = Description
            oEmpTravel("Client") = Client
            oEmpTravel("IdClient") = IdClient
            oEmpTravel("StatusId") = StatusId
            oEmpTravel("DepartureDate") = Departure
            oEmpTravel("ArrivalDate") = Arrival
            oEmpTravel("TransportCheck") = Tcheck
            oEmpTravel("TransportComment") = Tcomment
            oEmpTravel("HotelCheck") = Hcheck
            oEmpTravel("HotelComment") = Hcomment
            oEmpTravel("RentalCarCheck") = Rcheck
            oEmpTravel("RentalCarComment") = Rcomment
            oEmpTravel("Comments") = MainComment
            oEmpTravel("InsertedBy") = IdUser
            oEmpTravel("UpdateBy") = IdUser
            oEmpTravel("Inserted") = DateTime.Now
            oEmpTravel("LastUpdate") = DateTime.Now
            oEmpTravel("OriginId") = 2
            ' The travel must exist before the notice and mail, because both carry its TravelId in
            ' their ObjectWhere.
            If (oEmpTravel.Insert(True)) Then

                Dim oNotice As New EntityObject("sysNotice", Ret.ConfToken)
                ' The setting's content is an employee reference; it is used both to find the
                ' manager's mail and to find the manager's login in aspNetUsers.
                Dim TravelManager As Object = DM.GetValue(String.Format("select content from settings where IdSettings='travelsManager'"))

                If Util.IsBlank(TravelManager) = False Then

                    oNotice("Title") = T.Translate("New travel has been requested", OBRIVIA.Localization.eTranslation_Areas.Global)
                    oNotice("Message") = Description
                    oNotice("ReminderTime") = DateTime.Now
                    oNotice("ExpiryTime") = DateTime.Now.AddDays(7)
                    oNotice("AllUsers") = "false"
                    oNotice("AllUsersIsSent") = "false"
                    oNotice("MethodName") = "app"
                    oNotice("TypeId") = "object"
                    oNotice("ObjectName") = "emp_Travel"
                    ' Gives the notice a where-clause that opens this specific travel on the
                    ' emp_Travel_Management page.
                    oNotice("ObjectWhere") = "Travels.TravelId=" + oEmpTravel("TravelId").ToString()
                    oNotice("PageName") = "emp_Travel_Management"
                    oNotice("TargetId") = "current"
                    oNotice("InsertDate") = DateTime.Now
                    Dim oSysOutboxMail As New EntityObject("sysOutboxMail", Ret.ConfToken)
                    Dim UrlPath As String = URL.GeObjecttUrlByName("emp_Travel_Management", "emp_Travel", "Travels.TravelId=" & oEmpTravel("TravelId"))
                    ' Drops the first character of the relative URL before appending it to the
                    ' application's full path.
                    Dim Link As String = Ret.ConfToken.AppFullPath + UrlPath.Substring(1)
                    oSysOutboxMail("Subject") = T.Translate("New travel has been requested", OBRIVIA.Localization.eTranslation_Areas.Global)

                    oSysOutboxMail("To") = DM.GetValue("select mail from employees where EmployeeId=@EmployeeId", New List(Of DbParameter) From {New SqlParameter("@EmployeeId", TravelManager)})
                    ' The sender address comes from the smtp section of the application
                    ' configuration, not from the database.
                    oSysOutboxMail("FromEmail") = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp").From.ToString()
                    oSysOutboxMail("FromName") = "Brasafen"
                    ' Builds an HTML body: the applicant's full name, a translated sentence, then
                    ' a link to the travel request.
                    oSysOutboxMail("Body") = "<p>" & DM.GetValue(String.Format("select fullname from employees where EmployeeId={0}", Applicant)) & T.Translate(" has requested a travel", OBRIVIA.Localization.eTranslation_Areas.Global) & ".</p><div class='txt-info'><a href='" & Link & "'>" & T.Translate("See travel request", OBRIVIA.Localization.eTranslation_Areas.Global) & " </a></div>"
                    oSysOutboxMail("Status") = 1
                    oSysOutboxMail("ObjectName") = "emp_Travel"
                    oSysOutboxMail("ObjectWhere") = oEmpTravel("TravelId")
                    ' The notice is inserted first so its NoticeId is available for the recipient
                    ' row; the mail is queued only after the notice succeeds.
                    If (oNotice.Insert(True)) Then

                        If (oSysOutboxMail.Insert(True)) Then
                            Dim oSysNoticeUser As New EntityObject("sysNoticeUser", Ret.ConfToken)
                            ' Looks up the manager's login id in the configuration database,
                            ' matching aspNetUsers.reference against the setting's value.
                            Dim IdUserNotice As Object = ConfDM.GetValue("select id from aspNetUsers where reference=@Reference", New List(Of DbParameter) From {New SqlParameter("@Reference", TravelManager)})
                            oSysNoticeUser("NoticeId") = oNotice("NoticeId")
                            oSysNoticeUser("UserId") = IdUserNotice
                            If (oSysNoticeUser.InsertProcess(oSysNoticeUser.TableName, Settings.ObjectSettings.eUpdateType.Standard)) Then
                                Ret.Success = True
                                Ret.SuccessMessage = T.Translate("Travel requested", OBRIVIA.Localization.eTranslation_Areas.Global)
                                Return True
                            Else
                                Ret.Success = False
                                Ret.LastException = oSysNoticeUser.LastException
                                Return False
                            End If
                        Else
                            Ret.Success = False
                            Ret.LastException = oSysOutboxMail.LastException
                            Return False
                        End If

                    Else
                        Ret.Success = False
                        Ret.LastException = oNotice.LastException
                        Return False
                    End If
                Else


                    ' By this point the travel row has already been inserted; this warning reports
                    ' only that no notice or mail was produced.
                    Ret.Success = True
                    Ret.LastException = New OBRIVIA.Exceptions.LocalizedException(T.Translate("Travel manager not found. Inform it in settings", OBRIVIA.Localization.eTranslation_Areas.Global), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                    Return False
                End If
            Else
                Ret.Success = False
                Ret.LastException = oEmpTravel.LastException
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            ' Runs on every exit, including the early returns above, so both connections are
            ' closed.
            If (DM IsNot Nothing) Then
                DM.Close()
            End If
            If (ConfDM IsNot Nothing) Then
                ConfDM.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets the travel's StatusId. When the new status is 2, it also queues a mail to the travel's
    ''' mates with every linked document attached. Returns True when these steps succeed.
    ''' </summary>
    Public Shared Function ChangeTravelStatus(Entity As EntityObject, Ret As ProcessManager.ProcessHelper, ByVal NewStatus As Integer) As Boolean
        Dim DM As New DataManager("DataConnectionString", False)
        Dim ConfDM As New DataManager("ConfConnectionString", False)
        Dim T As New OBRIVIA.Localization.Translator

        Dim IdUser As String = Ret.ConfToken.UserSecurity.Reference
        ' Read before the Try because the permission check below compares the caller with this
        ' value.
        Dim TravelManager As Object = DM.GetValue(String.Format("select content from settings where IdSettings='travelsManager'"))
        Try

            ' Only a user whose reference equals the travelsManager setting may change a status,
            ' even if the entity allows updates.
            If Entity.CanUpdate = False OrElse IdUser <> TravelManager Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("You do Not have enough credentials to update this Object.", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            ' Reloads the travel by its TravelId so that only StatusId changes on the stored row.
            Dim oEmpTravel As New EntityObject("emp_Travel", "TravelId=" & Entity("TravelId"), Ret.ConfToken)
            oEmpTravel("StatusId") = NewStatus
            ' A failed update is thrown so the Catch block copies its exception into Ret.
            If Not oEmpTravel.Update(True) Then Throw oEmpTravel.LastException
            If NewStatus = 2 Then
                Dim oSysOutboxMail As New EntityObject("sysOutboxMail", Ret.ConfToken)
                Dim UrlPath As String = URL.GeObjecttUrlByType(URL.PageType.Management, "emp_Travels")
                Dim Link As String = Ret.ConfToken.AppFullPath + UrlPath.Substring(1)
                oSysOutboxMail("Subject") = T.Translate("Your travel has been closed", OBRIVIA.Localization.eTranslation_Areas.Global)
                ' FOR XML PATH joins each mate's mail with a leading semicolon, e.g. ";A;B", and
                ' SUBSTRING from position 2 removes the first semicolon, giving "A;B". The result
                ' is cut to 1000 characters.
                oSysOutboxMail("To") = DM.GetValue("SELECT SUBSTRING((SELECT  ';' + Mail AS [text()] FROM Travels_Mates TM INNER JOIN Employees E ON TM.EmployeeId=E.EmployeeId WHERE TM.TravelId=@TravelId FOR XML PATH ('')), 2, 1000)", New List(Of DbParameter) From {New SqlParameter("@TravelId", Entity("TravelId"))})
                oSysOutboxMail("FromEmail") = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp").From.ToString()
                oSysOutboxMail("FromName") = "Brasafen"
                ' This body links to the general travels management page rather than to the
                ' specific travel.
                oSysOutboxMail("Body") = T.Translate("You can get all information in Travels area of Brasafen", OBRIVIA.Localization.eTranslation_Areas.Global) + "<br><div class='txt-info'><a href='" + Link + "'>Ir a Brasafen </a></div>"
                oSysOutboxMail("Status") = 1
                oSysOutboxMail("ObjectName") = "emp_Travel"
                oSysOutboxMail("ObjectWhere") = oEmpTravel("TravelId")
                ' Attachments are added only after the mail row exists, because each attachment
                ' needs the mail's Id.
                If (oSysOutboxMail.Insert(True)) Then
                    Dim error_ As Boolean = False
                    Dim exc As New Exception
                    ' Selects each document version linked to this travel through
                    ' Documents_Objects with ObjectName emp_Travel, including its file path and
                    ' Origin.
                    For Each row As DataRow In ConfDM.DataTable("select D.DocGuid, D.Name as Name, DV.FilePath as FilePath, DV.Origin from Documents D 
                                                        inner join Documents_Versions DV on D.DocGuid=DV.DocGuid 
                                                        inner join Documents_Objects DO on D.DocGuid=DO.DocGuid 
                                                        where DO.ObjectId=@TravelId" & " and DO.ObjectName='emp_Travel'", New List(Of DbParameter) From {New SqlParameter("@TravelId", Entity("TravelId"))}).Rows
                        Dim oSysOutboxMailAttachment As New EntityObject("sysOutboxMailAttachment", Ret.ConfToken)
                        oSysOutboxMailAttachment("MailId") = oSysOutboxMail("Id")
                        ' Converts the stored relative file path into a physical path using the
                        ' global configuration token.
                        oSysOutboxMailAttachment("Path") = GlobalVars.ConfToken.MapDocumentPath(row("FilePath").ToString())
                        ' The attachment name is the document Name and Origin joined by a dot,
                        ' e.g. Name "ticket" with Origin "pdf" gives "ticket.pdf".
                        oSysOutboxMailAttachment("FileName") = row("Name") & "." & row("Origin")
                        ' Stops at the first failed attachment. Attachments inserted before it and
                        ' the queued mail stay in place.
                        If Not oSysOutboxMailAttachment.Insert(True) Then
                            error_ = True
                            exc = oSysOutboxMailAttachment.LastException
                            Exit For
                        End If
                    Next
                    ' The status update and the mail have already been saved when an attachment
                    ' fails; only the result reports the failure.
                    If error_ = True Then
                        Ret.Success = False
                        Ret.LastException = exc
                        Return False
                    End If

                Else
                    Ret.Success = False
                    Ret.LastException = oSysOutboxMail.LastException
                    Return False
                End If
            End If

            ' Reached for statuses other than 2 without sending mail, and for status 2 once the
            ' mail and every attachment are inserted.
            Ret.Success = True
            Ret.SuccessMessage = T.Translate("Travel status changed", OBRIVIA.Localization.eTranslation_Areas.Global)
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False

        Finally
            ' Closes both connections on every path that enters the Try, including the
            ' permission-denied return.
            If (DM IsNot Nothing) Then
                DM.Close()
            End If
            If (ConfDM IsNot Nothing) Then
                ConfDM.Close()
            End If
        End Try
    End Function

End Class
