Imports OBRIVIA.Configuration.Tokens
Namespace Web
''' <summary>The current user's configuration token, kept in the user's session under "ConfToken".</summary>
Public Class GlobalVars
    Private Const SessionKey As String = "ConfToken"

    ''' <summary>The token in the current user's session; Nothing when there is none.</summary>
    Public Shared ReadOnly Property ConfToken As ConfToken
        Get
            Dim t As Object = Nothing
            If MySession.CurrentUserName IsNot Nothing Then MySession.UserSession(MySession.CurrentUserName).TryGetValue(SessionKey, t)
            Return t
        End Get
    End Property

    ''' <summary>Stores token in the current user's session.</summary>
    Public Shared Sub SetConfToken(token As ConfToken)
        MySession.UserSession(MySession.CurrentUserName)(SessionKey) = token
    End Sub

    ''' <summary>A new token of userName on the default connections, stored in that user's session.</summary>
    Public Shared Function CreateConfToken(userName As String) As ConfToken
        Dim t As New ConfToken(New UserConnectionCollection("ConfConnectionString", "DataConnectionString"), userName)
        MySession.UserSession(userName)(SessionKey) = t
        Return t
    End Function
End Class
End Namespace
