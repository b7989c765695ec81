Imports System.Reflection
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Utilities.General

Namespace Processing
    ''' <summary>Runs a process configured in the processes table, by name.</summary>
    Public Class ProcessManager

        ''' <summary>Outcome of a run; handed to a Dll process as its Ret parameter.</summary>
        Public Class ProcessHelper
            ''' <summary>
            ''' Backing value for Success. It is kept apart from SuccessSet so that an explicit
            ''' False can be told apart from a value nobody assigned.
            ''' </summary>
            Private _success As Boolean
            ''' <summary>
            ''' Becomes True the first time Success is assigned, even when the value is False.
            ''' RunDll derives success from the method's return value only while this is still
            ''' False.
            ''' </summary>
            Friend SuccessSet As Boolean
            Public Property LastException As Exception
            Public Property JSCode As String
            Public Property SuccessMessage As String
            Public Property WarningMessage As String
            Public Property Refresh As Boolean
            Public Property CloseParamWindow As Boolean
            ''' <summary>The user the process runs for; never sent to the client (MVC and Web API JSON).</summary>
            <Global.System.Web.Script.Serialization.ScriptIgnore, Newtonsoft.Json.JsonIgnore>
            Public ReadOnly Property ConfToken As ConfToken

            Public Sub New(token As ConfToken)
                ConfToken = token
            End Sub

            ''' <summary>
            ''' Any assignment goes through this setter, which also raises SuccessSet.
            ''' </summary>
            Public Property Success As Boolean
                Get
                    Return _success
                End Get
                Set(value As Boolean)
                    _success = value
                    SuccessSet = True
                End Set
            End Property
        End Class

        ''' <summary>A processes row.</summary>
        Public Class ProcessConfig
            Public Property ProcessName As String
            Public Property TypeId As eProcessType
            Public Property AssemblyName As String
            Public Property ClassName As String
            Public Property MethodName As String
            Public Property ProcedureName As String
            Public Property ConnStringId As String
            Public Property ConfirmOkText As Boolean
            Public Property CloseDialogOnOk As Boolean
            Public Property TargetId As String
            Public Property Refresh As Boolean
            Public Property Active As Boolean
        End Class

        ''' <summary>
        ''' Handed to every ProcessHelper that Run creates, so the called method sees the same user
        ''' as the one passed to the constructor.
        ''' </summary>
        Private ReadOnly _token As ConfToken
        ''' <summary>
        ''' Holds the parameter defaults, with names matched ignoring case. A row whose default is
        ''' DBNull is not stored, so that parameter falls through to the method's optional default
        ''' or to the type's default value in RunDll.
        ''' </summary>
        Private ReadOnly _defaults As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Config As ProcessConfig

        ''' <summary>Reads the process row and its parameters' default values; an unknown name throws.</summary>
        Public Sub New(processName As String, token As ConfToken)
            _token = token
            Dim dm As New DataManager(token.Connections.ConfConnectionString)
            Try
                ' Both sides are lowered, so "Reload" finds "reload". If several rows match, only
                ' Rows(0) is used.
                Dim dt = Query(dm, "SELECT * FROM [processes] WHERE LOWER([processname]) = LOWER(@Name)", Pars("Name", processName))
                If dt.Rows.Count = 0 Then Throw New ArgumentException("Process '" & processName & "' is not configured.")
                Dim r = dt.Rows(0)
                ' Reads a column as text, and DBNull reads as Nothing.
                Dim s = Function(c As String) If(IsDBNull(r(c)), Nothing, r(c).ToString())
                ' DBNull reads as False; any other value goes through CBool.
                Dim b = Function(c As String) Not IsDBNull(r(c)) AndAlso CBool(r(c))
                Config = New ProcessConfig With {.ProcessName = s("processname"), .TypeId = CType(r("typeid"), eProcessType),
                    .AssemblyName = s("assemblyname"), .ClassName = s("classname"), .MethodName = s("methodname"),
                    .ProcedureName = s("procedurename"), .ConnStringId = s("connstringid"), .ConfirmOkText = b("confirmoktext"),
                    .CloseDialogOnOk = b("closedialogonok"), .TargetId = s("targetid"), .Refresh = b("refresh"), .Active = b("active")}
                ' If paramname repeats, the later row overwrites the earlier one's default.
                For Each p As DataRow In Query(dm, "SELECT [paramname], [defaultvalue] FROM [processes_params] WHERE LOWER([processname]) = LOWER(@Name)", Pars("Name", processName)).Rows
                    If Not IsDBNull(p("defaultvalue")) Then _defaults(p("paramname").ToString()) = p("defaultvalue")
                Next
            Finally
                ' Runs even when the unknown-name ArgumentException is thrown, so the
                ' configuration connection is always closed.
                dm.Close()
            End Try
        End Sub

        ''' <summary>Runs the process on an entity, a collection or Nothing with named values; onlyActive: refuse a process whose row is not active (runs started by a client).</summary>
        Public Function Run(entity As IEntity, params As KeyValuePairs(), Optional onlyActive As Boolean = False) As ProcessHelper
            ' The helper is created before the Try so the Catch can put the failure into it.
            ' Because of this, Run reports errors through the returned helper and does not throw
            ' them.
            Dim ret As New ProcessHelper(_token)
            Try
                ' The check sits inside the Try, so an inactive process comes back as Success
                ' False with this exception, rather than throwing.
                If onlyActive AndAlso Not Config.Active Then Throw New InvalidOperationException("Process '" & Config.ProcessName & "' is not active.")
                ' Works on a fresh copy for each run, so caller values never change _defaults.
                ' Passing the comparer again keeps the copy case-insensitive.
                Dim values As New Dictionary(Of String, Object)(_defaults, StringComparer.OrdinalIgnoreCase)
                ' Caller values override defaults. For example, defaults {Year: 2020} and params
                ' {year: 2021} give Year = 2021. Nothing params count as none, and entries with no
                ' key are skipped.
                For Each p In If(params, New KeyValuePairs() {})
                    If p IsNot Nothing AndAlso p.Key IsNot Nothing Then values(p.Key) = p.Value
                Next
                Select Case Config.TypeId
                    Case eProcessType.Dll
                        ' The result is reassigned because RunDll may return a different helper,
                        ' one the method put into its ByRef Ret.
                        ret = RunDll(entity, values, ret)
                    Case eProcessType.Stored
                        RunStored(values, ret)
                    Case Else
                        ret.Success = True ' a container only groups parts on the page: nothing runs here
                End Select
            Catch ex As Exception
                ret.Success = False
                ' Invoke wraps an exception thrown inside the called method. Unwrapping it reports
                ' the process's own error instead of the reflection wrapper.
                ret.LastException = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
            End Try
            Return ret
        End Function

        ''' <summary>Calls the Public Shared method, binding Entity, Ret and the others by name.</summary>
        Private Function RunDll(entity As IEntity, values As Dictionary(Of String, Object), ret As ProcessHelper) As ProcessHelper
            ' The assemblies already loaded are searched first, by simple name ignoring case.
            ' Assembly.Load is used only when none of them matches.
            Dim asm = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) String.Equals(a.GetName().Name, Config.AssemblyName, StringComparison.OrdinalIgnoreCase))
            If asm Is Nothing Then asm = Assembly.Load(Config.AssemblyName)
            ' throwOnError is True, so an unknown class throws here, and Run reports that throw.
            Dim t = asm.GetType(Config.ClassName, True, True)
            ' Only Public Shared methods are considered, matched by name ignoring case. With
            ' overloads, whichever one GetMethods lists first is called.
            Dim m = t.GetMethods(BindingFlags.Public Or BindingFlags.Static).FirstOrDefault(Function(x) String.Equals(x.Name, Config.MethodName, StringComparison.OrdinalIgnoreCase))
            If m Is Nothing Then Throw New MissingMethodException(Config.ClassName, Config.MethodName)
            Dim ps = m.GetParameters()
            ' For a method with no parameters this gives an empty array, since the upper bound is
            ' -1.
            Dim args(ps.Length - 1) As Object
            For i = 0 To ps.Length - 1
                ' ByRef parameters, such as ByRef Ret, have a by-reference type. Their element
                ' type is what gets compared below.
                Dim pt = If(ps(i).ParameterType.IsByRef, ps(i).ParameterType.GetElementType(), ps(i).ParameterType)
                Dim v As Object = Nothing
                ' Binding order: a ProcessHelper parameter first, then the parameter named Entity,
                ' then a value found by name, then the optional default, then a fallback value.
                If pt Is GetType(ProcessHelper) Then
                    args(i) = ret
                ElseIf String.Equals(ps(i).Name, "Entity", StringComparison.OrdinalIgnoreCase) Then
                    args(i) = entity
                ElseIf values.TryGetValue(ps(i).Name, v) Then
                    args(i) = If(pt Is GetType(Object), If(v, DBNull.Value), ToType(v, pt, If(pt.IsValueType, Activator.CreateInstance(pt), Nothing))) ' an Object parameter gets the value as given; null: DBNull, as the processes test it
                ElseIf ps(i).IsOptional Then
                    args(i) = ps(i).DefaultValue
                Else
                    ' A required parameter with no value gets DBNull for Object, the zero value
                    ' for a value type (Integer 0, Boolean False), and Nothing otherwise.
                    args(i) = If(pt Is GetType(Object), DBNull.Value, If(pt.IsValueType, Activator.CreateInstance(pt), Nothing))
                End If
            Next
            ' The target is Nothing because the method is Shared.
            Dim result = m.Invoke(Nothing, args)
            ' After Invoke the array holds what the method left in its ByRef parameters. If the
            ' method replaced Ret with a new helper, that one is taken; with several, the last one
            ' wins.
            For Each a In args
                If TypeOf a Is ProcessHelper Then ret = DirectCast(a, ProcessHelper)
            Next
            ' Used only when the method never set Success. A Boolean result decides it, and
            ' anything else (a Sub, or another return type) counts as success. For example, a
            ' Function returning False gives Success False, while a Sub that does nothing gives
            ' True.
            If Not ret.SuccessSet Then ret.Success = Not TypeOf result Is Boolean OrElse CBool(result)
            Return ret
        End Function

        ''' <summary>Runs the stored procedure with the values as parameters.</summary>
        Private Sub RunStored(values As Dictionary(Of String, Object), ret As ProcessHelper)
            ' Every merged value, defaults included, becomes a procedure parameter under its own
            ' name.
            Dim bc As New BaseCollection
            For Each kv In values
                bc.Add(kv.Key, kv.Value)
            Next
            ' This connection is chosen by ConnStringId, not by the token's configuration
            ' connection.
            Dim dm As New DataManager(Config.ConnStringId)
            Try
                ' When procedurename is blank, the process name itself is used as the procedure
                ' name.
                ret.Success = dm.ExecuteStored(If(Util.IsBlank(Config.ProcedureName), Config.ProcessName, Config.ProcedureName), bc)
                ' The database error is copied only on failure; a successful run leaves
                ' LastException Nothing.
                If Not ret.Success Then ret.LastException = dm.LastException
            Finally
                dm.Close()
            End Try
        End Sub
    End Class
End Namespace
