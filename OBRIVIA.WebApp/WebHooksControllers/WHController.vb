' Exposes webhook endpoints that look up a webhook definition by ID through a stored procedure
' and, if found and the caller's domain header matches, run its default process. The secure route
' also requires API authorization and runs under the caller's identity; the guest route runs as
' the guest user. A failed lookup or domain check writes a 401 response and ends it. Exceptions
' from either route are rethrown wrapped with the webhook ID.
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Processing
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Web.Http
Imports System.Data
Imports OBRIVIA.WebApiControllers.WA_EntityController

Namespace WebHooksControllers

    Public Class WHController
        Inherits ApiController

        ''' <summary>
        ''' post data
        ''' </summary>
        ''' <param name="WebHookID"></param>
        ''' <returns>Object entity</returns>
        <HttpPost>
        <HttpGet>
        <HttpPut>
        <BasicAuthenticationAttribute>
        <Route("webhook/{WebHookID}")>
        <ApiAuthorizeAttribute>
        Public Function SecureWebHook(WebHookID As String) As IHttpActionResult
            Try
                Return Json(executeWebHook(WebHookID, True))
            Catch ex As Exception
                Throw New Exception("Error executing secure webHook: " & WebHookID & " - " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' post data without authentication required
        ''' </summary>
        ''' <param name="WebHookID"></param>
        ''' <returns>Object entity</returns>
        <HttpPost>
        <HttpGet>
        <HttpPut>
        <BasicAuthenticationAttribute>
        <Route("webhook/guest/{WebHookID}")>
        Public Function GuestWebHook(WebHookID As String) As IHttpActionResult
            Try
                Return Json(executeWebHook(WebHookID, False))
            Catch ex As Exception
                Throw New Exception("Error executing secure webHook: " & WebHookID & " - " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' verifyBasicAuth is sent to the stored procedure as the auth flag and also decides
        ''' whether the conf token belongs to the signed-in user or the guest user.
        ''' </summary>
        Private Function executeWebHook(ByVal WebHookID As String, Optional verifyBasicAuth As Boolean = True) As ProcessHelper
            Dim data As DataManager = New DataManager(_Globals.GetADOConnectionString, False, Nothing)
            Dim dt As New DataTable
            Dim sql As String = _Defaults.FLX_GetWebHook
            Dim params As New OBRIVIA.Utilities.General.BaseCollection
            params.Add(_Defaults.Param_WebHookID, WebHookID) 'Define Parameter for the sql command
            params.Add(_Defaults.param_IsAuthUser, verifyBasicAuth)
            data.ExecuteStoredResult(sql, params, dt)

            If dt.Rows.Count > 0 Then
                ' An empty domain restriction allows any caller; otherwise the request header
                ' named like the column must contain the stored value, case-insensitively. A
                ' stored "abc" accepts a header "xabcx"; a missing header becomes empty and fails.
                If dt.Rows(0)(_Defaults.Param_WH_LimitedToDomain).ToString = Constants.cEmptyString OrElse _
                    If(HttpContext.Current.Request.Headers(_Defaults.Param_WH_LimitedToDomain), Constants.cEmptyString).ToLower.Contains(dt.Rows(0)(_Defaults.Param_WH_LimitedToDomain).ToString.ToLower) Then

                    Dim objProcessManager As ProcessManager = New ProcessManager(dt.Rows(0)(_Defaults.Param_WH_DefaultProcess).ToString, getConfToken(verifyBasicAuth))

                    ' filters(1) declares an upper bound of 1, so the array holds two pairs: the
                    ' webhook ID and the whole current request for the process to read.
                    Dim filters(1) As KeyValuePairs
                    filters(0) = New KeyValuePairs(_Defaults.Param_WebHookID, WebHookID)
                    filters(1) = New KeyValuePairs(_Defaults.param_WebHookCallContent, HttpContext.Current.Request)

                    Return objProcessManager.run(Nothing, filters, True)
                Else
                    LaunchError(Constants.cErrorInvalidSession)
                End If
            Else
                LaunchError(Constants.cErrorInvalidSession)
            End If
            ' Reached only after LaunchError has written the 401 and ended the response.
            Return Nothing
        End Function

        ''' <summary>
        ''' A conf token already cached in the user's session is reused; otherwise a new one is
        ''' created for that user name.
        ''' </summary>
        Private Function getConfToken(Optional isAuthUser As Boolean = False) As ConfToken
            Dim sessionUserName As String = Defaults.cGuestUser
            If isAuthUser Then
                sessionUserName = Utilities.General.Security.getIdentity(HttpContextBaseExtensions.GetOwinContext(HttpContextManager.Current).Authentication.User).Name
            End If

            If MySession.UserSession(sessionUserName).ContainsKey(_Defaults.Session_ConfToken) Then
                Return MySession.UserSession(sessionUserName)(_Defaults.Session_ConfToken)
            Else
                Return GlobalVars.CreateConfToken(sessionUserName)
            End If
        End Function

        ''' <summary>
        ''' Response.End stops further output, so the error text and 401 are what the caller
        ''' receives.
        ''' </summary>
        Public Sub LaunchError(errorMsg As String)
            HttpContext.Current.Response.Write(_Defaults.cErrorPageInvalidRequest_2 & errorMsg)
            HttpContext.Current.Response.ContentType = _Defaults.cErrorMessageType
            HttpContext.Current.Response.StatusCode = 401
            HttpContext.Current.Response.End()

        End Sub

    End Class


End Namespace
