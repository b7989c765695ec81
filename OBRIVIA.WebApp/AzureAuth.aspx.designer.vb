Partial Public Class AzureAuth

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
    '''Control lblText.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lblText As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control MainButton.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Modificar la ubicación de la declaración del campo al archivo del diseñador, desde el archivo de código subyacente.
    '''</remarks>
    Protected WithEvents MainButton As Global.System.Web.UI.WebControls.LinkButton
End Class
