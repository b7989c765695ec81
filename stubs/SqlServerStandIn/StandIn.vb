' SQL Server stand-in: SQL Server can't be had here, so this ADO.NET provider runs the T-SQL on PostgreSQL through Npgsql.
Imports System.Data.Common
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

''' <summary>Provider factory, registered under the invariant name SqlServerStandIn.</summary>
Public Class StandInFactory
    Inherits DbProviderFactory
    Public Shared ReadOnly Instance As New StandInFactory
    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection
    End Function
    Public Overrides Function CreateCommand() As DbCommand
        Return New StandInCommand
    End Function
    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New StandInDataAdapter
    End Function
    Public Overrides Function CreateParameter() As DbParameter
        Return New NpgsqlParameter
    End Function
End Class

''' <summary>Connection wrapping an NpgsqlConnection (connection string in Npgsql form).</summary>
Public Class StandInConnection
    Inherits DbConnection
    Public ReadOnly Inner As New NpgsqlConnection
    Public Overrides Property ConnectionString As String
        Get
            Return Inner.ConnectionString
        End Get
        Set(value As String)
            Inner.ConnectionString = value
        End Set
    End Property
    Public Overrides ReadOnly Property Database As String
        Get
            Return Inner.Database
        End Get
    End Property
    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Inner.DataSource
        End Get
    End Property
    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Inner.ServerVersion
        End Get
    End Property
    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property
    Public Overrides Sub ChangeDatabase(databaseName As String)
        Inner.ChangeDatabase(databaseName)
    End Sub
    Public Overrides Sub Open()
        Inner.Open()
    End Sub
    Public Overrides Sub Close()
        Inner.Close()
    End Sub
    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return Inner.BeginTransaction(isolationLevel)
    End Function
    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand With {.Connection = Me}
    End Function
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>Data adapter; Fill runs the stand-in command.</summary>
Public Class StandInDataAdapter
    Inherits DbDataAdapter
End Class

