' Cancels or rejects one employee's subscription to a health surveillance, found by surveillance
' id and employee id. Both methods first load the matching emp_Health_Surveillances_Employee
' record through the data connection to get its RegId, then change the data store through stored
' procedures. Cancelling also removes documents linked to that record in the configuration
' database. Rejecting records a result and attaches files decoded from a JSON array. Each method
' opens one data and one configuration DataManager, reports its outcome through Ret, and closes
' both in Finally.
Imports OBRIVIA.UI
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Utilities
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Localization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json


Public Class Emp_Health_Surveillances

    ''' <summary>
    ''' Linked documents are removed before pEmp_cancelSubscription_Surveillance runs, so they are
    ''' gone even if the procedure then fails. Any failure returns False with Ret.LastException set.
    ''' </summary>
    Public Shared Function CancelSubscriptionEmployee(ByVal Entity As EntityObject, ByVal SurveillanceId As Integer, ByVal EmployeeId As Integer, ByVal Ret As ProcessHelper) As Boolean
        Dim DmData As DataManager = New DataManager("DataConnectionString")
        Dim DmConf As DataManager = New DataManager("ConfConnectionString")
        Try

            Dim _EntityResult As EntityObject = New EntityObject("emp_Health_Surveillances_Employee", String.Format("Health_Surveillances_Employees.SurveillanceId={0} AND Health_Surveillances_Employees.EmployeeId={1}", SurveillanceId, EmployeeId), Ret.ConfToken, DmData)

            ' RegId is matched as a string in Documents_Objects. Single quotes are doubled so the
            ' value fits inside the SQL literal.
            Dim Dt As DataTable = DmConf.DataTable(String.Format("SELECT DocGuid, ObjectName, ObjectId FROM Documents_Objects WHERE ObjectName='emp_Health_Surveillances_Employee' AND ObjectId='{0}'", _EntityResult("RegId").ToString.Replace("'", "''")))
            For Each dr As DataRow In Dt.Rows
                DocumentManager.RemoveDocument(dr("DocGuid").ToString, dr("ObjectName").ToString, dr("ObjectId").ToString)
            Next

            Dim BaseCol As New General.BaseCollection
            BaseCol.Add("SurveillanceId", SurveillanceId)
            BaseCol.Add("EmployeeId", EmployeeId)

            If Not DmData.ExecuteStored("pEmp_cancelSubscription_Surveillance", BaseCol) Then
                Ret.LastException = New Exception(DmData.LastException.Message)
                Return False
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If Not DmData Is Nothing Then
                DmData.Close()
                DmData = Nothing
            End If
            If Not DmConf Is Nothing Then
                DmConf.Close()
                DmConf = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Docs is JSON text for an array of objects with name, extension and base64 fields. A blank
    ''' Docs skips attachment entirely. The result row is written before any upload, so it stays if
    ''' an upload throws.
    ''' </summary>
    Public Shared Function RejectSubscriptionEmployee(ByVal Entity As EntityObject, ByVal SurveillanceId As Integer, ByVal EmployeeId As Integer, ByVal Docs As Object, ByVal Ret As ProcessHelper) As Boolean
        Dim DmData As DataManager = New DataManager("DataConnectionString")
        Dim DmConf As DataManager = New DataManager("ConfConnectionString")
        Try

            Dim _EntityResult As EntityObject = New EntityObject("emp_Health_Surveillances_Employee", String.Format("Health_Surveillances_Employees.SurveillanceId={0} AND Health_Surveillances_Employees.EmployeeId={1}", SurveillanceId, EmployeeId), Ret.ConfToken, DmData)

            Dim RegId As String = _EntityResult("RegId").ToString()

            Dim BaseColRes As New General.BaseCollection
            BaseColRes.Add("ResultId", -1)
            BaseColRes.Add("RegId", RegId)

            ' The fixed ResultId -1 is sent with the record's RegId to the result procedure. Its
            ' failure stops the method before any document is stored.
            If Not DmData.ExecuteStored("pEmp_surveillance_employee_result", BaseColRes) Then
                Ret.LastException = New Exception(DmData.LastException.Message)
                Return False
            End If

            If General.Util.IsBlank(Docs) = False Then
                Dim dyDocs As Object
                ' Without a target type, the parse yields JSON tokens. The loop and the doc("...")
                ' lookups on them are late-bound.
                dyDocs = JsonConvert.DeserializeObject(Docs)
                For Each doc In dyDocs
                    If General.Util.IsBlank(doc) = True Then
                        Continue For
                    End If
                    ' The stored file name joins name and extension: "report" and ".pdf" give
                    ' "report.pdf". The UTF-8 round trip that follows returns the same text.
                    Dim content As String = doc("name") + doc("extension")
                    Dim contentBytes As Byte() = Encoding.UTF8.GetBytes(content)
                    content = Encoding.UTF8.GetString(contentBytes)
                    ' Removes a data-URL prefix such as "data:application/pdf;base64," (media
                    ' types may hold digits, dots and plus signs) so only the Base64 payload is
                    ' stored. A value without that prefix passes unchanged.
                    Dim base64 As String = Regex.Replace(doc("base64"), "^data:[a-zA-Z0-9\-.+]+\/[a-zA-Z0-9\-.+]+;base64,", String.Empty)
                    ' Each file is attached to the surveillance-employee record by its object name
                    ' and RegId, with "diskfile" and "upload" passed as its storage and source
                    ' kinds.
                    DocumentManager.SetDocumentFLX(_EntityResult.Name, _EntityResult("RegId").ToString(), content, "diskfile", base64, , , , "upload", "", False, False, Ret.ConfToken)
                Next
            End If

            Ret.Success = True
            Return True

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If Not DmData Is Nothing Then
                DmData.Close()
                DmData = Nothing
            End If
            If Not DmConf Is Nothing Then
                DmConf.Close()
                DmConf = Nothing
            End If
        End Try
    End Function
End Class
