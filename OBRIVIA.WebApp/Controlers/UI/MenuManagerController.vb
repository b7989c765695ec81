Imports System.Web.Mvc
Imports OBRIVIA.Configuration
Imports OBRIVIA.Exceptions

Namespace Controlers.UI

    ''' <summary>
    ''' Read-only session state: requests from one session can run side by side, and session writes
    ''' are not saved.
    ''' </summary>
    <SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
    Public Class MenuManagerController
        Inherits FlxController

#Region "MenuManager functions"

        ''' <summary>
        ''' The action is named GetAppMenus but calls MenuManager.GetMenus; client URLs use the
        ''' action name, so renaming the layer method does not change the route.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Function GetAppMenus(ByVal AppName As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.MenuManager.GetMenus(AppName))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.MenuManagerGetAppMenus.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' AddNew calls AddMenu with only AppName, so any other values of the new menu are set by
        ''' the menu layer.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Function AddNew(ByVal AppName As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.MenuManager.AddMenu(AppName))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.MenuManagerAddNew.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' MenuId stays a string here; any conversion to a key type happens in the layer.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Function DeleteMenu(ByVal MenuId As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.MenuManager.DeleteMenu(MenuId))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.MenuManagerDeleteMenu.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' Order and ParentId are bound as strings and passed on unparsed, so a non-numeric Order
        ''' or an empty ParentId is left to RelocateMenu to handle.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Function RelocateMenu(ByVal Id As String, ByVal Order As String, ByVal ParentId As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.MenuManager.RelocateMenu(Id, Order, ParentId))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.MenuManagerRelocateMenu.Translate, ex, Response))

            End Try
        End Function

#End Region

    End Class

End Namespace
