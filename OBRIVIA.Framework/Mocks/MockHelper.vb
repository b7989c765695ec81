Imports System.Security.Principal
Imports System.Web
Namespace Mocks
''' <summary>Web objects for running web-dependent code outside a web host.</summary>
Public Class MockHelper
    ''' <summary>A context with no request behind it (on Mono, creating an HttpRequest outside a host switches configuration to the web system).</summary>
    Public Shared Function GetMockedHttpContext() As HttpContextBase
        Return New MockedHttpContext()
    End Function

    Private Class MockedHttpContext
        Inherits HttpContextBase
        Private _user As IPrincipal
        Private ReadOnly _items As New Hashtable()
        Public Overrides Property User As IPrincipal
            Get
                Return _user
            End Get
            Set(value As IPrincipal)
                _user = value
            End Set
        End Property
        Public Overrides ReadOnly Property Items As IDictionary
            Get
                Return _items
            End Get
        End Property
    End Class
End Class
End Namespace
