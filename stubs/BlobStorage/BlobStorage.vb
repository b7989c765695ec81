' Stand-in for Azure Blob storage: blobs in memory behind the REST calls FormRecognizer makes, each checked for its SharedKey or SAS signature.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

''' <summary>HTTP server on 127.0.0.1 (arguments: port, account, base64 key, containers) reached path-style: /account/container/blob.</summary>
Module BlobStorage
    Private Account As String, Key As Byte()
    Private ReadOnly Containers As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, Byte()))

    Sub Main(args As String())
        Account = args(1)
        Key = Convert.FromBase64String(args(2))
        ' Containers exist only as named at startup, and no call in this stub creates or deletes
        ' one, unlike the service.
        For Each c In args.Skip(3)
            Containers(c) = New ConcurrentDictionary(Of String, Byte())
        Next
        HttpStandIn.Serve(args(0), AddressOf Handle, Sub(c, ex) Answer(c, 500, "InternalError", ex.Message))
    End Sub

    Private Sub Handle(c As HttpListenerContext)
        Dim r = c.Request, path = r.RawUrl.Split("?"c)(0), parts = path.Split({"/"c}, 4), verb = r.HttpMethod
        Dim blobs As ConcurrentDictionary(Of String, Byte()) = Nothing, name = If(parts.Length > 3, Uri.UnescapeDataString(parts(3)), ""), data As Byte() = Nothing
        If parts(1) <> Account Then Answer(c, 400, "InvalidUri", "Unknown account.") : Return
        Dim auth = r.Headers("Authorization"), q = r.QueryString, dated As Date
        If auth Is Nothing Then
            ' A blob is read without the key only through a service SAS link (what the analysis service does with the link
            ' FormRecognizer hands it): read permission, inside its time window, signed with the account key.
            If verb <> "GET" AndAlso verb <> "HEAD" OrElse name = "" OrElse q("sig") Is Nothing Then Answer(c, 404, "ResourceNotFound", "The container is private.") : Return
            Dim sas = String.Join(vbLf, {q("sp"), q("st"), q("se"), "/blob/" & Account & "/" & parts(2) & "/" & name, q("si"), q("sip"), q("spr"), q("sv"), q("sr"), q("snapshot"), q("rscc"), q("rscd"), q("rsce"), q("rscl"), q("rsct")})
            If q("sig") <> Convert.ToBase64String(New HMACSHA256(Key).ComputeHash(Encoding.UTF8.GetBytes(sas))) OrElse q("sr") <> "b" OrElse Not If(q("sp"), "").Contains("r") OrElse
               Date.Parse(q("st")).ToUniversalTime() > Date.UtcNow.AddMinutes(5) OrElse Date.Parse(q("se")).ToUniversalTime() < Date.UtcNow Then
                Answer(c, 403, "AuthenticationFailed", "The link's signature, permission or time window does not allow this.") : Return
            End If
        ElseIf auth <> "SharedKey " & Account & ":" & Sign(r, path.Substring(Account.Length + 1)) Then
            Answer(c, 403, "AuthenticationFailed", "The signature does not match.") : Return
        ElseIf Not Date.TryParse(r.Headers("x-ms-date"), dated) OrElse Math.Abs((dated.ToUniversalTime() - Date.UtcNow).TotalMinutes) > 15 Then
            ' As the service: a signed request must be dated within 15 minutes of its arrival.
            Answer(c, 403, "AuthenticationFailed", "The request's x-ms-date is not within 15 minutes of the server's time.") : Return
        End If
        If parts.Length > 2 AndAlso parts(2) <> "" AndAlso Not Containers.TryGetValue(parts(2), blobs) Then Answer(c, 404, "ContainerNotFound", "No such container.") : Return
        Dim x As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><EnumerationResults ServiceEndpoint=""http://" & r.Url.Authority & "/" & Account & "/""")
        If blobs Is Nothing AndAlso verb = "GET" AndAlso r.QueryString("comp") = "list" Then
            x.Append("><Containers>")
            For Each k In Containers.Keys.OrderBy(Function(n) n)
                x.Append("<Container><Name>" & SecurityElement.Escape(k) & "</Name><Properties /></Container>")
            Next
            ' The whole list comes back in one page and ignores prefix and maxresults, where the
            ' service pages through markers.
            Answer(c, 200, x.Append("</Containers><NextMarker /></EnumerationResults>").ToString())
        ElseIf blobs IsNot Nothing AndAlso name = "" AndAlso verb = "GET" AndAlso r.QueryString("restype") = "container" AndAlso r.QueryString("comp") = "list" Then
            x.Append(" ContainerName=""" & SecurityElement.Escape(parts(2)) & """><Blobs>")
            For Each b In blobs.OrderBy(Function(n) n.Key)
                x.Append("<Blob><Name>" & SecurityElement.Escape(b.Key) & "</Name><Properties><Content-Length>" & b.Value.Length & "</Content-Length><BlobType>BlockBlob</BlobType></Properties></Blob>")
            Next
            Answer(c, 200, x.Append("</Blobs><NextMarker /></EnumerationResults>").ToString())
        ElseIf blobs Is Nothing OrElse name = "" Then
            Answer(c, 400, "UnsupportedHttpVerb", "Not a supported call.")
        ElseIf verb = "PUT" Then
            If r.Headers("x-ms-blob-type") <> "BlockBlob" Then Answer(c, 400, "InvalidHeaderValue", "x-ms-blob-type must be BlockBlob.") : Return
            Using m As New IO.MemoryStream()
                r.InputStream.CopyTo(m)
                ' PUT replaces the blob unconditionally. If-Match and the other conditional
                ' headers are signed but not honoured.
                blobs(name) = m.ToArray()
            End Using
            Answer(c, 201, "")
        ElseIf Not blobs.TryGetValue(name, data) Then
            Answer(c, 404, "BlobNotFound", "The blob does not exist.")
        ElseIf verb = "DELETE" Then
            blobs.TryRemove(name, data)
            Answer(c, 202, "")
        ElseIf verb = "GET" OrElse verb = "HEAD" Then
            c.Response.Headers("x-ms-blob-type") = "BlockBlob"
            c.Response.ContentType = "application/octet-stream"
            ' The Range header is ignored and no ETag or Last-Modified is sent, so every read
            ' returns the whole blob with 200, never 206.
            If verb = "GET" Then c.Response.ContentLength64 = data.Length : c.Response.OutputStream.Write(data, 0, data.Length)
            c.Response.Close()
        Else
            Answer(c, 400, "UnsupportedHttpVerb", "Not a supported call.")
        End If
    End Sub

    ''' <summary>SharedKey signature of a request (Blob service, version 2015-02-21 and later); rest = the path after the account.</summary>
    Private Function Sign(r As HttpListenerRequest, rest As String) As String
        Dim h = Function(n As String) If(r.Headers(n), "")
        Dim s As New StringBuilder(r.HttpMethod & vbLf & h("Content-Encoding") & vbLf & h("Content-Language") & vbLf & If(h("Content-Length") = "0", "", h("Content-Length")) & vbLf)
        For Each n In {"Content-MD5", "Content-Type", "Date", "If-Modified-Since", "If-Match", "If-None-Match", "If-Unmodified-Since", "Range"}
            s.Append(h(n) & vbLf)
        Next
        For Each n In r.Headers.AllKeys.Where(Function(k) k.ToLower().StartsWith("x-ms-")).OrderBy(Function(k) k.ToLower(), StringComparer.Ordinal)
            s.Append(n.ToLower() & ":" & h(n).Trim() & vbLf)
        Next
        s.Append("/" & Account & If(rest = "", "/", rest))
        For Each n In r.QueryString.AllKeys.OrderBy(Function(k) k.ToLower(), StringComparer.Ordinal)
            s.Append(vbLf & n.ToLower() & ":" & r.QueryString(n))
        Next
        Return Convert.ToBase64String(New HMACSHA256(Key).ComputeHash(Encoding.UTF8.GetBytes(s.ToString())))
    End Function

    ''' <summary>An XML body: the given one (status 200) or an error with code and message.</summary>
    Private Sub Answer(c As HttpListenerContext, status As Integer, code As String, Optional message As String = Nothing)
        If message IsNot Nothing Then code = "<?xml version=""1.0"" encoding=""utf-8""?><Error><Code>" & code & "</Code><Message>" & message & "</Message></Error>"
        Dim b = Encoding.UTF8.GetBytes(code)
        c.Response.StatusCode = status
        If b.Length > 0 Then c.Response.ContentType = "application/xml"
        c.Response.OutputStream.Write(b, 0, b.Length)
        c.Response.Close()
    End Sub
End Module
