Imports OBRIVIA.Filtering
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General

Namespace UI
    ''' <summary>Board of an object's rows: the module's columns (values of its group property), each with its cards.</summary>
    Public Class Kanban
        Private Shared ReadOnly Ops As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"equal", "= {0}"}, {"notequal", "<> {0}"}, {"greater", "> {0}"}, {"less", "< {0}"}, {"contains", "LIKE {0}"}}

        ''' <summary>Columns {Value, Title, Cards} of the rows matching the wheres, the saved search searchId and each filter; Search: the saved search with its Count.</summary>
        Public Shared Function GetKanban(objectName As String, objectWhere As String, moduleName As String, additionalWhere As String, searchId As Object, filterValues As filterHelper()) As Object
            Dim m = ModuleRow(moduleName, objectName)
            Dim wheres As New List(Of String) From {objectWhere, additionalWhere}, vals As New List(Of Object)
            Dim search As SearchCriteria = Nothing, id = One(searchId)
            If Not Util.IsBlank(id) Then
                Dim t = Rows(Conf, "SELECT * FROM [searches] WHERE [SearchId] = @p0 AND LOWER([ObjectName]) = LOWER(@p1) AND [Active] = 1", id.ToString(), objectName)
                If t.Rows.Count = 0 Then Throw Fail("'{0}' is no active saved search of '{1}'.", id, objectName)
                Dim r = t.Rows(0)
                search = New SearchCriteria With {.SearchId = r("searchid"), .ObjectName = r("objectname"), .CollectionName = V(r("collectionname")), .Descrip = V(r("descrip")),
                    .IconClass = V(r("iconclass")), .Filter = r("filter"), .Active = True, .Order = r("order")}
                wheres.Add(search.Filter)
            End If
            For Each f In If(filterValues, {})
                wheres.Add(Condition(objectName, f, vals))
            Next
            Dim cards = Collection(objectName, wheres, vals.ToArray())
            If search IsNot Nothing Then search.Count = cards.Count
            Dim prop = m("groupproperty").ToString()
            Return New With {.GroupProperty = prop, .TitleProperty = V(m("titleproperty")), .Search = search,
                .Columns = m("columnlist").ToString().Split(","c).Select(Function(c) c.Split("="c)).Select(Function(c) New With {.Value = c(0).Trim(), .Title = c.Last().Trim(),
                    .Cards = cards.Where(Function(x) Convert.ToString(x(prop)) = c(0).Trim()).ToList()}).ToList()}
        End Function

        ''' <summary>Where text of a filter: ObjectProperty compared by FilterType with Value (a parameter); with ObjectPath ("object/object…", the last
        ''' holding the property) an EXISTS on the related rows, each object joined to the one before by the key fields both tables have.</summary>
        Private Shared Function Condition(objectName As String, f As filterHelper, vals As List(Of Object)) As String
            Dim op As String = Nothing
            If Not Ops.TryGetValue(If(f.FilterType, ""), op) Then Throw Fail("Unknown filter type '{0}'.", f.FilterType)
            Dim chain = {objectName}.Concat(If(f.ObjectPath, "").Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)).Select(AddressOf Settings).ToList()
            Dim target = chain.Last()
            If Not target.Fields.ContainsKey(If(f.ObjectProperty, "")) Then Throw Fail("'{0}' has no property '{1}'.", target.ObjectName, f.ObjectProperty)
            Dim cond = String.Format(op, "@p" & vals.Count)
            vals.Add(If(op.StartsWith("LIKE"), "%" & Convert.ToString(One(f.Value)) & "%", One(f.Value)))
            If chain.Count = 1 Then Return SqlName(target.TableName) & "." & SqlName(f.ObjectProperty) & " " & cond
            Dim path As New Dictionary(Of String, PathObject)
            For i = 1 To chain.Count - 2
                path(chain(i).ObjectName) = New PathObject With {.ObjectName = chain(i).ObjectName, .ObjectTable = chain(i).TableName, .TableKeys = Link(chain(i - 1), chain(i))}
            Next
            Return New WhereExistsBuilder(target.TableName, Link(chain(chain.Count - 2), target), New BaseCollection From {{f.ObjectProperty, cond}}, path, Nothing).GetExists()
        End Function

        ''' <summary>How b's table joins a's: each key field of either that both tables have, column of b → column of a.</summary>
        Private Shared Function Link(a As ObjectSettings, b As ObjectSettings) As BaseCollection
            Dim l As New BaseCollection
            For Each k In a.KeyFields.Concat(b.KeyFields).Where(Function(x) a.Fields.ContainsKey(x) AndAlso b.Fields.ContainsKey(x))
                l(k) = SqlName(a.TableName) & "." & SqlName(k)
            Next
            If l.Count = 0 Then Throw Fail("'{0}' is not related to '{1}'.", b.ObjectName, a.ObjectName)
            Return l
        End Function
    End Class
End Namespace
