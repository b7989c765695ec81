Imports System.Data.Common
Imports System.Data.SqlClient
Imports OBRIVIA.Data
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.User.Interface.UserNavigateNodes
Imports NavNode = OBRIVIA.User.Interface.UserNavigateNodes.NavigationNode

Namespace Objects
    ''' <summary>What entities and collections share.</summary>
    Public Interface IEntity
        ReadOnly Property Configuration As ObjectSettings
        Function NavigationNode(nodeType As eNodeType) As NavNode
    End Interface

    ''' <summary>One row of an object's table: read by a where text, properties = the table's columns, saved by its key fields.</summary>
    Public Class EntityObject
        Implements IEntity

        ''' <summary>What the last save process returned.</summary>
        Public Class ReturnValues
            Public Property JSCode As String = ""
            Public Property WarningMessage As String = ""
        End Class

        Private _ds As DataSet
        Private _row As DataRow
        Private _where As String
        Private _isNew As Boolean
        Private _closeAfter As Boolean ' the DataManager is ours: close it after each operation

        Public ReadOnly Property Configuration As ObjectSettings Implements IEntity.Configuration
        Public ReadOnly Property ConfToken As ConfToken
        Public ReadOnly Property DataManager As DataManager
        Public Property LastException As Exception
        Public Property LastReturnValues As New ReturnValues

        Public Sub New(objectName As String, token As ConfToken)
            Me.New(objectName, Nothing, token, Nothing)
        End Sub

        Public Sub New(objectName As String, where As String, token As ConfToken)
            Me.New(objectName, where, token, Nothing)
        End Sub

        Public Sub New(objectName As String, token As ConfToken, dm As DataManager)
            Me.New(objectName, Nothing, token, dm)
        End Sub

        ''' <summary>Loads the first row matching the where text (SQL); none matching or no where gives a new entity.</summary>
        Public Sub New(objectName As String, where As String, token As ConfToken, dm As DataManager)
            ConfToken = token
            Configuration = token.ObjectsConfiguration(objectName)
            DataManager = If(dm, New DataManager(Configuration.ConnStringId))
            _closeAfter = dm Is Nothing
            _where = where
            Try
                SetData(Query(DataManager, "SELECT * FROM " & SqlName(TableName) & " WHERE " & If(Util.IsBlank(where), "1 = 0", where)))
            Finally
                Done()
            End Try
        End Sub

        ''' <summary>An item of a collection.</summary>
        Friend Sub New(settings As ObjectSettings, token As ConfToken, dm As DataManager, source As DataRow)
            ConfToken = token
            Configuration = settings
            DataManager = dm
            _closeAfter = True
            Dim dt = source.Table.Clone()
            dt.ImportRow(source)
            SetData(dt)
        End Sub

        Private Sub Done()
            If _closeAfter Then DataManager.Close()
        End Sub

        Private Sub SetData(dt As DataTable)
            _ds = New DataSet()
            _ds.Tables.Add(dt)
            _isNew = dt.Rows.Count = 0
            If _isNew Then
                _row = dt.NewRow()
                dt.Rows.Add(_row)
            Else
                While dt.Rows.Count > 1
                    dt.Rows.RemoveAt(1)
                End While
                dt.AcceptChanges()
                _row = dt.Rows(0)
            End If
        End Sub

        ''' <summary>A property value by name (case-insensitive); DBNull when empty.</summary>
        Default Public Property Item(propertyName As String) As Object
            Get
                Return _row(Column(propertyName))
            End Get
            Set(value As Object)
                Dim c = Column(propertyName)
                _row(c) = ToType(value, c.DataType, DBNull.Value)
            End Set
        End Property

        Private Function Column(name As String) As DataColumn
            Dim c = _row.Table.Columns(name)
            If c Is Nothing Then Throw New ArgumentException("Object '" & Me.Name & "' has no property '" & name & "'.")
            Return c
        End Function

        Public ReadOnly Property Name As String
            Get
                Return Configuration.ObjectName
            End Get
        End Property

        Public ReadOnly Property TableName As String
            Get
                Return Configuration.TableName
            End Get
        End Property

        ''' <summary>True when no row is stored for this entity (the where matched nothing, or not yet inserted).</summary>
        Public ReadOnly Property IsNew As Boolean
            Get
                Return _isNew
            End Get
        End Property

        Public ReadOnly Property CanView As Boolean
            Get
                Return Configuration.CanView
            End Get
        End Property

        Public ReadOnly Property CanInsert As Boolean
            Get
                Return Configuration.CanInsert
            End Get
        End Property

        Public ReadOnly Property CanUpdate As Boolean
            Get
                Return Configuration.CanUpdate
            End Get
        End Property

        Public ReadOnly Property CanDelete As Boolean
            Get
                Return Configuration.CanDelete
            End Get
        End Property

        ''' <summary>The entity's data: one table with its row; it tracks the changes not yet saved. Refused without view rights, as the other reads.</summary>
        Public Function GetData() As DataSet
            DemandView(Configuration)
            Return _ds
        End Function

        ''' <summary>SQL where text selecting this row by its key fields, e.g. [News_Articles].[NewsId]=5.</summary>
        Public ReadOnly Property KeyWhereString As String
            Get
                If Configuration.KeyFields.Count = 0 Then Return _where
                Return String.Join(" AND ", Configuration.KeyFields.Select(Function(k) SqlName(TableName) & "." & SqlName(k) & "=" & SqlLiteral(_row(Column(k)))))
            End Get
        End Property

        ''' <summary>Parameterised key condition (stored key values), or the load where text without key fields; Nothing when neither.</summary>
        Private Function KeyWhere(pars As List(Of DbParameter)) As String
            If Configuration.KeyFields.Count = 0 Then Return If(Util.IsBlank(_where), Nothing, _where)
            Dim parts As New List(Of String)
            For Each k In Configuration.KeyFields
                Dim c = Column(k), n = "@k" & parts.Count
                pars.Add(New SqlParameter(n, If(_row.HasVersion(DataRowVersion.Original), _row(c, DataRowVersion.Original), _row(c))))
                parts.Add(SqlName(c.ColumnName) & " = " & n)
            Next
            Return String.Join(" AND ", parts)
        End Function

        ''' <summary>Saves a new row (runs the insert process when objects.inserttype = 'dll'); reload: read the stored row back afterwards.</summary>
        Public Function Insert(Optional reload As Boolean = False) As Boolean
            Return Save(True, reload)
        End Function

        ''' <summary>Saves the changes (a new entity is inserted; runs the update process when updatetype = 'dll'); reload: read the stored row back afterwards.</summary>
        Public Function Update(Optional reload As Boolean = False) As Boolean
            Return Save(_isNew, reload)
        End Function

        Private Function Save(asInsert As Boolean, reload As Boolean) As Boolean
            LastException = Nothing
            LastReturnValues = New ReturnValues
            Try
                Dim kind = If(asInsert, Configuration.InsertType, Configuration.UpdateType)
                Dim process = If(asInsert, Configuration.InsertProcessName, Configuration.UpdateProcessName)
                If String.Equals(kind, "dll", StringComparison.OrdinalIgnoreCase) AndAlso Not Util.IsBlank(process) Then
                    Dim r = New ProcessManager(process, ConfToken).Run(Me, New KeyValuePairs() {})
                    LastReturnValues.JSCode = r.JSCode
                    LastReturnValues.WarningMessage = r.WarningMessage
                    If Not r.Success Then Throw If(r.LastException, New InvalidOperationException("Process '" & process & "' failed."))
                    _ds.AcceptChanges()
                    _isNew = False
                ElseIf Not If(asInsert, InsertProcess(TableName), UpdateProcess()) Then
                    Return False
                End If
                If reload Then Me.Reload()
                Return True
            Catch ex As Exception
                LastException = ex
                Return False
            Finally
                Done()
            End Try
        End Function

        ''' <summary>Reads the stored row again by key; when it is gone the entity becomes new (values kept).</summary>
        Private Sub Reload()
            Dim pars As New List(Of DbParameter)
            Dim where = KeyWhere(pars)
            If where Is Nothing Then Return
            Dim dt = Query(DataManager, "SELECT * FROM " & SqlName(TableName) & " WHERE " & where, pars)
            _isNew = dt.Rows.Count = 0
            If _isNew Then Return
            For Each c As DataColumn In _row.Table.Columns
                If dt.Columns.Contains(c.ColumnName) Then _row(c) = dt.Rows(0)(c.ColumnName)
            Next
            _ds.AcceptChanges()
        End Sub

        ''' <summary>Columns to write: the named ones (comma-separated), else those passing the test.</summary>
        Private Function WriteColumns(fields As String, test As Func(Of DataColumn, Boolean)) As List(Of DataColumn)
            If Util.IsBlank(fields) Then Return _row.Table.Columns.Cast(Of DataColumn)().Where(test).ToList()
            Return fields.Split(","c).Select(Function(f) Column(f.Trim())).ToList()
        End Function

        ''' <summary>INSERT of the non-empty properties (or of fields) into tableName; the stored row (generated keys, defaults) is read back.</summary>
        Public Function InsertProcess(tableName As String, Optional updateType As ObjectSettings.eUpdateType = ObjectSettings.eUpdateType.Standard, Optional fields As String = "") As Boolean
            LastException = Nothing
            Try
                Dim cols = WriteColumns(fields, Function(c) Not IsDBNull(_row(c)))
                Dim pars As New List(Of DbParameter)
                For i = 0 To cols.Count - 1
                    pars.Add(New SqlParameter("@p" & i, _row(cols(i))))
                Next
                Dim dt = Query(DataManager, "INSERT INTO " & SqlName(tableName) & " (" & String.Join(", ", cols.Select(Function(c) SqlName(c.ColumnName))) &
                               ") OUTPUT INSERTED.* VALUES (" & String.Join(", ", pars.Select(Function(p) p.ParameterName)) & ")", pars)
                If dt.Rows.Count > 0 Then
                    For Each c As DataColumn In _row.Table.Columns
                        If dt.Columns.Contains(c.ColumnName) Then _row(c) = dt.Rows(0)(c.ColumnName)
                    Next
                End If
                _ds.AcceptChanges()
                _isNew = False
                Return True
            Catch ex As Exception
                LastException = ex
                Return False
            Finally
                Done()
            End Try
        End Function

        ''' <summary>UPDATE of the changed properties (or of fields) by key; a new entity is inserted instead.</summary>
        Public Function UpdateProcess(Optional updateType As ObjectSettings.eUpdateType = ObjectSettings.eUpdateType.Standard, Optional fields As String = "") As Boolean
            If _isNew Then Return InsertProcess(TableName, updateType, fields)
            LastException = Nothing
            Try
                Dim cols = WriteColumns(fields, Function(c) _row.HasVersion(DataRowVersion.Original) AndAlso Not Equals(_row(c, DataRowVersion.Original), _row(c)))
                If cols.Count > 0 Then
                    Dim pars As New List(Of DbParameter)
                    Dim sets = String.Join(", ", cols.Select(Function(c, i) SqlName(c.ColumnName) & " = @p" & i))
                    For i = 0 To cols.Count - 1
                        pars.Add(New SqlParameter("@p" & i, _row(cols(i))))
                    Next
                    Dim where = KeyWhere(pars)
                    If where Is Nothing Then Throw New InvalidOperationException("Object '" & Name & "' has no key fields to update by.")
                    Exec(DataManager, "UPDATE " & SqlName(TableName) & " SET " & sets & " WHERE " & where, pars)
                End If
                _ds.AcceptChanges()
                Return True
            Catch ex As Exception
                LastException = ex
                Return False
            Finally
                Done()
            End Try
        End Function

        ''' <summary>Deletes the stored row by key; reload: read it again afterwards (the entity becomes new, values kept).</summary>
        Public Function Delete(Optional reload As Boolean = False) As Boolean
            LastException = Nothing
            LastReturnValues = New ReturnValues
            Try
                Dim pars As New List(Of DbParameter)
                Dim where = KeyWhere(pars)
                If _isNew OrElse where Is Nothing Then Throw New InvalidOperationException("Object '" & Name & "' has no stored row to delete.")
                Exec(DataManager, "DELETE FROM " & SqlName(TableName) & " WHERE " & where, pars)
                If reload Then Me.Reload()
                Return True
            Catch ex As Exception
                LastException = ex
                Return False
            Finally
                Done()
            End Try
        End Function
        ''' <summary>Property settings by name: ClientReadOnly, CanEdit, CanView, DataType (.NET type name).</summary>
        Public ReadOnly Property Properties As Dictionary(Of String, PropertySettings)
            Get
                Return Configuration.Fields
            End Get
        End Property

        ''' <summary>Names and values (DBNull as Nothing) of the properties in fields (blank: all); viewableOnly: without those the user may not view.</summary>
        Public Function BasicProperties(fields As String, viewableOnly As Boolean) As BasicPropertyCollection
            Dim keep = If(fields, "").Split(","c).Select(Function(f) f.Trim()).Where(Function(f) f <> "").ToList()
            Dim b As New BasicPropertyCollection
            For Each p In Configuration.Fields.Values
                If (keep.Count = 0 OrElse keep.Contains(p.PropertyName, StringComparer.OrdinalIgnoreCase)) AndAlso (p.CanView OrElse Not viewableOnly) Then
                    Dim v = Me(p.PropertyName)
                    b(p.PropertyName) = New BasicProperty With {.Value = If(IsDBNull(v), Nothing, v)}
                End If
            Next
            Return b
        End Function

        ''' <summary>Where text of the stored row ("1 = 0" while new).</summary>
        Private Function RowWhere() As String
            Return If(_isNew, "1 = 0", KeyWhereString)
        End Function

        ''' <summary>A page of the named view (blank: all columns) over this entity's row and filter; fields: columns kept (blank: all); pars: values of @names in filter.</summary>
        Public Function GetDataView(viewName As String, page As Integer, pageSize As Integer, filter As String, orderBy As String, fields As String, pars As List(Of DbParameter)) As DataTable
            Try
                Return Rows(Configuration, DataManager, ViewColumns(Configuration, ConfToken, viewName, SqlName(TableName)), SqlName(TableName), {RowWhere(), filter}, orderBy, page, pageSize, fields, pars)
            Finally
                Done()
            End Try
        End Function

        ''' <summary>Rows of the named view over this entity's row and filter.</summary>
        Public Function GetDataViewCount(viewName As String, filter As String) As Integer
            Try
                Return EntityViews.Count(Configuration, DataManager, ViewColumns(Configuration, ConfToken, viewName, SqlName(TableName)), SqlName(TableName), {RowWhere(), filter})
            Finally
                Done()
            End Try
        End Function

        ''' <summary>Column names of the named view (blank: the table), only those in fields when given.</summary>
        Public Function GetViewColumnsNames(viewName As String, fields As String) As List(Of String)
            Try
                Return ColumnNames(Configuration, ConfToken, DataManager, viewName, SqlName(TableName), fields)
            Finally
                Done()
            End Try
        End Function

        ''' <summary>The object's templates of a type (blank: all) by id.</summary>
        Public Function GetTemplateList(templateType As String) As Dictionary(Of String, Template)
            Return Templates(Configuration, ConfToken, templateType)
        End Function

        ''' <summary>The object's template of that id; unknown id throws.</summary>
        Public Function GetTemplate(templateId As String) As Template
            Return Templates(Configuration, ConfToken, Nothing, templateId).Values.First()
        End Function

        ''' <summary>Records that the user viewed this entity.</summary>
        Public Sub LogView()
            EntityViews.LogView(Configuration, ConfToken, RowWhere())
        End Sub

        ''' <summary>Node of the new, edit or delete form of this entity or of the entity itself, enabled by the user's rights (all but new need a stored row).</summary>
        Public Function NavigationNode(nodeType As eNodeType) As NavNode Implements IEntity.NavigationNode
            Return Node(nodeType, Name, If(nodeType = eNodeType.NewMaintForm, "", RowWhere()), {CanInsert, Not _isNew AndAlso CanUpdate, Not _isNew AndAlso CanDelete, Not _isNew AndAlso CanView}(nodeType))
        End Function
    End Class
End Namespace
