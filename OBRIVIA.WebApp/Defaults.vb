''' <summary>Names and texts of the web application (setting keys, query keys, procedure and parameter names, messages).</summary>
Public Class _Defaults
    Public Const cAllowAnonymousAccess As String = "AllowAnonymousAccess"
    Public Const cTrue As String = "true"
    Public Const cLoginPage As String = "~/login.aspx"
    ''' <summary>Put between the login page and the URL-encoded address to come back to.</summary>
    Public Const cLoginCallBackName As String = "?ReturnUrl="
    Public Const AccessTokenQueryString As String = "access_token"
    Public Const cDownloadAPIDefaultMIMEType As String = "application/octet-stream"
    Public Const cErrorDownloadDenied As String = "Access denied."
    Public Const cErrorDownloadNotFound As String = "Document not found."
    Public Const cErrorLinkExpired As String = "The link has expired."
    Public Const cErrorMessageType As String = "text/plain"
    Public Const DownloadCodeQueryString As String = "token"
    Public Const DownloadPreview As String = "preview"
    Public Const DownloadSize As String = "size"
    Public Const DownloadIsDocumentViewer As String = "viewer"
    Public Const DownloadIsDocumentViewerValue As String = "true"
    Public Const InlineName As String = "inline; filename="
    Public Const AttachmentName As String = "attachment; filename="
    ''' <summary>Stored procedure finding a webhook (flx_getwebhook in the configuration database) and its parameters / result columns.</summary>
    Public Const FLX_GetWebHook As String = "FLX_GetWebHook"
    Public Const Param_WebHookID As String = "WebHookID"
    Public Const param_IsAuthUser As String = "IsAuthUser"
    Public Const Param_WH_LimitedToDomain As String = "LimitedToDomain"
    Public Const Param_WH_DefaultProcess As String = "DefaultProcess"
    Public Const param_WebHookCallContent As String = "WebHookCallContent"
    ''' <summary>Key of the token in a user's session (as OBRIVIA.Web.GlobalVars keeps it).</summary>
    Public Const Session_ConfToken As String = "ConfToken"
    Public Const cErrorPageInvalidRequest_2 As String = "Invalid request: "
End Class

''' <summary>Error page texts and the guest user.</summary>
Public Class Defaults
    Public Const cErrorPageInvalidRequest As String = "The request could not be processed."
    Public Const cErrorPageCodeQueryString As String = "handler"
    Public Const cErrorPageInvalidRequest__ErrorHandled As String = "The error has been handled."
    ''' <summary>Five-character marker before each inner message or trace line.</summary>
    Public Const cErrorPageNewLine As String = "<br/>"
    ''' <summary>User whose token runs guest webhooks.</summary>
    Public Const cGuestUser As String = "guest"
End Class

''' <summary>Application-wide values.</summary>
Public Class _Globals
    ''' <summary>Name of the configuration database's connection string.</summary>
    Public Shared Function GetADOConnectionString() As String
        Return "ConfConnectionString"
    End Function
End Class

Namespace My.Resources
    ''' <summary>Messages of the process controller.</summary>
    Friend Module Resources
        Friend Const mess_process_correctly As String = "The process {0} did not finish correctly."
        Friend Const mess_process As String = "The process could not be run."
        Friend Const mess_continue_operation As String = "The operation finished correctly."
        Friend Const mess_can_not_retrive_process As String = "The process could not be retrieved."
    End Module
End Namespace
