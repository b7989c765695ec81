Partial Public Class Confirm

    '''<summary>
    '''Control Links.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents Links As Global.LoginTable.Links

    '''<summary>
    '''Control form1.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Control PassPanel.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents PassPanel As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Control Password.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents Password As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control PasswordRequired.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents PasswordRequired As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Control ConfirmPassword.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents ConfirmPassword As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control ConfirmPasswordRequired.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents ConfirmPasswordRequired As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Control ValidatorPassword.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents ValidatorPassword As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''Control MainButton.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents MainButton As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control GotoLogin.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents GotoLogin As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Control successPanel.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents successPanel As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''Control ThanksMessage.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents ThanksMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control loginBtn.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents loginBtn As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Control errorPanel.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents errorPanel As Global.System.Web.UI.WebControls.PlaceHolder
End Class
