Imports OBRIVIA.Utilities.General

Namespace UI
    ''' <summary>Organization chart of an object's rows by the module's id, parent and title properties.</summary>
    Public Class OrgChart
        ''' <summary>Nodes {Id, ParentId, Title, ObjectWhere, Url (pageName showing the row)}; a parent outside the rows makes a node a root (ParentId Nothing).</summary>
        Public Shared Function GetNodes(objectName As String, objectWhere As String, moduleName As String, pageName As String) As Object
            Dim m = ModuleRow(moduleName, objectName)
            Dim rows = Collection(objectName, {objectWhere})
            Dim idp = m("idproperty").ToString(), pp = m("parentproperty").ToString(), tp = m("titleproperty").ToString()
            Dim ids = New HashSet(Of String)(rows.Select(Function(r) Convert.ToString(r(idp))))
            Return rows.Select(Function(r) New With {.Id = r(idp), .ParentId = If(ids.Contains(Convert.ToString(r(pp))), r(pp), Nothing), .Title = r(tp),
                .ObjectWhere = r("ObjectWhere"), .Url = PageLink(pageName, URL.PageType.Data, objectName, r("ObjectWhere"))}).ToList()
        End Function
    End Class
End Namespace
