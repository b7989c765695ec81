Imports System.IO.Compression
Imports System.Web.Mvc
Imports OBRIVIA.Environment

''' <summary>Base of the UI controllers: MVC controllers for signed-in users.</summary>
<Authorize>
Public MustInherit Class FlxController
    Inherits Controller
End Class

''' <summary>Compresses the action's result with gzip or deflate when the client accepts it; set as the result is written, so the error page of a failed action goes uncompressed.</summary>
Public Class CompressAttribute
    Inherits ActionFilterAttribute

    Public Overrides Sub OnResultExecuting(c As ResultExecutingContext)
        Dim accept = If(c.HttpContext.Request.Headers("Accept-Encoding"), "").ToLowerInvariant()
        Dim r = c.HttpContext.Response
        If accept.Contains("gzip") Then
            r.Filter = New GZipStream(r.Filter, CompressionMode.Compress)
            r.AppendHeader("Content-Encoding", "gzip")
        ElseIf accept.Contains("deflate") Then
            r.Filter = New DeflateStream(r.Filter, CompressionMode.Compress)
            r.AppendHeader("Content-Encoding", "deflate")
        End If
        r.AppendHeader("Vary", "Accept-Encoding")
    End Sub
End Class

''' <summary>Refuses an action (Controller.Action) called past its strict limit with HTTP 429; the log-and-alert list only logs.</summary>
Public Class BlacklistCheckAttribute
    Inherits ActionFilterAttribute

    Public Overrides Sub OnActionExecuting(c As ActionExecutingContext)
        Dim fn = c.ActionDescriptor.ControllerDescriptor.ControllerName & "." & c.ActionDescriptor.ActionName
        Dim user = c.HttpContext.User?.Identity.Name
        Dim strict As New BlackList(BlackList.Strict)
        If Not strict.Check(fn, c.ActionParameters) Then
            Sentinel.logBlackListErrors(fn, c.ActionParameters, Sentinel.eErrorSeverity.Error, user, Nothing, strict.LastError)
            c.HttpContext.Response.StatusCode = 429
            c.Result = New JsonResult With {.Data = New With {.Success = False, .Message = strict.LastError}, .JsonRequestBehavior = JsonRequestBehavior.AllowGet}
        Else
            Dim alert As New BlackList(BlackList.LogAndAlert)
            If Not alert.Check(fn, c.ActionParameters) Then Sentinel.logBlackListErrors(fn, c.ActionParameters, Sentinel.eErrorSeverity.Warning, user, Nothing, alert.LastError)
        End If
    End Sub
End Class
