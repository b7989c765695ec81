' Serves a stored file identified by a download token in the query string. Unless anonymous access
' is switched on, unauthenticated callers are redirected to login with a return URL. A claims user
' carrying an access token is signed in through LoginService first. Lookup, expiry check, optional
' thumbnail and writing all run under an impersonation that is undone in a Finally block, and
' files flagged for delete-after-download are removed once served or found expired.
Imports System.Security.Principal
Imports System.IO

Public Class Download : Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        ' Authentication is enforced unless the anonymous-access setting exists and equals the
        ' true constant after lowercasing; a missing setting counts as not allowed.
        If Not Config.AppSettings.Contains(_Defaults.cAllowAnonymousAccess) OrElse Config.AppSettings(_Defaults.cAllowAnonymousAccess).Value.ToString.ToLower <> _Defaults.cTrue Then
            If Utilities.General.Security.getIdentity(context.User) Is Nothing Then
                Dim callBack As String = Nothing
                'save callback parameter in order to redirect after login
                If context.Request.ApplicationPath <> context.Request.RawUrl Then
                    callBack = _Defaults.cLoginCallBackName & System.Web.HttpUtility.UrlEncode(context.Request.RawUrl)
                End If

                context.Response.Redirect(_Defaults.cLoginPage & callBack)
                Return
            End If
        End If


        ' A named claims identity plus a non-blank access token in the query string triggers an
        ' access-token sign-in under that identity's name.
        If TypeOf (context.User) Is System.Security.Claims.ClaimsPrincipal AndAlso
            CType(context.User, System.Security.Claims.ClaimsPrincipal).Identities.Count > 0 AndAlso
            CType(context.User, System.Security.Claims.ClaimsPrincipal).Identities(0).Name <> String.Empty And
             Not Utilities.General.Util.IsBlank(context.Request.QueryString(_Defaults.AccessTokenQueryString)) Then

            Dim callBack As String = Nothing
            Dim UserName As String = CType(context.User, System.Security.Claims.ClaimsPrincipal).Identities(0).Name

            Dim loginService As Authentication.LoginService = New Authentication.LoginService
            loginService.AccessTokenSignIn(UserName, context.Request.QueryString(_Defaults.AccessTokenQueryString), True, False, callBack, False)

        End If

        Dim isDocumentViewer As Boolean = False

        Dim contentType As String = _Defaults.cDownloadAPIDefaultMIMEType

        ' Second gate on the same setting: an identity still missing here gets a 401 with the
        ' denied-download text instead of a redirect.
        If Not Config.AppSettings.Contains(_Defaults.cAllowAnonymousAccess) OrElse Config.AppSettings(_Defaults.cAllowAnonymousAccess).Value.ToString.ToLower <> _Defaults.cTrue Then
            If Utilities.General.Security.getIdentity(context.User) Is Nothing Then
                context.Response.Write(_Defaults.cErrorDownloadDenied)
                context.Response.ContentType = _Defaults.cErrorMessageType
                context.Response.StatusCode = 401
                Return
            End If
        End If

        ' Impersonation wraps every file access below; the outer Finally undoes it on each exit,
        ' including the early error returns.
        Dim objImpersonate As New Security.Impersonate
        Try
            objImpersonate.startImpersonation()
            Dim token As String = context.Request.QueryString(_Defaults.DownloadCodeQueryString)
            ' A blank preview parameter means no thumbnail; otherwise VB converts the query string
            ' value to Boolean.
            Dim isMiniature As Boolean = If(Utilities.General.Util.IsBlank(context.Request.QueryString(_Defaults.DownloadPreview)), False, context.Request.QueryString(_Defaults.DownloadPreview))
            Dim documentSize As String = context.Request.QueryString(_Defaults.DownloadSize)

            If context.Request.QueryString(_Defaults.DownloadIsDocumentViewer) = _Defaults.DownloadIsDocumentViewerValue Then
                isDocumentViewer = True
            End If

            ' The token is URL-decoded before lookup; an unknown token yields 404, as does a
            ' record whose file is no longer on disk.
            Dim doc As Utilities.Download = Utilities.Download.GetDocumentFromToken(System.Web.HttpUtility.UrlDecode(token))
            If doc Is Nothing Then
                context.Response.Write(_Defaults.cErrorDownloadNotFound)
                context.Response.ContentType = _Defaults.cErrorMessageType
                context.Response.StatusCode = 404
                Return
            End If

            Dim fInfo As New FileInfo(doc.Path)
            If Not fInfo.Exists Then
                context.Response.Write(_Defaults.cErrorDownloadNotFound)
                context.Response.ContentType = _Defaults.cErrorMessageType
                context.Response.StatusCode = 404
                Return
            End If

            ' A record with no expiry date never expires; a past expiry returns status 500 with
            ' the expired text, deleting the file first if the record asks for it.
            If doc.ExpiredDate.HasValue Then
                If doc.ExpiredDate.Value < Now Then
                    If doc.DeleteAfterDownload Then
                        fInfo.Delete()
                    End If
                    context.Response.Write(_Defaults.cErrorLinkExpired)
                    context.Response.ContentType = _Defaults.cErrorMessageType
                    context.Response.StatusCode = 500
                    Return
                End If
            End If

            Try
                If isMiniature Then
                    Dim height As Integer = 0
                    Dim width As Integer = 0
                    ' Size is read as height then width: "120x80" gives height 120 and width 80;
                    ' without an x both stay 0 and are passed to GetMiniature as such.
                    If Not Utilities.General.Util.IsBlank(documentSize) AndAlso documentSize.Length > 0 AndAlso documentSize.Contains("x") Then
                        height = documentSize.Split("x")(0)
                        width = documentSize.Split("x")(1)
                    End If

                    Dim miniature() As Byte = Utilities.General.Util.GetMiniature(doc.Path, height, width)
                    ' A blank thumbnail result falls back to sending the full file.
                    If Not Utilities.General.Util.IsBlank(miniature) Then
                        context.Response.BinaryWrite(miniature)
                    Else
                        context.Response.WriteFile(doc.Path) ' not TransmitFile: on Mono it flushes, and the headers below then fail
                    End If
                Else
                    context.Response.WriteFile(doc.Path)
                End If
                ' Viewer requests get a MIME type from the file name and an inline disposition;
                ' others keep the default type and download as an attachment.
                If isDocumentViewer Then
                    contentType = System.Web.MimeMapping.GetMimeMapping(fInfo.Name)
                    context.Response.AddHeader("content-disposition", _Defaults.InlineName & fInfo.Name.Replace(Constants.cCommaSpace, String.Empty))
                Else
                    context.Response.AddHeader("content-disposition", _Defaults.AttachmentName & fInfo.Name.Replace(Constants.cCommaSpace, String.Empty))
                End If

                context.Response.ContentType = contentType
                context.Response.Flush()
            Finally
                ' Runs whether or not writing succeeded, so a delete-after-download file is
                ' removed even after a failed send.
                If doc.DeleteAfterDownload Then
                    fInfo.Delete()
                End If
            End Try
        Finally
            objImpersonate.undoImpersonation()
        End Try

    End Sub

    ''' <summary>
    ''' False tells ASP.NET not to reuse this handler instance across requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
