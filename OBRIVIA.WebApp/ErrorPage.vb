' Renders the last server error, or a generic invalid-request exception when none is pending, into
' the page's labels with HTML encoding, then clears the error.
Imports System.Text

Partial Class ErrorPage
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim err As Exception

        Dim msg As String = Defaults.cErrorPageInvalidRequest

        ' The handler name comes from the query string and is HTML-encoded; without it a default
        ' label text is shown.
        Dim handler As String = Request.QueryString(Defaults.cErrorPageCodeQueryString)
        If handler Is Nothing Then
            handler = Defaults.cErrorPageInvalidRequest__ErrorHandled
        Else
            handler = System.Web.HttpUtility.HtmlEncode(handler)
        End If

        err = Server.GetLastError

        If err Is Nothing Then
            err = New Exception(msg)

        End If


        'Show the error detail
        ErrorDetailedMsg.Text = System.Web.HttpUtility.HtmlEncode(err.Message)
        ErrorHandler.Text = handler
        DetailedErrorPanel.Visible = True

        Dim messageBuilder, traceBuilder As New StringBuilder

        Dim errInner As Exception = err.InnerException

        ' Each level of the inner-exception chain adds its message and stack trace, each prefixed
        ' by the separator constant.
        While Not errInner Is Nothing
            messageBuilder.Append(Defaults.cErrorPageNewLine & System.Web.HttpUtility.HtmlEncode(errInner.Message))
            traceBuilder.Append(Defaults.cErrorPageNewLine & System.Web.HttpUtility.HtmlEncode(errInner.StackTrace))
            errInner = errInner.InnerException
        End While

        If Not err.InnerException Is Nothing Then
            InnerMessage.Text = messageBuilder.ToString
            InnerTrace.Text = traceBuilder.ToString
        Else
            ' With no inner exception, the outer exception's type name and trimmed stack trace are
            ' shown instead.
            InnerMessage.Text = System.Web.HttpUtility.HtmlEncode(err.GetType().ToString)

            If Not err.StackTrace Is Nothing Then
                InnerTrace.Text = System.Web.HttpUtility.HtmlEncode(err.StackTrace.TrimStart)
            End If

        End If

        ' A leading separator is dropped by removing the first five characters, so the first entry
        ' does not open with it.
        If InnerMessage.Text.ToLower.StartsWith(Defaults.cErrorPageNewLine) Then
            InnerMessage.Text = InnerMessage.Text.Substring(5)
        End If

        If InnerTrace.Text.ToLower.StartsWith(Defaults.cErrorPageNewLine) Then
            InnerTrace.Text = InnerTrace.Text.Substring(5)
        End If

        If ErrorHandler.Text.ToLower.StartsWith(Defaults.cErrorPageNewLine) Then
            ErrorHandler.Text = ErrorHandler.Text.Substring(5)
        End If

        If ErrorDetailedMsg.Text.ToLower.StartsWith(Defaults.cErrorPageNewLine) Then
            ErrorDetailedMsg.Text = ErrorDetailedMsg.Text.Substring(5)
        End If

        ' Clearing the error keeps ASP.NET from applying its own error handling after this page
        ' has shown it.
        Server.ClearError()

    End Sub

End Class