''' <summary>Parameter list that takes any DbParameter (e.g. SqlParameter); converted at execution.</summary>
Public Class StandInParameterCollection
    Inherits DbParameterCollection
    Private ReadOnly L As New List(Of DbParameter)
    Public Overrides ReadOnly Property Count As Integer
        Get
            Return L.Count
        End Get
    End Property
    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return L
        End Get
    End Property
    Public Overrides Function Add(value As Object) As Integer
        ' Null, and a parameter that already belongs to another collection, are added here without
        ' complaint, while SqlParameterCollection throws for both.
        L.Add(value)
        Return L.Count - 1
    End Function
    Public Overrides Sub AddRange(values As Array)
        For Each v In values : L.Add(v) : Next
    End Sub
    Public Overrides Sub Clear()
        L.Clear()
    End Sub
    Public Overrides Function Contains(value As Object) As Boolean
        Return L.Contains(value)
    End Function
    Public Overrides Function Contains(value As String) As Boolean
        Return IndexOf(value) >= 0
    End Function
    Public Overrides Sub CopyTo(array As Array, index As Integer)
        CType(L, ICollection).CopyTo(array, index)
    End Sub
    Public Overrides Function GetEnumerator() As IEnumerator
        Return L.GetEnumerator()
    End Function
    Protected Overrides Function GetParameter(index As Integer) As DbParameter
        Return L(index)
    End Function
    Protected Overrides Function GetParameter(parameterName As String) As DbParameter
        ' An unknown name makes IndexOf return -1, so the list throws ArgumentOutOfRangeException
        ' (here and in RemoveAt and SetParameter by name), whereas SqlParameterCollection throws
        ' IndexOutOfRangeException.
        Return L(IndexOf(parameterName))
    End Function
    Public Overrides Function IndexOf(value As Object) As Integer
        Return L.IndexOf(value)
    End Function
    Public Overrides Function IndexOf(parameterName As String) As Integer
        Return L.FindIndex(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), parameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
    End Function
    Public Overrides Sub Insert(index As Integer, value As Object)
        L.Insert(index, value)
    End Sub
    Public Overrides Sub Remove(value As Object)
        L.Remove(value)
    End Sub
    Public Overrides Sub RemoveAt(index As Integer)
        L.RemoveAt(index)
    End Sub
    Public Overrides Sub RemoveAt(parameterName As String)
        L.RemoveAt(IndexOf(parameterName))
    End Sub
    Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
        L(index) = value
    End Sub
    Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
        L(IndexOf(parameterName)) = value
    End Sub
End Class

''' <summary>Command: translates T-SQL (or a stored-procedure call) and runs it through Npgsql.</summary>
Public Class StandInCommand
    Inherits DbCommand
    Private ReadOnly Pars As New StandInParameterCollection
    Public Overrides Property CommandText As String
    Public Overrides Property CommandTimeout As Integer = 30
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource
    Protected Overrides Property DbConnection As DbConnection
    Protected Overrides Property DbTransaction As DbTransaction
    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return Pars
        End Get
    End Property
    ''' <summary>
    ''' Does nothing, so a running command is not stopped, unlike SqlCommand.Cancel, which asks the
    ''' server to abort it.
    ''' </summary>
    Public Overrides Sub Cancel()
    End Sub
    ''' <summary>
    ''' Does nothing, whereas SqlCommand.Prepare creates a prepared form of the command on the
    ''' server.
    ''' </summary>
    Public Overrides Sub Prepare()
    End Sub
    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New NpgsqlParameter
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        ' For a stored procedure this gives the number of rows the procedure's function returns,
        ' not the count of affected rows that SqlCommand reports.
        If CommandType = CommandType.StoredProcedure Then Return RunProcedure(CommandBehavior.Default).Rows.Count
        Using c = Build() : Return c.ExecuteNonQuery() : End Using
    End Function
    Public Overrides Function ExecuteScalar() As Object
        If CommandType = CommandType.StoredProcedure Then
            Dim dt = RunProcedure(CommandBehavior.Default)
            Return If(dt.Rows.Count > 0 AndAlso dt.Columns.Count > 0, dt.Rows(0)(0), Nothing)
        End If
        Using c = Build() : Return c.ExecuteScalar() : End Using
    End Function
    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        ' Output and InputOutput values are written back before this buffered reader is returned,
        ' while SqlClient fills them only after the reader is closed.
        If CommandType = CommandType.StoredProcedure Then Return RunProcedure(behavior).CreateDataReader()
        Return Build().ExecuteReader(behavior)
    End Function

    ' Runs the procedure's function, reads its rows and writes Output/InputOutput parameters back from the first row.
    Private Function RunProcedure(behavior As CommandBehavior) As DataTable
        Dim dt As New DataTable
        Using c = Build(), r = c.ExecuteReader(behavior)
            If r.FieldCount > 0 AndAlso r.GetFieldType(0) IsNot GetType(DBNull) Then dt.Load(r)   ' a void function gives no rows
        End Using
        ' Only Output and InputOutput parameters are filled, from the first row; a ReturnValue
        ' parameter keeps its old value, while SqlCommand sets it to the procedure's return code.
        For Each p As DbParameter In Pars
            Dim col = p.ParameterName.TrimStart("@"c)
            If (p.Direction = ParameterDirection.Output OrElse p.Direction = ParameterDirection.InputOutput) AndAlso
                dt.Rows.Count > 0 AndAlso dt.Columns.Contains(col) Then p.Value = dt.Rows(0)(col)
        Next
        Return dt
    End Function

    ' The Npgsql command for the current text, type and parameters.
    Private Function Build() As NpgsqlCommand
        Dim conn = TryCast(DbConnection, StandInConnection)
        Dim c As New NpgsqlCommand With {.Connection = If(conn?.Inner, TryCast(DbConnection, NpgsqlConnection)),
            .Transaction = TryCast(DbTransaction, NpgsqlTransaction), .CommandTimeout = CommandTimeout}
        Dim args As New List(Of String)
        For Each p As DbParameter In Pars
            If p.Direction = ParameterDirection.Output OrElse p.Direction = ParameterDirection.ReturnValue Then Continue For
            Dim name = p.ParameterName.TrimStart("@"c)
            If CommandType = CommandType.StoredProcedure Then
                args.Add("""" & name.ToLowerInvariant() & """ => @p" & args.Count)
                name = "p" & (args.Count - 1)
            End If
            c.Parameters.Add(ToNpgsql(name, p.Value))
        Next
        c.CommandText = If(CommandType = CommandType.StoredProcedure,
            "select * from " & CommandText.Replace("[", "").Replace("]", "").ToLowerInvariant() & "(" & String.Join(", ", args) & ")",
            Translate(CommandText))
        Return c
    End Function

    ' Booleans go typed, a DataTable as json, everything else untyped text so PostgreSQL infers the type from context.
    Private Shared Function ToNpgsql(name As String, v As Object) As NpgsqlParameter
        Dim p As New NpgsqlParameter With {.ParameterName = name}
        If TypeOf v Is Boolean OrElse TypeOf v Is Byte() Then
            p.Value = v
        ElseIf TypeOf v Is DataTable Then
            p.NpgsqlDbType = NpgsqlDbType.Json
            p.Value = "[" & String.Join(",", CType(v, DataTable).Rows.Cast(Of DataRow).Select(
                Function(r) "{" & String.Join(",", r.Table.Columns.Cast(Of DataColumn).Select(Function(col) Json(col.ColumnName) & ":" & Json(r(col)))) & "}")) & "]"
        Else
            p.NpgsqlDbType = NpgsqlDbType.Unknown
            If v Is Nothing OrElse IsDBNull(v) Then
                p.Value = DBNull.Value
            ElseIf TypeOf v Is Date Then
                ' SQL Server's datetime starts in 1753: SqlClient refuses an earlier date (an empty Date is year 1).
                If CDate(v) < #1/1/1753# Then Throw New SqlTypes.SqlTypeException("SqlDateTime overflow. Must be between 1/1/1753 12:00:00 AM and 12/31/9999 11:59:59 PM.")
                p.Value = CDate(v).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture)
            Else
                p.Value = Convert.ToString(If(TypeOf v Is [Enum], Convert.ToInt64(v), v), CultureInfo.InvariantCulture)
            End If
        End If
        Return p
    End Function

    ' A JSON value for a table-valued parameter cell.
    Private Shared Function Json(v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return "null"
        If TypeOf v Is Boolean Then Return If(CBool(v), "true", "false")
        If TypeOf v Is Date Then v = CDate(v).ToString("yyyy-MM-ddTHH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture)
        If TypeOf v Is String OrElse TypeOf v Is Char OrElse TypeOf v Is Guid Then
            Return """" & Regex.Replace(v.ToString(), "[""\\\x00-\x1f]", Function(m) "\u" & AscW(m.Value(0)).ToString("x4")) & """"
        End If
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>T-SQL → PostgreSQL for what db/standin.sql can't teach: names, FOR XML PATH, CONVERT/DATEADD heads, TOP, OUTPUT, ...</summary>
    Public Shared Function Translate(sql As String) As String
        ' Hide literals and quoted names ([Name] → "name") so the rewrites below only see code.
        Dim lits As New List(Of String)
        Dim s = Regex.Replace(sql, "'(?:[^']|'')*'|""[^""]*""|\[[^\]]*\]",
            Function(m)
                lits.Add(If(m.Value.StartsWith("["), """" & m.Value.Substring(1, m.Length - 2).ToLowerInvariant() & """", m.Value))
                Return ChrW(1) & (lits.Count - 1) & ChrW(1)
            End Function)
        Const I = RegexOptions.IgnoreCase
        ' (SELECT x ... FOR XML PATH('')) → the rows' x glued together, null when there are none.
        Do
            Dim m = Regex.Match(s, "\bfor\s+xml\s+path\s*\(\s*\x01\d+\x01\s*\)\s*\)", I)
            If Not m.Success Then Exit Do
            Dim open = m.Index - 1, depth = 0
            Do While open >= 0 AndAlso Not (s(open) = "("c AndAlso depth = 0)
                depth += If(s(open) = ")"c, 1, If(s(open) = "("c, -1, 0))
                open -= 1
            Loop
            s = s.Substring(0, open) & "(select string_agg(_xv::text, '') from (" & s.Substring(open + 1, m.Index - open - 1) & ") _xp(_xv))" & s.Substring(m.Index + m.Length)
        Loop
        ' Words reserved only in PostgreSQL, used as names (e.g. alias "do").
        s = Regex.Replace(s, "(?<!@)\b(do|both|leading|trailing|array|window|analyse|analyze|limit|returning|lateral|variadic|placing|symmetric|asymmetric|initially|deferrable)\b",
            Function(m) """" & m.Value.ToLowerInvariant() & """", I)
        s = Regex.Replace(s, "(?<![\w.@\x01])(\d+(?:\.\d+)?)(?![eE][-+]?\d)(?=[a-z_])", "$1 ", I)     ' 5order → 5 order
        s = Regex.Replace(s, "\bdelete\s+(?!from\b)(?=[\w\x01.]+\s+where\b)", "delete from ", I)
        s = Regex.Replace(s, "\bcross\s+apply\b", "cross join lateral", I)
        s = Regex.Replace(s, "\bdateadd\s*\(\s*(\w+)\s*,", "dateadd('$1',", I)
        s = Regex.Replace(s, "\bconvert\s*\(\s*(\w+)\s*(?:\(\s*(?:\d+|max)\s*\))?\s*,", Function(m) "convert_" & m.Groups(1).Value.ToLowerInvariant() & "(", I)
        Dim tail = ""
        Dim top = Regex.Match(s, "^(\s*select\s+(?:distinct\s+)?)top\s*\(?\s*(\d+)\s*\)?", I)      ' SELECT TOP n → LIMIT n
        If top.Success Then s = top.Groups(1).Value & s.Substring(top.Length) : tail = " limit " & top.Groups(2).Value
        Dim out = Regex.Match(s, "\s+output\s+(inserted\.[^\s,]+(?:\s*,\s*inserted\.[^\s,]+)*)", I)    ' OUTPUT INSERTED.* → RETURNING *
        If out.Success Then s = s.Remove(out.Index, out.Length) : tail &= " returning " & Regex.Replace(out.Groups(1).Value, "inserted\.", "", I)
        If tail <> "" Then s = s.TrimEnd().TrimEnd(";"c) & tail
        Return Regex.Replace(s, "\x01(\d+)\x01", Function(m) lits(CInt(m.Groups(1).Value)))
    End Function
End Class
