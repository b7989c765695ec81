' Uploads one document to Azure Blob Storage, builds a time-limited read link for it, and asks the
' analysis service at the configured AI endpoint to read it. The analysis can use the generic read
' route or a chosen model, and the result is fetched by polling. The class also trains models,
' lists models, and lists, fetches and deletes blobs and containers. Every HTTP call goes through
' APIActions. Storage calls are signed with a Shared Key built by GetSharedKey and GetSignFormat.
' Each method reports through the ByRef ProcessHelper (Success, LastException) and hands back,
' through the ByRef Response, the last HTTP response it received.
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.General.Util
Imports Newtonsoft.Json
Imports RestSharp
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
''' <summary>
''' All members are Shared and keep no state between calls. Callers read the outcome from Ret and
''' the raw reply from Response. After a polling method, Response holds the final poll, not the
''' original submission.
''' </summary>
Public Class FormRecognizer
    ''' <summary>
    ''' Name/value pair that APIActions adds as a request header as is, after the Content-Type
    ''' header it chooses for the verb.
    ''' </summary>
    Public Class HeaderApi
        Public Property Name As String
        Public Property Value As String
    End Class

    ''' <summary>
    ''' Name decides how APIActions attaches the parameter: cJson sends Value as the raw body,
    ''' cBinaryOctetStream sends ValueBytes as the body, and any other name becomes an ordinary
    ''' parameter. ValueBytes is read only in the octet-stream case.
    ''' </summary>
    Public Class ParamApi
        Public Property Name As String
        Public Property Value As String
        Public Property ValueBytes As Byte()
    End Class

    ''' <summary>
    ''' The five settings are read on every call and all must be non-blank. The steps run in order:
    ''' upload the blob, sign a read link to it, then submit that link for analysis. The analysis
    ''' fetches the blob through the link, so the upload has to succeed first.
    ''' </summary>
    Public Shared Function CreateAndReadDocument(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, Files As Object, ModelId As Object, ByRef Response As IRestResponse) As Boolean
        Dim AIApi As String = Config.AppSettings(Config.OBRIVIA.AI_API_URL).Value
        Dim AISubscriptionKey As String = Config.AppSettings(Config.OBRIVIA.AI_API_SUBSCRIPTION_KEY).Value
        Dim StorageAccount As String = Config.AppSettings(Config.OBRIVIA.AZURE_STORAGE_NAME).Value
        Dim StorageAccountKey As String = Config.AppSettings(Config.OBRIVIA.AZURE_STORAGE_KEY).Value
        Dim ContainerName As String = Config.AppSettings(Config.OBRIVIA.AZURE_CONTAINER).Value
        Dim SasUrl As String = cEmpty

        Try
            If Not IsBlank(AIApi) AndAlso Not IsBlank(AISubscriptionKey) AndAlso Not IsBlank(StorageAccount) AndAlso Not IsBlank(StorageAccountKey) AndAlso Not IsBlank(ContainerName) Then
                If Not IsBlank(Files) Then

                    Dim SettingsJ As New JsonSerializerSettings

                    ' Files is JSON text whose elements are indexed below by cCurrFolder, cName
                    ' and cInfo. Because the result is typed Object, those lookups are late-bound;
                    ' a missing key or a non-JSON string throws into the Catch.
                    Dim FilesObject As Object = JsonConvert.DeserializeObject(Files, SettingsJ)
                    Dim FileName As String = cEmpty

                    Dim FileContents As Object
                    Dim FileContentsLength As String
                    ' ij lets only the first non-blank entry through. With three entries, the loop
                    ' still visits all three but uploads and analyzes only the first, so Response
                    ' describes that file alone.
                    Dim ij As Integer = 0
                    For Each File In FilesObject
                        If Not IsBlank(File) AndAlso ij = 0 Then
                            ij = ij + 1
                            ' Folder and name are joined with no separator added, so any separator
                            ' has to come from the folder value itself; for example, "inbox/" +
                            ' "a.pdf" gives "inbox/a.pdf".
                            FileName = File(cCurrFolder) + File(cName)
                            Dim bytes As Byte() = Encoding.GetEncoding(cUTF8).GetBytes(FileName)
                            FileName = Encoding.UTF8.GetString(bytes)

                            ' Whatever cCleanData matches is removed so that only base64 text
                            ' reaches FromBase64String. Any remaining invalid character raises
                            ' FormatException, which the Catch turns into a False return.
                            FileContents = Convert.FromBase64String(Regex.Replace(File(cInfo), cCleanData, String.Empty))
                            ' The Integer length is stored as text through implicit conversion;
                            ' for example, 2048 bytes gives "2048". GetSharedKey signs this value
                            ' as Content-Length, so it has to equal the number of bytes actually
                            ' sent.
                            FileContentsLength = FileContents.Length

                            ' On a failed upload the method returns at once. LastException stays
                            ' as CreateFileInAzureStorage set it, and Response holds the rejected
                            ' PUT.
                            If CreateFileInAzureStorage(Entity, Ret, FileContents, FileContentsLength, FileName, StorageAccount, StorageAccountKey, ContainerName, Response) Then
                                Ret.Success = True
                            Else
                                Ret.Success = False
                                Ret.LastException = Ret.LastException
                                Return False
                            End If

                            ' The link lets the analysis service read the blob without the account
                            ' key. GetSASToken makes it valid for one day from now, so the
                            ' analysis has to read the blob within that window.
                            SasUrl = String.Format(cUrlSas, StorageAccount, ContainerName, EscapeBlobName(FileName), GetSASToken(StorageAccountKey, StorageAccount, ContainerName, FileName))

                            ' IsBlank(ModelId) chooses the route: a blank id submits to the
                            ' generic read endpoint, and any other value submits to the
                            ' model-specific endpoint.
                            If Not IsBlank(ModelId) Then
                                If ReadDocumentWithModelId(Entity, Ret, AIApi, AISubscriptionKey, SasUrl, ModelId, Response) Then
                                    Ret.Success = True
                                Else
                                    Ret.Success = False
                                    Ret.LastException = Ret.LastException
                                    Return False
                                End If
                            Else
                                If ReadDocument(Entity, Ret, AIApi, AISubscriptionKey, SasUrl, Response) Then
                                    Ret.Success = True
                                Else
                                    Ret.Success = False
                                    Ret.LastException = Ret.LastException
                                    Return False
                                End If
                            End If
                        End If
                    Next

                    ' An empty array, or one whose entries are all blank, also ends here: Success
                    ' is True, nothing is uploaded, and Response is left as the caller passed it.
                    Ret.Success = True
                    Return True
                Else
                    Ret.Success = False
                    ' These Throw statements land in this method's own Catch, so the caller gets
                    ' False with the LocalizedException in Ret.LastException instead of an
                    ' exception.
                    Throw New LocalizedException(cMissingParameterFiles, LocalizedException.SeverityTypes.Err)
                End If
            Else
                Ret.Success = False
                Throw New LocalizedException(cMissingParameterSettingsAI, LocalizedException.SeverityTypes.Err)
            End If
        Catch ex As Exception
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs CreateAndReadDocument without a model id and, on success, puts the final analysis reply
    ''' into Ret.JSCode for the caller to send back.
    ''' </summary>
    Public Shared Function HelpDemo(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, Files As Object) As Boolean
        Dim Response As IRestResponse = Nothing
        ' cEmpty goes in as the model id; CreateAndReadDocument takes the ReadDocument branch
        ' whenever IsBlank reports it blank.
        Dim ModelId As Object = cEmpty

        Try
            If CreateAndReadDocument(Entity, Ret, Files, ModelId, Response) Then
                If Not IsBlank(Response) Then
                    ' SerializeObject on a String produces a quoted, escaped JSON string literal.
                    ' The analysis body is therefore embedded as text between cJsonResult and
                    ' cJsonClose, not as a nested object. Response is the last poll from
                    ' ReadDocument.
                    Ret.JSCode = cJsonResult + JsonConvert.SerializeObject(Response.Content) + cJsonClose
                End If
            Else
                Ret.Success = False
                Ret.LastException = Ret.LastException
                Return False
            End If

            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single HTTP path for the class. It builds one RestRequest, maps the verb, adds the caller's
    ''' headers and parameters, and returns whatever RestSharp reports.
    ''' </summary>
    Public Shared Function APIActions(API_URL As String, Headers As List(Of HeaderApi), Params As List(Of ParamApi), Optional MethodType As String = "GET") As IRestResponse
        Dim Client As New RestClient(API_URL)
        Dim Request As New RestRequest

        ' Each verb gets its own Content-Type: PUT sends octet-stream and every other verb sends
        ' cJson. An unrecognized MethodType falls through to GET. The blob methods sign the same
        ' content type they will send, so changing this mapping breaks their signatures.
        If MethodType = cPOST Then
            Request.Method = Method.POST
            Request.AddHeader(cContentType, cJson)
        ElseIf MethodType = cPUT Then
            Request.Method = Method.PUT
            Request.AddHeader(cContentType, cBinaryOctetStream)
        ElseIf MethodType = cHEAD Then
            Request.Method = Method.HEAD
            Request.AddHeader(cContentType, cJson)
        ElseIf MethodType = cDELETE Then
            Request.Method = Method.DELETE
            Request.AddHeader(cContentType, cJson)
        Else
            Request.Method = Method.GET
            Request.AddHeader(cContentType, cJson)
        End If

        ' Caller headers come after the Content-Type line, so they add to it rather than replace
        ' it.
        For Each header In Headers
            Request.AddHeader(header.Name, header.Value)
        Next

        If Params.ToString <> cEmptyParams Then
            For Each param In Params
                ' For a RequestBody parameter, RestSharp uses the parameter name as the body's
                ' content type. This is why the body parameters are named cJson and
                ' cBinaryOctetStream.
                If param.Name = cJson Then
                    Request.AddParameter(param.Name, param.Value, ParameterType.RequestBody)
                Else
                    If param.Name = cBinaryOctetStream Then
                        Request.AddParameter(param.Name, param.ValueBytes, ParameterType.RequestBody)
                    Else
                        ' Without a type, RestSharp treats the parameter as GetOrPost: it goes in
                        ' the query string for GET and in the form body for other verbs.
                        Request.AddParameter(param.Name, param.Value)
                    End If
                End If
            Next
        End If

        ' Execute does not throw on transport failures. It returns a response with status 0 and
        ' ErrorException set, so every caller decides success from StatusCode or from the response
        ' headers.
        Return Client.Execute(Request)
    End Function

    ''' <summary>
    ''' Submits the link to the generic read endpoint, then polls the operation address until the
    ''' status field reads succeeded or the retries run out.
    ''' </summary>
    Public Shared Function ReadDocument(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, EndPoint As String, SubscriptionKey As String, SasUrl As String, ByRef Response As IRestResponse) As Boolean
        Dim OperationLocation = cEmpty
        Dim Model As Object

        Dim Headers As New List(Of HeaderApi)
        Dim Header As HeaderApi
        Dim Params As New List(Of ParamApi)
        Dim Param As ParamApi
        Dim ParamsGet As New List(Of ParamApi)

        Dim Polls As Integer = 0

        Try
            Header = New HeaderApi With {.Name = cKey, .Value = SubscriptionKey}
            Headers.Add(Header)
            ' The JSON body is the SAS URL placed between cFirstQuoteMark and cLastQuoteMark, with
            ' each cQuoteMark inside the URL replaced by cDoublePercentage.
            Param = New ParamApi With {.Name = cJson, .Value = cFirstQuoteMark + Replace(SasUrl, cQuoteMark, cDoublePercentage) + cLastQuoteMark}
            Params.Add(Param)

            Response = APIActions(EndPoint + cApiVersionRead, Headers, Params, cPOST)
            ' The submission reply carries the operation address in a header. The scan keeps the
            ' last header whose name equals cOperationLocation. If none matches, the method fails
            ' with cInvoiceRecognizerFailed.
            For i As Integer = 0 To Response.Headers.Count - 1
                If Response.Headers(i).Name = cOperationLocation Then
                    OperationLocation = Response.Headers(i).Value
                End If
            Next

            If Not IsBlank(OperationLocation) Then
                Dim SettingsJ As New JsonSerializerSettings

                ' Polls reuse Headers, so every GET carries the subscription key. ParamsGet is
                ' empty, so the polls send no body.
                Response = APIActions(OperationLocation, Headers, ParamsGet, cGET)
                Model = JsonConvert.DeserializeObject(Response.Content, SettingsJ)

                ' At most one GET plus ten more, three seconds apart, which is about 30 seconds of
                ' sleep in total. The method returns True once the loop ends, whatever the last
                ' status was, so callers judge the result from Response.
                While Model(cAnalyzeResultStatus) <> cAnalyzeResultStatusSucceeded AndAlso Polls < 10
                    Polls = Polls + 1
                    System.Threading.Thread.Sleep(3000)

                    Response = APIActions(OperationLocation, Headers, ParamsGet, cGET)
                    Model = JsonConvert.DeserializeObject(Response.Content, SettingsJ)
                End While

                Ret.Success = True
                Return True
            Else
                Ret.LastException = New LocalizedException(cInvoiceRecognizerFailed, LocalizedException.SeverityTypes.Err)
                Ret.Success = False
            End If

            Return False
        Catch ex As Exception
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same submit-and-poll flow as ReadDocument, sent to the endpoint suffix
    ''' cApiVersionAnalyzeInvoices.
    ''' </summary>
    Public Shared Function ReadDocumentTypeInvoice(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, EndPoint As String, SubscriptionKey As String, SasUrl As String, ByRef Response As IRestResponse) As Boolean
        Dim OperationLocation = cEmpty
        Dim Model As Object

        Dim Headers As New List(Of HeaderApi)
        Dim Header As HeaderApi
        Dim Params As New List(Of ParamApi)
        Dim Param As ParamApi
        Dim ParamsGet As New List(Of ParamApi)

        Dim Polls As Integer = 0

        ' Set the client's subscription key and request URI.
        Try
            Header = New HeaderApi With {.Name = cKey, .Value = SubscriptionKey}
            Headers.Add(Header)
            Param = New ParamApi With {.Name = cJson, .Value = cFirstQuoteMark + Replace(SasUrl, cQuoteMark, cDoublePercentage) + cLastQuoteMark}
            Params.Add(Param)

            ' Only the route differs from ReadDocument. The header scan, polling bounds and
            ' results follow the same rules.
            Response = APIActions(EndPoint + cApiVersionAnalyzeInvoices, Headers, Params, cPOST)
            For i As Integer = 0 To Response.Headers.Count - 1
                If Response.Headers(i).Name = cOperationLocation Then
                    OperationLocation = Response.Headers(i).Value
                End If
            Next

            If Not IsBlank(OperationLocation) Then
                Dim SettingsJ As New JsonSerializerSettings

                Response = APIActions(OperationLocation, Headers, ParamsGet, cGET)
                Model = JsonConvert.DeserializeObject(Response.Content, SettingsJ)

                While Model(cAnalyzeResultStatus) <> cAnalyzeResultStatusSucceeded AndAlso Polls < 10
                    Polls = Polls + 1
                    System.Threading.Thread.Sleep(3000)

                    Response = APIActions(OperationLocation, Headers, ParamsGet, cGET)
                    Model = JsonConvert.DeserializeObject(Response.Content, SettingsJ)
                End While

                Ret.Success = True
                Return True
            Else
                Ret.LastException = New LocalizedException(cInvoiceRecognizerFailed, LocalizedException.SeverityTypes.Err)
                Ret.Success = False
            End If

            Return False
        Catch ex As Exception
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same submit-and-poll flow as ReadDocument, but sent to the route for a specific model.
    ''' </summary>
    Public Shared Function ReadDocumentWithModelId(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, EndPoint As String, SubscriptionKey As String, SasUrl As String, ModelId As String, ByRef Response As IRestResponse) As Boolean
        Dim OperationLocation = cEmpty
        Dim Model As Object

        Dim Headers As New List(Of HeaderApi)
        Dim Header As HeaderApi
        Dim Params As New List(Of ParamApi)
        Dim Param As ParamApi
        Dim ParamsGet As New List(Of ParamApi)

        Dim Polls As Integer = 0

        ' Set the client's subscription key and request URI.
        Try
            Header = New HeaderApi With {.Name = cKey, .Value = SubscriptionKey}
            Headers.Add(Header)
            Param = New ParamApi With {.Name = cJson, .Value = cFirstQuoteMark + Replace(SasUrl, cQuoteMark, cDoublePercentage) + cLastQuoteMark}
            Params.Add(Param)

            ' String.Format places ModelId into cApiVersionWithModelIdRead, so that format has to
            ' contain the placeholder for the id to reach the address.
            Response = APIActions(EndPoint + String.Format(cApiVersionWithModelIdRead, ModelId), Headers, Params, cPOST)
            For i As Integer = 0 To Response.Headers.Count - 1
                If Response.Headers(i).Name = cOperationLocation Then
                    OperationLocation = Response.Headers(i).Value
                End If
            Next

            If Not IsBlank(OperationLocation) Then
                Dim SettingsJ As New JsonSerializerSettings

                Response = APIActions(OperationLocation, Headers, ParamsGet, cGET)
                Model = JsonConvert.DeserializeObject(Response.Content, SettingsJ)

                ' The loop has the same bound as in ReadDocument: ten retries three seconds apart,
                ' and then True is returned whatever the last status was.
                While Model(cAnalyzeResultStatus) <> cAnalyzeResultStatusSucceeded AndAlso Polls < 10
                    Polls = Polls + 1
                    System.Threading.Thread.Sleep(3000)

                    Response = APIActions(OperationLocation, Headers, ParamsGet, cGET)
                    Model = JsonConvert.DeserializeObject(Response.Content, SettingsJ)
                End While

                Ret.Success = True
                Return True
            Else
                Ret.LastException = New LocalizedException(cInvoiceRecognizerFailed, LocalizedException.SeverityTypes.Err)
                Ret.Success = False
            End If

            Return False
        Catch ex As Exception
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts a training run for the documents at SasUrl, then polls the address returned by the
    ''' service.
    ''' </summary>
    Public Shared Function TrainModel(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, EndPoint As String, SubscriptionKey As String, SasUrl As String, ByRef Response As IRestResponse, Optional UseLabelFile As Boolean = False) As Boolean
        Dim OperationLocation = cEmpty
        Dim Model As Object

        Dim Headers As New List(Of HeaderApi)
        Dim Header As HeaderApi
        Dim Params As New List(Of ParamApi)
        Dim Param As ParamApi
        Dim ParamsGet As New List(Of ParamApi)

        Dim Polls As Integer = 0

        Try
            Header = New HeaderApi With {.Name = cKey, .Value = SubscriptionKey}
            Headers.Add(Header)
            ' With UseLabelFile, the body's closing text is cLabelPathSas instead of
            ' cLastQuoteMark, which adds the label setting to the same JSON body.
            If UseLabelFile Then
                Param = New ParamApi With {.Name = cJson, .Value = cFirstQuoteMark + Replace(SasUrl, cQuoteMark, cDoublePercentage) + cLabelPathSas}
            Else
                Param = New ParamApi With {.Name = cJson, .Value = cFirstQuoteMark + Replace(SasUrl, cQuoteMark, cDoublePercentage) + cLastQuoteMark}
            End If

            Params.Add(Param)

            Response = APIActions(EndPoint + cApiVersionTraining, Headers, Params, cPOST)
            For i As Integer = 0 To Response.Headers.Count - 1
                ' Training reports its address in the cLocation header, not the cOperationLocation
                ' header that the read methods use.
                If Response.Headers(i).Name = cLocation Then
                    OperationLocation = Response.Headers(i).Value
                End If
            Next

            If Not IsBlank(OperationLocation) Then
                Dim SettingsJ As New JsonSerializerSettings

                Response = APIActions(OperationLocation, Headers, ParamsGet, cGET)
                Model = JsonConvert.DeserializeObject(Response.Content, SettingsJ)

                ' Completion here is judged by HTTP 200 on the poll, not by a status field in the
                ' body. There are still at most ten retries three seconds apart.
                While Not Response.StatusCode = Net.HttpStatusCode.OK AndAlso Polls < 10
                    Polls = Polls + 1
                    System.Threading.Thread.Sleep(3000)

                    Response = APIActions(OperationLocation, Headers, ParamsGet, cGET)
                    Model = JsonConvert.DeserializeObject(Response.Content, SettingsJ)
                End While

                Ret.Success = True
                Return True
            Else
                Ret.LastException = New LocalizedException(cInvoiceRecognizerTrainingFailed, LocalizedException.SeverityTypes.Err)
                Ret.Success = False
            End If

            Return False
        Catch ex As Exception
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A single GET of the model list. Only HTTP 200 counts as success, and the list itself is read
    ''' from Response.Content.
    ''' </summary>
    Public Shared Function GetListOfModels(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, EndPoint As String, SubscriptionKey As String, ByRef Response As IRestResponse) As Boolean
        Dim Headers As New List(Of HeaderApi)
        Dim Params As New List(Of ParamApi)
        Dim Header As HeaderApi
        Dim ParamsEmpty As New List(Of ParamApi)

        Try
            Header = New HeaderApi With {.Name = cKey, .Value = SubscriptionKey}
            Headers.Add(Header)

            Response = APIActions(EndPoint + cApiVersionListModels, Headers, ParamsEmpty, cGET)

            If Response.StatusCode = Net.HttpStatusCode.OK Then
                Ret.Success = True
                Return True
            Else
                Ret.LastException = New LocalizedException(cInvoiceRecognizerTrainModelsFailed, LocalizedException.SeverityTypes.Err)
                Ret.Success = False
            End If

            Return False
        Catch ex As Exception
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes FileContents as a blob with a Shared Key signed PUT. It succeeds only when storage
    ''' answers Created.
    ''' </summary>
    Public Shared Function CreateFileInAzureStorage(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, FileContents As Byte(), FileContentsLength As String, FileName As String, StorageName As String, StorageKey As String, ContainerName As String, ByRef Response As IRestResponse) As Boolean
        Dim Now As DateTime = DateTime.UtcNow

        Dim Headers As New List(Of HeaderApi)
        Dim Header As HeaderApi
        Dim Params As New List(Of ParamApi)
        Dim Param As ParamApi
        ' The escaped name is used in the request address. With cQuoteMark replaced, it also goes
        ' into the signed canonical resource, and the two have to name the same blob.
        Dim EscapedFileName As String = EscapeBlobName(FileName)

        Try
            Dim BlobType = cBlobType
            ' The "R" format gives RFC 1123 text from the UTC clock. The one DateHeader string is
            ' both sent and signed, because a second clock read could differ and cause the
            ' signature to be rejected.
            Dim DateHeader = Now.ToString("R")
            Dim VersionHeader = cBlobVersion

            Dim UrlResource As String = String.Format(cBlobPutResourceURL, StorageName, ContainerName, Replace(EscapedFileName, cQuoteMark, cDoublePercentage))
            ' The signed header resource is built from the same blob type, date and version values
            ' that are sent as headers below, in the order cBlobWriteHeaderResource sets.
            Dim HeaderResource As String = String.Format(cBlobWriteHeaderResource, BlobType, DateHeader, VersionHeader)
            Header = New HeaderApi With {.Name = cBlobTypeHeader, .Value = BlobType}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cBlobDateHeader, .Value = DateHeader}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cBlobVersionHeader, .Value = VersionHeader}
            Headers.Add(Header)

            Header = New HeaderApi With {.Name = cBlobContentTypeHeader, .Value = cBinaryOctetStream}
            Headers.Add(Header)
            ' The signature covers the PUT verb, the byte count and octet-stream, which is exactly
            ' what APIActions sends for PUT. A change to any of them has to be mirrored here.
            Header = New HeaderApi With {.Name = cAuthorization, .Value = String.Format(cSignedContentToAuthorization, StorageName, GetSharedKey(StorageKey, cPUT, FileContentsLength, cBinaryOctetStream, HeaderResource, UrlResource))}
            Headers.Add(Header)

            ' Named cBinaryOctetStream, so APIActions sends the bytes as the raw body.
            Param = New ParamApi With {.Name = cBinaryOctetStream, .ValueBytes = FileContents}
            Params.Add(Param)

            Response = APIActions(String.Format(cBlobCreateCommand, StorageName, ContainerName, EscapedFileName), Headers, Params, cPUT)

            ' Both checks must pass: the status has to be Created, and its enum name has to equal
            ' cBlobUploadResponseCall.
            If Response.StatusCode = Net.HttpStatusCode.Created Then
                If Response.StatusCode.ToString = cBlobUploadResponseCall Then
                    Ret.Success = True
                    Return True
                End If
            End If

            ' The failure message ends with the escaped blob name, so it names the exact address
            ' that was written.
            Ret.LastException = New LocalizedException(cBlobNoCreatedFiled + EscapedFileName, LocalizedException.SeverityTypes.Err)
            Ret.Success = False
            Return False
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one blob with a Shared Key signed DELETE. The snapshots option is both sent and
    ''' signed.
    ''' </summary>
    Public Shared Function DeleteFileInAzureStorage(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, StorageName As String, StorageKey As String, ContainerName As String, FileName As String, ByRef Response As IRestResponse) As Boolean
        Dim Now As DateTime = DateTime.UtcNow

        Dim Headers As New List(Of HeaderApi)
        Dim Header As HeaderApi
        Dim Params As New List(Of ParamApi)
        Dim EscapedFileName As String = EscapeBlobName(FileName)

        Try
            Dim DateHeader = Now.ToString("R")
            Dim VersionHeader = cBlobVersion

            Dim UrlResource As String = String.Format(cBlobPutResourceURL, StorageName, ContainerName, Replace(EscapedFileName, cQuoteMark, cDoublePercentage))
            ' cBlobDeleteSnapshotsOption appears both here in the signed header resource and in
            ' the header added below. The two must stay identical.
            Dim HeaderResource As String = String.Format(cBlobDeleteHeaderResource, DateHeader, cBlobDeleteSnapshotsOption, VersionHeader)
            Header = New HeaderApi With {.Name = cBlobDateHeader, .Value = DateHeader}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cBlobVersionHeader, .Value = VersionHeader}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cBlobDeleteSnapshots, .Value = cBlobDeleteSnapshotsOption}
            Headers.Add(Header)
            ' Content length is signed as cEmpty and content type as cJson, which matches the
            ' bodyless DELETE that APIActions sends with a cJson Content-Type.
            Header = New HeaderApi With {.Name = cAuthorization, .Value = String.Format(cSignedContentToAuthorization, StorageName, GetSharedKey(StorageKey, cDELETE, cEmpty, cJson, HeaderResource, UrlResource))}
            Headers.Add(Header)

            Response = APIActions(String.Format(cBlobCreateCommand, StorageName, ContainerName, EscapedFileName), Headers, Params, cDELETE)

            ' Only 202 Accepted, with its enum name equal to cBlobDeleteResponseCall, counts as a
            ' completed delete.
            If Response.StatusCode = Net.HttpStatusCode.Accepted Then
                If Response.StatusCode.ToString = cBlobDeleteResponseCall Then
                    Ret.Success = True
                    Return True
                End If
            End If

            Ret.LastException = New LocalizedException(cBlobNoDeletedFiled + EscapedFileName, LocalizedException.SeverityTypes.Err)
            Ret.Success = False
            Return False
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the blobs of one container with a signed GET. The listing is read from
    ''' Response.Content.
    ''' </summary>
    Public Shared Function GetFilesOfAzureStorage(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, StorageName As String, StorageKey As String, ContainerName As String, ByRef Response As IRestResponse) As Boolean
        Dim Now As DateTime = DateTime.UtcNow

        Dim Headers As New List(Of HeaderApi)
        Dim Header As HeaderApi
        Dim Params As New List(Of ParamApi)

        Try
            Dim DateHeader = Now.ToString("R")
            Dim VersionHeader = cBlobVersion

            ' The canonical resource is the container path plus cSlashAndUrlContent, which carries
            ' the listing query into the signature.
            Dim UrlResource As String = String.Format(cBlobGetList, StorageName, ContainerName) + cSlashAndUrlContent
            Dim HeaderResource As String = String.Format(cBlobGetListHeaderResource, DateHeader, VersionHeader)
            Header = New HeaderApi With {.Name = cBlobDateHeader, .Value = DateHeader}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cBlobVersionHeader, .Value = VersionHeader}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cAuthorization, .Value = String.Format(cSignedContentToAuthorization, StorageName, GetSharedKey(StorageKey, cGET, cEmpty, cJson, HeaderResource, UrlResource))}
            Headers.Add(Header)

            Response = APIActions(String.Format(cBlobListCommand, StorageName, ContainerName), Headers, Params, cGET)

            ' Any status other than 200 is reported with cMissingParameterFiles.
            If Response.StatusCode = Net.HttpStatusCode.OK Then 'Check if list response OK
                Ret.Success = True
                Return True
            End If

            Ret.LastException = New LocalizedException(cMissingParameterFiles, LocalizedException.SeverityTypes.Err)
            Ret.Success = False
            Return False
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the containers of the account with a signed GET. Success requires HTTP 200.
    ''' </summary>
    Public Shared Function GetContainersOfAzureStorage(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, StorageName As String, StorageKey As String, ByRef Response As IRestResponse) As Boolean
        Dim Now As DateTime = DateTime.UtcNow

        Dim Headers As New List(Of HeaderApi)
        Dim Header As HeaderApi
        Dim Params As New List(Of ParamApi)

        Try
            Dim DateHeader = Now.ToString("R")
            Dim VersionHeader = cBlobVersion

            ' Same pattern as the blob listing, using the account path plus
            ' cSlashAndUrlContainerList as the canonical resource.
            Dim UrlResource As String = String.Format(cBlobGetContainers, StorageName) + cSlashAndUrlContainerList
            Dim HeaderResource As String = String.Format(cBlobGetListHeaderResource, DateHeader, VersionHeader)
            Header = New HeaderApi With {.Name = cBlobDateHeader, .Value = DateHeader}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cBlobVersionHeader, .Value = VersionHeader}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cAuthorization, .Value = String.Format(cSignedContentToAuthorization, StorageName, GetSharedKey(StorageKey, cGET, cEmpty, cJson, HeaderResource, UrlResource))}
            Headers.Add(Header)

            Response = APIActions(String.Format(cBlobContainerListCommand, StorageName), Headers, Params, cGET)

            If Response.StatusCode = Net.HttpStatusCode.OK Then 'Check if list response OK
                Ret.Success = True
                Return True
            End If

            Ret.LastException = New LocalizedException(cBlobContainerAccountListFailed, LocalizedException.SeverityTypes.Err)
            Ret.Success = False
            Return False
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks for a blob, or reads it, with a Shared Key signed request. Only HTTP 200 counts as
    ''' success.
    ''' </summary>
    Public Shared Function GetFileOfAzureStorage(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, StorageName As String, StorageKey As String, ContainerName As String, BlobName As String, ByRef Response As IRestResponse, Optional BlobData As Boolean = False) As Boolean
        Dim Now As DateTime = DateTime.UtcNow

        Dim Headers As New List(Of HeaderApi)
        Dim Header As HeaderApi
        Dim Params As New List(Of ParamApi)
        ' BlobData picks GET, which returns the content, or HEAD, which returns properties only.
        ' The same verb is both signed and sent.
        Dim MethodCall As String = (If(BlobData, cGET, cHEAD))

        Try
            ' The name is escaped once and then used in both the signed resource and the address.
            BlobName = EscapeBlobName(BlobName)
            Dim BlobType = cBlobType
            Dim DateHeader = Now.ToString("R")
            Dim VersionHeader = cBlobVersion

            Dim UrlResource As String = String.Format(cBlobPutResourceURL, StorageName, ContainerName, Replace(BlobName, cQuoteMark, cDoublePercentage))
            Dim HeaderResource As String = String.Format(cBlobWriteHeaderResource, BlobType, DateHeader, VersionHeader)
            Header = New HeaderApi With {.Name = cBlobTypeHeader, .Value = BlobType}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cBlobDateHeader, .Value = DateHeader}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cBlobVersionHeader, .Value = VersionHeader}
            Headers.Add(Header)
            Header = New HeaderApi With {.Name = cAuthorization, .Value = String.Format(cSignedContentToAuthorization, StorageName, GetSharedKey(StorageKey, MethodCall, cEmpty, cJson, HeaderResource, UrlResource))}
            Headers.Add(Header)

            Response = APIActions(String.Format(cBlobCreateCommand, StorageName, ContainerName, BlobName), Headers, Params, MethodCall)

            ' A 200 reply means the blob exists. With HEAD the reply carries only headers; with
            ' GET the content is in Response.Content.
            If Response.StatusCode = Net.HttpStatusCode.OK Then 'Check if file already exists
                Ret.Success = True
                Return True
            End If

            Ret.LastException = New LocalizedException(cBlobGetFileFailed, LocalizedException.SeverityTypes.Err)
            Ret.Success = False
            Return False
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the string to sign with GetSignFormat, signs it with HMAC-SHA256 using the
    ''' base64-decoded account key, and returns the base64 signature that callers place into
    ''' cSignedContentToAuthorization.
    ''' </summary>
    Public Shared Function GetSharedKey(StorageKey As String, Method As String, ContentLength As String, ContentType As String, HeaderResource As String, UrlResource As String) As String
        Dim SignContent As String = GetSignFormat(Method, ContentLength, ContentType, HeaderResource, UrlResource)
        ' A key that is not valid base64 throws FormatException here. Each caller's Catch turns it
        ' into a False return.
        Dim keyByte As Byte() = Convert.FromBase64String(StorageKey)
        Dim messageBytes As Byte() = Encoding.UTF8.GetBytes(SignContent)

        Return Convert.ToBase64String((New HMACSHA256 With {.Key = keyByte}).ComputeHash(messageBytes))
    End Function

    ''' <summary>
    ''' Lays out the Shared Key string to sign: verb, cSignFirstNewLines, content length, an empty
    ''' field, content type, six more empty fields, the header resource, and the URL resource.
    ''' </summary>
    Public Shared Function GetSignFormat(Method As String, ContentLength As Object, ContentType As Object, HeaderResource As String, UrlResource As String) As String
        ' Blank content length, content type or header resource become cEmpty, so their lines stay
        ' in place with no value. The seven cNEWLINE after content type hold the empty fields that
        ' come before the header resource.
        Return Method + cSignFirstNewLines & If(IsBlank(ContentLength), cEmpty, ContentLength) & cNEWLINE _
                                      & cNEWLINE _
                                      & If(IsBlank(ContentType), cEmpty, ContentType) & cNEWLINE _
                                      & cNEWLINE _
                                      & cNEWLINE _
                                      & cNEWLINE _
                                      & cNEWLINE _
                                      & cNEWLINE _
                                      & cNEWLINE _
                                      & (If(IsBlank(HeaderResource), cEmpty, HeaderResource)) & cNEWLINE _
                                      & UrlResource
    End Function

    ''' <summary>
    ''' The blob name as the address and the signed resource carry it: escaped, with the folder
    ''' separators kept.
    ''' </summary>
    Private Shared Function EscapeBlobName(Name As String) As String
        ' For example, "inbox/My File.pdf" becomes "inbox/My%20File.pdf". EscapeDataString also
        ' escapes "/" as "%2F", and the Replace turns it back into "/".
        Return Uri.EscapeDataString(Name).Replace("%2F", "/")
    End Function

    ''' <summary>
    ''' The link reads this one blob from now until one day later, in UTC formatted by
    ''' cBlobPutResourceDateTimeFormat, and is signed with the account key (cBlobSASStringToSign).
    ''' Analysis has to read the blob inside that window.
    ''' </summary>
    Public Shared Function GetSASToken(StorageKey As String, StorageAccount As String, ContainerName As String, BlobName As String) As String
        ' Start and expiry come from two separate clock reads, so the window is one day give or
        ' take the time between them.
        Dim BlobStartTime As String = DateTime.UtcNow.ToString(cBlobPutResourceDateTimeFormat)
        Dim BlobExpiryTime As String = DateTime.UtcNow.AddDays(1).ToString(cBlobPutResourceDateTimeFormat)
        Dim VersionHeader As String = cBlobVersion
        Dim SignContent As String = String.Format(cBlobSASStringToSign, BlobStartTime, BlobExpiryTime, StorageAccount, ContainerName, BlobName, VersionHeader)
        ' The signature is computed the same way as in GetSharedKey, over cBlobSASStringToSign
        ' instead of a request layout.
        Dim Signature As String = Convert.ToBase64String((New HMACSHA256 With {.Key = Convert.FromBase64String(StorageKey)}).ComputeHash(Encoding.UTF8.GetBytes(SignContent)))

        ' The base64 signature can contain "+", "/" and "=", so it is escaped before it goes into
        ' the query string.
        Return String.Format(cBlobSASTokenReturn, BlobStartTime, BlobExpiryTime, VersionHeader, Uri.EscapeDataString(Signature))
    End Function

End Class
