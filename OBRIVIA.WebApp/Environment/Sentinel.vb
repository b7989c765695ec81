Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General

Namespace Environment
    ''' <summary>Writes controller and call-limit errors to the syserrors table of the configuration database.</summary>
    Public Class Sentinel
        Public Enum eErrorSeverity
            Err
            [Error]
            Medium
            Warning
        End Enum

        ''' <summary>Logs an error of a controller action on an object.</summary>
        Public Shared Sub logControllerErrors(ex As Exception, severity As eErrorSeverity, source As String, objectName As String, objectWhere As String,
                                              connId As String, message As String, userName As String, userId As String, detail As String)
            Write(severity, source, objectName, objectWhere, connId, message, ex?.ToString(), userName, userId, detail)
        End Sub

        ''' <summary>Logs a call over its limit; only the parameter names are kept (values may be passwords).</summary>
        Public Shared Sub logBlackListErrors(functionName As String, params As IDictionary(Of String, Object), severity As eErrorSeverity, userName As String, userId As String, lastError As String)
            Write(severity, functionName, Nothing, Nothing, Nothing, lastError, Nothing, userName, userId, If(params Is Nothing, Nothing, String.Join(", ", params.Keys)))
        End Sub

        Private Shared Sub Write(severity As eErrorSeverity, source As String, objectName As String, objectWhere As String, connId As String, message As String,
                                 errorText As String, userName As String, userId As String, detail As String)
            Dim dm As New DataManager("ConfConnectionString")
            Try
                dm.ExecuteSql("INSERT INTO [syserrors] ([severity],[source],[objectname],[objectwhere],[connstringid],[message],[error],[username],[userid],[detail]) " &
                              "VALUES (@Severity,@Source,@ObjectName,@ObjectWhere,@ConnId,@Message,@Error,@UserName,@UserId,@Detail)",
                              New BaseCollection From {{"Severity", severity.ToString()}, {"Source", source}, {"ObjectName", objectName}, {"ObjectWhere", objectWhere},
                              {"ConnId", connId}, {"Message", message}, {"Error", errorText}, {"UserName", userName}, {"UserId", userId}, {"Detail", detail}})
            Finally
                dm.Close()
            End Try
        End Sub
    End Class

    ''' <summary>Call limits of one list kind (table blacklists: function, max calls, period in seconds); each checked call is recorded.</summary>
    Public Class BlackList
        Public Const Strict As String = "Strict"
        Public Const LogAndAlert As String = "LogAndAlert"
        Private ReadOnly _kind As String

        ''' <summary>Why the last Check failed.</summary>
        Public ReadOnly Property LastError As String

        Public Sub New(listKind As String)
            _kind = listKind
        End Sub

        ''' <summary>False when functionName, limited in this list, was called by this caller (the request's client address) more than its limit within the period (this call included); params: the call's values (not counted).</summary>
        Public Function Check(functionName As String, params As IDictionary(Of String, Object)) As Boolean
            Dim dm As New DataManager("ConfConnectionString")
            Try
                Dim ctx = System.Web.HttpContext.Current
                Dim p As New BaseCollection From {{"Kind", _kind}, {"Fn", functionName}, {"Caller", If(ctx Is Nothing, "", ctx.Request.UserHostAddress)}}
                Dim t = dm.DataTable("SELECT b.[maxcalls], b.[periodseconds], (SELECT COUNT(*) FROM [blacklists_calls] c WHERE c.[listkind]=b.[listkind] AND c.[functionname]=b.[functionname] " &
                                     "AND c.[caller]=@Caller AND c.[calldate] > DATEADD(second, -b.[periodseconds], GETDATE())) + 1 AS [calls] FROM [blacklists] b WHERE b.[listkind]=@Kind AND b.[functionname]=@Fn", p)
                If t Is Nothing OrElse t.Rows.Count = 0 Then Return True
                dm.ExecuteSql("INSERT INTO [blacklists_calls] ([listkind],[functionname],[caller]) VALUES (@Kind,@Fn,@Caller)", p)
                Dim r = t.Rows(0)
                If r("calls") <= r("maxcalls") Then Return True
                _LastError = String.Format("{0} was called {1} times in {2} seconds (limit {3}).", functionName, r("calls"), r("periodseconds"), r("maxcalls"))
                Return False
            Finally
                dm.Close()
            End Try
        End Function
    End Class
End Namespace
