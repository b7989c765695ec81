Imports System.Text
Imports System.Web
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General

Namespace UI
    ''' <summary>Funnel of an object's rows: one stage per value of the module's group property.</summary>
    Public Class Funnel
        ''' <summary>HTML: the stages in value order, each with its count, width by count, linked to pageName showing its rows.</summary>
        Public Shared Function GetHTML(objectName As String, objectWhere As String, additionalWhere As String, moduleName As String, pageName As String) As String
            Dim m = ModuleRow(moduleName, objectName)
            Dim s = Settings(objectName), col = SqlName(m("groupproperty").ToString())
            Dim t = Rows(s.ConnStringId, "SELECT " & col & " AS v, COUNT(*) AS n" & From(s, {objectWhere, additionalWhere}) & " GROUP BY " & col & " ORDER BY " & col).Rows.Cast(Of DataRow)()
            Dim max = t.Select(Function(r) CLng(r("n"))).DefaultIfEmpty(1).Max()
            Dim html As New StringBuilder("<div class=""flx-funnel"">")
            For Each r In t
                Dim where = String.Join(" AND ", {objectWhere, additionalWhere, col & If(IsDBNull(r("v")), " IS NULL", " = " & SqlLiteral(r("v")))}.Where(Function(w) Not Util.IsBlank(w)).Select(Function(w) "(" & w & ")"))
                html.AppendFormat("<a class=""flx-funnel-stage"" style=""width:{0}%"" href=""{1}"">{2} <span class=""badge"">{3}</span></a>", 100 * CLng(r("n")) \ max,
                                  HttpUtility.HtmlAttributeEncode(PageLink(pageName, URL.PageType.List, objectName, where)), HttpUtility.HtmlEncode(If(V(r("v")), "-")), r("n"))
            Next
            Return html.Append("</div>").ToString()
        End Function
    End Class
End Namespace
