Imports System.Web.UI.WebControls
Imports Microsoft.AspNet.Identity.Owin
Imports OBRIVIA.Authentication
Imports OBRIVIA.Authentication.Identity
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General

''' <summary>Sign-in page (user name or e-mail, password); on success goes back to the ReturnUrl query value.</summary>
Public Class login1
    Inherits System.Web.UI.Page

    Protected WithEvents UserName As TextBox
    Protected WithEvents Password As TextBox
    Protected WithEvents LoginButton As Button
    Protected WithEvents Message As Label

    Protected Sub LoginButton_Click(sender As Object, e As EventArgs) Handles LoginButton.Click
        Dim validationMsg As String = Nothing
        ' validationMsg is passed by reference and receives the text shown when sign-in fails.
        Dim result = New LoginService().PasswordSignIn(UserName.Text, Password.Text, False, validationMsg)
        ' Every attempt is logged before the redirect, whether it failed or succeeded.
        Log_User(result, UserName.Text)
        If result = SignInStatus.Success Then
            IdentityHelper.RedirectToReturnUrl(Request.QueryString("ReturnUrl"), Response, False, Context)
        Else
            Message.Text = validationMsg
        End If
    End Sub

    ''' <summary>Records a sign-in attempt and its result in the syslogins table.</summary>
    Public Shared Sub Log_User(result As SignInStatus, userName As String)
        Dim dm As New DataManager("ConfConnectionString")
        Try
            ' The status is stored as its enum name, for example "Success", through the @UserName
            ' and @Result parameters.
            dm.ExecuteSql("INSERT INTO [syslogins] ([username],[result]) VALUES (@UserName,@Result)", New BaseCollection From {{"UserName", userName}, {"Result", result.ToString()}})
        Finally
            ' Closing in Finally releases the connection even when the insert throws.
            dm.Close()
        End Try
    End Sub
End Class
