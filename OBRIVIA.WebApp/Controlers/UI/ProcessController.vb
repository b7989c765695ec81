Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports System.Web.Mvc
Imports OBRIVIA.Web
Imports OBRIVIA.Objects
Imports OBRIVIA.Environment


Namespace Controlers.UI
    ''' <summary>
    ''' Read-only session state lets concurrent requests from the same session run without waiting
    ''' on the session lock, but session changes made in these actions are not saved.
    ''' </summary>
    <SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
    Public Class ProcessController
        Inherits FlxController

        <BlacklistCheck, Compress()>
        Public Function execProcessByName(ProcessName As String, ObjectName As String, ObjectWhere As String, ByVal ProcessParams() As KeyValuePairs) As ActionResult
            Try
                ' The helper from execProcessByNameA is serialized to JSON as-is, including the
                ' SuccessMessage, CloseParamWindow and Refresh values it sets.
                Return Json(execProcessByNameA(ProcessName, ObjectName, ObjectWhere, ProcessParams))
            Catch ex As Exception
                ' Any exception, including those rethrown after logging in execProcessByNameA,
                ' becomes an AJAX error payload whose message inserts the process name through the
                ' resource format string.
                Return Me.Json(AjaxError.AjaxException(String.Format(My.Resources.mess_process_correctly, ProcessName), ex, Response))
            End Try
        End Function

        ''' <summary>
        ''' Being Shared and Friend, it can run a process from elsewhere in the assembly without a
        ''' controller instance; it returns only on success and throws otherwise.
        ''' </summary>
        Friend Shared Function execProcessByNameA(ProcessName As String, ObjectName As String, ObjectWhere As String, ByVal ProcessParams() As KeyValuePairs) As ProcessManager.ProcessHelper
            ' Declared outside the Try so the Catch can log it; it stays empty when no object is
            ' bound or when failure happens before the entity is built.
            Dim connStrId As String = String.Empty
            Try
                ' Nulls become empty strings so the entity constructors and the error log always
                ' receive a string.
                If ObjectWhere Is Nothing Then ObjectWhere = String.Empty
                If ObjectName Is Nothing Then ObjectName = String.Empty
                Dim conf As ProcessManager = New ProcessManager(ProcessName, GlobalVars.ConfToken)
                Dim result As ProcessManager.ProcessHelper

                ' With no object name, the process runs with no bound entity, only with the
                ' supplied parameters.
                If Util.IsBlank(ObjectName) Then
                    'Añadimos los parámetros
                    result = conf.run(Nothing, ProcessParams, True)
                Else
                    ' The object's configuration chooses the binding: a collection type loads an
                    ' EntityCollection filtered by ObjectWhere, anything else loads a single
                    ' EntityObject.
                    If Not Util.IsBlank(ObjectName) AndAlso GlobalVars.ConfToken.ObjectsConfiguration.Item(ObjectName).IsCollection Then
                        Dim param As EntityCollection = New EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken)
                        connStrId = param.Configuration.ConnStringId
                        'Añadimos los parámetros
                        result = conf.run(param, ProcessParams, True)
                    Else
                        Dim param As EntityObject = New EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)
                        connStrId = param.Configuration.ConnStringId
                        'Añadimos los parámetros
                        result = conf.run(param, ProcessParams, True)
                    End If

                    ' When an object is bound and the run fails, an inner exception's message is
                    ' preferred over the outer exception, so the client sees the underlying cause.
                    If Not result.Success Then
                        If result.LastException IsNot Nothing AndAlso result.LastException.InnerException IsNot Nothing Then
                            Throw New InvalidOperationException(result.LastException.InnerException.Message)
                        ElseIf result.LastException IsNot Nothing Then
                            Throw result.LastException
                        Else
                            Throw New InvalidOperationException(My.Resources.mess_process)
                        End If
                    End If
                End If

                ' On the no-object path this is the only failure check; it rethrows the last
                ' exception or, if there is none, a generic process error.
                If Not result.Success Then
                    Throw If(result.LastException, New InvalidOperationException(My.Resources.mess_process))
                End If
                'Nueva propiedad para decidir si queremos que aparezca el mensaje de OK o no y personalizarlo
                If Util.IsBlank(result.SuccessMessage) AndAlso conf.Config.ConfirmOkText Then
                    ' A default translated confirmation text is supplied only when the process
                    ' returned none and its configuration asks for an OK message.
                    Dim tr As Localization.Translator = New Localization.Translator()
                    result.SuccessMessage = tr.Translate(My.Resources.mess_continue_operation, Localization.eTranslation_Areas.Process)
                End If

                'Nueva propiedad para decidir si queremos que cierre o no la ventana de parámetros
                If conf.Config.CloseDialogOnOk AndAlso conf.Config.TargetId <> "" Then result.CloseParamWindow = True

                'Si el destino es un contenedor de partes, no hacemos refresh porque lo gestiona un Subscriber
                If conf.Config.TypeId = Objects.Settings.eProcessType.Container Then
                    result.Refresh = False
                Else
                    ' Every non-container process type takes its refresh flag straight from
                    ' configuration.
                    result.Refresh = conf.Config.Refresh
                End If
                Return result


            Catch ex As Exception
                ' The object, filter, connection id and current user are logged before the
                ' exception goes back to the calling action, which turns it into the JSON error.
                Sentinel.logControllerErrors(ex, Environment.Sentinel.eErrorSeverity.Medium, cParam_Process,
                                        ObjectName, ObjectWhere, connStrId, ProcessName, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Empty)
                Throw ex
            End Try
        End Function

        <BlacklistCheck, Compress()>
        Public Function getProcessInfoByName(ProcessName As String) As ActionResult
            Try
                ' The process is not run here; only its loaded configuration is serialized.
                Return Json(New ProcessManager(ProcessName, GlobalVars.ConfToken).Config)
            Catch ex As Exception
                ' The object fields are empty because no entity is involved in a configuration
                ' lookup.
                Sentinel.logControllerErrors(ex, Environment.Sentinel.eErrorSeverity.Medium, cParam_Process,
                        String.Empty, String.Empty, String.Empty, ProcessName, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, String.Empty)
                Return Json(AjaxError.AjaxException(My.Resources.mess_can_not_retrive_process, ex, Response))
            End Try
        End Function

    End Class
End Namespace
