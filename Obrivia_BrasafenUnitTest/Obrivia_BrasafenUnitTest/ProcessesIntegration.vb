Imports System.Configuration
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General

Namespace Obrivia_BrasafenUnitTest
''' <summary>ERP and time-tracking integration processes, run against the ERP database.</summary>
<TestClass>
Public Class ProcessesIntegration
    Inherits Testing.UnitTest
    ''' <summary>
    ''' C, D and E are names of connection strings in the configuration, and P is the prefix put
    ''' before every ERP integration process name that Run receives. For example, P &amp;
    ''' "AddERPEmployees" runs Pers_IntegrationWithERP.AddERPEmployees.
    ''' </summary>
    Const C = "ConfConnectionString", D = "DataConnectionString", E = "ERPConnectionString", P = "Pers_IntegrationWithERP."
    ''' <summary>
    ''' The configured ERP connection is captured once, when the class loads. SetErp can then put it
    ''' back after a test removes or replaces it, and Unreachable is derived from it.
    ''' </summary>
    Shared ReadOnly Erp0 As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(E)
    ''' <summary>
    ''' Unreachable keeps every setting of the real ERP string but names the database obrivia_none.
    ''' Tests use it to reach the invalid-connection error and the "Data not updated in ERP"
    ''' warning. If the string does not contain obrivia_erp, Replace returns it unchanged.
    ''' </summary>
    Shared ReadOnly Unreachable As String = Erp0.ConnectionString.Replace("obrivia_erp", "obrivia_none")

    ''' <summary>
    ''' Each call passes exactly one parameter, PartId, which is Nothing unless the caller gives
    ''' one. Tests then read Success, LastException, JSCode and WarningMessage from the returned
    ''' helper.
    ''' </summary>
    Private Function Run(name As String, Optional en As IEntity = Nothing, Optional partId As Object = Nothing) As ProcessManager.ProcessHelper
        Return New ProcessManager(name, _conftoken).Run(en, {New KeyValuePairs("PartId", partId)}, True)
    End Function

    ''' <summary>First value of the statement's first row (or the rows affected); a failure is thrown.</summary>
    Private Function Q(cs As String, sql As String) As Object
        ' A fresh DataManager is opened for each statement and closed in Finally, so a connection
        ' is released even when the statement's error is rethrown.
        Dim dm As New DataManager(cs)
        Try
            Dim v = dm.ExecuteSql(sql)
            ' The error is rethrown because ExecuteSql records it in LastException rather than
            ' throwing. Without this, a failed setup or cleanup statement would pass unnoticed and
            ' later asserts would fail for the wrong reason.
            If dm.LastException IsNot Nothing Then Throw dm.LastException
            Return v
        Finally
            dm.Close()
        End Try
    End Function

    ''' <summary>Sets the ERP connection string in-process (Nothing: none).</summary>
    Private Sub SetErp(cs As String)
        ' The entry is removed first so that at most one setting named E exists. When cs is
        ' Nothing it stays absent, which is how IntegrationERP reaches its no-ERP branch.
        ConfigurationManager.ConnectionStrings.Remove(E)
        If cs IsNot Nothing Then ConfigurationManager.ConnectionStrings.Add(New ConnectionStringSettings(E, cs, Erp0.ProviderName))
    End Sub

    ''' <summary>Copies aside (back = False) or puts back the configuration tables the integrations change.</summary>
    Private Sub Snap(back As Boolean)
        ' With back False, each of the nine tables is copied into bak_<table>. With back True, its
        ' rows are replaced from that copy and the copy is dropped. Calls must therefore pair: a
        ' second snapshot before a restore fails, because bak_<table> already exists and Q
        ' rethrows the error.
        For Each t In {"objects", "objects_properties", "objects_properties_dependencies", "processes_params", "processes_params_dependencies", "pages_modules", "modules", "jobs", "navigation_nodes"}
            Q(C, If(back, $"delete from {t}; insert into {t} select * from bak_{t}; drop table bak_{t}", $"create table bak_{t} as select * from {t}"))
        Next
        ' The cache is cleared after both the copy and the restore. Otherwise object settings read
        ' from these tables could be served stale; for example, the hook type that UpdateEmployee
        ' rewrites.
        ObjectSettings.ClearCache()
    End Sub

    ''' <summary>
    ''' The integration is run twice. With no ERP connection it only warns and activates nothing.
    ''' With the connection it creates the ERP view, switches on the configuration rows and reloads
    ''' the settings cache.
    ''' </summary>
    <TestMethod>
    Public Sub IntegrationERP()
        Snap(False)
        Try
            SetErp(Nothing)
            Dim r = Run(P & "IntegrationERP")
            ' A missing ERP connection is not a failure: the run succeeds and reports a
            ' LocalizedException of Warning severity.
            Assert.IsTrue(r.Success AndAlso CType(r.LastException, LocalizedException).Severity = LocalizedException.SeverityTypes.Warning)
            ' count(*) comes back as a 64-bit value, so the expected 0 is written as Long;
            ' AreEqual compares types as well as values.
            Assert.AreEqual(0L, Q(C, "select count(*) from objects where active and objectname like '%ERP'"))
            SetErp(Erp0.ConnectionString)
            ' The view is dropped first, so the check that follows the second run proves the
            ' process created it.
            Q(E, "drop view if exists vpresencias_empleados")
            ' The insert type is read before the run, so the "dll" value expected afterwards can
            ' only come from the process reloading the cache.
            Assert.AreEqual("standard", _conftoken.ObjectsConfiguration("emp_Employee").InsertType)
            r = Run(P & "IntegrationERP")
            Assert.IsTrue(r.Success AndAlso r.JSCode.Contains("'GoHome'"), r.LastException?.Message)
            Assert.AreEqual("dll", _conftoken.ObjectsConfiguration("emp_Employee").InsertType) ' cache reloaded
            ' to_regclass yields null when no relation has that name, so this query returns True
            ' only if the view now exists.
            Assert.AreEqual(True, Q(E, "select to_regclass('vpresencias_empleados') is not null"))
            ' ERP objects on, employee hooks, CodExpenses optional, ERP modules and buttons, ERP clients, jobs and nodes on.
            Assert.AreEqual("4,2,1,4,1,2,1,3,3,0", Q(C, "select concat_ws(',', (select count(*) from objects where active and objectname in " &
                "('emp_EmpleadoERP', 'emp_EmpleadosERP', 'emp_PresenceEmployee', 'emp_PresencesEmployees')), (select count(*) from objects where " &
                "inserttype || insertprocessname || updatetype || updateprocessname = 'dllEmp_UpdateEmployeedllEmp_UpdateEmployee'), " &
                "(select count(*) from objects_properties where propertyname = 'CodExpenses' and not isrequired), " &
                "(select count(*) from pages_modules where connstringid = 'ERPConnectionString'), " &
                "(select count(*) from modules where htmltext like '%Pers_Tribus_ERP_Presences_HR%'), " &
                "(select count(*) from objects_properties where custompropname = 'pEmp_ERP_Clients_CustomControl' and typeid = 'custom' and not hide), " &
                "(select count(*) from processes_params where custompropname = 'pEmp_ERP_Clients_CustomControl' and connstringid = 'ERPConnectionString' and not hide), " &
                "(select count(*) from objects_properties where propertyname = 'Client' and hide) + (select count(*) from processes_params where paramname = 'Client' and hide), " &
                "(select count(*) from objects_properties_dependencies where active) + (select count(*) from processes_params_dependencies where sqlvalue like '%Clientes_Datos%'), " &
                "(select count(*) from jobs where not enabled) + (select count(*) from navigation_nodes where not enabled))"))
        Finally
            ' The real ERP string is put back before the tables are restored, so later tests find
            ' the configured connection even if this test stopped while it was removed.
            SetErp(Erp0.ConnectionString)
            Snap(True)
        End Try
    End Sub

    ''' <summary>Active ERP employees imported once, with gender, country, NIF and family status mapped; an unreachable ERP is an error.</summary>
    <TestMethod>
    Public Sub AddERPEmployees()
        ' Employees above 900 are aggregated in id order, one id/gender/country/idnumber/status
        ' token each, joined by spaces. concat_ws skips nulls, so employee 902, with no country or
        ' NIF, gives "902/H/3".
        Const Imported = "select string_agg(concat_ws('/', e.employeeid, e.gender, p.country, p.idnumber, p.status), ' ' order by e.employeeid) " &
            "from employees e join employees_personaldata p using (employeeid) where employeeid > 900"
        Try
            ' Both passes expect the same string, which checks that a second import adds no
            ' duplicate employees.
            For i = 1 To 2
                Dim r = Run(P & "AddERPEmployees")
                Assert.IsTrue(r.Success, r.LastException?.Message)
                Assert.AreEqual("901/M/ES/12345678Z/1 902/H/3", Q(D, Imported))
            Next
            SetErp(Unreachable)
            Assert.IsTrue(Run(P & "AddERPEmployees").LastException.Message.StartsWith("Invalid ERP connection string"))
        Finally
            SetErp(Erp0.ConnectionString)
            ' Every employee above 900 is deleted, along with their personal data, whatever
            ' created them.
            Q(D, "delete from employees where employeeid > 900; delete from employees_personaldata where employeeid > 900")
        End Try
    End Sub

    ''' <summary>
    ''' Returns an unsaved employee with fixed field values; callers insert it themselves.
    ''' </summary>
    Private Function NewEmp(id As Integer) As EntityObject
        Dim x As New EntityObject("emp_Employee", _conftoken)
        x("EmployeeId") = id : x("Name") = "Proves" : x("Surname") = "Luna" : x("Gender") = "H" : x("Department") = 1 : x("Blocked") = 0
        Return x
    End Function

    ''' <summary>Emp_UpdateEmployee as insert/update hook: the portal row, then the ERP record; duplicates refused; warnings without ERP or department code.</summary>
    <TestMethod>
    Public Sub UpdateEmployee()
        ' A snapshot is taken because the update that follows rewires the insert and update hooks
        ' of two objects.
        Snap(False)
        ' The id is one past the current maximum, so the insert uses a free id; id + 1 is used
        ' later for the employee inserted without an ERP.
        Dim id = CInt(Q(D, "select max(employeeid) + 1 from employees"))
        Try
            Q(C, "update objects set inserttype = 'dll', insertprocessname = 'Emp_UpdateEmployee', updatetype = 'dll', updateprocessname = 'Emp_UpdateEmployee' " &
              "where objectname in ('emp_Employee', 'emp_EmployeePersonalData')")
            ' Without clearing the cache, the new entities would still use the hook settings
            ' loaded before the update.
            ObjectSettings.ClearCache()
            Dim emp = NewEmp(id)
            Assert.IsTrue(emp.Insert(True), emp.LastException?.Message)
            emp("Surname") = "Ruiz" : emp("Department") = 0 : emp("Blocked") = 1
            ' Department 0 has no external code, so the update succeeds but carries the warning.
            Assert.IsTrue(emp.Update(True) AndAlso emp.LastReturnValues.WarningMessage.Contains("Missing Departments external code"), emp.LastException?.Message)
            Dim pd As New EntityObject("emp_EmployeePersonalData", _conftoken)
            pd("EmployeeId") = id : pd("IDNumber") = "X1234567A" : pd("Country") = "ES"
            Assert.IsTrue(pd.Insert(True), pd.LastException?.Message)
            Assert.AreEqual("Ruiz/t/X1234567A", Q(D, $"select concat_ws('/', surname, blocked, idnumber) from employees join employees_personaldata using (employeeid) where employeeid = {id}"))
            ' The expected ERP record reflects the update and the personal data: Blocked 1 appears
            ' as idestado -1, gender H as sexoh t, and NIF and country come from the personal-data
            ' insert. iddepartamento is still 10 although Department was set to 0.
            Assert.AreEqual("Proves/Ruiz/-1/10/t/X1234567A/ES", Q(E, $"select concat_ws('/', nombre, apellidos, idestado, iddepartamento, sexoh, nif, pais) from empleados_datos where idempleado = {id}"))
            Dim dup = NewEmp(id)
            Assert.IsFalse(dup.Insert())
            Assert.IsTrue(dup.LastException.Message.StartsWith("The employee id selected already exists"))
            SetErp(Unreachable)
            Dim off = NewEmp(id + 1)
            ' With the ERP unreachable, the insert still succeeds with a warning, and the next
            ' check confirms the portal row was saved.
            Assert.IsTrue(off.Insert() AndAlso off.LastReturnValues.WarningMessage.StartsWith("Data not updated in ERP"), off.LastException?.Message)
            Assert.AreEqual(1L, Q(D, $"select count(*) from employees where employeeid = {id + 1}"))
        Finally
            SetErp(Erp0.ConnectionString)
            Q(D, $"delete from employees where employeeid in ({id}, {id + 1}); delete from employees_personaldata where employeeid = {id}")
            ' ERP rows for both ids are removed as well, because the hook writes there.
            Q(E, $"delete from empleados_datos where idempleado in ({id}, {id + 1})")
            Snap(True)
        End Try
    End Sub

    ''' <summary>Generated expense lines sent to TiposGastos_Lineas with their subaccount and marked sent; no direct-debit id stops it; editing only while generated.</summary>
    <TestMethod>
    Public Sub ExpensesToERP()
        ' The part is created inside Try and starts as Nothing, so Finally deletes it only if it
        ' was actually built.
        Dim emp As New NewEmployee(_conftoken), part As NewParts = Nothing
        Dim id = emp.Employee("EmployeeId")
        Snap(False)
        Try
            part = New NewParts(_conftoken, id)
            Dim pid = part.part("PartId"), lid = part.partLine("LineId")
            Assert.IsTrue(Run(P & "EditPart", part.part).JSCode.Contains($"'pEmp_Expenses_Edit','emp_Part_Expenses','PartId=\'{pid}\''"))
            Assert.IsTrue(Run(P & "EditPartLines", Nothing, pid).JSCode.Contains($"'pEmp_Expenses_Lines_Edit','emp_Part_Expenses','PartId=\'{pid}\''"))
            ' An ERP employee record must exist before the expenses can be sent.
            Q(E, $"insert into empleados_datos (idempleado, nombre, iddepartamento) values ({id}, 'Proves', 10)")
            ' Payment type 99 has a null third column. While it exists the run refuses with
            ' "Missing ERP direct debit"; it is deleted just after.
            Q(D, "insert into payment_types values (99, 'Sin domiciliar', null)")
            Assert.IsTrue(Run(P & "insertPartsExpenses").LastException.Message.StartsWith("Missing ERP direct debit"))
            Q(D, "delete from payment_types where paymenttypeid = 99")
            Dim r = Run(P & "insertPartsExpenses")
            Assert.IsTrue(r.Success, r.LastException?.Message)
            Dim line = CStr(Q(E, $"select concat_ws('/', idlineagasto, idtipogasto, numgasto, documento, descrip, importe, subcuenta, iddomiciliacionemp) from tiposgastos_lineas where idempleado = {id}"))
            ' The first field, the ERP line id, is not known in advance, so it is cut off before
            ' comparing. The next check expects that id stored as the line's externalid, with
            ' status 1.
            Assert.AreEqual($"KM/{lid}/Brasafen expenses {pid} (Linea de testeo)/Cliente de testeo/6.00/6290001/1", line.Substring(line.IndexOf("/") + 1))
            Assert.AreEqual("1/" & line.Split("/"c)(0), Q(D, $"select concat_ws('/', statusid, externalid) from part_expenses_lines where lineid = {lid}"))
            part.part("StatusId") = 1
            part.part.Update()
            ' Once the part's status is 1, both edit processes return no script and warn instead.
            For Each w In {Run(P & "EditPart", part.part), Run(P & "EditPartLines", Nothing, pid)}
                Assert.IsTrue(w.JSCode Is Nothing AndAlso w.WarningMessage.StartsWith("You cannot edit expenses"))
            Next
        Finally
            ' The line is deleted before the part it belongs to.
            If part IsNot Nothing Then part.DeletePartLine() : part.DeletePart()
            emp.DeleteEmployee()
            Q(E, $"delete from tiposgastos_lineas where idempleado = {id}; delete from empleados_datos where idempleado = {id}")
            Snap(True)
        End Try
    End Sub

    ''' <summary>Approved, unsent holidays sent through pVuelca_Vacaciones and marked sent; a holiday type without external code stops the run.</summary>
    <TestMethod>
    Public Sub HolidaysToERP()
        Dim emp As New NewEmployee(_conftoken)
        Dim id = emp.Employee("EmployeeId")
        ' Returns the sent flags of this employee's holidays in date order, for example
        ' "false,false,true".
        Dim sent = $"select string_agg(sent::text, ',' order by date) from employees_holidays where employeeid = {id}"
        Try
            ' Three holidays are inserted: approved and unsent, status 2 and unsent, and type 1
            ' already sent. Type 1's external code is cleared, so the run must stop.
            Q(D, $"insert into employees_holidays (employeeid, date, type, reason, statusid, sent) values ({id}, '2030-08-01', 0, 'Verano', 1, false), " &
              $"({id}, '2030-08-02', 0, 'Pendiente', 2, false), ({id}, '2030-08-03', 1, 'Enviada', 1, true); update holidays_types set externalcode = null where type = 1")
            Assert.IsTrue(Run(P & "sendConfirmedHolidays").LastException.Message.StartsWith("Missing Holiday Types external code"))
            Assert.AreEqual("false,false,true", Q(D, sent))
            Q(D, "update holidays_types set externalcode = 'AUS' where type = 1")
            Dim r = Run(P & "sendConfirmedHolidays")
            Assert.IsTrue(r.Success, r.LastException?.Message)
            ' Only the approved, unsent holiday changes: "false,false,true" becomes
            ' "true,false,true".
            Assert.AreEqual("true,false,true", Q(D, sent))
            Assert.AreEqual("2030-08-01/VAC/Verano", Q(E, $"select string_agg(concat_ws('/', fecha::date, idtipo, descrip), ' ') from vacaciones where idempleado = {id}"))
        Finally
            ' The external code of type 1 is set back to AUS unconditionally.
            Q(D, $"update holidays_types set externalcode = 'AUS' where type = 1; delete from employees_holidays where employeeid = {id}")
            Q(E, $"delete from vacaciones where idempleado = {id}")
            emp.DeleteEmployee()
        End Try
    End Sub

    ''' <summary>
    ''' Inserting the time-tracking modules adds 8 page modules on its connection and activates 2
    ''' tracing objects; deleting them removes every page module counted here.
    ''' </summary>
    <TestMethod>
    Public Sub TribusModules()
        Const Tribus = "select count(*) from pages_modules where connstringid = 'TribusConnectionString'"
        Snap(False)
        Try
            Dim r = Run("Pers_IntegrationWithTribus.InsertTribusModules")
            ' Besides succeeding, the insert asks for a refresh and returns script that navigates
            ' home.
            Assert.IsTrue(r.Success AndAlso r.Refresh AndAlso r.JSCode.Contains("'GoHome'"), r.LastException?.Message)
            Assert.AreEqual(8L, Q(C, Tribus))
            Assert.AreEqual(2L, Q(C, "select count(*) from objects where active and objectname like 'emp_TribusTracing%'"))
            Assert.IsTrue(Run("Pers_IntegrationWithTribus.DeleteTribusModules").Success)
            Assert.AreEqual(0L, Q(C, Tribus))
        Finally
            Snap(True)
        End Try
    End Sub
End Class
End Namespace
