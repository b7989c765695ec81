Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Globalization
Imports OBRIVIA.Data

Namespace Objects
    ''' <summary>SQL and value helpers shared by entities, settings, tokens and processes; SqlName and SqlLiteral also by the web modules.</summary>
    Public Module EntityDb
        ''' <summary>Runs a SELECT; a failure of the DataManager is thrown.</summary>
        Friend Function Query(dm As DataManager, sql As String, Optional pars As List(Of DbParameter) = Nothing) As DataTable
            Dim dt As DataTable = If(pars Is Nothing, dm.DataTable(sql), dm.DataTable(sql, pars))
            Rethrow(dm)
            If dt Is Nothing Then Throw New DataException("The query returned no table: " & sql)
            If dt.DataSet IsNot Nothing Then dt.DataSet.Tables.Remove(dt)
            Return dt
        End Function

        ''' <summary>Runs a statement; a failure of the DataManager is thrown.</summary>
        Friend Sub Exec(dm As DataManager, sql As String, pars As List(Of DbParameter))
            dm.ExecuteSql(sql, pars)
            Rethrow(dm)
        End Sub

        ''' <summary>Throws the DataManager's last error keeping its stack trace.</summary>
        Private Sub Rethrow(dm As DataManager)
            If dm.LastException IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(dm.LastException).Throw()
        End Sub

        ''' <summary>Parameters from name/value pairs: Pars("Name", v, ...) gives @Name.</summary>
        Friend Function Pars(ParamArray nameValues() As Object) As List(Of DbParameter)
            Dim l As New List(Of DbParameter)
            For i = 0 To nameValues.Length - 2 Step 2
                l.Add(New SqlParameter("@" & CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value)))
            Next
            Return l
        End Function

        ''' <summary>Bracketed T-SQL name: dbo.T → [dbo].[T].</summary>
        Public Function SqlName(name As String) As String
            Return "[" & name.Replace("]", "]]").Replace(".", "].[") & "]"
        End Function

        ''' <summary>T-SQL literal of a value.</summary>
        Public Function SqlLiteral(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return "NULL"
            If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
            If TypeOf v Is Date Then Return "'" & CDate(v).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
            If TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single Then Return Convert.ToString(v, CultureInfo.InvariantCulture)
            Return "'" & v.ToString().Replace("'", "''") & "'"
        End Function

        ''' <summary>Converts a value to a type; Nothing, DBNull and a blank text for a non-text type give blankValue.</summary>
        Friend Function ToType(v As Object, t As Type, blankValue As Object) As Object
            Dim u = If(Nullable.GetUnderlyingType(t), t)
            If v Is Nothing OrElse IsDBNull(v) OrElse (TypeOf v Is String AndAlso u IsNot GetType(String) AndAlso u IsNot GetType(Object) AndAlso CStr(v).Trim() = "") Then Return blankValue
            If u Is GetType(Object) OrElse u.IsInstanceOfType(v) Then Return v
            Dim inv = CultureInfo.InvariantCulture
            If u Is GetType(String) Then Return If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", inv), Convert.ToString(v, inv))
            If u Is GetType(Guid) Then Return New Guid(v.ToString())
            If u Is GetType(TimeSpan) Then Return If(TypeOf v Is Date, CDate(v).TimeOfDay, TimeSpan.Parse(v.ToString(), inv))
            If TypeOf v Is String Then
                Dim s = CStr(v).Trim(), n As Decimal
                If u Is GetType(Boolean) Then Return If(Decimal.TryParse(s, NumberStyles.Any, inv, n), n <> 0, Boolean.Parse(s))
                If u Is GetType(Date) Then Return Date.Parse(s, inv)
            End If
            Return Convert.ChangeType(v, u, inv)
        End Function
    End Module
End Namespace
