Imports System.Web.Mvc
Imports OBRIVIA.Configuration
Imports OBRIVIA.Exceptions

Namespace Controlers.UI

    ''' <summary>
    ''' Read-only session state: requests from one session can run side by side, and session writes
    ''' are not saved.
    ''' </summary>
    <SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
    Public Class OrgChartController
        Inherits FlxController

#Region "OrgChart functions"

        ''' <summary>
        ''' The lowercase compressAttribute resolves to the same attribute as CompressAttribute,
        ''' because Visual Basic names are case-insensitive.
        ''' </summary>
        <BlacklistCheckAttribute(), compressAttribute()>
        Function GetNodes(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal ModuleName As String, ByVal PageName As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.OrgChart.GetNodes(ObjectName, ObjectWhere, ModuleName, PageName))

            Catch ex As LocalizedException
                ' Only LocalizedException is turned into a JSON error under the OrgChartGetNodes
                ' caption.
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.OrgChartGetNodes.Translate, ex, Response))

            End Try
        End Function

#End Region

    End Class

End Namespace
