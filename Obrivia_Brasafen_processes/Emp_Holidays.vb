' Records a holiday request through a stored procedure and attaches any uploaded documents to the
' holiday records it creates. The request fields become stored-procedure parameters. The
' procedure's result is read back as a comma-separated HolidaysId list. Each document arrives as
' JSON, is uploaded once, and is then linked to every other id in the list.
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Utilities.General

Public Class Emp_Holidays

    ''' <summary>
    ''' Shape of one entry in the document JSON; only Base64, Name and Extension are read here.
    ''' </summary>
    Public Class DocumentObject
        Public Property Type As String
        Public Property ObjectName As Object
        Public Property ProcessName As String
        Public Property Extension As String
        Public Property Base64 As String
        Public Property prop As String
        Public Property Path As String
        Public Property Name As String
    End Class

    Public Shared Function HolidayRequest(ByVal Entity As EntityObject, date1 As Date, date2 As Date, EmployeeId As Integer, Inserted As Date, InsertedBy As Integer, LastUpdate As Date, Reason As String, Type As Integer, UpdatedBy As Integer, RegId As Integer, time1 As Object, time2 As Object, document As Object, Ret As ProcessHelper)
        Dim params As BaseCollection = New BaseCollection()
        Dim dmc As DataManager = New DataManager("DataConnectionString", False, Nothing)
        ' Times are passed only when both are present; if either is DBNull, neither parameter is
        ' added.
        If (IsDBNull(time1) = False) And (IsDBNull(time2) = False) Then
            params.Add("time1", time1)
            params.Add("time2", time2)
        End If
        params.Add("date1", date1)
        params.Add("date2", date2)
        params.Add("EmployeeId", EmployeeId)
        params.Add("Inserted", Inserted)
        params.Add("Lastupdate", LastUpdate)
        params.Add("Reason", Reason)
        params.Add("RegId", RegId)
        params.Add("InsertedBy", InsertedBy)
        params.Add("Type", Type)
        params.Add("UpdateBy", UpdatedBy)
        If dmc.ExecuteStored("pEmp_Choose_holidays", params) Then
            If (Util.IsBlank(document) = False) Then
                ' HolidaysId is read from the parameter collection after the call, for example
                ' '15,16,17'.
                Dim holidayIds() As String = Split(params.Item("HolidaysId"), ",")
                Dim CollectionDoc As New List(Of DocumentObject)
                CollectionDoc = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of DocumentObject))(document)
                For Each obj As DocumentObject In CollectionDoc
                    Dim first = True
                    For Each item As String In holidayIds
                        Dim result As OBRIVIA.UI.DocumentManager.DocumentResult
                        If first = True Then
                            ' Only the part after the last comma is uploaded, so 'prefix,payload'
                            ' yields 'payload'. With no comma, LastIndexOf returns -1 and the
                            ' whole string is kept.
                            Dim search As Integer = obj.Base64.ToString.LastIndexOf(",")
                            Dim result_base64 As String = obj.Base64.ToString.Substring(search + 1)
                            ' The first id gets the stored file. result keeps its value on later
                            ' iterations because a VB Dim without an initializer is not reset
                            ' inside a loop. With '15,16,17', ids 16 and 17 are therefore linked
                            ' to the same docGuid.
                            result = OBRIVIA.UI.DocumentManager.SetDocument("emp_Employee_Holiday", holidayIds(0), obj.Name + obj.Extension, "diskfile", result_base64, Nothing, Nothing, Nothing, "upload", False, False, Ret.ConfToken, "")

                        Else

                            OBRIVIA.UI.DocumentManager.LinkDocument(result.docGuid, "emp_Employee_Holiday", CInt(item))

                        End If
                        first = False
                    Next

                Next
            End If
            Ret.Success = True
            Ret.SuccessMessage = "Pending validation"
            Return True
        Else
            ' On failure no document is stored, and the data manager's exception is passed back in
            ' Ret.
            Ret.LastException = dmc.LastException
            Ret.Success = False
            Return False
        End If
    End Function

End Class
