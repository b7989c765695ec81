Imports OBRIVIA.Data
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.User.Interface.UserNavigateNodes
Imports NavNode = OBRIVIA.User.Interface.UserNavigateNodes.NavigationNode

Namespace Objects
    ''' <summary>The rows of an object matching its fixed filter and a where text, as EntityObjects of its DefaultChild.</summary>
    Public Class EntityCollection
        Implements IEntity, IEnumerable(Of EntityObject)

        Private ReadOnly _token As ConfToken
        Private ReadOnly _child As ObjectSettings
        Private ReadOnly _where As String
        Private _items As List(Of EntityObject)

        Public ReadOnly Property Configuration As ObjectSettings Implements IEntity.Configuration
        Public ReadOnly Property DataManager As DataManager

        Public Sub New(objectName As String, token As ConfToken)
            Me.New(objectName, Nothing, token)
        End Sub

        Public Sub New(objectName As String, where As String, token As ConfToken)
            _token = token
            Configuration = token.ObjectsConfiguration(objectName)
            _child = If(Util.IsBlank(Configuration.DefaultChild), Configuration, token.ObjectsConfiguration(Configuration.DefaultChild))
            DataManager = New DataManager(Configuration.ConnStringId)
            _where = where
            Load()
        End Sub

        Private ReadOnly Property Table As String
            Get
                Return SqlName(If(Util.IsBlank(Configuration.TableName), _child.TableName, Configuration.TableName))
            End Get
        End Property

        Private Function Filter() As String
            Dim parts = {Configuration.Where, _where}.Where(Function(w) Not Util.IsBlank(w)).Select(Function(w) "(" & w & ")").ToList()
            Return If(parts.Count = 0, "", " WHERE " & String.Join(" AND ", parts))
        End Function

        Private Sub Load()
            Dim dt As DataTable
            Try
                dt = Query(DataManager, "SELECT * FROM " & Table & Filter() & If(Util.IsBlank(Configuration.OrderBy), "", " ORDER BY " & Configuration.OrderBy))
            Finally
                DataManager.Close()
            End Try
            _items = dt.Rows.Cast(Of DataRow)().Select(Function(r) New EntityObject(_child, _token, DataManager, r)).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property CanInsert As Boolean
            Get
                Return _child.CanInsert
            End Get
        End Property

        Public ReadOnly Property CanUpdate As Boolean
            Get
                Return _child.CanUpdate
            End Get
        End Property

        ''' <summary>Deletes every row of the collection in one statement (failure: DataManager.LastException); reload: read the rows again.</summary>
        Public Function Delete(Optional reload As Boolean = False) As Boolean
            Try
                DataManager.ExecuteSql("DELETE FROM " & Table & Filter())
                If DataManager.LastException IsNot Nothing Then Return False
                If reload Then Load()
                Return True
            Catch
                Return False
            Finally
                DataManager.Close()
            End Try
        End Function

        ''' <summary>Settings of the collection's items (its DefaultChild).</summary>
        Public ReadOnly Property ChildConfiguration As ObjectSettings
            Get
                Return _child
            End Get
        End Property

        ''' <summary>A page of the rows matching filter too; withDescrips: with each described property's [Prop_Descrip]; keysOnly: only the key columns.</summary>
        Public Function GetPageData(page As Integer, pageSize As Integer, filter As String, withDescrips As Boolean, orderBy As String, keysOnly As Boolean) As DataTable
            Dim cols = If(keysOnly, String.Join(", ", _child.KeyFields.Select(Function(k) Table & "." & SqlName(k))), Table & ".*")
            Return Paged(cols & If(withDescrips, Descrips(_child, _token), ""), page, pageSize, filter, orderBy)
        End Function

        ''' <summary>A page of the named view of the items' object (blank: all columns) over the rows matching filter too.</summary>
        Public Function GetDataView(viewName As String, page As Integer, pageSize As Integer, filter As String, orderBy As String) As DataTable
            Return Paged(ViewColumns(_child, _token, viewName, Table), page, pageSize, filter, orderBy)
        End Function

        Private Function Paged(cols As String, page As Integer, size As Integer, filter As String, orderBy As String) As DataTable
            Try
                Return Rows(Configuration, DataManager, cols, Table, {Configuration.Where, _where, filter}, orderBy, page, size)
            Finally
                DataManager.Close()
            End Try
        End Function

        ''' <summary>Rows of the named view matching filter too.</summary>
        Public Function GetDataViewCount(viewName As String, filter As String) As Integer
            Try
                Return EntityViews.Count(Configuration, DataManager, ViewColumns(_child, _token, viewName, Table), Table, {Configuration.Where, _where, filter})
            Finally
                DataManager.Close()
            End Try
        End Function

        ''' <summary>The collection's templates of a type (blank: all) by id.</summary>
        Public Function GetTemplateList(templateType As String) As Dictionary(Of String, Template)
            Return Templates(Configuration, _token, templateType)
        End Function

        ''' <summary>The collection's template of that id; unknown id throws.</summary>
        Public Function GetTemplate(templateId As String) As Template
            Return Templates(Configuration, _token, Nothing, templateId).Values.First()
        End Function

        ''' <summary>Node of the new or edit form of an item, of the delete of the selection, or of the collection itself, enabled by the user's rights.</summary>
        Public Function NavigationNode(nodeType As eNodeType) As NavNode Implements IEntity.NavigationNode
            Return Node(nodeType, If(nodeType <= eNodeType.EditMaintForm, _child.ObjectName, Configuration.ObjectName), If(nodeType = eNodeType.NewMaintForm, "", _where),
                        {_child.CanInsert, _child.CanUpdate, _child.CanDelete, Configuration.CanView}(nodeType))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of EntityObject) Implements IEnumerable(Of EntityObject).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class
End Namespace
