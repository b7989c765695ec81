' Sends HR staff notifications, each made of a queued HTML email in sysOutboxMail and an in-app
' sysNotice linked to every user whose RoleId is 'hresources'. One method reports contracts ending
' within the next 15 days. The other writes new bank-account fields to the caller's own contract
' record and then reports that change. Both read the application base path from Settings to build
' a link, query business data through the DataManager for the data connection and users through
' the one for the configuration connection, and report their outcome through the ProcessHelper. In
' both, the notice is inserted before the mail and before the per-user rows, because those rows
' need its generated NoticeId.
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Localization
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Security
Imports OBRIVIA.UI
Imports OBRIVIA.UI.Controls
Imports System.Data.SqlClient
Imports System.Data.Common
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General
Imports System.Configuration
Imports System.Text

Public Class Emp_HHRRNotifications

    ''' <summary>
    ''' mail sent to hhrr with all contracts that expire in the next 15 days
    ''' </summary>
    Public Shared Function ExpiredContracts(Entity As EntityObject, Ret As ProcessManager.ProcessHelper) As Boolean

        ' Two managers are opened, one for the data connection and one for the configuration
        ' connection; the Finally block closes both on every path, including early returns.
        Dim objDM As New OBRIVIA.Data.DataManager("DataConnectionString")
        Dim objDMConf As New OBRIVIA.Data.DataManager("ConfConnectionString")
        Dim Ii18n As Translator = New Translator
        Dim path As String = ""

        Try


            Dim appPath As Object = objDM.GetValue("select Content from Settings where IdSettings='pathApplication'")

            ' When no base path is stored, the link is skipped and path stays empty, so the mail
            ' body simply ends after the contract list.
            If Not Util.IsBlank(appPath) Then

                ' Both branches append the same list URL with its first character removed; the
                ' only difference is that a single trailing backslash or slash on the stored path
                ' is dropped first.
                If appPath(appPath.Length - 1) = "\" OrElse appPath(appPath.Length - 1) = "/" Then

                    appPath = appPath.Substring(0, appPath.Length - 1)

                    appPath &= General.URL.GeObjecttUrlByType(General.URL.PageType.List, "emp_Employees_ContractData").Substring(1)

                Else


                    appPath &= General.URL.GeObjecttUrlByType(General.URL.PageType.List, "emp_Employees_ContractData").Substring(1)

                End If

                path = "<a href='" & appPath & "'><b>" & Ii18n.Translate("See contracts", eTranslation_Areas.Visual_XML_Files) & "</b></a>"

            End If

            Dim table As DataTable
            Dim sb As New System.Text.StringBuilder

            ' The window is strictly between now and now plus 15 days, so contracts ending exactly
            ' now or exactly 15 days ahead are excluded. The LEFT JOIN keeps contracts with no
            ' matching employee; their FullName is DBNull and prints as an empty string.
            table = objDM.DataTable("SELECT EndDate, FullName FROM Employees_ContractData LEFT JOIN Employees ON Employees.EmployeeId = Employees_ContractData.EmployeeId " &
                                 "WHERE EndDate > GETDATE() AND EndDate < dateadd(dd,15,getdate()) AND Blocked = 0")

            For Each dr As DataRow In table.Rows

                ' Names are HTML-encoded because they go into the mail body. EndDate uses the
                ' server's default date formatting.
                sb.AppendLine(Ii18n.Translate("Employee", eTranslation_Areas.Visual_XML_Files) & ": " & System.Net.WebUtility.HtmlEncode(dr("FullName").ToString()) &
                              Ii18n.Translate("  Contract ending", eTranslation_Areas.Visual_XML_Files) & ": " & dr("EndDate").ToString() & "<br>")

            Next


            ' No mail or notice is created when nothing is expiring, and the method then falls
            ' through to report success.
            If sb.Length > 0 Then

                Dim mailTO As EntityObject = New EntityObject("sysOutboxMail", Ret.ConfToken)
                mailTO.Item("Subject") = Ii18n.Translate("Next contract completions", eTranslation_Areas.Visual_XML_Files)
                ' FOR XML PATH concatenates every HR address with a leading ';', and SUBSTRING
                ' from position 2 drops the first one. For example, users a@x and b@y give
                ' ";a@x;b@y", which becomes "a@x;b@y". Any text past 1000 characters is cut off.
                mailTO.Item("To") = objDMConf.GetValue($"SELECT SUBSTRING((SELECT  ';' + Email AS [text()] FROM AspNetUsers WHERE RoleId='hresources' FOR XML PATH ('')), 2, 1000)")
                mailTO.Item("FromEmail") = ConfigurationManager.GetSection("system.net/mailSettings/smtp").From.ToString()
                mailTO.Item("FromName") = "Brasafen"
                mailTO.Item("Body") = "<h1 style='color:#1d92e5'>Brasafen</span> by <span style='color:#2DB7B0'>flexy</span>go</h1><br>
                <span>" & Ii18n.Translate("You have received this automatic email because ", eTranslation_Areas.Visual_XML_Files) &
                        Ii18n.Translate("the following contracts are about to expire:", eTranslation_Areas.Visual_XML_Files) & "</span>
                <br><p>" & sb.ToString & "</p>" & path
                mailTO.Item("Status") = 1


                ' With no HR addresses, nothing is inserted. The call returns True but marks
                ' Success False with a warning-level exception.
                If Util.IsBlank(mailTO.Item("To")) Then
                    Ret.Success = False
                    Ret.LastException = New LocalizedException(Ii18n.Translate("No employees with human resources role found", eTranslation_Areas.Visual_XML_Files), LocalizedException.SeverityTypes.Warning)
                    Return True
                End If

                Dim notice As EntityObject = New EntityObject("sysNotice", Ret.ConfToken)
                notice.Item("Title") = Ii18n.Translate("Employees contracts", eTranslation_Areas.Visual_XML_Files)
                notice.Item("Message") = Ii18n.Translate("There are contracts about to expire", eTranslation_Areas.Visual_XML_Files)
                notice.Item("ReminderTime") = DateTime.Now
                ' The notice stays visible for seven days from creation and opens the default list
                ' page of the contract object for the current target.
                notice.Item("ExpiryTime") = DateTime.Now.AddDays(7)
                notice.Item("AllUsers") = "false"
                notice.Item("AllUsersIsSent") = "false"
                notice.Item("MethodName") = "app"
                notice.Item("TypeId") = "object"
                notice.Item("ObjectName") = "emp_Employees_ContractData"
                notice.Item("PageName") = "syspage-list-default"
                notice.Item("TargetId") = "current"
                notice.Item("InsertDate") = DateTime.Now

                ' Insert order: the notice goes in first so its NoticeId can be used below. No
                ' step here removes the notice if the mail insert or a later insert fails.
                If notice.Insert(True) Then

                    If mailTO.Insert(True) Then

                        ' HR users are read a second time, by id, to attach the notice to each of
                        ' them. This is a separate query from the address list, so the two results
                        ' could differ.
                        Dim dt As DataTable = objDMConf.DataTable("SELECT id FROM AspNetUsers WHERE RoleId='hresources'")

                        If dt.Rows.Count = 0 Then
                            Ret.Success = False
                            Ret.LastException = New LocalizedException(Ii18n.Translate("No employees with human resources role found", eTranslation_Areas.Visual_XML_Files), LocalizedException.SeverityTypes.Warning)
                            Return True
                        End If

                        For Each dr As DataRow In dt.Rows

                            Dim noticeUser As EntityObject = New EntityObject("sysNoticeUser", Ret.ConfToken)
                            noticeUser.Item("NoticeId") = notice.Item("NoticeId")
                            noticeUser.Item("UserId") = dr("id")

                            ' The loop stops at the first failed link. Links already inserted and
                            ' the queued mail remain.
                            If Not noticeUser.InsertProcess(noticeUser.TableName) Then
                                Ret.Success = False
                                Ret.LastException = noticeUser.LastException
                                Return False
                            End If
                        Next

                    Else
                        Ret.Success = False
                        Ret.LastException = mailTO.LastException
                        Return False
                    End If

                Else
                    Ret.Success = False
                    Ret.LastException = notice.LastException
                    Return False
                End If

            End If

            Ret.Success = True
            Return True

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False

        Finally

            If Not (objDM Is Nothing) Then
                objDM.Close()
            End If

            If Not objDMConf Is Nothing Then
                objDMConf.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' All five optional bank fields default to an empty string, and each is treated as blank by
    ''' Util.IsBlank. A blank field means "leave unchanged", not "clear".
    ''' </summary>
    Public Shared Function ChangeBankAccount(Entity As EntityObject, Ret As ProcessManager.ProcessHelper, Optional Iban As Object = "", Optional BankNumberEntity As Object = "",
                                            Optional BankNumberOffice As Object = "", Optional BankNumberCD As Object = "", Optional BankNumber As Object = "") As Boolean

        Dim objDM As New OBRIVIA.Data.DataManager("DataConnectionString")
        Dim objDMConf As New OBRIVIA.Data.DataManager("ConfConnectionString")
        Dim Ii18n As Translator = New Translator
        Dim path As String = ""

        Try

            ' Both permission denials return False without setting Ret.Success.
            If Not Entity.CanView Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("You do Not have enough credentials to update this Object.")
                Return False
            End If

            Dim appPath As Object = objDM.GetValue("select Content from Settings where IdSettings='pathApplication'")

            If Not Util.IsBlank(appPath) Then

                If appPath(appPath.Length - 1) = "\" OrElse appPath(appPath.Length - 1) = "/" Then

                    appPath = appPath.Substring(0, appPath.Length - 1)

                    ' The link targets the data page of this one contract, filtered by the
                    ' entity's ContractId. The trailing-separator handling is the same as in
                    ' ExpiredContracts.
                    appPath &= General.URL.GeObjecttUrlByType(General.URL.PageType.Data, "emp_Employee_ContractData", "ContractId=" & Entity.Item("ContractId")).Substring(1)

                Else


                    appPath &= General.URL.GeObjecttUrlByType(General.URL.PageType.Data, "emp_Employee_ContractData", "ContractId=" & Entity.Item("ContractId")).Substring(1)

                End If

                path = "<a href='" & appPath & "'><b>" & Ii18n.Translate("See contract", eTranslation_Areas.Visual_XML_Files) & "</b></a>"

            End If

            ' Only the employee who owns the contract may change it. The record's EmployeeId must
            ' equal the Reference of the calling user's security token.
            If Entity.Item("EmployeeId") <> Ret.ConfToken.UserSecurity.Reference Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("You do Not have enough credentials to update this Object.")
                Return False
            End If

            ' When every field is blank, nothing is updated and no one is notified. The call still
            ' succeeds, with a warning message.
            If Util.IsBlank(Iban) AndAlso
               Util.IsBlank(BankNumberEntity) AndAlso
               Util.IsBlank(BankNumberOffice) AndAlso
               Util.IsBlank(BankNumberCD) AndAlso
               Util.IsBlank(BankNumber) Then

                Ret.Success = True
                Ret.WarningMessage = Ii18n.Translate("No new data was inserted", eTranslation_Areas.Visual_XML_Files)
                Return True

            End If


            Dim BankAccount As String = ""

            ' Each non-blank value is copied onto the entity on its own, so a partial set of
            ' account parts is still saved.
            If Not Util.IsBlank(Iban) Then

                Entity.Item("Iban") = Iban
                BankAccount = "IBAN: " & Iban

            End If

            If Not Util.IsBlank(BankNumberEntity) Then
                Entity.Item("BankNumberEntity") = BankNumberEntity
            End If

            If Not Util.IsBlank(BankNumberOffice) Then
                Entity.Item("BankNumberOffice") = BankNumberOffice
            End If

            If Not Util.IsBlank(BankNumberCD) Then
                Entity.Item("BankNumberCD") = BankNumberCD
            End If

            If Not Util.IsBlank(BankNumber) Then
                Entity.Item("BankNumber") = BankNumber
            End If


            ' The account-number text is added only when all four parts are present, and it is
            ' appended right after any IBAN text. For example, an IBAN of ES12 with parts 1, 2, 3
            ' and 4 gives "IBAN: ES12CUENTA: 1 2 3 4". When some parts are missing, they are saved
            ' but not shown in the mail.
            If Not Util.IsBlank(BankNumberEntity) AndAlso Not Util.IsBlank(BankNumberOffice) AndAlso Not Util.IsBlank(BankNumberCD) AndAlso Not Util.IsBlank(BankNumber) Then
                BankAccount &= "CUENTA: " & BankNumberEntity & " " & BankNumberOffice & " " & BankNumberCD & " " & BankNumber
            End If


            ' The notification steps run only after the entity update succeeds. Any later failure
            ' leaves the new bank data stored.
            If Entity.UpdateProcess() Then

                Dim mailTO As EntityObject = New EntityObject("sysOutboxMail", Ret.ConfToken)
                ' The display name is looked up for the calling user, who the ownership check
                ' above has shown to be the contract's employee. The value is passed as a SQL
                ' parameter.
                Dim userName As String = objDM.GetValue("SELECT Name + ' ' + Surname FROM Employees where EmployeeId=@EmployeeId",
                                                        New List(Of DbParameter) From {New SqlParameter("@EmployeeId", Ret.ConfToken.UserSecurity.Reference)})
                mailTO.Item("Subject") = Ii18n.Translate("Bank account updated", eTranslation_Areas.Visual_XML_Files)
                mailTO.Item("To") = objDMConf.GetValue($"SELECT SUBSTRING((SELECT  ';' + Email AS [text()] FROM AspNetUsers WHERE RoleId='hresources' FOR XML PATH ('')), 2, 1000)")
                mailTO.Item("FromEmail") = ConfigurationManager.GetSection("system.net/mailSettings/smtp").From.ToString()
                mailTO.Item("FromName") = "Brasafen"
                ' The user name and account text are HTML-encoded for the mail body. The notice
                ' message below uses the name as is.
                mailTO.Item("Body") = "<h1 style='color:#1d92e5'>Brasafen</span> by <span style='color:#2DB7B0'>flexy</span>go</h1><br>
                        <span>" & Ii18n.Translate("You have received this automatic email because ", eTranslation_Areas.Visual_XML_Files) &
                        System.Net.WebUtility.HtmlEncode(userName) & Ii18n.Translate(" has changed the bank account", eTranslation_Areas.Visual_XML_Files) & "</span><p>" & System.Net.WebUtility.HtmlEncode(BankAccount) & "</p>" & path
                mailTO.Item("Status") = 1
                mailTO.Item("ObjectName") = "emp_Employee_ContractData"
                ' The mail is tied to the contract by its raw ContractId value, while the notice
                ' below uses a full column filter string.
                mailTO.Item("ObjectWhere") = Entity.Item("ContractId")


                ' Unlike ExpiredContracts, a missing HR address list counts as success with only a
                ' warning, because the bank data has already been saved.
                If Util.IsBlank(mailTO.Item("To")) Then
                    Ret.Success = True
                    Ret.WarningMessage = Ii18n.Translate("No employees with human resources role found", eTranslation_Areas.Visual_XML_Files)
                    Return True
                End If

                Dim notice As EntityObject = New EntityObject("sysNotice", Ret.ConfToken)
                notice.Item("Title") = Ii18n.Translate("New bank account", eTranslation_Areas.Visual_XML_Files)
                notice.Item("Message") = userName & Ii18n.Translate(" has changed the bank account", eTranslation_Areas.Visual_XML_Files)
                notice.Item("ReminderTime") = DateTime.Now
                notice.Item("ExpiryTime") = DateTime.Now.AddDays(7)
                notice.Item("AllUsers") = "false"
                notice.Item("AllUsersIsSent") = "false"
                notice.Item("MethodName") = "app"
                notice.Item("TypeId") = "object"
                notice.Item("ObjectName") = "emp_Employee_ContractData"
                ' The filter string has the form "Employees_ContractData.ContractId=" followed by
                ' the id, so the notice opens this one contract in an 800x800 popup on the given
                ' page.
                notice.Item("ObjectWhere") = "Employees_ContractData.ContractId=" & Entity.Item("ContractId").ToString()
                notice.Item("PageName") = "0201D86E-77A0-4D08-B552-C3460A899CB8"
                notice.Item("TargetId") = "popup800x800"
                notice.Item("InsertDate") = DateTime.Now

                If notice.Insert(True) Then

                    If mailTO.Insert(True) Then

                        Dim dt As DataTable = objDMConf.DataTable("SELECT id FROM AspNetUsers WHERE RoleId='hresources'")

                        ' The same zero-row case is also reported as success with a warning here.
                        ' In that case the notice and mail are already stored.
                        If dt.Rows.Count = 0 Then
                            Ret.Success = True
                            Ret.WarningMessage = Ii18n.Translate("No employees with human resources role found", eTranslation_Areas.Visual_XML_Files)
                            Return True
                        End If

                        For Each dr As DataRow In dt.Rows

                            Dim noticeUser As EntityObject = New EntityObject("sysNoticeUser", Ret.ConfToken)
                            noticeUser.Item("NoticeId") = notice.Item("NoticeId")
                            noticeUser.Item("UserId") = dr("id")

                            ' A failed link ends the process with the entity update, notice and
                            ' mail already in place.
                            If Not noticeUser.InsertProcess(noticeUser.TableName) Then
                                Ret.Success = False
                                Ret.LastException = noticeUser.LastException
                                Return False
                            End If
                        Next

                    Else
                        Ret.Success = False
                        Ret.LastException = mailTO.LastException
                        Return False
                    End If

                Else
                    Ret.Success = False
                    Ret.LastException = notice.LastException
                    Return False
                End If


            Else
                Ret.Success = False
                Ret.LastException = Entity.LastException
                Return False
            End If

            ' The success message is set only once every HR user has been linked to the notice.
            Ret.Success = True
            Ret.SuccessMessage = Ii18n.Translate("Request sent to HHRR", eTranslation_Areas.Visual_XML_Files)

            Return True

        Catch ex As Exception
            ' Any exception, including one from the entity update or the lookups, is handed back
            ' through Ret. The caller sees False even if earlier inserts went through.
            Ret.Success = False
            Ret.LastException = ex
            Return False

        Finally

            If Not (objDM Is Nothing) Then
                objDM.Close()
            End If

            If Not objDMConf Is Nothing Then
                objDMConf.Close()
            End If

        End Try

    End Function

End Class
