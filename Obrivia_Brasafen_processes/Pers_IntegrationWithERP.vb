Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Localization
Imports System.Configuration
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports System.Data.SqlClient
Imports OBRIVIA
''' <summary>
''' All members are Shared functions and the class has no fields, so nothing carries over between
''' calls except the rows written to the databases.
''' </summary>
Public Class Pers_IntegrationWithERP
    ''' <summary>
    ''' Runs the setup steps in a fixed order and stops at the first one that fails. Steps that have
    ''' already run are not undone, so an early stop can leave the configuration partly switched
    ''' over. The failure paths report in two ways: a missing ERP connection string or a failed
    ''' script run leave Ret.Success True and put a warning-severity LastException on Ret, while
    ''' failures in SetProperties, InsertERPModules and EnableAllClients set Success False and a
    ''' WarningMessage.
    ''' </summary>
    Public Shared Function IntegrationERP(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        ' This connection to the configuration database carries all the direct updates to objects,
        ' Jobs and Navigation_Nodes in this method.
        Dim dm As New DataManager("ConfConnectionString", False)
        Dim ts As New Translator

        Try

            'Traslate properties
            If Not SetProperties(Entity, Ret) Then
                Ret.Success = False
                Ret.WarningMessage = ts.Translate("Could not set object properties", Localization.eTranslation_Areas.SysProcess)
                Return False
            End If

            ' The check comes after SetProperties but before any object is activated, so a missing
            ' ERP entry leaves only the CodExpenses requirement change in place.
            If ConfigurationManager.ConnectionStrings("ERPConnectionString") Is Nothing Then
                Ret.Success = True
                Ret.LastException = New LocalizedException(ts.Translate("Invalid ERP connection string. Please check your ERP connection string", Localization.eTranslation_Areas.SysProcess), LocalizedException.SeverityTypes.Warning)
                Return False
            End If

            'Enable Employee Integration
            dm.ExecuteSql("update objects set Active=1 where ObjectName = 'emp_PresenceEmployee'")
            ' The singular and plural object names are separate rows in objects, so each needs its
            ' own update. The ExecuteSql results are not inspected here.
            dm.ExecuteSql("update objects set Active=1 where ObjectName = 'emp_PresencesEmployees'")

            'Enable Employee ERP Integration
            dm.ExecuteSql("update objects set Active=1 where ObjectName = 'emp_EmpleadoERP'")
            dm.ExecuteSql("update objects set Active=1 where ObjectName = 'emp_EmpleadosERP'")

            'Step 1 Set Employee Insert Update procesess

            dm.ExecuteSql("update objects set UpdateType='dll', UpdateProcessName='Emp_UpdateEmployee' where ObjectName = 'emp_Employee'")
            dm.ExecuteSql("update objects set UpdateType='dll', UpdateProcessName='Emp_UpdateEmployee' where ObjectName = 'emp_EmployeePersonalData'")

            dm.ExecuteSql("update objects set InsertType='dll', InsertProcessName='Emp_UpdateEmployee' where ObjectName = 'emp_Employee'")
            dm.ExecuteSql("update objects set InsertType='dll', InsertProcessName='Emp_UpdateEmployee' where ObjectName = 'emp_EmployeePersonalData'")

            'Step 2 Set new ERP db tables/views/stored procedures
            If Not setERPdb(Entity, Ret) Then
                ' Unlike the other steps, a script failure is reported with Success True and a
                ' warning. It still stops the run before the modules, the client controls, the
                ' jobs and the menu nodes are enabled.
                Ret.Success = True
                Ret.LastException = New LocalizedException(ts.Translate("Could not set ERP database", Localization.eTranslation_Areas.SysProcess), LocalizedException.SeverityTypes.Warning)
                Return False

            End If

            'Step 3 Insert ERP integration Modules
            If Not InsertERPModules(Entity, Ret) Then
                ' InsertERPModules has already put the failing entity's exception on Ret; this
                ' only adds the message and the False result.
                Ret.Success = False
                Ret.WarningMessage = ts.Translate("Could not insert ERP integration Modules", Localization.eTranslation_Areas.SysProcess)
                Return False
            End If

            'Step 4 Enable ERP Clients for all objects
            If Not EnableAllClients(Entity, Ret) Then
                ' EnableAllClients stops at the first object or process that fails, so any that
                ' were handled before it keep their new settings.
                Ret.Success = False
                Ret.WarningMessage = ts.Translate("Could not enable ERP Clients", Localization.eTranslation_Areas.SysProcess)
                Return False
            End If

            'Step X Activate Jobs.
            dm.ExecuteSql("update Jobs set Enabled=1 where JobName='emp_GastosErp'")
            ' The jobs are switched on only after every step above has succeeded, so a run that
            ' stops early leaves them disabled.
            dm.ExecuteSql("update Jobs set Enabled=1 where JobName='emp_Holidays_ERP'")

            'Step X Activate Admin Options
            dm.ExecuteSql("update Navigation_Nodes set Enabled=1  where Title='Import ERP Employees'")
            ' The navigation nodes are matched by their Title text, so renaming a node in
            ' Navigation_Nodes stops this update from finding it.
            dm.ExecuteSql("update Navigation_Nodes set Enabled=1  where Title='Admin Control Pannel'")

            ' The cache is reloaded only after all the configuration writes above, so it is read
            ' again once they are complete.
            SysProcess.ReloadCache(Entity, Ret)

            ' Sends the client to the GoHome process in the current target once the integration
            ' has finished.
            Ret.JSCode = "obrivia.nav.execProcess('GoHome','','',null,null,'current',false,$(this));"


            'Process Ended ok
            Ret.SuccessMessage = ts.Translate("Integration with ERP was correct", Localization.eTranslation_Areas.SysProcess)

            Return True
        Catch ex As Exception

            ' Catches exceptions thrown by the direct SQL calls and by the helper calls, including
            ' a missing script file in setERPdb, which is read outside that method's own Try
            ' block.
            Ret.Success = False
            Ret.LastException = ex
            Return False

        Finally
            If dm IsNot Nothing Then
                dm.Close()
                dm = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Registers four page modules, each bound to ERPConnectionString, and then replaces the HTML
    ''' of the HR actions button module. The steps are nested: each following module is handled only
    ''' when the one before it was new and was inserted. If a row already exists, IsNew is False,
    ''' every step nested under it is skipped and the function still reports success. An insert or
    ''' update that fails returns False with that entity's LastException.
    ''' </summary>
    Public Shared Function InsertERPModules(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean

        ' This connection is used only to test that the ERP database can be reached. The module
        ' entities load and save through Ret.ConfToken instead.
        Dim dm As New DataManager("ERPConnectionString", False)

        Try
            ' The exception goes to the Catch block, which fills Ret. That block has no Return, so
            ' the function ends with Visual Basic's default result of False.
            If Not dm.canConnect() Then
                Throw New System.ArgumentException("Invalid ERP connection string. Please check your ERP connection string")
            End If

            'SPECIFIC ERP Modules

            'Step Desplegable My Weekly Presences
            Dim p1m7 As New EntityObject("sysPageModules", "PageName='emp_InitPage' AND ModuleName='Pers_emp_My_weekly_precenses'", Ret.ConfToken)
            ' The filter looks for an existing row by page and module. The fields are assigned in
            ' both cases, but only IsNew decides whether anything is written, so an existing row
            ' keeps its stored layout and order.
            p1m7("PageName") = "emp_InitPage"
            p1m7("ModuleName") = "Pers_emp_My_weekly_precenses"
            p1m7("LayoutPositionId") = "LeftPosition"
            ' The order sets the position of the module inside its layout slot on the page.
            p1m7("Order") = 7
            p1m7("ConnStringID") = "ERPConnectionString"
            If p1m7.IsNew() Then
                If p1m7.Insert() Then
                    Dim p2m5 As New EntityObject("sysPageModules", "PageName='emp_MyCV' AND ModuleName='Pers_emp_WeeklyTopHours'", Ret.ConfToken)
                    p2m5("PageName") = "emp_MyCV"
                    p2m5("ModuleName") = "Pers_emp_WeeklyTopHours"
                    p2m5("LayoutPositionId") = "RightPosition"
                    p2m5("Order") = 6
                    p2m5("ConnStringID") = "ERPConnectionString"
                    If p2m5.IsNew Then
                        If p2m5.Insert Then
                            Dim p2m6 As New EntityObject("sysPageModules", "PageName='Emp_All_Precences' AND ModuleName='Pers_emp_RenraviaERPAllPresencesAdmin'", Ret.ConfToken)
                            p2m6("PageName") = "Emp_All_Precences"
                            p2m6("ModuleName") = "Pers_emp_RenraviaERPAllPresencesAdmin"
                            p2m6("LayoutPositionId") = "TopPosition"
                            p2m6("Order") = 2
                            p2m6("ConnStringID") = "ERPConnectionString"
                            If p2m6.IsNew Then
                                If p2m6.Insert Then
                                    Dim p2m7 As New EntityObject("sysPageModules", "PageName='Pers_Tribus_ERP_Presences_HR' AND ModuleName='Pers_emp_RenraviaERPAllPresencesHR'", Ret.ConfToken)
                                    p2m7("PageName") = "Pers_Tribus_ERP_Presences_HR"
                                    p2m7("ModuleName") = "Pers_emp_RenraviaERPAllPresencesHR"
                                    p2m7("LayoutPositionId") = "TopPosition"
                                    p2m7("Order") = 2
                                    p2m7("ConnStringID") = "ERPConnectionString"
                                    If p2m7.IsNew Then
                                        If p2m7.Insert Then
                                            'step9- hr anagement- carpeta gestion rrhh- adding more buttons
                                            Dim mb As New EntityObject("sysModules", "ModuleName='Emp_acctions_RRHH_buttons'", Ret.ConfToken)
                                            ' The whole HTMLText is overwritten with four
                                            ' navigation buttons, and any earlier button markup is
                                            ' lost. The last button opens
                                            ' Pers_Tribus_ERP_Presences_HR, the page that was
                                            ' given an ERP module just above.
                                            mb("HTMLText") = "<flx-navbutton type='openpagename' pagename='emp__PayrollPage' targetid='current' excludehist='false' >   <button class='btn btn-outstanding'><i class='flx-icon icon-payments-methods icon-margin-right'></i>{{translate|Payroll and Documents}}</button> </flx-navbutton> 
                                                                                <flx-navbutton type='openpage' pagetypeid='list' objectname='emp_Employees_ContractData' targetid='current' excludehist='false'>   <button class='btn btn-outstanding'><i class='flx-icon icon-new-ticket icon-margin-right'></i>{{translate|Contracts}}</button> </flx-navbutton> 
                                                                                <flx-navbutton type='openpage' pagetypeid='list' objectname='emp_Performance_Evaluations' targetid='current' excludehist='false'>   <button class='btn btn-outstanding'><i class='fa fa-meh-o icon-margin-right'></i>{{translate|Performances evaluations}}</button> </flx-navbutton> 
                                                                                <flx-navbutton type='openpagename' pagename='Pers_Tribus_ERP_Presences_HR' targetid='current' excludehist='false' >   <button class='btn btn-outstanding'>{{translate|Presences}}</button> </flx-navbutton>"
                                            ' The Then branch is empty, so a successful update
                                            ' simply goes on to the success result at the end.
                                            If mb.Update Then
                                            Else
                                                Ret.Success = False
                                                Ret.LastException = mb.LastException
                                                Return False
                                            End If
                                        Else
                                            Ret.Success = False
                                            Ret.LastException = p2m7.LastException
                                            Return False
                                        End If
                                    End If
                                Else
                                    Ret.Success = False
                                    Ret.LastException = p2m6.LastException
                                    Return False
                                End If
                            End If
                        Else
                            Ret.Success = False
                            Ret.LastException = p2m5.LastException
                            Return False
                        End If
                    End If
                Else
                    Ret.Success = False
                    Ret.LastException = p1m7.LastException
                    Return False
                End If
            End If

            ' Also reached when the first module row already existed and none of the nested steps
            ' ran.
            Ret.Success = True
            Return True
        Catch ex As Exception
            ' The error is recorded on Ret, and the implicit return gives False.
            Ret.Success = False
            Ret.LastException = ex

        Finally
            dm.Close()
        End Try

    End Function

    ''' <summary>
    ''' Switches three client fields to the ERP client control in order and stops at the first
    ''' failure. Each helper sets Ret.Success and Ret.LastException itself, so this method only
    ''' passes False upward and does not overwrite the helper's error.
    ''' </summary>
    Public Shared Function EnableAllClients(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        Try
            'Expenses module:-  Part expense
            If Not EnableOneObjectClient(Entity, Ret, "emp_Part_Expenses", "Client", "IdClient") Then
                Return False
            End If

            'Part expenses history- no edit will work in any case so no need to change the nodes.

            'Travel module: origin request, request
            If Not EnableOneObjectClient(Entity, Ret, "emp_Travel", "Client", "IdClient") Then
                ' The travel object gets the same property swap as the part expenses.
                Return False
            End If


            'process request travel
            If Not EnableOneProcessClient(Entity, Ret, "Emp_RequestTravel", "Client", "IdClient") Then
                ' The process-parameter version also creates or updates the dependency row that
                ' fills Client from the ERP client table.
                Return False
            End If

            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Imports ERP employees with IdEstado 0 whose IdEmpleado is not yet in Employees. For each one
    ''' it creates an emp_Employee and an emp_EmployeePersonalData record. A failed row does not
    ''' stop the loop: its id and name are collected, and after the loop they are turned into one
    ''' exception, so Ret ends with Success False while the rows that were inserted stay in place.
    ''' </summary>
    Public Shared Function AddERPEmployees(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        Dim dmERP As New DataManager("ERPConnectionString", False)
        Dim dmData As New DataManager("DataConnectionString", False)
        Try
            If Not dmERP.canConnect Then
                Throw New ArgumentException("Invalid ERP connection string. Please check your ERP connection string")
            End If

            Dim sberrors As New StringBuilder
            ' UpdateEmployee writes IdEstado 0 for employees that are not blocked and -1 for
            ' blocked ones, so this filter brings in only the ERP employees that are not blocked.
            Dim dt As DataTable = dmERP.DataTable("select * from Empleados_Datos where IdEstado=0")
            For Each row As DataRow In dt.Rows
                ' Existing ids are skipped, so running the import again adds only the employees
                ' that are still missing and never changes ones imported earlier.
                If Util.IsBlank(dmData.GetValue("Select EmployeeId from Employees where EmployeeId=@EmployeeId", New List(Of DbParameter) From {New SqlParameter("@EmployeeId", row("IdEmpleado"))})) Then
                    Dim EntityERP As New EntityObject("emp_Employee", Ret.ConfToken)
                    EntityERP("EmployeeId") = row("IdEmpleado")
                    EntityERP("Name") = row("Nombre")
                    EntityERP("Surname") = row("Apellidos")
                    ' Category, Department and Area get fixed defaults of 0. The ERP department is
                    ' not read here.
                    EntityERP("Category") = 0
                    EntityERP("Mail") = row("E_Mail")
                    EntityERP("Phone") = row("TelefonoTrabajo")
                    EntityERP("Department") = 0
                    ' The names are joined without a separator, so Nombre "Ana" and Apellidos
                    ' "Lopez" give FullName "AnaLopez".
                    EntityERP("FullName") = row("Nombre").ToString & row("Apellidos").ToString
                    EntityERP("InsertedBy") = Ret.ConfToken.UserSecurity.Reference
                    EntityERP("UpdateBy") = Ret.ConfToken.UserSecurity.Reference
                    ' The timestamps are stored as text in the current culture's date format.
                    EntityERP("Inserted") = Now.ToString
                    EntityERP("LastUpdate") = Now.ToString
                    EntityERP("Area") = "0"
                    If Not Util.IsBlank(row("SexoH")) Then
                        ' A SexoH of 0 gives "M" and any other value gives "H", and a blank value
                        ' defaults to "M". This is the reverse of the SexoH mapping in
                        ' UpdateEmployee.
                        EntityERP("Gender") = IIf(row("SexoH") = 0, "M", "H")
                    Else
                        EntityERP("Gender") = "M"
                    End If
                    EntityERP("Blocked") = 0
                    EntityERP("GPRD") = 0
                    EntityERP("WPD") = 0


                    'employee personal data
                    Dim EntityERPPD As New EntityObject("emp_EmployeePersonalData", Ret.ConfToken)
                    EntityERPPD("EmployeeId") = row("IdEmpleado")
                    EntityERPPD("BirthDate") = row("FechaNacimiento")
                    ' Pais is compared in lower case, so "ES", "es" and "España" all give "ES".
                    ' Any other country becomes Nothing.
                    EntityERPPD("Country") = IIf(row("Pais").ToString.ToLower = "es" OrElse row("Pais").ToString.ToLower = "españa", "ES", Nothing)
                    EntityERPPD("Address") = row("Direccion")
                    EntityERPPD("Province-State") = row("Provincia")
                    EntityERPPD("City") = row("Ciudad")
                    EntityERPPD("PostalCode") = row("CodPostal")

                    If Not Util.IsBlank(row("NIF")) Then
                        ' Every character that is not a letter or a digit is removed, so
                        ' "12.345.678-Z" becomes "12345678Z". A blank NIF leaves IDNumber unset.
                        EntityERPPD("IDNumber") = Regex.Replace(row("NIF"), "[^a-zA-Z\d]", "")
                    End If

                    EntityERPPD("PersonalPhone") = row("TelefonoCasa")
                    EntityERPPD("Children") = row("NHijos")
                    If Not Util.IsBlank(row("IdSituacionFamiliar")) Then
                        ' The ERP family situation codes map as 0 to "0", 1 to "1", 2 to "2", 3 to
                        ' "1", 4 to "3" and 5 to "2", and any other code clears Status. A blank
                        ' code leaves Status unset.
                        Select Case row("IdSituacionFamiliar")
                            Case 0
                                EntityERPPD("Status") = "0"
                            Case 1
                                EntityERPPD("Status") = "1"
                            Case 2
                                EntityERPPD("Status") = "2"
                            Case 3
                                EntityERPPD("Status") = "1"
                            Case 4
                                EntityERPPD("Status") = "3"
                            Case 5
                                EntityERPPD("Status") = "2"
                            Case Else
                                EntityERPPD("Status") = Nothing
                        End Select
                    End If
                    EntityERPPD("InsertedBy") = Ret.ConfToken.UserSecurity.Reference
                    EntityERPPD("UpdateBy") = Ret.ConfToken.UserSecurity.Reference
                    EntityERPPD("Inserted") = Now.ToString
                    EntityERPPD("LastUpdate") = Now.ToString

                    ' Because of OrElse, the personal data is inserted only after the employee
                    ' insert succeeds. If the personal data insert then fails, the employee row
                    ' stays in place and the id still appears in the error list.
                    If Not EntityERP.InsertProcess(EntityERP.TableName, Settings.ObjectSettings.eUpdateType.Standard) OrElse Not EntityERPPD.InsertProcess(EntityERPPD.TableName, Settings.ObjectSettings.eUpdateType.Standard) Then
                        sberrors.AppendLine(row("IdEmpleado") & " " + row("Nombre") & " " + row("Apellidos"))
                    End If
                End If
            Next

            ' Success is set to True first. If any row failed, the exception below moves control
            ' to Catch, which sets it back to False and stores the list of failed rows as
            ' LastException.
            Ret.Success = True

            If sberrors.Length > 0 Then
                Throw New ArgumentException("Errors: " & sberrors.ToString)
            End If

            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If dmERP IsNot Nothing Then
                dmERP.Close()
                dmERP = Nothing
            End If

            If dmData IsNot Nothing Then
                dmData.Close()
                dmData = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Runs for saves of emp_Employee and emp_EmployeePersonalData. It checks the user's rights,
    ''' rejects duplicate new employee ids, writes to the data database through a stored procedure,
    ''' and then mirrors the change into the emp_EmpleadoERP record on the ERP connection. A failure
    ''' on the local side throws and sets Success False. Problems on the ERP side only set a
    ''' warning, and the local change is kept.
    ''' </summary>
    Public Shared Function UpdateEmployee(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean

        Dim dm As New DataManager("ERPConnectionString", False)
        Dim dmData As New DataManager("DataConnectionString", False)
        Dim dmConf As New DataManager("ConfConnectionString", False)
        Dim ts As New Translator

        Try
            If Entity.IsNew Then
                ' The permission failures return False with a warning-severity LastException and
                ' do not set Ret.Success.
                If Not Entity.CanInsert Then
                    Ret.LastException = New LocalizedException("You do Not have enough credentials to insert this Object.", LocalizedException.SeverityTypes.Warning)
                    Return False
                End If
            Else
                If Not Entity.CanUpdate Then
                    Ret.LastException = New LocalizedException("You do Not have enough credentials to update this Object.", LocalizedException.SeverityTypes.Warning)
                    Return False
                End If
            End If

            'Update Brasafen data
            If Entity.IsNew AndAlso Entity.Name = "emp_Employee" AndAlso Not Util.IsBlank(dmData.GetValue("Select EmployeeId from Employees where EmployeeId=@EmployeeId", New List(Of DbParameter) From {New SqlParameter("@EmployeeId", Entity("EmployeeId"))})) Then
                ' Only new emp_Employee records are checked. AndAlso skips the database lookup for
                ' updates and for personal data.
                Throw New ArgumentException(ts.Translate("The employee id selected already exists", Localization.eTranslation_Areas.SysProcess), dmData.LastException)
            End If

            If Entity.Name = "emp_Employee" Then
                Dim sproceureBC As New Utilities.General.BaseCollection
                ' Every configured field is passed as a stored procedure parameter of the same
                ' name, and IsNew is added as 1 or 0. Adding a field to the object therefore means
                ' pEmp_UpdateEmployee must accept a parameter with that name.
                For Each fieldName As String In Entity.Configuration.Fields.Keys
                    sproceureBC.Add(fieldName, Entity(fieldName))
                Next
                sproceureBC.Add("IsNew", IIf(Entity.IsNew, 1, 0))
                If Not dmData.ExecuteStored("pEmp_UpdateEmployee", sproceureBC) Then
                    Throw New ArgumentException("Could not execute pEmp_UpdateEmployee", dmData.LastException)
                End If
            ElseIf Entity.Name = "emp_EmployeePersonalData" Then
                'Execute update employee data procedure
                Dim sproceureBC As New Utilities.General.BaseCollection
                For Each fieldName As String In Entity.Configuration.Fields.Keys
                    ' Hyphens are removed from the names, so the field Province-State is passed as
                    ' the parameter ProvinceState.
                    sproceureBC.Add(fieldName.Replace("-", ""), Entity(fieldName))
                Next
                sproceureBC.Add("IsNew", IIf(Entity.IsNew, 1, 0))
                If Not dmData.ExecuteStored("pEmp_UpdateEmployeeData", sproceureBC) Then
                    Throw New ArgumentException("Could not execute pEmp_UpdateEmployeeData", dmData.LastException)
                End If
            End If


            ' The local write has already succeeded at this point, so an unreachable ERP still
            ' gives Success True, only with a warning.
            If Not dm.canConnect() Then
                Ret.Success = True
                Ret.WarningMessage = ts.Translate("Data not updated in ERP. Invalid ERP connection string. Please check your ERP connection string", Localization.eTranslation_Areas.SysProcess)
                Return True
            End If

            'Update ERP data
            Dim EntityERP As EntityObject
            ' A new employee creates a new ERP record keyed by IdEmpleado. New personal data loads
            ' the existing ERP record by id, because both objects write into the same
            ' emp_EmpleadoERP row. SqlLiteral quotes the id, so 15 becomes '15'.
            If Entity.IsNew Then
                If Entity.Name = "emp_Employee" Then
                    EntityERP = New EntityObject("emp_EmpleadoERP", Ret.ConfToken, dm)
                    EntityERP("IdEmpleado") = Entity("EmployeeId")
                Else
                    EntityERP = New EntityObject("emp_EmpleadoERP", "IdEmpleado = " & SqlLiteral(Entity("EmployeeId")), Ret.ConfToken, dm)
                End If
            Else
                EntityERP = New EntityObject("emp_EmpleadoERP", "IdEmpleado = " & SqlLiteral(Entity("EmployeeId")), Ret.ConfToken, dm)
            End If

            If Entity.Name = "emp_Employee" Then
                'Employee Fields
                EntityERP("Nombre") = Entity("Name")
                EntityERP("Apellidos") = Entity("Surname")
                EntityERP("E_Mail") = Entity("Mail")
                EntityERP("TelefonoTrabajo") = Entity("Phone")

                'Traslate Department to IdDepartamento

                Dim ExternalCodeFieldValue As String = dmData.GetValue("select isnull(ExternalId,'') from Departments where Department=@Department", New List(Of DbParameter) From {New SqlParameter("@Department", Entity("Department"))})
                If Util.IsBlank(ExternalCodeFieldValue) Then
                    Ret.WarningMessage = ts.Translate("Department not updated in ERP. Missing Departments external code. To be able to link with ERP please check Areas master table", Localization.eTranslation_Areas.SysProcess)
                Else
                    EntityERP("IdDepartamento") = ExternalCodeFieldValue
                End If

                'Translate gender to sexo
                If Entity("Gender") = "M" Then
                    ' A Gender other than "M" or "H" leaves SexoH unchanged in the ERP.
                    EntityERP("SexoH") = False
                ElseIf Entity("Gender") = "H" Then
                    EntityERP("SexoH") = True

                End If
                ' A set Blocked (true or non-zero) becomes ERP state -1, otherwise 0.
                EntityERP("IdEstado") = IIf(Entity("Blocked") <> 0, -1, 0)


            ElseIf Entity.Name = "emp_EmployeePersonalData" Then
                'Employee Personal Data Fields
                EntityERP("FechaNacimiento") = Entity("BirthDate")
                ' Country is copied as stored. AddERPEmployees maps the other way only for Spanish
                ' values.
                EntityERP("Pais") = Entity("Country")
                EntityERP("Direccion") = Entity("Address")
                EntityERP("Ciudad") = Entity("City")
                EntityERP("CodPostal") = Entity("PostalCode")
                EntityERP("Provincia") = Entity("Province-State")
                EntityERP("NIF") = Entity("IDNumber")
                EntityERP("TelefonoCasa") = Entity("PersonalPhone")
                EntityERP("NHijos") = Entity("Children")
            End If

            ' A failed ERP update is reported only as a warning, and Success is still True.
            If Not EntityERP.Update Then
                Ret.WarningMessage = ts.Translate("Error updating ERP data", Localization.eTranslation_Areas.SysProcess)
            End If

            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            ' dmConf is opened at the start but is only closed here.
            If dm IsNot Nothing Then
                dm.Close()
                dm = Nothing
            End If

            If dmData IsNot Nothing Then
                dmData.Close()
                dmData = Nothing
            End If
            If dmConf IsNot Nothing Then
                dmConf.Close()
                dmConf = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the rows of vPartExpensesERP in PartId order. Each one is inserted as an ERP expense
    ''' line, and then the local part line gets StatusId 1 and the new ERP id as ExternalId. The
    ''' first failed ERP insert stops the run with False, and rows transferred before it stay
    ''' transferred. Local lines that cannot be marked are collected and reported as a single
    ''' exception after the loop.
    ''' </summary>
    Public Shared Function insertPartsExpenses(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean

        Dim dm As New DataManager("ERPConnectionString", False)
        Dim dmData As New DataManager("DataConnectionString", False)
        Try
            If Not dm.canConnect Then
                Throw New ArgumentException("Invalid ERP connection string. Please check your ERP connection string")
            End If

            ' Every Payment_Types row must have an ERPDirectDebitId. A single null aborts the run
            ' before any line is transferred.
            If dmData.GetValue("select count(1)  from Payment_Types where ERPDirectDebitId Is null") > 0 Then
                Throw New ArgumentException("Missing ERP direct debit values String. Please check your Payment_Types Table")
            End If

            Dim sberrors As New StringBuilder

            Dim dt As DataTable = dmData.DataTable("Select * from vPartExpensesERP order by PartId")

            For Each row As DataRow In dt.Rows
                'Update new configuration tables imported from ERP
                Dim dmupdate As New DataManager("ConfConnectionString", False)
                ' These activations run once for every row, and not at all when the view returns
                ' no rows, each time on a new configuration connection that is closed right away.
                dmupdate.ExecuteSql("update objects set Active=1 where ObjectName = 'emp_TiposGastos_Linea'")
                dmupdate.ExecuteSql("update objects set Active=1 where ObjectName = 'emp_TiposGastos_Lineas'")
                dmupdate.Close()

                Dim eoPartE As New EntityObject("emp_TiposGastos_Linea", Ret.ConfToken)
                ' The next id is the current maximum plus one, or 1 when the table is empty. With
                ' a maximum of 41 the line gets 42. It is worked out for each row just before that
                ' row is inserted.
                eoPartE("IdLineaGasto") = dm.GetValue("Select ISNULL(MAX(IdLineaGasto)+1, 1) from TiposGastos_Lineas")
                eoPartE("IdTipoGasto") = row("CodExpenses")
                eoPartE("NumGasto") = row("LineId")
                eoPartE("Fecha") = row("Date")
                ' For PartId 15 and DocumentNumber "ABC" this gives "Brasafen expenses 15 (ABC)".
                ' A blank document number gives "Brasafen expenses 15 " with a trailing space.
                ' Only the first 20 characters of the document number are kept.
                eoPartE("Documento") = "Brasafen expenses " & row("PartId").ToString + IIf(Util.IsBlank(row("DocumentNumber").ToString), " ", " (" & Left(row("DocumentNumber").ToString, 20) & ")")
                eoPartE("Descrip") = row("Client")
                ' The company, the currency id, the exchange rate and the foreign-currency amounts
                ' are fixed values and are not taken from the row.
                eoPartE("IdEmpresa") = 0
                eoPartE("Importe") = row("TotalAmount")
                eoPartE("IdEmpleado") = row("EmployeeId")
                eoPartE("Cantidad") = row("Units")
                eoPartE("ImporteUnit") = row("UnitAmount")
                eoPartE("IdMoneda") = 1
                eoPartE("Cambio") = 0
                eoPartE("ImporteUnit_Moneda") = 0
                eoPartE("Importe_Moneda") = 0
                ' This gives an empty string when the subaccount lookup fails.
                eoPartE("SubCuenta") = DameSubcuenta(dm, row("EmployeeId"), row("CodExpenses"))
                If Not Util.IsBlank(row("ERPDirectDebitId").ToString) Then
                    eoPartE("IdDomiciliacionEmp") = row("ERPDirectDebitId").ToString
                End If

                If eoPartE.Insert() Then
                    ' The local line is found by its PartId and LineId, which are put into the
                    ' filter without quotes.
                    Dim eoPartL As New EntityObject("emp_Part_Expenses_Lines", "PartId=" + row("PartId").ToString + " and LineId=" + row("LineId").ToString, Ret.ConfToken)
                    eoPartL("StatusId") = 1
                    ' ExternalId stores the ERP line id, which links the local line to the row
                    ' that was just inserted.
                    eoPartL("ExternalId") = eoPartE("IdLineaGasto")

                    If Not eoPartL.Update Then
                        sberrors.AppendLine(String.Format("Id {0} Line {1} Date {2} Employee, {3} Client: {4}", row("PartId").ToString, row("LineId").ToString, row("Date").ToString, row("FullName").ToString, row("Client").ToString))
                    End If
                Else
                    ' A return inside Try still runs Finally, so both connections are closed.
                    Ret.Success = False
                    Ret.LastException = eoPartE.LastException
                    sberrors.AppendLine(String.Format("Id {0} Line {1} Date {2} Employee, {3} Client: {4}", row("PartId").ToString, row("LineId").ToString, row("Date").ToString, row("FullName").ToString, row("Client").ToString))
                    Return False
                End If
            Next

            ' As in AddERPEmployees, this True is replaced by False in Catch when any local line
            ' could not be marked.
            Ret.Success = True

            If sberrors.Length > 0 Then
                Throw New ArgumentException("Errors: " & sberrors.ToString)
            End If

            Dim ts As New Translator
            Ret.SuccessMessage = ts.Translate("Lines transfered to ERP", Localization.eTranslation_Areas.SysProcess)

            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If dm IsNot Nothing Then
                dm.Close()
                dm = Nothing
            End If
            If dmData IsNot Nothing Then
                dmData.Close()
                dmData = Nothing
            End If

        End Try

    End Function


    ''' <summary>
    ''' Returns the subaccount for an employee and expense type. Any exception during the lookup or
    ''' the ToString conversion gives an empty string instead.
    ''' </summary>
    Private Shared Function DameSubcuenta(ByVal dm As DataManager, ByVal IdEmpleado As String, ByVal IdTipoGasto As String) As String
        Dim subcuenta As String

        Try
            ' TDG is the TiposGastos_Delegaciones row with IdDelegacion -1, and TDD is the row for
            ' the delegation of the employee's department, both of the expense type. ISNULL uses the
            ' delegation's subaccount and falls back to the -1 row's subaccount.
            subcuenta = dm.GetValue("SELECT  ISNULL(TDD.SubCuenta, TDG.SubCuenta) AS Subcuenta FROM Empleados_Datos ED INNER JOIN Departamentos D ON ED.IdDepartamento = D.IdDepartamento LEFT JOIN TiposGastos_Delegaciones TDG ON TDG.IdDelegacion = -1 LEFT JOIN TiposGastos_Delegaciones TDD ON TDD.IdDelegacion = D.IdDelegacion AND TDD.IdTipoGasto = @IdTipoGasto where ed.IdEmpleado=@IdEmpleado and (IsNULL(TDG.IdTipoGasto, '') =@IdTipoGasto OR IsNULL(TDD.IdTipoGasto, '') =@IdTipoGasto)", New List(Of DbParameter) From {New SqlParameter("@IdEmpleado", IdEmpleado), New SqlParameter("@IdTipoGasto", IdTipoGasto)}).ToString
        Catch ex As Exception
            Return ""
        End Try

        Return subcuenta

    End Function

    ''' <summary>
    ''' Puts the value in single quotes and doubles any quote inside it, so O'Neil becomes
    ''' 'O''Neil'. Nothing is converted to an empty string and gives ''.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal value As Object) As String
        Return "'" & Convert.ToString(value).Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Only a part with StatusId 0 can be edited. Any other status gives a warning, while Success
    ''' is still True and no JSCode is set.
    ''' </summary>
    Public Shared Function EditPart(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        Try

            Dim ts As New Translator

            If Entity("StatusId") <> 0 Then

                Ret.WarningMessage = ts.Translate("You cannot edit expenses with status different to generated", Localization.eTranslation_Areas.SysProcess)
            Else

                ' Visual Basic keeps the backslashes, so the JavaScript string receives escaped
                ' quotes. PartId 15 gives the filter PartId='15' for pEmp_Expenses_Edit, opened in
                ' an 800x600 popup.
                Ret.JSCode = $"obrivia.nav.execProcess('pEmp_Expenses_Edit','emp_Part_Expenses','PartId=\'{Entity("PartId")}\'','null',null,'popup800x600',false,$(this))"
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The part is loaded from the PartId argument, and the same status rule as in EditPart decides
    ''' between a warning and opening the lines editor in a 1450x600 popup. The load happens before
    ''' Try, so an error while loading goes to the caller.
    ''' </summary>
    Public Shared Function EditPartLines(ByVal Entity As EntityCollection, ByVal Ret As ProcessManager.ProcessHelper, ByVal PartId As Integer) As Boolean
        Dim ts As New Translator
        Dim eoPart As New EntityObject("emp_Part_Expenses", "PartId=" & PartId.ToString, Ret.ConfToken)
        Try

            If eoPart("StatusId") <> 0 Then

                Ret.WarningMessage = ts.Translate("You cannot edit expenses with status different to generated", Localization.eTranslation_Areas.SysProcess)
            Else

                Ret.JSCode = $"obrivia.nav.execProcess('pEmp_Expenses_Lines_Edit','emp_Part_Expenses','PartId=\'{eoPart("PartId")}\'','null',null,'popup1450x600',false,$(this))"
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends approved holidays that have not been sent yet to the ERP, one stored procedure call
    ''' per row, and marks each row with Sent=1 once its call reports success.
    ''' </summary>
    Public Shared Function sendConfirmedHolidays(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean

        Dim dm As New DataManager("ERPConnectionString", False)
        Dim dmData As New DataManager("DataConnectionString", False)
        Try
            If Not dm.canConnect Then
                Throw New ArgumentException("Invalid ERP connection string. Please check your ERP connection string")
            End If

            ' Every holiday type must have an ExternalCode, because the join below uses that code
            ' as the ERP holiday type.
            If dmData.GetValue("select count(1) from Holidays_Types where ExternalCode Is null") > 0 Then
                Throw New ArgumentException("Missing Holiday Types external code. To be able to link with ERP please check Holiday Types")
            End If

            ' Only rows with sent=0 and StatusId=1 are picked, so rows marked earlier are never
            ' sent twice.
            Dim dt As DataTable = dmData.DataTable("Select h.*,ht.ExternalCode from Employees_Holidays h INNER JOIN Holidays_Types ht on h.Type=ht.Type where sent=0 and StatusId=1")
            Dim ok As Boolean = False
            For Each row As DataRow In dt.Rows
                Dim sproceureBC As New Utilities.General.BaseCollection
                ' These keys become the parameters of pVuelca_Vacaciones, so they have to match
                ' that procedure's parameter names.
                sproceureBC.Add("IdEmpleado", row("EmployeeId"))
                sproceureBC.Add("Fecha", row("date"))
                sproceureBC.Add("IdTipo", row("ExternalCode"))
                sproceureBC.Add("Descrip", row("Reason"))


                ' Sent is set only when ok comes back True. Otherwise the run stops, while rows
                ' handled earlier keep Sent=1, so a rerun picks up only the rows still left.
                dm.ExecuteStored("pVuelca_Vacaciones", sproceureBC, ok)
                If ok Then
                    ' Each row is marked right after its own call succeeds and not in one batch at
                    ' the end.
                    dmData.ExecuteSql(String.Format("Update Employees_Holidays Set Sent=1 where RegId={0}", row("RegId").ToString))
                Else
                    Throw New ArgumentException("Could not execute pVuleca_Vacaciones", dm.LastException)
                End If
            Next

            Ret.Success = True
            Dim ts As New Translator
            Ret.SuccessMessage = ts.Translate("Lines transfered to ERP", Localization.eTranslation_Areas.SysProcess)
            Return True

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If dm IsNot Nothing Then
                dm.Close()
                dm = Nothing
            End If
            If dmData IsNot Nothing Then
                dmData.Close()
                dmData = Nothing
            End If

        End Try

    End Function


    ''' <summary>
    ''' Reads integration/script.sql through the application path mapping, splits it into batches
    ''' and runs each batch on the ERP database. The file is read before Try, so a missing or
    ''' unreadable file throws out of this method to the caller.
    ''' </summary>
    Public Shared Function setERPdb(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean

        Dim dm As New DataManager("ERPConnectionString", False)

        Dim sb As New StringBuilder
        Using sr As StreamReader = New StreamReader(Ret.ConfToken.MapPath("~/emp/integration/script.sql"))
            sb.Append(sr.ReadToEnd)
        End Using


        Try
            ' The text is trimmed and then split on a newline followed by "GO". "A" & vbCrLf &
            ' "GO" & vbCrLf & "B" gives "A" and a second batch that starts with the newline before
            ' "B". The split matches case exactly, so a lowercase "go" stays inside the batch, and
            ' RemoveEmptyEntries drops empty pieces.
            Dim sql As IList(Of String) = New List(Of String)(sb.ToString.Trim.Split(New String() {Environment.NewLine + "GO"}, StringSplitOptions.RemoveEmptyEntries))
            For Each command As String In sql
                dm.ExecuteSql(command)
            Next

            ' The return value of each ExecuteSql call is not checked, so every batch is run, and
            ' the result depends only on dm.LastException after the loop.
            If dm.LastException Is Nothing Then
                Ret.Success = True
                Return True
            Else
                Ret.Success = False
                Ret.LastException = dm.LastException
                Return False

            End If

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If dm IsNot Nothing Then
                dm.Close()
                dm = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Makes three configuration updates in a chain. The ERP property is shown with the
    ''' pEmp_ERP_Clients_CustomControl control, the local property is hidden, and the dependency of
    ''' the ERP property is made active. A failed update stops the chain with that entity's
    ''' exception, and the updates made before it stay in place. The ERP connection is used only to
    ''' confirm that the ERP can be reached.
    ''' </summary>
    Public Shared Function EnableOneObjectClient(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper, ByVal ObjectName As String, ByVal BrasafenPropertyName As String, ByVal ERPPropertyName As String) As Boolean
        Dim dm As New DataManager("ERPConnectionString", False)
        Try
            If Not dm.canConnect() Then
                Throw New ArgumentException("Invalid ERP connection string. Please check your ERP connection string")
            End If


            ' The names are put into the filter as quoted text without SqlLiteral, so they are
            ' used exactly as they are passed in.
            Dim osb As New EntityObject("sysObjectProperties", "ObjectName='" & ObjectName & "' and PropertyName='" & ERPPropertyName & "'", Ret.ConfToken)
            osb("Hide") = 0
            osb("TypeId") = "custom"
            osb("CustomPropName") = "pEmp_ERP_Clients_CustomControl"

            If osb.Update Then
                Dim os As New EntityObject("sysObjectProperties", "ObjectName='" & ObjectName & "' and PropertyName='" & BrasafenPropertyName & "'", Ret.ConfToken)
                os("Hide") = 1
                If os.Update Then
                    'active depedency
                    Dim opd As New EntityObject("sysObjectPropertyDependencies", "ObjectName='" & ObjectName & "' and PropertyName='" & ERPPropertyName & "'", Ret.ConfToken)
                    opd("Active") = 1
                    If opd.Update Then
                        Ret.Success = True
                        Return True
                    Else
                        Ret.Success = False
                        Ret.LastException = opd.LastException
                        Return False
                    End If

                Else
                    Ret.Success = False
                    Ret.LastException = os.LastException
                    Return False
                End If
            Else
                Ret.Success = False
                Ret.LastException = osb.LastException
                Return False
            End If

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If dm IsNot Nothing Then
                dm.Close()
                dm = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' The process-parameter version of EnableOneObjectClient. It also binds the ERP parameter to
    ''' ERPConnectionString and clears DetachedFromProcess. The dependency row is inserted when it
    ''' does not exist and updated when it does.
    ''' </summary>
    Public Shared Function EnableOneProcessClient(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper, ByVal ProcessName As String, ByVal BrasafenParamName As String, ByVal ERPParamName As String) As Boolean
        Dim dm As New DataManager("ERPConnectionString", False)
        Try
            If Not dm.canConnect() Then
                Throw New ArgumentException("Invalid ERP connection string. Please check your ERP connection string")
            End If


            Dim psb As New EntityObject("sysProcessParams", "ProcessName='" & ProcessName & "' and ParamName='" & ERPParamName & "'", Ret.ConfToken)
            psb("Hide") = 0
            psb("TypeId") = "custom"
            psb("DetachedFromProcess") = 0
            psb("CustomPropName") = "pEmp_ERP_Clients_CustomControl"
            psb("ConnStringId") = "ERPConnectionString"
            If psb.Update Then
                Dim ps As New EntityObject("sysProcessParams", "ProcessName='" & ProcessName & "' and ParamName='" & BrasafenParamName & "'", Ret.ConfToken)
                ps("Hide") = 1
                If ps.Update Then
                    'active dependency
                    Dim pd As New EntityObject("sysProcessParamDependencies", "ProcessName='" & ProcessName & "' and ParamName='" & ERPParamName & "'", Ret.ConfToken)
                    pd("ProcessName") = ProcessName
                    pd("ParamName") = ERPParamName
                    ' DependingParamName is always "Client", whatever BrasafenParamName is passed
                    ' in.
                    pd("DependingParamName") = "Client"
                    pd("Order") = 1
                    pd("Active") = 1
                    ' The {{IdClient}} placeholder is filled with the selected client id, and the
                    ' query returns that client's name from Clientes_Datos on the ERP connection.
                    pd("SQLValue") = "Select Cliente FROM Clientes_Datos Where IdCliente='{{IdClient}}'"
                    pd("ConnStringId") = "ERPConnectionString"
                    pd("OriginId") = 1
                    If pd.IsNew Then
                        If pd.Insert Then
                        Else
                            Ret.Success = False
                            Ret.LastException = pd.LastException
                            Return False
                        End If

                    Else
                        If pd.Update Then

                        Else
                            Ret.Success = False
                            Ret.LastException = pd.LastException
                            Return False
                        End If
                    End If


                Else
                    Ret.Success = False
                    Ret.LastException = ps.LastException
                    Return False
                End If
            Else
                Ret.Success = False
                Ret.LastException = psb.LastException
                Return False
            End If

            ' Reached only after the dependency row was inserted or updated, because every failure
            ' path above returns earlier.
            Ret.Success = True
            Return True

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If dm IsNot Nothing Then
                dm.Close()
                dm = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Makes CodExpenses optional on both expense type objects. A missing ConfConnectionString
    ''' entry gives a warning with Success True and a False result. Otherwise the result follows
    ''' dm.LastException after the update.
    ''' </summary>
    Public Shared Function SetProperties(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
        Dim dm As New DataManager("ConfConnectionString", False)
        Dim ts As New Translator
        Try
            ' The DataManager for this name is created above, before the check runs, so the check
            ' only decides what Ret reports.
            If ConfigurationManager.ConnectionStrings("ConfConnectionString") Is Nothing Then
                Ret.Success = True
                Ret.LastException = New LocalizedException(ts.Translate("Invalid configuartion connection string.", Localization.eTranslation_Areas.SysProcess), LocalizedException.SeverityTypes.Warning)
                Return False
            End If
            'No codexpenses requirement
            dm.ExecuteSql("update [Objects_Properties] set IsRequired = 0 where (ObjectName='emp_Expenses_Type' or ObjectName='emp_Expenses_Types') and PropertyName='CodExpenses'")
            If dm.LastException Is Nothing Then
                Ret.Success = True
                Return True
            Else
                Ret.Success = False
                Ret.LastException = dm.LastException
                Return False
            End If

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False

        Finally
            dm.Close()
        End Try

    End Function

End Class
