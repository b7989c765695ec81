Namespace Global.LoginTable
    ''' <summary>The sign-in links under the account pages (Confirm, AzureAuth).</summary>
    Public Class Links
        Inherits System.Web.UI.UserControl
    End Class
End Namespace
