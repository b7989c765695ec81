Imports System.Collections.Concurrent
Imports System.Web
Namespace Web
''' <summary>Per-user session stores, keyed by user name, kept while the application runs (also for Web API calls).</summary>
Public Class MySession
    Private Shared ReadOnly _stores As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The store of userName, created empty on first use.</summary>
    Public Shared Function UserSession(userName As String) As ConcurrentDictionary(Of String, Object)
        Return _stores.GetOrAdd(If(userName, ""), Function(k) New ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>True when the current user's store holds key.</summary>
    Public Shared Function Contains(key As String) As Boolean
        Return CurrentUserName IsNot Nothing AndAlso UserSession(CurrentUserName).ContainsKey(key)
    End Function

    ''' <summary>Signed-in user of the current context (HttpContextManager); Nothing without one.</summary>
    Friend Shared ReadOnly Property CurrentUserName As String
        Get
            Dim c = HttpContextManager.Current
            If c Is Nothing OrElse c.User Is Nothing OrElse String.IsNullOrEmpty(c.User.Identity.Name) Then Return Nothing
            Return c.User.Identity.Name
        End Get
    End Property
End Class
End Namespace
