Imports System.Web.Mvc
Imports OBRIVIA.Configuration
Imports OBRIVIA.Exceptions

Namespace Controlers.UI

    ''' <summary>
    ''' Read-only session state: requests from one session can run side by side, and session writes
    ''' made here are not saved.
    ''' </summary>
    <SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
    Public Class ImageRecognitionManagerController
        Inherits FlxController

#Region "ImageRecognitionManager functions"

        ''' <summary>
        ''' The three optional filters have different defaults: ImageId and AdditionalWhere are
        ''' Nothing and imageClassId is an empty string, so an omitted value reaches the image layer
        ''' in two different forms.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Function GetImages(ByVal ObjectId As String, ObjectName As String, Optional ByVal ImageId As String = Nothing, Optional ByVal AdditionalWhere As String = Nothing, Optional ByVal imageClassId As String = "") As ActionResult
            Try
                ' ObjectId comes before ObjectName in both this signature and the layer call; keep
                ' both orders in step if either one changes.
                Return Json(OBRIVIA.UI.ImageRecognitionManager.GetImages(ObjectId, ObjectName, ImageId, AdditionalWhere, imageClassId))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.ImageRecognitionManagerGetImages.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' SetImage is the only action here that also passes OBRIVIA.Web.GlobalVars.ConfToken, a
        ''' value taken on the server rather than from the request; IgnoreIfExists stays False
        ''' unless the request sets it.
        ''' </summary>
        <CompressAttribute(), BlacklistCheckAttribute()>
        Function SetImage(ByVal ObjectName As String, ByVal ObjectId As String, Name As String, ByVal Base64 As String, Optional IgnoreIfExists As Boolean = False, Optional ByVal imageClassId As String = "") As ActionResult
            Try
                Return Json(OBRIVIA.UI.ImageRecognitionManager.SetImage(ObjectName, ObjectId, Name, Base64, IgnoreIfExists, OBRIVIA.Web.GlobalVars.ConfToken, imageClassId))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.ImageRecognitionManagerSetImage.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' ObjectName is required along with ImageId and is forwarded as well, so the layer
        ''' receives both values.
        ''' </summary>
        <CompressAttribute(), BlacklistCheckAttribute()>
        Function RemoveImage(ByVal ImageId As String, ByVal ObjectName As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.ImageRecognitionManager.RemoveImage(ImageId, ObjectName))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.ImageRecognitionManagerRemoveImage.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' MainImage and OrderNumber are non-nullable with no default, so a request that leaves
        ''' either one out, or sends a value that cannot be converted, fails during binding, before
        ''' the Try block runs.
        ''' </summary>
        <CompressAttribute(), BlacklistCheckAttribute()>
        Function UpdateImage(ByVal ImageId As String, ByVal MainImage As Boolean, ByVal OrderNumber As Integer, ByVal ObjectName As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.ImageRecognitionManager.UpdateImage(ImageId, MainImage, OrderNumber, ObjectName))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.ImageRecognitionManagerUpdateImage.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' Takes the same filters as GetImages except ImageId, with the same defaults:
        ''' AdditionalWhere is Nothing and imageClassId is an empty string.
        ''' </summary>
        <CompressAttribute(), BlacklistCheckAttribute()>
        Function RemoveAllImages(ByVal ObjectName As String, ByVal ObjectId As String, Optional ByVal AdditionalWhere As String = Nothing, Optional ByVal imageClassId As String = "") As ActionResult
            Try
                Return Json(OBRIVIA.UI.ImageRecognitionManager.RemoveAllImages(ObjectName, ObjectId, AdditionalWhere, imageClassId))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.ImageRecognitionManagerRemoveAllImages.Translate, ex, Response))

            End Try
        End Function

        <CompressAttribute(), BlacklistCheckAttribute()>
        Function DownloadAllImages(ByVal ObjectName As String, ByVal ObjectId As String, Optional ByVal AdditionalWhere As String = Nothing, Optional ByVal imageClassId As String = "") As ActionResult
            Try
                ' The download result goes back as JSON like every other reply, not as a file
                ' result.
                Return Json(OBRIVIA.UI.ImageRecognitionManager.DownloadAllImages(ObjectName, ObjectId, AdditionalWhere, imageClassId))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.ImageRecognitionManagerDownloadAllImages.Translate, ex, Response))

            End Try
        End Function

#End Region

    End Class

End Namespace
