' Stand-in for OWIN (Microsoft.Owin, .Owin.Security, .Owin.Host.SystemWeb), which can't be had here.
Imports System.Runtime.CompilerServices
Imports System.Security.Claims
Imports System.Web

Namespace Microsoft.Owin
    ''' <summary>The request's OWIN context: its authentication and per-request values.</summary>
    Public Interface IOwinContext
        ReadOnly Property Authentication As Security.IAuthenticationManager
        Function [Get](Of T)(key As String) As T
        Function [Set](Of T)(key As String, value As T) As IOwinContext
    End Interface

    ''' <summary>OWIN context over an ASP.NET request; values are kept in HttpContext.Items.</summary>
    Public Class OwinContext
        Implements IOwinContext
        Private ReadOnly _http As HttpContextBase

        Public Sub New(http As HttpContextBase)
            _http = http
        End Sub

        Public ReadOnly Property Authentication As Security.IAuthenticationManager Implements IOwinContext.Authentication
            Get
                Return New Security.AuthenticationManager(_http)
            End Get
        End Property

        Public Function [Get](Of T)(key As String) As T Implements IOwinContext.Get
            Dim v = _http.Items("owin." & key)
            Return If(v Is Nothing, Nothing, DirectCast(v, T))
        End Function

        Public Function [Set](Of T)(key As String, value As T) As IOwinContext Implements IOwinContext.Set
            _http.Items("owin." & key) = value
            Return Me
        End Function
    End Class
End Namespace

Namespace Microsoft.Owin.Security
    ''' <summary>Who the request is signed in as.</summary>
    Public Interface IAuthenticationManager
        ReadOnly Property User As ClaimsPrincipal
    End Interface

    ''' <summary>The request's user (set by forms or basic authentication) as a ClaimsPrincipal; Nothing without one.</summary>
    Public Class AuthenticationManager
        Implements IAuthenticationManager
        Private ReadOnly _http As HttpContextBase

        Public Sub New(http As HttpContextBase)
            _http = http
        End Sub

        Public ReadOnly Property User As ClaimsPrincipal Implements IAuthenticationManager.User
            Get
                If _http.User Is Nothing Then Return Nothing
                Return If(TryCast(_http.User, ClaimsPrincipal), New ClaimsPrincipal(_http.User))
            End Get
        End Property
    End Class
End Namespace

Namespace System.Web
    ''' <summary>HttpContext.GetOwinContext().</summary>
    Public Module HttpContextExtensions
        <Extension> Public Function GetOwinContext(context As HttpContext) As Microsoft.Owin.IOwinContext
            ' This stub wraps any HttpContext in a new context, while
            ' Microsoft.Owin.Host.SystemWeb's GetOwinContext throws InvalidOperationException when
            ' the request has no OWIN environment.
            Return New Microsoft.Owin.OwinContext(New HttpContextWrapper(context))
        End Function
    End Module

    ''' <summary>HttpContextBase.GetOwinContext().</summary>
    Public Module HttpContextBaseExtensions
        <Extension> Public Function GetOwinContext(context As HttpContextBase) As Microsoft.Owin.IOwinContext
            Return New Microsoft.Owin.OwinContext(context)
        End Function
    End Module
End Namespace
