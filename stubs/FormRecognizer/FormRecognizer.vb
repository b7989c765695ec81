' Stand-in for Azure Form Recognizer v2.1: reads each document through its link as text; a line "Name: value" is a field.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

''' <summary>HTTP server on 127.0.0.1 (arguments: port, subscription key) under /formrecognizer/v2.1/: layout, prebuilt invoice and custom-model analysis, training, models.</summary>
Module FormRecognizer
    Private Key As String
    Private ReadOnly Operations As New ConcurrentDictionary(Of String, Dictionary(Of String, Object)) ' analysis result id → its answer
    Private ReadOnly Models As New ConcurrentDictionary(Of String, Dictionary(Of String, Object)) ' model id → its description
    Private ReadOnly Js As New JavaScriptSerializer()

    Sub Main(args As String())
        Key = args(1)
        HttpStandIn.Serve(args(0), AddressOf Handle, Sub(c, ex) [Error](c, 500, "InternalServerError", ex.Message))
    End Sub

    Private Sub Handle(c As HttpListenerContext)
        Dim r = c.Request, path = r.Url.AbsolutePath, post = r.HttpMethod = "POST", op As Dictionary(Of String, Object) = Nothing
        Dim m = Regex.Match(path, "^/formrecognizer/v2\.1/(layout|prebuilt/invoice|custom/models/([^/]+))/analyze(Results/([^/]+))?$")
        Dim mm = Regex.Match(path, "^/formrecognizer/v2\.1/custom/models(/([^/]+))?$")
        If r.Headers("Ocp-Apim-Subscription-Key") <> Key Then
            [Error](c, 401, "401", "Access denied due to invalid subscription key.")
        ElseIf m.Success AndAlso m.Groups(2).Success AndAlso Not Models.ContainsKey(m.Groups(2).Value) Then
            [Error](c, 404, "ModelNotFound", "Model not found.")
        ElseIf m.Success AndAlso Not m.Groups(3).Success AndAlso post Then
            Dim text As String = Nothing
            If Not Read(c, text) Then Return
            ' No OCR is done. The downloaded bytes are decoded as UTF-8 text, and each non-blank
            ' line becomes a line with text only, without the boundingBox, words and confidence
            ' the service returns.
            Dim lines = text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(t) t.Trim()).Where(Function(t) t <> "").ToList()
            Dim res As New Dictionary(Of String, Object) From {{"version", "2.1.0"}, {"readResults", {New Dictionary(Of String, Object) From {{"page", 1}, {"unit", "pixel"}, {"lines", lines.Select(Function(t) New Dictionary(Of String, Object) From {{"text", t}}).ToArray()}}}}}
            If Not m.Value.Contains("/layout/") Then
                ' Invoice: every field of the document; custom model: the fields it learned.
                Dim known = If(m.Groups(2).Success, CType(Models(m.Groups(2).Value)("fieldNames"), List(Of String)), Nothing)
                Dim fields As New Dictionary(Of String, Object)
                For Each f In lines.Select(Function(t) Regex.Match(t, "^([^:]+?)\s*:\s*(.*)$")).Where(Function(x) x.Success)
                    ' Every field is typed string with valueString, whereas the service gives
                    ' invoice fields such as dates and amounts their own types.
                    If known Is Nothing OrElse known.Contains(f.Groups(1).Value) Then fields(f.Groups(1).Value) = New Dictionary(Of String, Object) From {{"type", "string"}, {"valueString", f.Groups(2).Value}, {"text", f.Groups(2).Value}}
                Next
                res("documentResults") = {New Dictionary(Of String, Object) From {{"docType", If(known Is Nothing, "prebuilt:invoice", "custom:" & m.Groups(2).Value)}, {"fields", fields}}}
            End If
            Dim id = Guid.NewGuid().ToString()
            Operations(id) = New Dictionary(Of String, Object) From {{"status", "notStarted"}, {"analyzeResult", res}}
            c.Response.Headers("Operation-Location") = "http://" & r.Url.Authority & path & "Results/" & id
            Answer(c, 202, "")
        ElseIf m.Success AndAlso m.Groups(3).Success AndAlso Not post AndAlso Operations.TryGetValue(m.Groups(4).Value, op) Then
            ' The first poll finds the analysis running; from the second on it has succeeded.
            If op("status") = "notStarted" Then
                op("status") = "succeeded"
                Answer(c, 200, Js.Serialize(New Dictionary(Of String, Object) From {{"status", "running"}, {"createdDateTime", Now.ToUniversalTime().ToString("o")}}))
            Else
                Answer(c, 200, Js.Serialize(op))
            End If
        ElseIf mm.Success AndAlso Not mm.Groups(1).Success AndAlso post Then
            Dim text As String = Nothing, useLabel = False
            If Not Read(c, text, useLabel) Then Return
            ' Training reads source as one text document, while the service takes a container SAS
            ' link and trains over the documents in it. The field names are the distinct texts
            ' before a colon at the start of a line.
            Dim id = Guid.NewGuid().ToString(), names = Regex.Matches(text, "^([^:\r\n]+?)\s*:", RegexOptions.Multiline).Cast(Of Match).Select(Function(x) x.Groups(1).Value.Trim()).Distinct().ToList()
            Dim info As New Dictionary(Of String, Object) From {{"modelId", id}, {"status", "ready"}, {"createdDateTime", Now.ToUniversalTime().ToString("o")}}
            Models(id) = New Dictionary(Of String, Object) From {{"modelInfo", info}, {"fieldNames", names},
                {"trainResult", New Dictionary(Of String, Object) From {{"trainingDocuments", {New Dictionary(Of String, Object) From {{"documentName", "document"}, {"pages", 1}, {"status", "succeeded"}}}}}}}
            ' Trained with labels: fields with accuracy; without: the keys found, in one cluster.
            If useLabel Then Models(id)("trainResult")("fields") = names.Select(Function(n) New Dictionary(Of String, Object) From {{"fieldName", n}, {"accuracy", 1.0}}).ToArray() Else Models(id)("keys") = New Dictionary(Of String, Object) From {{"clusters", New Dictionary(Of String, Object) From {{"0", names}}}}
            c.Response.Headers("Location") = "http://" & r.Url.Authority & path & "/" & id
            Answer(c, 201, "")
        ElseIf mm.Success AndAlso Not post AndAlso Not mm.Groups(1).Success Then
            Dim list = Models.Values.Select(Function(x) x("modelInfo")).ToArray()
            Answer(c, 200, Js.Serialize(New Dictionary(Of String, Object) From {{"summary", New Dictionary(Of String, Object) From {{"count", list.Length}, {"limit", 5000}}}, {"modelList", list}}))
        ElseIf mm.Success AndAlso Not post AndAlso Models.TryGetValue(mm.Groups(2).Value, op) Then
            Answer(c, 200, Js.Serialize(op.Where(Function(p) p.Key <> "fieldNames").ToDictionary(Function(p) p.Key, Function(p) p.Value)))
        Else
            ' A DELETE of a model, which the service supports, lands here as 404.
            [Error](c, 404, "404", "Resource not found.")
        End If
    End Sub

    ''' <summary>The request's {"source": link[, "useLabelFile": bool]} and the document's text read through the link; else answers 400.</summary>
    Private Function Read(c As HttpListenerContext, ByRef text As String, Optional ByRef useLabel As Boolean = False) As Boolean
        Try
            ' Only a JSON body is accepted. A document sent as binary content, which the service
            ' also takes, ends in the 400 below.
            Dim body = Js.Deserialize(Of Dictionary(Of String, Object))(New StreamReader(c.Request.InputStream, Encoding.UTF8).ReadToEnd())
            useLabel = body.ContainsKey("useLabelFile") AndAlso CBool(body("useLabelFile"))
            text = Encoding.UTF8.GetString(New WebClient().DownloadData(CStr(body("source"))))
            Return True
        Catch ex As Exception
            [Error](c, 400, "InvalidImageURL", "The document could not be read: " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub [Error](c As HttpListenerContext, status As Integer, code As String, message As String)
        Answer(c, status, Js.Serialize(New Dictionary(Of String, Object) From {{"error", New Dictionary(Of String, Object) From {{"code", code}, {"message", message}}}}))
    End Sub

    Private Sub Answer(c As HttpListenerContext, status As Integer, json As String)
        Dim b = Encoding.UTF8.GetBytes(json)
        c.Response.StatusCode = status
        If b.Length > 0 Then c.Response.ContentType = "application/json; charset=utf-8"
        c.Response.OutputStream.Write(b, 0, b.Length)
        c.Response.Close()
    End Sub
End Module
