Imports System.Web.Mvc
Imports OBRIVIA.Configuration
Imports OBRIVIA.Exceptions

Namespace Controlers.UI

    ''' <summary>
    ''' Read-only session state: requests from one session can run side by side, and session writes
    ''' are not saved.
    ''' </summary>
    <SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
    Public Class KanbanController
        Inherits FlxController

#Region "Kanban functions"

        ''' <summary>
        ''' searchId is typed Object and filterValues is a filterHelper array; both are passed to
        ''' the kanban layer exactly as the binder produced them.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Function GetKanban(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal ModuleName As String,
                         ByVal AdditionalWhere As String, searchId As Object, filterValues As filterHelper()) As ActionResult

            Try
                Return Json(OBRIVIA.UI.Kanban.GetKanban(ObjectName, ObjectWhere, ModuleName, AdditionalWhere, searchId, filterValues))

            Catch ex As LocalizedException
                ' The error reply uses the kanbanLoad caption; only LocalizedException is caught.
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.kanbanLoad.Translate, ex, Response))

            End Try
        End Function

#End Region

    End Class

End Namespace
