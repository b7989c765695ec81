' Confirms a user's email from a link carrying a code and a user id, then sets the account's first
' password. Page_Load applies translated control texts when a validation language is configured,
' and shows the error panel if either link value is missing. The button handler rate-checks the
' attempt with CheckBlackList, confirms the email through the OWIN user manager and adds the typed
' password, switching PassPanel, successPanel and errorPanel to show the outcome. Error texts pass
' through TranslateConfirmMessages, which falls back to the original message.
Imports Config
Imports OBRIVIA.CORE
Imports OBRIVIA.Data
Imports OBRIVIA.Environment
Imports OBRIVIA.Environment.Sentinel

Imports OBRIVIA.Utilities.General.Util
Imports OBRIVIA.Web
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports System.Web
Public Class Confirm
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not IsBlank(AppSettings(ConstAppSettingsValidationLanguage).Value) Then TranslateConfirm(AppSettings.Item(ConstAppSettingsValidationLanguage).Value)

        Dim code = OBRIVIA.Authentication.Identity.IdentityHelper.GetCodeFromRequest(Request)
        Dim userId = OBRIVIA.Authentication.Identity.IdentityHelper.GetUserIdFromRequest(Request)
        ' When both values are present, the panels keep their declared visibility.
        If code IsNot Nothing AndAlso userId IsNot Nothing Then

        Else
            successPanel.Visible = False
            errorPanel.Visible = True
            DisplayErrorMessage(Page, ConstMsgErrorSet, ConstMsgInvalidToken)
        End If
    End Sub

    Private Sub MainButton_Click(sender As Object, e As EventArgs) Handles MainButton.Click

        Dim code = OBRIVIA.Authentication.Identity.IdentityHelper.GetCodeFromRequest(Request)
        Dim userId = OBRIVIA.Authentication.Identity.IdentityHelper.GetUserIdFromRequest(Request)
        ' The code and user id are read from the request again on postback, because the page keeps
        ' neither between requests.
        If code IsNot Nothing AndAlso userId IsNot Nothing Then

            'if there are somepasword restrictions we need to bypass them on confirm
            CheckBlackList(ConstFuncConfirmSecureBypass, New Dictionary(Of String, Object) From {{ConstParamCode, code}, {ConstAttribUserId, userId}, {ConstAttribPassword, Password.Text}}, userId)

            ' Reached only if CheckBlackList did not throw, so a blocked attempt never confirms
            ' the email.
            Dim manager = Context.GetOwinContext().GetUserManager(Of OBRIVIA.Authentication.Identity.ApplicationUserManager)()
            Dim result = manager.ConfirmEmail(userId, code)
            If result.Succeeded Then
                PassPanel.Visible = True
                successPanel.Visible = False

                ' The password is added only after confirmation succeeds. If adding it fails, the
                ' email stays confirmed and PassPanel, set visible above, remains shown for
                ' another try.
                result = manager.AddPassword(userId, Password.Text)
                If result.Succeeded Then
                    PassPanel.Visible = False
                    successPanel.Visible = True

                Else
                    ' Only the first error of the result is translated and shown.
                    DisplayErrorMessage(Page, ConstMsgErrorSet, TranslateConfirmMessages(AppSettings(ConstAppSettingsValidationLanguage).Value, result.Errors(0).ToString()))
                End If

            Else
                PassPanel.Visible = False
                successPanel.Visible = False
                errorPanel.Visible = True
                DisplayErrorMessage(Page, ConstMsgErrorSet, TranslateConfirmMessages(AppSettings(ConstAppSettingsValidationLanguage).Value, ConstFeeLoginError))
            End If
        Else
            PassPanel.Visible = False
            successPanel.Visible = False
            errorPanel.Visible = True
            DisplayErrorMessage(Page, ConstMsgErrorSet, ConstMsgErrorAccount)
        End If
    End Sub

    ''' <summary>
    ''' Runs two checks. If the strict list rejects the call, it is logged at Error severity and an
    ''' exception stops the confirmation. Otherwise the log-and-alert list is checked, and a
    ''' rejection there only logs a Warning. The caller passes the user id as Username.
    ''' </summary>
    Public Sub CheckBlackList(FunctionName As String, Params As IDictionary(Of String, Object), Username As String)
        'Check if the function exceeds the limit of calls
        Dim br As BlackList = New BlackList(ConstBlacklistStrict)
        If Not br.Check(FunctionName, Params) Then
            logBlackListErrors(FunctionName, Params, eErrorSeverity.Error, Username, ConstEmptyString, br.LastError)
            Throw New InvalidOperationException(ConstMsgTooManyCalls)
        Else
            Dim bl As BlackList = New BlackList(ConstBlacklistLogAndAlert)
            If Not bl.Check(FunctionName, Params) Then
                'Blacklist without validation only logs the problems
                logBlackListErrors(FunctionName, Params, eErrorSeverity.Warning, Username, ConstEmptyString, bl.LastError)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each row's attribute column selects a control and its text column supplies the text. Rows
    ''' with unknown attributes are ignored, a repeated attribute lets the later row win, and the
    ''' function returns True.
    ''' </summary>
    Function TranslateConfirm(CultureId As String) As Boolean
        Dim multiLanguage = New DataManager(ConstConnDefault)
        Dim dt = multiLanguage.DataTable(String.Format(ConstSqlTranslateConfirm, CultureId))
        For Each rw As DataRow In dt.Rows
            Select Case rw.Item(ConstUIAttribute).ToString()
                Case ConstAttribPassword
                    Password.Attributes(ConstAttributePlaceHolder) = rw.Item(ConstUIText).ToString()

                Case ConstAttribConfirm
                    ConfirmPassword.Attributes(ConstAttributePlaceHolder) = rw.Item(ConstUIText).ToString()

                Case ConstAttribConfirmPassword
                    ValidatorPassword.ErrorMessage = rw.Item(ConstUIText).ToString()

                Case ConstAttribConfirmMainButton
                    MainButton.Text = rw.Item(ConstUIText).ToString()

                Case ConstAttribConfirmLogin
                    loginBtn.Text = rw.Item(ConstUIText).ToString()

                Case ConstAttribConfirmMessage
                    ThanksMessage.Text = rw.Item(ConstUIText).ToString()
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' A blank culture returns the message untouched. Messages containing the new-password-required
    ''' or invalid-token markers share one translated text, and other messages are looked up by
    ''' their own text.
    ''' </summary>
    Function TranslateConfirmMessages(CultureId As String, Message As String) As String
        Dim multiLanguage = New DataManager(ConstConnDefault)
        Dim sReturn As String = Nothing
        If Not IsBlank(CultureId) Then

            If Message.Contains(ConstNewPasswordRequired) OrElse Message.Contains(ConstErrorInvalidToken) Then
                sReturn = multiLanguage.GetValue(String.Format(ConstSqlConfirmNullPassError, CultureId))
            Else
                ' Single quotes are doubled so the message can sit inside a quoted SQL string
                ' literal, for example "can't" becomes "can''t".
                sReturn = multiLanguage.GetValue(String.Format(ConstSqlConfirmMessageError, CultureId, Message.Replace("'", "''")))
            End If

            ' A blank lookup result falls back to the untranslated message, so the user always
            ' sees some text.
            If IsBlank(sReturn) Then sReturn = Message
            Return sReturn
        Else
            Return Message
        End If

    End Function

End Class
