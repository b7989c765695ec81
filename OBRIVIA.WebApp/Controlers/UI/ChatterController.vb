Imports System.Web.Mvc
Imports OBRIVIA.Configuration
Imports OBRIVIA.Exceptions

Namespace Controlers.UI

    ''' <summary>
    ''' Read-only session state lets ASP.NET run several requests from one session at the same time
    ''' instead of queuing them on the session lock, but these actions can only read session values,
    ''' not save changes to them.
    ''' </summary>
    <SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
    Public Class ChatterController
        Inherits FlxController

#Region "Chatter functions"

        ''' <summary>
        ''' Passes ObjectName and ObjectId to the chatter layer unchanged and returns its result as
        ''' JSON; this action does no validation of its own.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Function GetMessages(ByVal ObjectName As String, ObjectId As String) As ActionResult
            Try
                Return Json(OBRIVIA.UI.Chatter.GetMessages(ObjectName, ObjectId))

            Catch ex As LocalizedException
                ' Only a LocalizedException becomes a JSON error reply, built from the translated
                ' caption, the exception and the current Response; any other exception leaves the
                ' action unhandled.
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.GetChatterMessages.Translate, ex, Response))

            End Try
        End Function

        ''' <summary>
        ''' DestinationParentMessage is a nullable Guid, so a request that leaves it out binds to
        ''' Nothing and is passed on as Nothing.
        ''' </summary>
        <BlacklistCheckAttribute(), CompressAttribute()>
        Function SetMessage(ByVal DestinationObjectName As String, ByVal DestinationObjectId As String,
                            ByVal DestinationParentMessage As Guid?, ByVal Content As String, ByVal Attachments As OBRIVIA.UI.Chatter.Attachment()) As ActionResult
            Try
                Return Json(OBRIVIA.UI.Chatter.SetMessage(DestinationObjectName, DestinationObjectId, DestinationParentMessage, Content, Attachments))

            Catch ex As LocalizedException
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.SetChatterMessages.Translate, ex, Response))

            End Try
        End Function

        <BlacklistCheckAttribute(), CompressAttribute()>
        Function UpdateMessage(ByVal MessageId As String, ByVal Content As String, ByVal Attachments As OBRIVIA.UI.Chatter.Attachment()) As ActionResult
            Try
                Return Json(OBRIVIA.UI.Chatter.UpdateMessage(MessageId, Content, Attachments))

            Catch ex As LocalizedException
                ' Uses the same SetChatterMessages caption as SetMessage, so a failed edit and a
                ' failed post show the same error heading.
                Return Json(Utilities.AjaxError.AjaxGenericException(Translation.SetChatterMessages.Translate, ex, Response))

            End Try
        End Function

#End Region

    End Class

End Namespace
