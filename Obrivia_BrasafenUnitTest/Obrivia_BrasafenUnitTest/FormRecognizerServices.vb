Imports System.Configuration
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OBRIVIA
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General
Imports RestSharp
Namespace Obrivia_BrasafenUnitTest
''' <summary>Form recognition and blob storage against the stand-ins stubs/FormRecognizer and stubs/BlobStorage.</summary>
<TestClass>
Public Class FormRecognizerServices
    Inherits Testing.UnitTest
    ''' <summary>
    ''' Reads one appSettings value by key. MSTest builds a new class instance for each test method,
    ''' so the fields below are read from the configuration again for every test.
    ''' </summary>
    Private Shared ReadOnly S As Func(Of String, String) = Function(k) ConfigurationManager.AppSettings(k)
    ''' <summary>
    ''' Storage account, storage key and container sign and address every blob call. The AI URL and
    ''' subscription key are passed to the training, model-list and invoice calls.
    ''' </summary>
    Private ReadOnly Acct = S("AZURE_STORAGE_NAME"), Key = S("AZURE_STORAGE_KEY"), Cont = S("AZURE_CONTAINER"), Api = S("AI_API_URL"), AiKey = S("AI_API_SUBSCRIPTION_KEY")
    ''' <summary>
    ''' R receives the response of the latest FormRecognizer call, and P collects its exception.
    ''' Both are shared by every call in a test, so a LastException assertion has to come straight
    ''' after the call that failed.
    ''' </summary>
    Private R As IRestResponse, P As New ProcessManager.ProcessHelper(Nothing)

    Private Function Run(name As String, ParamArray kv() As Object) As ProcessManager.ProcessHelper
        ' Pairs the ParamArray as key, value, key, value. Integer division drops an odd trailing
        ' element, so ("Files", json, "ModelId", "x") gives two pairs. The process runs with no
        ' entity.
        Return New ProcessManager(name, _conftoken).Run(Nothing, Enumerable.Range(0, kv.Length \ 2).Select(Function(i) New KeyValuePairs(kv(2 * i), kv(2 * i + 1))).ToArray())
    End Function

    ''' <summary>The page's Files JSON: per name and text an entry in folder "t/" holding the text as a data URL.</summary>
    Private Shared Function Files(ParamArray nt() As String) As String
        ' Each name/text pair becomes one object. For example, ("a", "x") gives {folder "t/", name
        ' "a", info "data:text/plain;base64,eA=="}, and the whole list is serialized as a JSON
        ' array.
        Return JsonConvert.SerializeObject(Enumerable.Range(0, nt.Length \ 2).Select(Function(i) New Dictionary(Of String, String) From {
            {cCurrFolder, "t/"}, {cName, nt(2 * i)}, {cInfo, "data:text/plain;base64," & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(nt(2 * i + 1)))}}))
    End Function

    ''' <summary>Stores a blob; returns its link as CreateAndReadDocument makes it.</summary>
    Private Function Put(n As String, t As String) As String
        Dim b = Text.Encoding.UTF8.GetBytes(t)
        ' The creation result is asserted here, so every test that stores a blob through Put fails
        ' at this point if the upload is refused.
        Assert.IsTrue(FormRecognizer.CreateFileInAzureStorage(Nothing, P, b, b.Length, n, Acct, Key, Cont, R))
        ' The link is built from cUrlSas with account, container, blob name and a SAS token for
        ' that blob, so the service reads the blob that was just stored.
        Return String.Format(cUrlSas, Acct, Cont, n, FormRecognizer.GetSASToken(Key, Acct, Cont, n))
    End Function

    ''' <summary>The blob's content (GET), Nothing when it can't be had.</summary>
    Private Function Blob(n As String) As String
        ' R.Content is read only when the call reports success. The trailing True is what makes
        ' the body come back; BlobStorageCalls shows the same call without it returning empty
        ' content.
        Return If(FormRecognizer.GetFileOfAzureStorage(Nothing, P, Acct, Key, Cont, n, R, True), R.Content, Nothing)
    End Function

    Private Function Delete(n As String) As Boolean
        ' Returns False rather than throwing when the blob is already gone, so the Finally blocks
        ' can call it whether or not the test got as far as storing.
        Return FormRecognizer.DeleteFileInAzureStorage(Nothing, P, Acct, Key, Cont, n, R)
    End Function

    <TestMethod> Public Sub HelpDemoReadsTheFirstFile()
        ' The space and '#' check that HelpDemo carries such a name through to the stored blob
        ' "t/" & a.
        Dim a = Guid.NewGuid().ToString("N") & " #1.txt" ' a space and a reserved character
        Try
            ' Two files are sent: a, and "b" & a. Only the first is expected to be read and
            ' stored.
            Dim ph = Run("FormRecognizer.HelpDemo", "Files", Files(a, "Total: 12" & vbLf & "Thanks", "b" & a, "Other"))
            Assert.IsTrue(ph.Success)
            ' Takes the text between the cJsonResult prefix and the cJsonClose suffix. The next
            ' assertion checks that JSCode really starts and ends with them, which Substring alone
            ' does not prove.
            Dim js = ph.JSCode.Substring(cJsonResult.Length, ph.JSCode.Length - cJsonResult.Length - cJsonClose.Length)
            Assert.AreEqual(cJsonResult & js & cJsonClose, ph.JSCode)
            ' The middle part is a JSON string literal whose value is itself JSON, so it is
            ' deserialized to String first and then parsed.
            Dim res = JToken.Parse(JsonConvert.DeserializeObject(Of String)(js))
            ' The two read lines come from the text split at vbLf, giving "Total: 12" and
            ' "Thanks".
            Assert.AreEqual("succeeded|Total: 12,Thanks", res("status").ToString() & "|" & String.Join(",", res.SelectTokens("analyzeResult.readResults[0].lines[*].text")))
            ' Only the first file is stored.
            Assert.AreEqual("Total: 12" & vbLf & "Thanks|", Blob("t/" & a) & "|" & Blob("t/b" & a))
        Finally
            ' Only the first blob is removed, because the second is asserted never to have been
            ' stored.
            Delete("t/" & a)
        End Try
    End Sub

    <TestMethod> Public Sub TrainListAndReadWithModel()
        ' ids keeps both trained model ids, so the list check and the read below can find them.
        Dim a = Guid.NewGuid().ToString("N"), ids As New List(Of String)
        Try
            Dim sas = Put("t/" & a & ".txt", "InvoiceId: 7" & vbLf & "Total: 5")
            ' Trains twice from the same link: first without labels, then with them.
            For Each lab In {False, True}
                Assert.IsTrue(FormRecognizer.TrainModel(Nothing, P, Api, AiKey, sas, R, lab))
                Dim m = JToken.Parse(R.Content)
                ' The id of each model is read from modelInfo.modelId in the training response.
                ids.Add(m("modelInfo")("modelId").ToString())
                ' With the label file the fields it learned, without it the keys it found.
                Assert.AreEqual("InvoiceId,Total", String.Join(",", m.SelectTokens(If(lab, "trainResult.fields[*].fieldName", "keys.clusters['0'][*]"))))
            Next
            Assert.IsTrue(FormRecognizer.GetListOfModels(Nothing, P, Api, AiKey, R))
            ' The list may hold models from elsewhere, so only the two ids trained here are
            ' counted.
            Assert.AreEqual(2, JToken.Parse(R.Content)("modelList").Where(Function(x) ids.Contains(x("modelId").ToString())).Count())
            ' Reads a new file with the first model. CreateAndReadDocument stores the file under
            ' "t/", which the next assertion reads back.
            Dim ph = Run("FormRecognizer.CreateAndReadDocument", "Files", Files(a & "d.txt", "Total: 9"), "ModelId", ids(0))
            Assert.IsTrue(ph.Success)
            Assert.AreEqual("Total: 9", Blob("t/" & a & "d.txt"))
            ' A ModelId the service doesn't know: the custom-model path is taken and fails.
            Assert.AreEqual(cInvoiceRecognizerFailed, Run("FormRecognizer.CreateAndReadDocument", "Files", Files(a & "d.txt", "x"), "ModelId", "none").LastException.Message)
        Finally
            ' Both blobs are deleted: the training source and the one CreateAndReadDocument
            ' stored.
            Delete("t/" & a & ".txt") : Delete("t/" & a & "d.txt")
        End Try
    End Sub

    <TestMethod> Public Sub InvoiceFields()
        Dim n = "t/" & Guid.NewGuid().ToString("N") & ".txt"
        Try
            ' Put stores the invoice text and returns its signed link, which the prebuilt invoice
            ' read takes as its source.
            Assert.IsTrue(FormRecognizer.ReadDocumentTypeInvoice(Nothing, P, Api, AiKey, Put(n, "InvoiceId: A-7" & vbLf & "InvoiceTotal: 12.50" & vbLf & "Thanks"), R))
            Dim d = JToken.Parse(R.Content)("analyzeResult")("documentResults")(0)
            ' The trailing "Thanks" line is not a field, so only InvoiceId and InvoiceTotal are
            ' counted, giving 2.
            Assert.AreEqual("prebuilt:invoice|A-7|12.50|2", d("docType").ToString() & "|" & d("fields")("InvoiceId")("valueString").ToString() & "|" & d("fields")("InvoiceTotal")("valueString").ToString() & "|" & d("fields").Count())
            ' A link to no document.
            Assert.IsFalse(FormRecognizer.ReadDocumentTypeInvoice(Nothing, P, Api, AiKey, String.Format(cUrlSas, Acct, Cont, "t/none", ""), R))
            ' The failed read leaves its exception on the shared helper P.
            Assert.AreEqual(cInvoiceRecognizerFailed, P.LastException.Message)
        Finally
            Delete(n)
        End Try
    End Sub

    <TestMethod> Public Sub BlobStorageCalls()
        ' k2 is a well-formed base64 key that differs from the configured one, so requests signed
        ' with it must be rejected.
        Dim n = "t/" & Guid.NewGuid().ToString("N") & ".txt", k2 = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("other key"))
        Try
            Put(n, "abc")
            ' The container listing is XML, and the new blob appears as a Name element.
            Assert.IsTrue(FormRecognizer.GetFilesOfAzureStorage(Nothing, P, Acct, Key, Cont, R) AndAlso R.Content.Contains("<Name>" & n & "</Name>"))
            Assert.IsTrue(FormRecognizer.GetContainersOfAzureStorage(Nothing, P, Acct, Key, R) AndAlso R.Content.Contains("<Name>" & Cont & "</Name>"))
            ' Without the trailing True the call still succeeds, but no body is returned.
            Assert.IsTrue(FormRecognizer.GetFileOfAzureStorage(Nothing, P, Acct, Key, Cont, n, R) AndAlso R.Content = "")
            Assert.AreEqual("abc", Blob(n))
            Assert.IsTrue(Delete(n))
            ' Once the blob is deleted, Blob gets a failed call and returns Nothing.
            Assert.IsNull(Blob(n))
            Assert.AreEqual(cBlobGetFileFailed, P.LastException.Message)
            Assert.IsFalse(Delete(n))
            ' The message for a failed delete has the blob name appended to cBlobNoDeletedFiled.
            Assert.AreEqual(cBlobNoDeletedFiled & n, P.LastException.Message)
            ' Signed with another key, or for a container that isn't there.
            Assert.IsFalse(FormRecognizer.CreateFileInAzureStorage(Nothing, P, {1}, "1", n, Acct, k2, Cont, R))
            ' As with deletion, the creation failure message ends with the blob name.
            Assert.AreEqual(cBlobNoCreatedFiled & n, P.LastException.Message)
            Assert.IsFalse(FormRecognizer.GetContainersOfAzureStorage(Nothing, P, Acct, k2, R))
            Assert.AreEqual(cBlobContainerAccountListFailed, P.LastException.Message)
            ' An unknown container makes the listing fail with cMissingParameterFiles.
            Assert.IsFalse(FormRecognizer.GetFilesOfAzureStorage(Nothing, P, Acct, Key, "none", R))
            Assert.AreEqual(cMissingParameterFiles, P.LastException.Message)
        Finally
            ' Runs even when the blob was deleted above; it then just returns False.
            Delete(n)
        End Try
    End Sub

    ''' <summary>
    ''' Runs inside a second AppDomain through DoCallBack. It is Shared so the delegate carries no
    ''' test instance across. The outcome comes back as "Success|message" through the domain's
    ''' SetData.
    ''' </summary>
    Private Shared Sub NoSettings()
        Dim ph As New ProcessManager.ProcessHelper(Nothing)
        ' HelpDemo is called directly, without ProcessManager, so only the configuration of the
        ' new domain is in play.
        FormRecognizer.HelpDemo(Nothing, ph, Files("x.txt", "x"))
        AppDomain.CurrentDomain.SetData("m", ph.Success & "|" & ph.LastException.Message)
    End Sub

    <TestMethod> Public Sub MissingSettingsFilesOrService()
        ' An empty Files value is refused before any storage call is made.
        Assert.AreEqual(cMissingParameterFiles, Run("FormRecognizer.HelpDemo", "Files", "").LastException.Message)
        ' Settings missing: HelpDemo in an AppDomain whose configuration file has none.
        Dim cfg = IO.Path.GetTempFileName()
        ' A configuration with no appSettings, so every setting HelpDemo reads in the new domain
        ' is missing.
        IO.File.WriteAllText(cfg, "<configuration />")
        ' ApplicationBase points at the test assembly's folder so the new domain can load this
        ' assembly and its references, while ConfigurationFile points at the empty file.
        Dim d = AppDomain.CreateDomain("NoSettings", Nothing, New AppDomainSetup With {.ApplicationBase = IO.Path.GetDirectoryName(GetType(FormRecognizerServices).Assembly.Location), .ConfigurationFile = cfg})
        Try
            d.DoCallBack(AddressOf NoSettings)
            ' HelpDemo fails and reports cMissingParameterSettingsAI.
            Assert.AreEqual("False|" & cMissingParameterSettingsAI, d.GetData("m"))
        Finally
            ' The domain is unloaded before its configuration file is deleted.
            AppDomain.Unload(d) : IO.File.Delete(cfg)
        End Try
        ' Training from a link to no document; the model list with a wrong subscription key.
        Assert.IsFalse(FormRecognizer.TrainModel(Nothing, P, Api, AiKey, String.Format(cUrlSas, Acct, Cont, "t/none", ""), R))
        ' Training from a link to a blob that does not exist fails with
        ' cInvoiceRecognizerTrainingFailed.
        Assert.AreEqual(cInvoiceRecognizerTrainingFailed, P.LastException.Message)
        ' A wrong subscription key makes the model list fail.
        Assert.IsFalse(FormRecognizer.GetListOfModels(Nothing, P, Api, "wrong", R))
        Assert.AreEqual(cInvoiceRecognizerTrainModelsFailed, P.LastException.Message)
    End Sub
End Class
End Namespace
