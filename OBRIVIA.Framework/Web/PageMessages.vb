Imports System.Web
Imports System.Web.UI
Namespace Web
''' <summary>Messages shown on ASP.NET pages.</summary>
Public Module PageMessages
    ''' <summary>Adds the title and message (HTML-encoded) at the end of the page's form.</summary>
    Public Sub DisplayErrorMessage(page As Page, title As String, message As String)
        Dim target As Control = page.Form
        If target Is Nothing Then target = page
        target.Controls.Add(New LiteralControl("<div class=""error-message""><strong>" & HttpUtility.HtmlEncode(title) & "</strong> " & HttpUtility.HtmlEncode(message) & "</div>"))
    End Sub
End Module
End Namespace
