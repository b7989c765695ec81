Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Principal
Imports System.Text
Imports System.Threading
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports System.Web.Http.Results
Imports OBRIVIA.Authentication.Identity

Namespace WebApiControllers
    ''' <summary>Authentication filters of the Web API controllers.</summary>
    Public Class WA_EntityController
        ''' <summary>Signs the request in from an "Authorization: Basic" header (user name or e-mail, password); wrong credentials answer 401, no header leaves it anonymous. A 401 is never turned into the login-page redirect.</summary>
        Public Class BasicAuthenticationAttribute
            Inherits Attribute
            Implements IAuthenticationFilter

            Public ReadOnly Property AllowMultiple As Boolean Implements IFilter.AllowMultiple
                Get
                    Return False
                End Get
            End Property

            Public Function AuthenticateAsync(c As HttpAuthenticationContext, t As CancellationToken) As Task Implements IAuthenticationFilter.AuthenticateAsync
                System.Web.HttpContext.Current.Response.SuppressFormsAuthenticationRedirect = True
                Dim h = c.Request.Headers.Authorization
                If h IsNot Nothing AndAlso String.Equals(h.Scheme, "Basic", StringComparison.OrdinalIgnoreCase) Then
                    Dim pair = Encoding.UTF8.GetString(Convert.FromBase64String(If(h.Parameter, ""))).Split(New Char() {":"c}, 2)
                    Dim users As New ApplicationUserManager()
                    Dim u = users.FindByEmailOrUserName(pair(0))
                    If pair.Length = 2 AndAlso users.CheckPassword(u, pair(1)) Then
                        c.Principal = New GenericPrincipal(New GenericIdentity(u.UserName, "Basic"), New String() {})
                    Else
                        c.ErrorResult = New UnauthorizedResult({New AuthenticationHeaderValue("Basic")}, c.Request)
                    End If
                End If
                Return Task.FromResult(0)
            End Function

            ''' <summary>Nothing to add: the 401 answers carry the Basic challenge already.</summary>
            Public Function ChallengeAsync(c As HttpAuthenticationChallengeContext, t As CancellationToken) As Task Implements IAuthenticationFilter.ChallengeAsync
                Return Task.FromResult(0)
            End Function
        End Class

        ''' <summary>Answers 401 (with the Basic challenge) unless the request is signed in.</summary>
        Public Class ApiAuthorizeAttribute
            Inherits AuthorizationFilterAttribute

            Public Overrides Sub OnAuthorization(c As HttpActionContext)
                Dim p = c.RequestContext.Principal
                If p Is Nothing OrElse Not p.Identity.IsAuthenticated Then
                    c.Response = c.Request.CreateResponse(HttpStatusCode.Unauthorized)
                    c.Response.Headers.WwwAuthenticate.Add(New AuthenticationHeaderValue("Basic"))
                End If
            End Sub
        End Class
    End Class

    ''' <summary>An action that ended the response itself (Response.End, e.g. WHController.LaunchError) keeps the status it set instead of becoming a 500.</summary>
    Public Class EndedResponseFilter
        Inherits ExceptionFilterAttribute

        Public Overrides Sub OnException(c As HttpActionExecutedContext)
            If TypeOf c.Exception.GetBaseException() Is ThreadAbortException Then
                c.Response = c.Request.CreateResponse(CType(System.Web.HttpContext.Current.Response.StatusCode, HttpStatusCode))
                ' Web API swallowed the abort: cancel it, else Mono delivers it later in another request of this thread.
                If (Thread.CurrentThread.ThreadState And ThreadState.AbortRequested) <> 0 Then Thread.ResetAbort()
            End If
        End Sub
    End Class
End Namespace
