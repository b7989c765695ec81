Imports OBRIVIA.Data
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Utilities.General

Namespace Objects.Settings
    ''' <summary>Kinds of process (processes.typeid).</summary>
    Public Enum eProcessType
        ''' <summary>
        ''' The numbers are written out so each member keeps a fixed integer value regardless of its
        ''' position in the list.
        ''' </summary>
        Dll = 0
        Stored = 1
        Container = 2
    End Enum

    ''' <summary>A view template of an object (table templates): its id, type and the named view giving its data (blank: the object's rows).</summary>
    Public Class Template
        Public Property TemplateId As String
        Public Property TypeId As String
        Public Property DataViewName As String
    End Class

    ''' <summary>One property: its column type and its objects_properties row.</summary>
    Public Class PropertySettings
        Public Property PropertyName As String
        Public Property DataType As String
        Public Property IsRequired As Boolean
        Public Property ClientReadOnly As Boolean
        ''' <summary>
        ''' CanEdit and CanView start True, so a column with no objects_properties row stays
        ''' editable and visible; a matching row whose value is NULL turns them False through Bool.
        ''' </summary>
        Public Property CanEdit As Boolean = True
        Public Property CanView As Boolean = True
        Public Property Hide As Boolean
        Public Property TypeId As String
        Public Property CustomPropName As String
        Public Property DefaultValue As String
    End Class

    ''' <summary>Object settings by name for a token (ConfToken.ObjectsConfiguration(name)).</summary>
    Public Class ObjectsConfigurationCollection
        Private ReadOnly _token As ConfToken
        Friend Sub New(token As ConfToken)
            _token = token
        End Sub
        ''' <summary>
        ''' Each lookup goes through GetSettings, so repeated indexing with the same token and name
        ''' returns the same cached instance instead of querying again.
        ''' </summary>
        Default Public ReadOnly Property Item(objectName As String) As ObjectSettings
            Get
                Return ObjectSettings.GetSettings(objectName, _token)
            End Get
        End Property
    End Class

    ''' <summary>An objects row with its property settings and the rights of the user's role; cached per role.</summary>
    Public Class ObjectSettings
        Implements IObjectSettings

        ''' <summary>How InsertProcess/UpdateProcess write: Standard = one INSERT/UPDATE statement.</summary>
        Public Enum eUpdateType
            Standard
        End Enum

        ''' <summary>
        ''' Shared by every instance and guarded by SyncLock _cache in both GetSettings and
        ''' ClearCache; entries stay until ClearCache runs.
        ''' </summary>
        Private Shared ReadOnly _cache As New Dictionary(Of String, ObjectSettings)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Raw objects_properties rows read once in the constructor and consumed only when Fields
        ''' is first built.
        ''' </summary>
        Private ReadOnly _props As DataTable
        ''' <summary>
        ''' Stays Nothing until the first Fields read fills it; later reads return this same
        ''' dictionary.
        ''' </summary>
        Private _fields As Dictionary(Of String, PropertySettings)

        Public ReadOnly Property ObjectName As String Implements IObjectSettings.ObjectName
        Public ReadOnly Property TableName As String Implements IObjectSettings.TableName
        Public ReadOnly Property IsCollection As Boolean Implements IObjectSettings.IsCollection
        Public ReadOnly Property Where As String Implements IObjectSettings.Where
        Public ReadOnly Property ConnStringId As String Implements IObjectSettings.ConnStringId
        ''' <summary>
        ''' CanView and the three rights below it start False and are set only when a permission row
        ''' exists for the role and the object is Active.
        ''' </summary>
        Public ReadOnly Property CanView As Boolean Implements IObjectSettings.CanView
        Public ReadOnly Property CanInsert As Boolean
        Public ReadOnly Property CanUpdate As Boolean
        Public ReadOnly Property CanDelete As Boolean
        Public ReadOnly Property DefaultChild As String
        Public ReadOnly Property OrderBy As String
        Public ReadOnly Property KeyFields As List(Of String)
        Public ReadOnly Property IdentityField As String
        Public ReadOnly Property Active As Boolean
        Public ReadOnly Property InsertType As String
        Public ReadOnly Property InsertProcessName As String
        Public ReadOnly Property UpdateType As String
        Public ReadOnly Property UpdateProcessName As String

        ''' <summary>Schema part of TableName ("dbo" of "dbo.T"), else empty.</summary>
        Public ReadOnly Property Schema As String Implements IObjectSettings.Schema
            Get
                ' Only the last dot splits: "db.dbo.T" gives "db.dbo", "T" gives -1 and so "", and
                ' ".T" gives 0, which also yields "".
                Dim i = If(TableName, "").LastIndexOf("."c)
                Return If(i > 0, TableName.Substring(0, i), "")
            End Get
        End Property

        ''' <summary>Drops every cached setting (after configuration changes).</summary>
        Public Shared Sub ClearCache()
            SyncLock _cache
                _cache.Clear()
            End SyncLock
        End Sub

        Friend Shared Function GetSettings(objectName As String, token As ConfToken) As ObjectSettings
            ' Example key "connA|7|Customer": the same object is cached separately per
            ' configuration database and per role, so each role gets its own rights; a Nothing
            ' RoleId concatenates as empty.
            Dim key = token.Connections.ConfConnectionString & "|" & token.UserSecurity.RoleId & "|" & objectName
            SyncLock _cache
                Dim s As ObjectSettings = Nothing
                ' The constructor runs inside the lock, so other lookups wait on its queries; if
                ' it throws, nothing is stored and the next call tries again.
                If Not _cache.TryGetValue(key, s) Then
                    s = New ObjectSettings(objectName, token)
                    _cache(key) = s
                End If
                Return s
            End SyncLock
        End Function

        Private Sub New(name As String, token As ConfToken)
            Dim dm As New DataManager(token.Connections.ConfConnectionString)
            Try
                ' LOWER on both sides makes the name match case-insensitive, and ObjectName below
                ' takes the stored casing from the row; only the first row is used.
                Dim o = Query(dm, "SELECT * FROM [objects] WHERE LOWER([objectname]) = LOWER(@Name)", Pars("Name", name))
                If o.Rows.Count = 0 Then Throw New ArgumentException("Object '" & name & "' is not configured.")
                Dim r = o.Rows(0)
                ObjectName = Str(r("objectname"))
                TableName = Str(r("tablename"))
                IsCollection = Bool(r("iscollection"))
                DefaultChild = Str(r("defaultchild"))
                Where = Str(r("wherefilter"))
                OrderBy = Str(r("orderby"))
                ConnStringId = Str(r("connstringid"))
                ' Example: " Id , Code ,," becomes ["Id", "Code"]; a NULL column gives an empty
                ' list.
                KeyFields = If(Str(r("keyfields")), "").Split(","c).Select(Function(k) k.Trim()).Where(Function(k) k <> "").ToList()
                IdentityField = Str(r("identityfield"))
                Active = Bool(r("active"))
                InsertType = Str(r("inserttype"))
                InsertProcessName = Str(r("insertprocessname"))
                UpdateType = Str(r("updatetype"))
                UpdateProcessName = Str(r("updateprocessname"))
                ' A Nothing RoleId is sent as "", so the match then depends on rows whose roleid
                ' equals the empty string.
                Dim p = Query(dm, "SELECT * FROM [objects_permissions] WHERE LOWER([objectname]) = LOWER(@Name) AND [roleid] = @Role", Pars("Name", name, "Role", If(token.UserSecurity.RoleId, "")))
                ' Without a permission row, or when the object is inactive, all four rights keep
                ' their False default.
                If p.Rows.Count > 0 AndAlso Active Then
                    CanView = Bool(p.Rows(0)("canview"))
                    CanInsert = Bool(p.Rows(0)("caninsert"))
                    CanUpdate = Bool(p.Rows(0)("canupdate"))
                    CanDelete = Bool(p.Rows(0)("candelete"))
                End If
                ' Read on the same connection before the Finally closes it, because Fields needs
                ' these rows later without the configuration connection.
                _props = Query(dm, "SELECT * FROM [objects_properties] WHERE LOWER([objectname]) = LOWER(@Name)", Pars("Name", name))
            Finally
                dm.Close()
            End Try
        End Sub

        ''' <summary>Properties by name (case-insensitive): the table's columns with their objects_properties settings.</summary>
        Public ReadOnly Property Fields As Dictionary(Of String, PropertySettings)
            Get
                ' Locks the instance itself; since the cache shares instances across callers,
                ' concurrent first readers build the dictionary only once.
                SyncLock Me
                    If _fields IsNot Nothing Then Return _fields
                    ' Columns come from the connection named by ConnStringId, not from the
                    ' configuration connection used in the constructor.
                    Dim dm As New DataManager(ConnStringId)
                    Try
                        ' WHERE 1 = 0 returns no rows but still fills the DataTable with every
                        ' column and its .NET type, e.g. "System.Int32" for DataType.
                        Dim cols = Query(dm, "SELECT * FROM " & SqlName(TableName) & " WHERE 1 = 0")
                        Dim f As New Dictionary(Of String, PropertySettings)(StringComparer.OrdinalIgnoreCase)
                        For Each c As DataColumn In cols.Columns
                            Dim ps As New PropertySettings With {.PropertyName = c.ColumnName, .DataType = c.DataType.FullName}
                            ' Each column scans all property rows; a configured property with no
                            ' matching column is ignored, and if several rows match, the last one
                            ' wins.
                            For Each r As DataRow In _props.Rows
                                If String.Equals(Str(r("propertyname")), c.ColumnName, StringComparison.OrdinalIgnoreCase) Then
                                    ' Replaces the column's casing with the configured spelling,
                                    ' which then becomes the dictionary key.
                                    ps.PropertyName = Str(r("propertyname"))
                                    ps.IsRequired = Bool(r("isrequired"))
                                    ps.ClientReadOnly = Bool(r("clientreadonly"))
                                    ps.CanEdit = Bool(r("canedit"))
                                    ps.CanView = Bool(r("canview"))
                                    ps.Hide = Bool(r("hide"))
                                    ps.TypeId = Str(r("typeid"))
                                    ps.CustomPropName = Str(r("custompropname"))
                                    ps.DefaultValue = Str(r("defaultvalue"))
                                End If
                            Next
                            f(ps.PropertyName) = ps
                        Next
                        _fields = f
                        Return f
                    Finally
                        dm.Close()
                    End Try
                End SyncLock
            End Get
        End Property

        ''' <summary>The settings a client needs (Json).</summary>
        Public Function getObjBasicConfig() As Object
            ' Reading Fields here triggers the schema query on the first call for this instance;
            ' member names of the anonymous object become the Json names.
            Return New With {ObjectName, TableName, IsCollection, DefaultChild, KeyFields, IdentityField, CanView, CanInsert, CanUpdate, CanDelete, .Properties = Fields.Values.ToList()}
        End Function

        Private Shared Function Str(v As Object) As String
            ' DBNull becomes Nothing, so unset text columns read as Nothing rather than "".
            Return If(IsDBNull(v), Nothing, v.ToString())
        End Function

        Private Shared Function Bool(v As Object) As Boolean
            ' AndAlso skips CBool for DBNull, so a NULL flag reads as False; other values go
            ' through CBool, e.g. 1 gives True.
            Return Not IsDBNull(v) AndAlso CBool(v)
        End Function
    End Class
End Namespace
