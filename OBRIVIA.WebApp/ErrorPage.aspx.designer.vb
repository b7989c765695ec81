Partial Public Class ErrorPage
    Protected WithEvents ErrorHandler As Global.System.Web.UI.WebControls.Label
    Protected WithEvents DetailedErrorPanel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents ErrorDetailedMsg As Global.System.Web.UI.WebControls.Label
    Protected WithEvents InnerMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents InnerTrace As Global.System.Web.UI.WebControls.Label
End Class
