Imports System.Web.Mvc
Imports OBRIVIA.Configuration
Imports OBRIVIA.Exceptions

Namespace Controlers.UI

    ''' <summary>
    ''' Read-only session state: requests from one session can run side by side, and any session
    ''' writes are not saved.
    ''' </summary>
    <SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
    Public Class FunnelController
        Inherits FlxController

#Region "Funnel functions"

        ''' <summary>
        ''' AdditionalWhere is sent separately from ObjectWhere, together with ModuleName and
        ''' PageName; the HTML the funnel layer builds goes back inside a JSON reply, not as a
        ''' rendered view.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Function GetHTML(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal AdditionalWhere As String, ByVal ModuleName As String, ByVal PageName As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.Funnel.GetHTML(ObjectName, ObjectWhere, AdditionalWhere, ModuleName, PageName))

            Catch ex As LocalizedException
                ' Only LocalizedException is turned into a JSON error under the FunnelGetHTML
                ' caption; any other exception propagates.
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.FunnelGetHTML.Translate, ex, Response))

            End Try
        End Function

#End Region

    End Class

End Namespace
