Imports System.Security.Principal
Imports System.Web
Imports System.Web.Security
Imports Microsoft.AspNet.Identity.Owin
Imports OBRIVIA.Authentication.Identity
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Namespace Authentication
    ''' <summary>Signs users in: a forms-authentication cookie and a new configuration token in the user's session.</summary>
    Public Class LoginService
        Private ReadOnly _users As New ApplicationUserManager()

        ''' <summary>Sign-in with a user name (or e-mail) and password.</summary>
        Public Function PasswordSignIn(userName As String, password As String, isPersistent As Boolean, ByRef validationMsg As String) As SignInStatus
            Dim u = _users.FindByEmailOrUserName(userName)
            If Not _users.CheckPassword(u, password) Then
                validationMsg = "Invalid user name or password."
                Return SignInStatus.Failure
            End If
            Return SignIn(u, isPersistent, True, validationMsg)
        End Function

        ''' <summary>Sign-in without a password, for an identity proven elsewhere (e.g. the Azure directory).</summary>
        Public Function DirectSignIn(userName As String, isPersistent As Boolean, checkLockout As Boolean, ByRef validationMsg As String) As SignInStatus
            Dim u = _users.FindByName(userName)
            If u Is Nothing Then
                validationMsg = "Unknown user."
                Return SignInStatus.Failure
            End If
            Return SignIn(u, isPersistent, checkLockout, validationMsg)
        End Function

        ''' <summary>Sign-in with one of the user's unexpired access tokens (useraccesstokens); callBack becomes "~/" when blank; redirect: go there.</summary>
        Public Function AccessTokenSignIn(userName As String, accessToken As String, isPersistent As Boolean, checkLockout As Boolean, ByRef callBack As String, redirect As Boolean) As SignInStatus
            Dim u = _users.FindByName(userName)
            If u Is Nothing OrElse Util.IsBlank(accessToken) Then Return SignInStatus.Failure
            Dim dm As New DataManager("ConfConnectionString")
            Try
                If dm.GetValue("SELECT COUNT(*) FROM [useraccesstokens] WHERE [userid]=@UserId AND [token]=@Token AND ([expiresutc] IS NULL OR [expiresutc] > @Now)",
                               New BaseCollection From {{"UserId", u.Id}, {"Token", accessToken}, {"Now", Date.UtcNow}}) = 0 Then Return SignInStatus.Failure
            Finally
                dm.Close()
            End Try
            Dim result = SignIn(u, isPersistent, checkLockout, Nothing)
            If result = SignInStatus.Success Then
                If Util.IsBlank(callBack) Then callBack = "~/"
                If redirect Then HttpContext.Current.Response.Redirect(callBack, False)
            End If
            Return result
        End Function

        ''' <summary>Sets the cookie, the request's user and the user's token; a locked-out user (checkLockout) is refused.</summary>
        Private Function SignIn(u As ApplicationUser, isPersistent As Boolean, checkLockout As Boolean, ByRef validationMsg As String) As SignInStatus
            If checkLockout AndAlso u.LockoutEnabled AndAlso u.LockoutEndDateUtc > Date.UtcNow Then
                validationMsg = "The account is locked out."
                Return SignInStatus.LockedOut
            End If
            FormsAuthentication.SetAuthCookie(u.UserName, isPersistent)
            HttpContext.Current.User = New GenericPrincipal(New GenericIdentity(u.UserName, "Forms"), New String() {})
            GlobalVars.CreateConfToken(u.UserName)
            Return SignInStatus.Success
        End Function
    End Class
End Namespace
