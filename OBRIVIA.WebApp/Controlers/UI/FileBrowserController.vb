Imports System.Web.Mvc
Imports OBRIVIA.Configuration
Imports OBRIVIA.Exceptions

Namespace Controlers.UI

    ''' <summary>
    ''' Same read-only session setting as the other UI controllers: requests from one session can
    ''' run side by side, and session writes cannot be saved.
    ''' </summary>
    <SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
    Public Class FileBrowserController
        Inherits FlxController

#Region "FileBrowser functions"

        ''' <summary>
        ''' Path is the only optional parameter here; when the request leaves it out, the file
        ''' browser layer receives an empty string, not Nothing.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Function GetData(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal ModuleName As String,
                         ByVal ActionType As String, ByVal SelectedEntries As List(Of String), ByVal NewFolderName As String,
                         Optional ByVal Path As String = "") As ActionResult

            Try
                ' All seven values are passed on in declaration order with no checks, so
                ' ActionType, SelectedEntries and NewFolderName are interpreted only by the file
                ' browser layer.
                Return Json(OBRIVIA.UI.FileBrowser.GetData(ObjectName, ObjectWhere, ModuleName, ActionType, SelectedEntries, NewFolderName, Path))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.FilebrowserGetResult.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' PartialUpload is a non-nullable Boolean with no default, so a request that leaves it out
        ''' fails during parameter binding, before this Try block runs, and never reaches the
        ''' LocalizedException handler.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Public Function SetDocument(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal ModuleName As String,
                                    ByVal DocumentName As String, ByVal DocumentType As String, ByVal Base64 As String,
                                    ByVal DocAction As String, ByVal PartialUpload As Boolean, ByVal CurrentPath As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.FileBrowser.SetDocument(ObjectName, ObjectWhere, ModuleName, DocumentName, DocumentType, Base64, DocAction, PartialUpload, CurrentPath))

            Catch ex As LocalizedException
                ' Each file browser action reports errors under its own translated caption.
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.FilebrowserSetDocument.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' Unlike SetDocument, this action takes no DocumentType, DocAction or PartialUpload; it
        ''' forwards the Base64 content with LastAppend, and LastAppend is a required Boolean with
        ''' the same binding rule as PartialUpload.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Public Function AppendToDocument(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal ModuleName As String, ByVal DocumentName As String, ByVal CurrentPath As String, ByVal Base64 As String, ByVal LastAppend As Boolean) As ActionResult
            Try
                Return Json(OBRIVIA.UI.FileBrowser.AppendToDocument(ObjectName, ObjectWhere, ModuleName, DocumentName, CurrentPath, Base64, LastAppend))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.FilebrowserAppend.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' Only ObjectName, ObjectWhere and ModuleName reach the layer; no document name or path is
        ''' sent, so the document is chosen from those three values alone.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Public Function RemoveDocument(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal ModuleName As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.FileBrowser.RemoveDocument(ObjectName, ObjectWhere, ModuleName))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.FilebrowserRemoveDocument.Translate, ex, Response))

            End Try
        End Function

#End Region

    End Class

End Namespace
