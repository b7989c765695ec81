Imports System.Web.Mvc
Imports OBRIVIA.Configuration
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities

Namespace Controlers.UI

    ''' <summary>
    ''' Read-only session state: requests from one session can run side by side, and session writes
    ''' are not saved.
    ''' </summary>
    <SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
    Public Class MailController
        Inherits FlxController

#Region "Mail functions"

        <BlacklistCheckAttribute(), CompressAttribute()>
        Function GetMailConfig(ByVal ModuleName As String, ByVal PageName As String, ByVal ObjectName As String, ByVal ObjectWhere As String) As ActionResult
            Try
                ' The four identifiers reach the mail layer in a different order from how they are
                ' declared (ModuleName, PageName, ObjectName, ObjectWhere), and that order matches
                ' the layer call.
                Return Json(OBRIVIA.UI.Mail.GetMailConfig(ModuleName, PageName, ObjectName, ObjectWhere))
            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.MailConfig.Translate, ex, Response))
            End Try
        End Function

        ''' <summary>
        ''' GetMailFolders takes no request input, so the folder list depends only on what the mail
        ''' layer reads for itself.
        ''' </summary>
        <CompressAttribute(), BlacklistCheckAttribute()>
        Function GetMailFolders() As ActionResult
            Try
                Return Json(OBRIVIA.UI.Mail.GetMailFolders())
            Catch ex As LocalizedException
                ' GetMailConfig, GetMailFolders, GetMailHeaders and GetMail all report errors
                ' under the MailConfig caption.
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.MailConfig.Translate, ex, Response))
            End Try
        End Function

        ''' <summary>
        ''' With no arguments the request asks for Uid 0, PageSize 50, Folder "inbox", Seen False,
        ''' empty address, subject and body filters, and no date bounds.
        ''' </summary>
        <CompressAttribute(), BlacklistCheckAttribute()>
        Function GetMails(Optional Uid As Long = 0, Optional PageSize As Integer = 50, Optional Folder As String = "inbox", Optional Seen As Boolean = False, Optional MailAddress As String = "", Optional Subject As String = "", Optional Body As String = "", Optional ByVal MailDateMin As Object = Nothing, Optional ByVal MailDateMax As Object = Nothing) As ActionResult
            Try
                Return Json(OBRIVIA.UI.Mail.GetMails(Uid, PageSize, Folder, Seen, MailAddress, Subject, Body, MailDateMin, MailDateMax))
            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.GetMails.Translate, ex, Response))
            End Try
        End Function


        ''' <summary>
        ''' Folder is required; PageSize defaults to 50, the same default as the list actions.
        ''' </summary>
        <CompressAttribute(), BlacklistCheckAttribute()>
        Function DownloadMails(ByVal Folder As String, Optional PageSize As Integer = 50) As ActionResult
            Try
                Return Json(OBRIVIA.UI.Mail.DownloadMails(Folder, PageSize))
            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.DownloadMails.Translate, ex, Response))
            End Try
        End Function

        ''' <summary>
        ''' Takes the same filters and defaults as GetMails, except that paging is by Page (default
        ''' 0) in place of Uid.
        ''' </summary>
        <CompressAttribute(), BlacklistCheckAttribute()>
        Function GetMailHeaders(Optional Page As Integer = 0, Optional PageSize As Integer = 50, Optional Folder As String = "inbox", Optional Seen As Boolean = False, Optional MailAddress As String = "", Optional Subject As String = "", Optional Body As String = "", Optional ByVal MailDateMin As Object = Nothing, Optional ByVal MailDateMax As Object = Nothing) As ActionResult
            Try
                Return Json(OBRIVIA.UI.Mail.GetMailHeaders(Page, PageSize, Folder, Seen, MailAddress, Subject, Body, MailDateMin, MailDateMax))
            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.MailConfig.Translate, ex, Response))
            End Try
        End Function

        ''' <summary>
        ''' MessageId and Mode are both required strings and are forwarded without parsing.
        ''' </summary>
        <CompressAttribute(), BlacklistCheckAttribute()>
        Function GetMail(ByVal MessageId As String, ByVal Mode As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.Mail.GetMail(MessageId, Mode))
            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.MailConfig.Translate, ex, Response))
            End Try
        End Function

        ''' <summary>
        ''' Takes no request input: the account id comes from GlobalVars.ConfToken.account.u_id on
        ''' the server, so the client cannot choose which account's badge value it gets.
        ''' </summary>
        <CompressAttribute(), BlacklistCheckAttribute()>
        Function GetMailBadgeValue() As ActionResult
            Try
                ' If ConfToken or its account is Nothing, the resulting NullReferenceException is
                ' not a LocalizedException and escapes the catch below.
                Return Json(OBRIVIA.UI.Mail.GetMailBadgeValue(OBRIVIA.Web.GlobalVars.ConfToken.account.u_id))
            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.MailBadgeValue.Translate, ex, Response))
            End Try
        End Function

#End Region

    End Class
End Namespace
