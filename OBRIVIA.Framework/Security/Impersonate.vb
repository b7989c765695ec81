Imports System.Configuration
Imports System.Security.Principal
Namespace Security
''' <summary>Runs code as the account named by app setting ImpersonateUser (blank: the process's own account).</summary>
Public Class Impersonate
    Private _context As WindowsImpersonationContext

    ''' <summary>Switches to the account (on Mono: a system user, for the whole process).</summary>
    Public Sub startImpersonation()
        Dim user = ConfigurationManager.AppSettings("ImpersonateUser")
        If Not String.IsNullOrWhiteSpace(user) Then _context = New WindowsIdentity(user).Impersonate()
    End Sub

    ''' <summary>Back to the process's own account.</summary>
    Public Sub undoImpersonation()
        If _context Is Nothing Then Return
        _context.Undo()
        _context = Nothing
    End Sub
End Class
End Namespace
