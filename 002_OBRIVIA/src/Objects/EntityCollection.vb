Imports OBRIVIA.Data
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Utilities.General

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

        Public Function GetEnumerator() As IEnumerator(Of EntityObject) Implements IEnumerable(Of EntityObject).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class
End Namespace
