Imports OBRIVIA.Utilities.General
Namespace OBRIVIA
Public Class WhereExistsBuilder
    Private _searchObjectTable As String
    Private _objectKeys As BaseCollection
    Private _searchProps As BaseCollection
    Private _pathObjects As Dictionary(Of String, PathObject)
    Private _propertySelects As Dictionary(Of String, PropertySelects)

    ''' <summary>
    ''' The constructor only stores its arguments; the dictionaries are kept by reference, so
    ''' changes the caller makes to them before GetExists runs are seen there.
    ''' </summary>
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

    ''' <summary>EXISTS over the path tables and the search table, each joined by its keys (column → SQL of the table before),
    ''' with each search property's condition text (e.g. "= @p0": the values stay the caller's parameters).</summary>
    Public Function GetExists() As String
        Dim tables As New List(Of String), conds As New List(Of String)
        ' Brackets each dotted part of the table name, e.g. "dbo.Orders" becomes "[dbo].[Orders]",
        ' then adds one equality per key, such as "[dbo].[Orders].[CustId] = " followed by the
        ' key's value text, which goes into the SQL verbatim.
        Dim add = Sub(table As String, keys As BaseCollection)
                      tables.Add("[" & table.Replace(".", "].[") & "]")
                      For Each k As String In keys.Keys
                          conds.Add(tables.Last() & ".[" & k & "] = " & keys(k).ToString())
                      Next
                  End Sub
        ' A Nothing path dictionary counts as empty, which leaves only the search table in the
        ' FROM list.
        For Each p In If(_pathObjects, New Dictionary(Of String, PathObject)).Values
            add(p.ObjectTable, p.TableKeys)
        Next
        ' The search table is added after the path tables so that tables.Last() below names it
        ' when the property conditions are built.
        add(_searchObjectTable, _objectKeys)
        For Each k As String In _searchProps.Keys
            conds.Add(tables.Last() & ".[" & k & "] " & _searchProps(k).ToString())
        Next
        ' Tables are listed comma-separated, so the join comes only from the key conditions in
        ' WHERE.
        Return "EXISTS (SELECT 1 FROM " & String.Join(", ", tables) & " WHERE " & String.Join(" AND ", conds) & ")"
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
