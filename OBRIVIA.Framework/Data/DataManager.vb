Imports System.Configuration
Imports System.Data.Common
Imports OBRIVIA.Utilities.General
Namespace Data
''' <summary>Runs SQL and procedures on one named connection, closed after each call unless keepOpen (then at Close); failures go to LastException, not thrown.</summary>
Public Class DataManager
    Private _factory As DbProviderFactory
    Private _conn As DbConnection
    Private ReadOnly _keepOpen As Boolean
    ''' <summary>Name of the connection string in the configuration file.</summary>
    Public ReadOnly Property ConnectionName As String
    ''' <summary>Error of the last call; Nothing when it succeeded.</summary>
    Public Property LastException As Exception

    ''' <summary>keepOpen: keep the connection between calls (else it goes back to the pool after each call); options is not used.</summary>
    Public Sub New(connName As String, Optional keepOpen As Boolean = False, Optional options As Object = Nothing)
        ConnectionName = connName
        _keepOpen = keepOpen
    End Sub

    ''' <summary>Rows of a query; params: Nothing, a list of DbParameter or a BaseCollection (key → @key).</summary>
    Public Function DataTable(sql As String, Optional params As Object = Nothing) As DataTable
        Return Run(Function() Fill(Cmd(sql, CommandType.Text, params, ParameterDirection.Input), New DataTable))
    End Function

    ''' <summary>First row's first column (second = Nothing or parameters) or named column (second = String); Nothing when no row or null.</summary>
    Public Function GetValue(sql As String, Optional second As Object = Nothing) As Object
        Dim col = TryCast(second, String)
        Return Run(Function()
                       Using c = Cmd(sql, CommandType.Text, If(col Is Nothing, second, Nothing), ParameterDirection.Input), r = c.ExecuteReader()
                           If Not r.Read() Then Return Nothing
                           Dim v = If(col Is Nothing, r(0), r(col))
                           Return If(IsDBNull(v), Nothing, v)
                       End Using
                   End Function)
    End Function

    ''' <summary>Runs a statement; returns the first value of its first row when it returns rows, else the rows affected.</summary>
    Public Function ExecuteSql(sql As String, Optional params As Object = Nothing) As Object
        Return Run(Function()
                       Using c = Cmd(sql, CommandType.Text, params, ParameterDirection.Input), r = c.ExecuteReader()
                           If r.FieldCount = 0 Then Return r.RecordsAffected
                           If Not r.Read() Then Return Nothing
                           Return If(IsDBNull(r(0)), Nothing, r(0))
                       End Using
                   End Function)
    End Function

    ''' <summary>Runs a procedure with every entry as an in/out parameter; output values and the first row's columns are written into params.</summary>
    Public Function ExecuteStored(procName As String, params As BaseCollection) As Boolean
        Run(Function()
                Using c = Cmd(procName, CommandType.StoredProcedure, params, ParameterDirection.InputOutput)
                    Using r = c.ExecuteReader()
                        If r.Read() Then
                            For i = 0 To r.FieldCount - 1
                                params(r.GetName(i)) = r(i)
                            Next
                        End If
                    End Using
                    For Each p As DbParameter In c.Parameters
                        If p.Direction = ParameterDirection.InputOutput Then params(p.ParameterName.Substring(1)) = p.Value
                    Next
                End Using
                Return True
            End Function)
        Return LastException Is Nothing
    End Function

    ''' <summary>As ExecuteStored; ok receives the result too.</summary>
    Public Function ExecuteStored(procName As String, params As BaseCollection, ByRef ok As Boolean) As Boolean
        ok = ExecuteStored(procName, params)
        Return ok
    End Function

    ''' <summary>Runs a procedure (entries as input parameters) and fills result with its rows.</summary>
    Public Function ExecuteStoredResult(procName As String, params As BaseCollection, result As DataTable) As Boolean
        Run(Function() Fill(Cmd(procName, CommandType.StoredProcedure, params, ParameterDirection.Input), result))
        Return LastException Is Nothing
    End Function

    ''' <summary>True when the connection opens.</summary>
    Public Function canConnect() As Boolean
        Run(Function() Conn())
        Return LastException Is Nothing
    End Function

    ''' <summary>Closes the connection; a later call opens it again.</summary>
    Public Sub Close()
        If _conn IsNot Nothing Then _conn.Close()
    End Sub

    Private Function Run(f As Func(Of Object)) As Object
        LastException = Nothing
        Try
            Return f()
        Catch ex As Exception
            LastException = ex
            Return Nothing
        Finally
            If Not _keepOpen Then Close()
        End Try
    End Function

    Private Function Conn() As DbConnection
        If _conn Is Nothing Then
            Dim cs = ConfigurationManager.ConnectionStrings(ConnectionName)
            If cs Is Nothing Then Throw New ConfigurationErrorsException("Connection string " & ConnectionName & " is not configured")
            _factory = DbProviderFactories.GetFactory(cs.ProviderName)
            _conn = _factory.CreateConnection()
            _conn.ConnectionString = cs.ConnectionString
        End If
        If _conn.State <> ConnectionState.Open Then _conn.Open()
        Return _conn
    End Function

    Private Function Cmd(sql As String, type As CommandType, params As Object, dir As ParameterDirection) As DbCommand
        Dim c = Conn().CreateCommand()
        c.CommandText = sql
        c.CommandType = type
        If TypeOf params Is BaseCollection Then
            For Each k As String In params.Keys
                Dim p = c.CreateParameter()
                p.ParameterName = "@" & k
                p.Value = If(params(k), DBNull.Value)
                p.Direction = If(TypeOf p.Value Is DataTable, ParameterDirection.Input, dir)
                c.Parameters.Add(p)
            Next
        ElseIf params IsNot Nothing Then
            For Each p As DbParameter In params
                c.Parameters.Add(p)
            Next
        End If
        Return c
    End Function

    Private Function Fill(c As DbCommand, dt As DataTable) As DataTable
        Using a = _factory.CreateDataAdapter()
            a.SelectCommand = c
            a.Fill(dt)
        End Using
        Return dt
    End Function
End Class
End Namespace
