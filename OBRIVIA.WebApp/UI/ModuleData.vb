Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Web

Namespace UI
    ''' <summary>What the portal modules share: queries, object and module settings, errors for the user (LocalizedException).</summary>
    Friend Module ModuleData
        Friend Const Conf As String = "ConfConnectionString"

        Function Tok() As ConfToken
            Return GlobalVars.ConfToken
        End Function

        ''' <summary>An error explained to the user; args fill message's {0}….</summary>
        Function Fail(message As String, ParamArray args() As Object) As LocalizedException
            Return New LocalizedException(message, LocalizedException.SeverityTypes.Warning, args)
        End Function

        Private Function Wrap(ex As Exception) As LocalizedException
            Return New LocalizedException(ex, ex.Message, LocalizedException.SeverityTypes.Err, Nothing)
        End Function

        ''' <summary>Rows of sql on connection conn, values as @p0, @p1, …; a database error goes to the user.</summary>
        Function Rows(conn As String, sql As String, ParamArray values() As Object) As DataTable
            Return Run(conn, sql, True, values)
        End Function

        ''' <summary>Runs a statement as Rows does; first value of its first row, or the rows affected.</summary>
        Function Exec(conn As String, sql As String, ParamArray values() As Object) As Object
            Return Run(conn, sql, False, values)
        End Function

        Private Function Run(conn As String, sql As String, rowsWanted As Boolean, values() As Object) As Object
            Dim p As New BaseCollection
            For i = 0 To values.Length - 1
                p.Add("p" & i, values(i))
            Next
            Dim dm As New DataManager(conn)
            Try
                Dim r = If(rowsWanted, dm.DataTable(sql, p), dm.ExecuteSql(sql, p))
                If dm.LastException IsNot Nothing Then Throw Wrap(dm.LastException)
                Return r
            Finally
                dm.Close()
            End Try
        End Function

        ''' <summary>Settings of a configured object.</summary>
        Function Settings(objectName As String) As ObjectSettings
            Try
                Return Tok().ObjectsConfiguration(objectName)
            Catch ex As ArgumentException
                Throw Fail("Object '{0}' is not configured.", objectName)
            End Try
        End Function

        ''' <summary>The stored row of objectName matching where.</summary>
        Function Find(objectName As String, where As String) As EntityObject
            Settings(objectName)
            Dim e As EntityObject
            Try
                e = New EntityObject(objectName, where, Tok())
            Catch ex As Exception
                Throw Wrap(ex)
            End Try
            If e.IsNew Then Throw Fail("No row of '{0}' matches {1}.", objectName, where)
            Return e
        End Function

        ''' <summary>Where text of objectName's row with key value id (single key).</summary>
        Function KeyWhere(objectName As String, id As Object) As String
            Dim s = Settings(objectName)
            Return SqlName(s.TableName) & "." & SqlName(s.KeyFields(0)) & " = " & SqlLiteral(id)
        End Function

        ''' <summary>A modules row; a blank objectName becomes the module's object.</summary>
        Function ModuleRow(moduleName As String, ByRef objectName As String) As DataRow
            Dim t = Rows(Conf, "SELECT * FROM [modules] WHERE [ModuleName] = @p0", moduleName)
            If t.Rows.Count = 0 Then Throw Fail("Module '{0}' is not configured.", moduleName)
            If Util.IsBlank(objectName) Then objectName = t.Rows(0)("objectname").ToString()
            Return t.Rows(0)
        End Function

        ''' <summary>" FROM [table] WHERE …" of the object's collection: its fixed filter and the non-blank wheres.</summary>
        Function From(s As ObjectSettings, wheres As IEnumerable(Of String)) As String
            Dim table = If(Util.IsBlank(s.TableName), Settings(s.DefaultChild).TableName, s.TableName)
            Dim w = {s.Where}.Concat(wheres).Where(Function(x) Not Util.IsBlank(x)).Select(Function(x) "(" & x & ")").ToList()
            Return " FROM " & SqlName(table) & If(w.Count = 0, "", " WHERE " & String.Join(" AND ", w))
        End Function

        ''' <summary>Rows of the object's collection (values as @p0…) in its order, each with its ObjectWhere.</summary>
        Function Collection(objectName As String, wheres As IEnumerable(Of String), ParamArray values() As Object) As Generic.List(Of BaseCollection)
            Dim s = Settings(objectName)
            Dim t = Rows(s.ConnStringId, "SELECT *" & From(s, wheres) & If(Util.IsBlank(s.OrderBy), "", " ORDER BY " & s.OrderBy), values)
            Return List.SetTableDataKeys(SQLUtilities.DataTableToList(t, Tok()), objectName, False)
        End Function

        ''' <summary>Absolute link to pageName (blank: the object's default page of kind type) showing the rows matching where.</summary>
        Function PageLink(pageName As String, type As URL.PageType, objectName As String, where As String) As String
            Dim u = If(Util.IsBlank(pageName), URL.GeObjecttUrlByType(type, objectName, where), URL.GeObjecttUrlByName(pageName, objectName, where))
            Return Tok().AppFullPath & u.Substring(2)
        End Function

        ''' <summary>Bytes of base64 content.</summary>
        Function Bytes(base64 As String) As Byte()
            Try
                If Not Util.IsBlank(base64) Then Return Convert.FromBase64String(base64)
            Catch ex As FormatException
            End Try
            Throw Fail("The content is not valid base64.")
        End Function

        ''' <summary>A value MVC bound into an Object: a posted form value comes as a string array (first element), a missing one as a bare Object (Nothing).</summary>
        Function One(v As Object) As Object
            If TypeOf v Is Array Then Return If(v.Length > 0, v(0), Nothing)
            Return If(v?.GetType() Is GetType(Object), Nothing, v)
        End Function

        Function V(x As Object) As Object
            Return If(IsDBNull(x), Nothing, x)
        End Function
    End Module
End Namespace
