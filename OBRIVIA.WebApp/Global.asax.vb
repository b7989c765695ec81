Imports System.Configuration
Imports System.Web
Imports System.Web.Http
Imports System.Web.Mvc
Imports System.Web.Routing
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Web

''' <summary>The application: routes at start, and the signed-in user's configuration token on each request.</summary>
Public Class Global_asax
    Inherits HttpApplication

    Protected Sub Application_Start(sender As Object, e As EventArgs)
        GlobalConfiguration.Configure(Sub(c)
                                          c.MapHttpAttributeRoutes() ' Web API: WHController's webhook routes
                                          c.Filters.Add(New WebApiControllers.EndedResponseFilter())
                                      End Sub)
        RouteTable.Routes.IgnoreRoute("{resource}.axd/{*pathInfo}")
        RouteTable.Routes.MapRoute("UI", "{controller}/{action}", Nothing, New String() {"OBRIVIA.Controlers.UI"})
    End Sub

    ''' <summary>A signed-in user without a token in its session (e.g. after a restart) gets a new one.</summary>
    Protected Sub Application_PostAuthenticateRequest(sender As Object, e As EventArgs)
        If Request.IsAuthenticated AndAlso GlobalVars.ConfToken Is Nothing Then GlobalVars.CreateConfToken(User.Identity.Name)
        ' Mono's GenericPrincipal lists no Identities (Download.ashx reads them): the user as a ClaimsPrincipal.
        Dim cp = TryCast(User, Global.System.Security.Claims.ClaimsPrincipal)
        If Request.IsAuthenticated AndAlso cp IsNot Nothing AndAlso Not cp.Identities.Any() Then Context.User = New Global.System.Security.Claims.ClaimsPrincipal(User.Identity)
    End Sub

    ''' <summary>Texts say their encoding (UTF-8): Mono writes the charset of text/html and text/plain only once Charset has been read.</summary>
    Protected Sub Application_BeginRequest(sender As Object, e As EventArgs)
        If String.IsNullOrEmpty(Response.Charset) Then Response.Charset = "utf-8"
    End Sub

    ''' <summary>An abort still requested when the request ends (Response.End outside a page) is cancelled, so Mono can't deliver it in the next request of this thread.</summary>
    Protected Sub Application_EndRequest(sender As Object, e As EventArgs)
        If (Threading.Thread.CurrentThread.ThreadState And Threading.ThreadState.AbortRequested) <> 0 Then Threading.Thread.ResetAbort()
    End Sub

    ''' <summary>Answers [NAME] variables for token (Nothing: no user).</summary>
    Public Function GetVarReplacer(token As ConfToken) As VarReplacer
        Return New VarReplacer(token)
    End Function

    ''' <summary>Values of [NAME] variables: the app setting NAME, else the token user's variable NAME.</summary>
    Public Class VarReplacer
        Private ReadOnly _token As ConfToken

        Public Sub New(token As ConfToken)
            _token = token
        End Sub

        ''' <summary>True when the variable is defined; value receives it.</summary>
        Public Function GlobalReplaceVar(name As String, ByRef value As String) As Boolean
            Dim key = name.Trim("["c, "]"c)
            Dim v As Object = ConfigurationManager.AppSettings(key)
            If v Is Nothing AndAlso _token IsNot Nothing Then v = _token.UserSecurity.DefaultVars(key)
            If v Is Nothing Then Return False
            value = v.ToString()
            Return True
        End Function
    End Class
End Class
