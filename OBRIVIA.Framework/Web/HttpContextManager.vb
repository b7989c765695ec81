Imports System.Security.Principal
Imports System.Web
Namespace Web
''' <summary>Access to the current HttpContext; installs one so code runs outside a web host (tests).</summary>
Public Class HttpContextManager
    Private Shared _installed As HttpContextBase
    ''' <summary>HttpContext.Current, else the installed context, as HttpContextBase; Nothing without one.</summary>
    Public Shared ReadOnly Property Current As HttpContextBase
        Get
            Return If(HttpContext.Current Is Nothing, _installed, New HttpContextWrapper(HttpContext.Current))
        End Get
    End Property

    ''' <summary>Makes context the current context, signed in as userName.</summary>
    Public Shared Sub SetCurrentContext(context As HttpContextBase, userName As String)
        context.User = New GenericPrincipal(New GenericIdentity(userName), New String() {})
        _installed = context
    End Sub
End Class
End Namespace
