Imports System.Data.Common
Imports OBRIVIA.Data
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Utilities.General
Imports NavNode = OBRIVIA.User.Interface.UserNavigateNodes.NavigationNode
Imports OBRIVIA.User.Interface.UserNavigateNodes

Namespace Objects
    ''' <summary>A property's value as answered to the client.</summary>
    Public Class BasicProperty
        Public Property Value As Object
    End Class

    ''' <summary>Basic properties by name (case-insensitive).</summary>
    Public Class BasicPropertyCollection
        Inherits Dictionary(Of String, BasicProperty)
        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    ''' <summary>Pages, named views (table views), templates (table templates), the view log and navigation nodes of entities and collections.</summary>
    Friend Module EntityViews
        ''' <summary>Refuses a read of the object's rows without view rights.</summary>
        Friend Sub DemandView(s As ObjectSettings)
            If Not s.CanView Then Throw New InvalidOperationException("You do not have permission to perform this action.")
        End Sub

        ''' <summary>cols of table where every condition holds, ordered, one page (size 0: all); fields: the columns kept (blank: all); pars: values of @names.</summary>
        Friend Function Rows(s As ObjectSettings, dm As DataManager, cols As String, table As String, conds As IEnumerable(Of String), orderBy As String,
                             page As Integer, size As Integer, Optional fields As String = "", Optional pars As List(Of DbParameter) = Nothing) As DataTable
            DemandView(s)
            Dim order = If(Util.IsBlank(orderBy), If(Util.IsBlank(s.OrderBy), String.Join(", ", s.KeyFields.Select(Function(k) table & "." & SqlName(k))), s.OrderBy), orderBy)
            Dim sql = SelectSql(cols, table, conds) & If(order = "", "", " ORDER BY " & order) & If(size > 0, " OFFSET " & page * size & " ROWS FETCH NEXT " & size & " ROWS ONLY", "")
            If Not Util.IsBlank(fields) Then sql = "SELECT " & String.Join(", ", fields.Split(","c).Select(Function(f) SqlName(f.Trim()))) & " FROM (" & sql & ") [v]"
            Return Query(dm, sql, pars)
        End Function

        ''' <summary>Number of rows of cols of table where every condition holds.</summary>
        Friend Function Count(s As ObjectSettings, dm As DataManager, cols As String, table As String, conds As IEnumerable(Of String)) As Integer
            DemandView(s)
            Return CInt(Query(dm, "SELECT COUNT(*) FROM (" & SelectSql(cols, table, conds) & ") [v]").Rows(0)(0))
        End Function

        Private Function SelectSql(cols As String, table As String, conds As IEnumerable(Of String)) As String
            Dim w = conds.Where(Function(c) Not Util.IsBlank(c)).Select(Function(c) "(" & c & ")").ToList()
            Return "SELECT " & cols & " FROM " & table & If(w.Count = 0, "", " WHERE " & String.Join(" AND ", w))
        End Function

        ''' <summary>Select list of a named view of the object (views.columnlist); blank name: all the table's columns.</summary>
        Friend Function ViewColumns(s As ObjectSettings, token As ConfToken, viewName As String, table As String) As String
            If Util.IsBlank(viewName) Then Return table & ".*"
            Dim v = Conf(token, "SELECT [columnlist] FROM [views] WHERE LOWER([objectname]) = LOWER(@Obj) AND LOWER([viewname]) = LOWER(@View)", Pars("Obj", s.ObjectName, "View", viewName))
            If v.Rows.Count = 0 Then Throw New ArgumentException("View '" & viewName & "' of object '" & s.ObjectName & "' is not configured.")
            Return v.Rows(0)(0).ToString()
        End Function

        ''' <summary>", (descripsql) AS [Prop_Descrip]" for each property of the object with a description (objects_properties.descripsql).</summary>
        Friend Function Descrips(s As ObjectSettings, token As ConfToken) As String
            Dim d = Conf(token, "SELECT [propertyname], [descripsql] FROM [objects_properties] WHERE LOWER([objectname]) = LOWER(@Obj) AND [descripsql] IS NOT NULL", Pars("Obj", s.ObjectName))
            Return String.Concat(d.Rows.Cast(Of DataRow)().Select(Function(r) ", (" & r(1).ToString() & ") AS " & SqlName(r(0).ToString() & "_Descrip")))
        End Function

        ''' <summary>Column names of a view (blank: the table), only those in fields when given.</summary>
        Friend Function ColumnNames(s As ObjectSettings, token As ConfToken, dm As DataManager, viewName As String, table As String, fields As String) As List(Of String)
            Dim keep = If(fields, "").Split(","c).Select(Function(f) f.Trim()).Where(Function(f) f <> "").ToList()
            Return Query(dm, SelectSql(ViewColumns(s, token, viewName, table), table, {"1 = 0"})).Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).
                Where(Function(n) keep.Count = 0 OrElse keep.Contains(n, StringComparer.OrdinalIgnoreCase)).ToList()
        End Function

        ''' <summary>The object's templates of a type (blank: all) by id, in id order; id: only that one.</summary>
        Friend Function Templates(s As ObjectSettings, token As ConfToken, typeId As String, Optional id As String = Nothing) As Dictionary(Of String, Template)
            Dim sql = "SELECT [templateid], [typeid], [dataviewname] FROM [templates] WHERE LOWER([objectname]) = LOWER(@Obj)" &
                If(Util.IsBlank(typeId), "", " AND LOWER([typeid]) = LOWER(@Type)") & If(id Is Nothing, "", " AND CAST([templateid] AS varchar(36)) = LOWER(@Id)")
            Dim d As New Dictionary(Of String, Template)(StringComparer.OrdinalIgnoreCase)
            For Each r As DataRow In Conf(token, sql & " ORDER BY [templateid]", Pars("Obj", s.ObjectName, "Type", typeId, "Id", id)).Rows
                d(r(0).ToString()) = New Template With {.TemplateId = r(0).ToString(), .TypeId = r(1).ToString(), .DataViewName = If(IsDBNull(r(2)), Nothing, r(2).ToString())}
            Next
            If id IsNot Nothing AndAlso d.Count = 0 Then Throw New ArgumentException("Template '" & id & "' of object '" & s.ObjectName & "' is not configured.")
            Return d
        End Function

        ''' <summary>Records that the user viewed the rows of where (table objects_viewlog).</summary>
        Friend Sub LogView(s As ObjectSettings, token As ConfToken, where As String)
            Dim dm As New DataManager(token.Connections.ConfConnectionString)
            Try
                Exec(dm, "INSERT INTO [objects_viewlog] ([objectname], [objectwhere], [userid]) VALUES (@Obj, @Where, @User)", Pars("Obj", s.ObjectName, "Where", where, "User", token.UserSecurity.UserId))
            Finally
                dm.Close()
            End Try
        End Sub

        ''' <summary>A navigation node: the form (or the object itself) and whether the user may use it.</summary>
        Friend Function Node(t As eNodeType, objectName As String, where As String, enabled As Boolean) As NavNode
            Return New NavNode With {.NodeType = t, .Title = {"New", "Edit", "Delete", objectName}(t), .ObjectName = objectName, .ObjectWhere = where, .Enabled = enabled}
        End Function

        Private Function Conf(token As ConfToken, sql As String, pars As List(Of DbParameter)) As DataTable
            Dim dm As New DataManager(token.Connections.ConfConnectionString)
            Try
                Return Query(dm, sql, pars)
            Finally
                dm.Close()
            End Try
        End Function
    End Module
End Namespace
