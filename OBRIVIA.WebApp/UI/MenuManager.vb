Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General

Namespace UI
    ''' <summary>Menus of an application: its navigation nodes as a tree (parent, order).</summary>
    Public Class MenuManager
        ''' <summary>
        ''' Name of the configured object behind navigation nodes, used with Find, KeyWhere and new
        ''' EntityObject; the SQL below reads and writes its navigation_nodes table directly.
        ''' </summary>
        Private Const Node As String = "sysNavigationNode"

        Private Shared Function Nodes(appName As Object) As List(Of DataRow)
            ' Loads every node of one application in one query, sorted by Order and then NodeId so
            ' ties keep a fixed order; Subtree, GetMenus and RelocateMenu all build the tree in
            ' memory from this list.
            Return Rows(Conf, "SELECT * FROM [navigation_nodes] WHERE [AppName] = @p0 ORDER BY [Order], [NodeId]", appName).Rows.Cast(Of DataRow)().ToList()
        End Function

        ''' <summary>Ids of the node and of all nodes under it.</summary>
        Private Shared Function Subtree(n As EntityObject) As List(Of Integer)
            ' The ids list is both the result and a queue: i walks it while the children of ids(i)
            ' are appended. For example, node 5 with children 7 and 9, where 7 has child 12, gives
            ' {5, 7, 9, 12}.
            Dim all = Nodes(n("AppName")), ids As New List(Of Integer) From {n("NodeId")}, i = 0
            While i < ids.Count
                ids.AddRange(all.Where(Function(r) Equals(V(r("parentnodeid")), ids(i))).Select(Function(r) CInt(r("nodeid"))))
                i += 1
            End While
            Return ids
        End Function

        ''' <summary>The tree: nodes {Id, Title, Order, Enabled, Children} in order.</summary>
        Public Shared Function GetMenus(appName As String) As Object
            Dim all = Nodes(appName)
            Dim level As Func(Of Object, Object) = Nothing
            ' level recurses down the tree: a node's children are the rows whose parent id equals
            ' it, and V turns a DBNull parent into Nothing so that top-level rows match Nothing.
            level = Function(parent) all.Where(Function(r) Equals(V(r("parentnodeid")), parent)).Select(Function(r) New With {.Id = r("nodeid"), .Title = r("title"),
                .Order = r("order"), .Enabled = r("enabled"), .Children = level(r("nodeid"))}).ToList()
            Return level(Nothing)
        End Function

        ''' <summary>A new menu last at the top level.</summary>
        Public Shared Function AddMenu(appName As String) As Object
            If Util.IsBlank(appName) Then Throw Fail("No application given.")
            Dim n As New EntityObject(Node, Tok())
            n("AppName") = appName
            n("Title") = "New menu"
            ' The new menu's Order is one past the highest top-level Order, or 0 when the
            ' application has no top-level menu yet; for example, Orders 0, 1 and 2 give 3.
            n("Order") = Exec(Conf, "SELECT ISNULL(MAX([Order]) + 1, 0) FROM [navigation_nodes] WHERE [AppName] = @p0 AND [ParentNodeId] IS NULL", appName)
            If Not n.Insert() Then Throw n.LastException
            Return New With {.Id = n("NodeId"), .Title = n("Title"), .Order = n("Order")}
        End Function

        ''' <summary>Deletes the menu with all its submenus.</summary>
        Public Shared Function DeleteMenu(menuId As String) As Object
            ' Find throws a user error when no node has this key, so the delete only runs for an
            ' existing node.
            Dim ids = Subtree(Find(Node, KeyWhere(Node, menuId)))
            ' Subtree always contains the node itself, so the IN list is never empty, and one
            ' statement removes the whole branch.
            Exec(Conf, "DELETE FROM [navigation_nodes] WHERE [NodeId] IN (" & String.Join(",", ids) & ")")
            Return New With {.Deleted = ids.Count}
        End Function

        ''' <summary>Moves the menu under parentId (blank: top level) to position order there (0 first); its new siblings are renumbered.</summary>
        Public Shared Function RelocateMenu(id As String, order As String, parentId As String) As Object
            Dim n = Find(Node, KeyWhere(Node, id)), pos As Integer, parent As Object = Nothing
            If Not Integer.TryParse(order, pos) Then Throw Fail("'{0}' is not a position.", order)
            If Not Util.IsBlank(parentId) Then
                Dim p = Find(Node, KeyWhere(Node, parentId) & " AND [AppName] = " & SqlLiteral(n("AppName")))
                ' Subtree includes the node and all its descendants, so moving a node under itself
                ' or any of its descendants is refused.
                If Subtree(n).Contains(p("NodeId")) Then Throw Fail("A menu can't be moved under itself.")
                parent = p("NodeId")
            End If
            Dim sibs = Nodes(n("AppName")).Where(Function(r) Equals(V(r("parentnodeid")), parent) AndAlso Not r("nodeid").Equals(n("NodeId"))).Select(Function(r) r("nodeid")).ToList()
            ' The position is clamped to 0..count: with 3 siblings, order 10 puts the node last at
            ' index 3, and -2 puts it first.
            sibs.Insert(Math.Max(0, Math.Min(pos, sibs.Count)), n("NodeId"))
            For i = 0 To sibs.Count - 1
                ' Each sibling is rewritten with its index and the target parent, so Orders become
                ' 0..n-1 with no gaps, and the moved node takes its new parent in the same pass.
                Exec(Conf, "UPDATE [navigation_nodes] SET [Order] = @p0, [ParentNodeId] = @p1 WHERE [NodeId] = @p2", i, parent, sibs(i))
            Next
            Return New With {.Id = n("NodeId"), .ParentId = parent, .Order = sibs.IndexOf(n("NodeId"))}
        End Function
    End Class
End Namespace
