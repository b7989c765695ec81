' Signs a user in through the Azure AD OpenID Connect authorization-code flow, but only when the
' Azure login setting is on. Page_Load passes the query-string code to OpenIdAuth. With no code,
' OpenIdAuth stores a fresh state in session and redirects to the configured authorize address.
' With a code, it checks the state, trades the code for an access token in GetTokenFromCode,
' fetches the profile in GetUserInfo, and matches its mail field to a local account, which LogUser
' signs in. The shared LogOut builds script that sends the browser to the Azure sign-out address.
Imports Config
Imports OBRIVIA.Authentication
Imports OBRIVIA.Authentication.Identity
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.CORE
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing

Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.General.Util
Imports OBRIVIA.Web
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports System.Web

Imports Newtonsoft.Json
Imports RestSharp
Public Class AzureAuth
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Check login is enabled by config
        Try

            ' The key is tested with Contains before it is read. The value is lowercased before it
            ' is compared, so any casing of the setting is accepted.
            If Config.AppSettings.Contains(ConstAppSettingsAzureAuth) AndAlso AppSettings(ConstAppSettingsAzureAuth).Value.ToString.ToLower = ConstTrue Then
                ' QueryString returns Nothing when the code parameter is absent, which OpenIdAuth
                ' treats as the first visit and answers with the authorize redirect.
                OpenIdAuth(Request.QueryString(ConstParamCode))
            Else
                Throw New ArgumentException(ConstMsgInvalidOperation)
            End If
        Catch ex As Exception
            ' Every failure ends here, including the disabled-login exception, state mismatches
            ' and token or profile errors. Only the message is shown on the page, and nothing is
            ' rethrown.
            lblText.Text = ex.Message
        End Try

    End Sub

    Protected Sub LogIn(ByVal sender As Object, ByVal e As EventArgs) Handles MainButton.Click
        Response.Redirect(ConstRedirectAzureLogin)
    End Sub


    ''' <summary>
    ''' Performs no redirect itself: the script put in Ret.JSCode must be run by the caller. The
    ''' tenant, client id and logout-redirect placeholders are filled the same way as in OpenIdAuth,
    ''' and the function returns True.
    ''' </summary>
    Public Shared Function LogOut(ByVal Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper) As Boolean
        'Get Settings
        Dim logoutredirecturl = AppSettings(ConstAppSettingsAzureLogout).Value
        Dim clientid = AppSettings(ConstAppSettingsAzureClientId).Value
        Dim choosentenant = AppSettings(ConstAppSettingsAzureTenant).Value

        Dim val = AppSettings(ConstAppSettingsAzureLogOutUrl).Value
        ' Keep this in step with the same substitution in OpenIdAuth.
        val = val.Replace(ConstParamTenant, choosentenant).Replace(ConstParamClientId, clientid).Replace(ConstParamLogoutRedirect, logoutredirecturl)

        ' The filled sign-out address becomes argument {0} of ConstRedirectAzureLogoutFormat.
        Ret.JSCode = String.Format(ConstRedirectAzureLogoutFormat, val)
        Ret.Success = True

        Return True
    End Function

    ''' <summary>
    ''' Posts the grant type, code, redirect address, client credentials and scope as multipart form
    ''' data, then reads the JSON reply into a dictionary and returns its access-token entry. If the
    ''' reply lacks that entry, as an error reply would, the dictionary lookup throws
    ''' KeyNotFoundException, which Page_Load displays.
    ''' </summary>
    Function GetTokenFromCode(ByVal tokenEndpoint As String, ByVal code As String, ByVal redirecturl As String, ByVal clientid As String, ByVal clientesecret As String) As String
        Dim client = New RestClient(tokenEndpoint)
        client.Timeout = -1
        Dim request = New RestRequest(Method.POST)
        request.AlwaysMultipartFormData = True
        request.AddParameter(ConstGrantType, ConstAuthorizationCode)
        request.AddParameter(ConstParamCode, code)
        request.AddParameter(ConstRedirectUri, redirecturl)
        request.AddParameter(ConstClientId, clientid)
        request.AddParameter(ConstClientSecret, clientesecret)
        request.AddParameter(ConstScope, ConstAzureTenantScope)
        Dim response As IRestResponse = client.Execute(request)
        Dim content As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(response.Content)
        Return content(ConstAccessToken).ToString

    End Function

    ''' <summary>
    ''' Sends the token as a bearer Authorization header and returns the whole JSON profile.
    ''' OpenIdAuth then reads only the mail entry from it. ConstBearer is joined directly to the
    ''' token, so it must hold any separating space itself.
    ''' </summary>
    Function GetUserInfo(ByVal userEndpoint As String, bearer As String) As Dictionary(Of String, Object)

        Dim client As RestClient = New RestClient(userEndpoint)
        client.Timeout = -1
        Dim request As RestRequest = New RestRequest(Method.POST)
        request.AddHeader(ConstAuthorization, ConstBearer & bearer)
        request.AlwaysMultipartFormData = True
        Dim response As IRestResponse = client.Execute(request)
        Return JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(response.Content)

    End Function

    ''' <summary>
    ''' All endpoint addresses are built from settings before the branch, so the authorize request
    ''' and the token exchange use the same tenant, client id and redirect address.
    ''' </summary>
    Sub OpenIdAuth(ByVal code As String)

        'Get Settings
        Dim logoutredirecturl = AppSettings(ConstAppSettingsAzureLogout).Value
        Dim redirecturl = AppSettings(ConstAppSettingsAzureRedirect).Value
        ' The redirect setting may hold the ConstParamLogoutRedirect placeholder. It is filled with
        ' the logout setting, as the sign-out address is.
        redirecturl = redirecturl.Replace(ConstParamLogoutRedirect, logoutredirecturl)

        Dim clientesecret = AppSettings(ConstAppSettingsAzureClientSecret).Value
        Dim clientid = AppSettings(ConstAppSettingsAzureClientId).Value

        'First Login with Office 265 Account, choose which tenant
        '---https://login.microsoftonline.com/{tenant}/oauth2/v2.0/authorize?

        Dim choosentenant = AppSettings(ConstAppSettingsAzureTenant).Value
        Dim azureendpoint = AppSettings(ConstAppSettingsAzureOpenId).Value
        azureendpoint = azureendpoint.Replace(ConstParamTenant, choosentenant).Replace(ConstParamClientId, clientid).Replace(ConstParamRedirectUrl, redirecturl)

        Dim tokenendpoint = AppSettings(ConstAppSettingsAzureToken).Value
        ' The token endpoint needs only the tenant placeholder filled.
        tokenendpoint = tokenendpoint.Replace(ConstParamTenant, choosentenant)
        Dim userendpoint = AppSettings(ConstAppSettingsAzureUserEndPoint).Value

        Dim val = AppSettings(ConstAppSettingsAzureLogOutUrl).Value
        val = val.Replace(ConstParamTenant, choosentenant).Replace(ConstParamClientId, clientid).Replace(ConstParamLogoutRedirect, logoutredirecturl)


        'Not Auth Yet
        If Not code Is Nothing Then
            ' The callback must carry the state this session sent to the authorize endpoint, so a
            ' code obtained by someone else can't sign this browser in. The state is used once.
            Dim state = Session(ConstParamState)
            Session.Remove(ConstParamState)
            If IsBlank(state) OrElse Request.QueryString(ConstParamState) <> state Then Throw New InvalidOperationException(ConstMsgInvalidLoginAzure)
            'Authenticate 
            Dim manager as ApplicationUserManager = Context.GetOwinContext().GetUserManager(Of ApplicationUserManager)()
            ' The redirect address passed here is the one placed in the authorize address, because
            ' the token endpoint compares the two.
            Dim token As String = GetTokenFromCode(tokenendpoint, code, redirecturl, clientid, clientesecret)
            Dim mepayload = GetUserInfo(userendpoint, token)


            ' The mail claim is matched against either the email or the user name of a local
            ' account. If the profile has no mail entry, the indexer throws before any lookup.
            Dim mylogin As ApplicationUser = manager.FindByEmailOrUserName(mepayload(ConstAzureMail).ToString())  'MyLocal login + Pass to call
            If Not mylogin Is Nothing Then
                LogUser(mylogin)
                Return
            Else
                ' Unlike the check in Page_Load, this setting is read without a Contains test.
                If Config.AppSettings(ConstAppSettingsAzureAutoRegister).Value.ToString.ToLower = ConstTrue Then


                    Dim confToken As ConfToken = GlobalVars.CreateConfToken(ConstDefault)
                    ' The registration routine's name comes from settings, and it runs under the
                    ' default configuration token.
                    Dim objProcessManager = New ProcessManager(AppSettings(ConstAppSettingsAzureRegisterFunc).Value, confToken)
                    ' The upper bound is 0, so the array holds exactly one slot, which carries the
                    ' whole profile dictionary.
                    Dim Params As KeyValuePairs() = New KeyValuePairs(0) {}
                    Params(0) = New KeyValuePairs(ConstAzureUser, mepayload)

                    Dim ent As New EntityObject(ConstAzureRegister, confToken)

                    Dim result = objProcessManager.run(ent, Params, True)

                    If result.Success Then
                        ' The account is looked up again because the registration process is what
                        ' creates it. If the account still cannot be found, the login fails with
                        ' the generic Azure login message.
                        mylogin = manager.FindByEmailOrUserName(mepayload(ConstAzureMail).ToString())  'MyLocal login + Pass to call
                        If Not mylogin Is Nothing Then
                            LogUser(mylogin)
                            Return
                        Else
                            Throw New InvalidOperationException(ConstMsgInvalidLoginAzure)
                        End If
                    Else
                        Throw result.LastException
                    End If
                Else
                    Throw New InvalidOperationException(ConstMsgAzureUserNotRegistered)
                End If
            End If


            'https://docs.microsoft.com/es-es/azure/active-directory/develop/active-directory-protocols-oauth-code


        Else
            'Get Access Code 
            Dim state = Guid.NewGuid().ToString("N")
            ' The "N" format gives 32 hex digits with no hyphens, so the value needs no escaping
            ' in the query string.
            Session(ConstParamState) = state
            ' AbsoluteUri gives the escaped form of the built authorize address, with the state the
            ' callback must bring back. The request is not ended by aborting the thread: on Mono
            ' that abort can resurface in a later request.
            Response.Redirect(New Uri(azureendpoint & "&" & ConstParamState & "=" & state).AbsoluteUri, False)
        End If


    End Sub

    ''' <summary>
    ''' Signs in by user name through LoginService and records the outcome with login1.Log_User
    ''' whether or not it succeeded. Any status other than Success becomes an exception carrying
    ''' validationMsg as it stands after DirectSignIn.
    ''' </summary>
    Sub LogUser(user As ApplicationUser)
        Dim validationMsg As String = ConstEmptyString
        Dim loginresult = New LoginService().DirectSignIn(user.UserName, True, False, validationMsg)

        login1.Log_User(loginresult, user.UserName)

        If loginresult = SignInStatus.Success Then
            ' ReturnUrl is read from the current callback's query string. The caller returns right
            ' after LogUser, so nothing else runs after the redirect.
            IdentityHelper.RedirectToReturnUrl(Request.QueryString(ConstParamReturnUrl), Response, False, Context)
        Else
            Throw New InvalidOperationException(validationMsg)
        End If


    End Sub

End Class
