Imports OBRIVIA.Utilities.General
Namespace OBRIVIA
Public Class WhereExistsBuilder
    Private _searchObjectTable As String
    Private _objectKeys As BaseCollection
    Private _searchProps As BaseCollection
    Private _pathObjects As Dictionary(Of String, PathObject)
    Private _propertySelects As Dictionary(Of String, PropertySelects)

    Sub New(ByVal searchObjectTable As String _
            , ByVal searchObjectKeys As BaseCollection _
            , ByVal searchProperties As BaseCollection _
            , ByVal pathObjects As Dictionary(Of String, PathObject) _
            , ByVal propertySelects As Dictionary(Of String, PropertySelects))
        _searchObjectTable = searchObjectTable
        _objectKeys = searchObjectKeys
        _searchProps = searchProperties
        _pathObjects = pathObjects
        _propertySelects = propertySelects
    End Sub

    Public Function GetExists() As String
        Return ""
    End Function
End Class
Public Class PathObject
    Public ObjectName As String
    Public ObjectTable As String
    Public TableKeys As BaseCollection
End Class
Public Class PropertySelects
    Public SqlSentence As String
    Public DisplayField As String
    Public ValueField As BaseCollection
End Class
End Namespace
