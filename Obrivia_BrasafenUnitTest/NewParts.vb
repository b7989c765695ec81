' Test fixtures that each build one or more related records through OBRIVIA EntityObject
' instances, write them in their constructors, and expose public fields plus Delete methods so a
' test can inspect and later remove what it created. Constructors that create a parent and a child
' insert the parent first and copy its key into the child before inserting it. Every failed
' Insert, Update or Delete is turned into an exception by rethrowing the entity's LastException,
' so an instance that finishes construction means all of its writes reported success. Cleanup
' order is up to the caller, and each Delete method acts on one record only.
Imports DataEntity
Imports OBRIVIA.Constants

''' <summary>
''' Creates a team and links the given employee to it; the two public fields hold the team row and
''' the employee-team link row.
''' </summary>
Public Class NewTeams
    Public Teams, EmployeeTeams As OBRIVIA.Objects.EntityObject

    Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)

        Teams = New OBRIVIA.Objects.EntityObject("emp_Team", aConftoken)
        ' The next key is one above the current maximum TeamId, and ISNULL turns the NULL from an
        ' empty table into 0. For example, TeamIds 1 to 7 give 8, and no rows give 0.
        Teams("TeamId") = Teams.DataManager.ExecuteSql("Select isnull(max(TeamId)+1,0) from Teams")
        Teams("Descrip") = "Team 1"
        Teams("InsertedBy") = EmployeeId
        Teams("UpdateBy") = EmployeeId
        Teams("Inserted") = DateTime.Now
        Teams("LastUpdate") = DateTime.Now

        ' The link is built only after the team row is inserted, because it reuses the team's
        ' TeamId.
        If Teams.Insert(True) Then

            EmployeeTeams = New OBRIVIA.Objects.EntityObject("emp_Employee_Team", aConftoken)

            EmployeeTeams("EmployeeId") = EmployeeId
            EmployeeTeams("TeamId") = Teams("TeamId")
            EmployeeTeams("InsertedBy") = EmployeeId
            EmployeeTeams("UpdateBy") = EmployeeId
            EmployeeTeams("Inserted") = DateTime.Now
            EmployeeTeams("LastUpdate") = DateTime.Now

            If Not EmployeeTeams.Insert(True) Then
                Throw EmployeeTeams.LastException
            End If

        Else
            Throw Teams.LastException
        End If

    End Sub

    ''' <summary>
    ''' Removes only the team row; the link row is removed separately through DeleteTeamsEmployees.
    ''' </summary>
    Public Sub DeleteTeams()

        If Not Teams.Delete(True) Then
            Throw Teams.LastException
        End If

    End Sub

    Public Sub DeleteTeamsEmployees()

        If Not EmployeeTeams.Delete(True) Then
            Throw EmployeeTeams.LastException
        End If

    End Sub

End Class

''' <summary>
''' Creates an expense part for the employee with one line under it, using the same max-plus-one
''' keying for both tables.
''' </summary>
Public Class NewParts
    Public part, partLine As OBRIVIA.Objects.EntityObject

    Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)


        part = New OBRIVIA.Objects.EntityObject("emp_Part_Expenses", aConftoken)

        ' This uses the same key rule as for teams: an empty Part_Expenses gives 0, otherwise the
        ' result is the highest PartId plus 1.
        part("PartId") = part.DataManager.ExecuteSql("Select isnull(max(PartId)+1,0) from Part_Expenses")
        part("EmployeeId") = EmployeeId
        part("Date") = DateTime.Now
        part("Client") = "Cliente de testeo"
        part("StatusId") = 0

        If part.Insert(True) Then

            partLine = New OBRIVIA.Objects.EntityObject("emp_Part_Expenses_Line", aConftoken)

            ' LineId is computed across all of Part_Expenses_Lines, not per part, so it is one
            ' above every existing line.
            partLine("LineId") = partLine.DataManager.ExecuteSql("Select isnull(max(LineId)+1,0) from Part_Expenses_Lines")
            ' Ties the line to the part just inserted.
            partLine("PartId") = part("PartId")
            partLine("ExpensesTypeId") = 3
            partLine("DocumentNumber") = "Linea de testeo"
            partLine("Descrip") = "Autopista"
            partLine("NumPeople") = 2
            partLine("TotalAmount") = 6
            partLine("PaymentType") = 0
            partLine("Factura") = False
            partLine("StatusId") = 0

            If Not partLine.Insert(True) Then
                Throw partLine.LastException
            End If

        Else
            Throw part.LastException
        End If

    End Sub

    ''' <summary>
    ''' Deletes only the header row; DeletePartLine handles the line.
    ''' </summary>
    Public Sub DeletePart()

        If Not part.Delete(True) Then
            Throw part.LastException
        End If

    End Sub

    Public Sub DeletePartLine()

        If Not partLine.Delete(True) Then
            Throw partLine.LastException
        End If

    End Sub

End Class

''' <summary>
''' Inserts one personal-data row with fixed sample values. The row is keyed by a freshly computed
''' EmployeeId, and the EmployeeId argument is written only into the InsertedBy and UpdateBy
''' columns.
''' </summary>
Public Class NewEmployeeInfo
    Public EmployeeInfo As OBRIVIA.Objects.EntityObject

    Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)

        EmployeeInfo = New OBRIVIA.Objects.EntityObject("emp_EmployeePersonalData", aConftoken)

        ' The key comes from max-plus-one over Employees_PersonalData. For example, if the highest
        ' existing EmployeeId is 9, the row gets 10 whatever EmployeeId was passed in.
        EmployeeInfo("EmployeeId") = EmployeeInfo.DataManager.ExecuteSql("Select isnull(max(EmployeeId)+1,0) from Employees_PersonalData")
        EmployeeInfo("Status") = 1
        EmployeeInfo("BirthDate") = "1990-09-16 12:05:20.000"
        EmployeeInfo("Country") = "EEUU"
        EmployeeInfo("Address") = "Av. EverringTerras 123"
        EmployeeInfo("Province-State") = "West Virginia"
        EmployeeInfo("City") = "Charlotee"
        EmployeeInfo("PostalCode") = "48016"
        EmployeeInfo("IDNumber") = "234567891T"
        EmployeeInfo("PersonalEmail") = "testmail@mail.example"
        EmployeeInfo("PersonalPhone") = "685321456"
        EmployeeInfo("Children") = 2
        EmployeeInfo("DrivingLicense") = "B1"
        EmployeeInfo("InsertedBy") = EmployeeId
        EmployeeInfo("UpdateBy") = EmployeeId
        EmployeeInfo("Inserted") = DateTime.Now
        EmployeeInfo("LastUpdate") = DateTime.Now

        If Not EmployeeInfo.Insert(True) Then
            Throw EmployeeInfo.LastException
        End If

    End Sub

    Public Sub DeleteEmployeeInfo()

        If Not EmployeeInfo.Delete(True) Then
            Throw EmployeeInfo.LastException
        End If

    End Sub


End Class

''' <summary>
''' Unlike the other fixtures, this one changes existing data. It opens the experience entity with
''' the condition EmployeeId=-1 and calls Update instead of Insert.
''' </summary>
Public Class NewEmployeeExperience

    Public EmployeeExperience As OBRIVIA.Objects.EntityObject

    Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken)

        EmployeeExperience = New OBRIVIA.Objects.EntityObject("emp_Employee_Experience","EmployeeId=-1", aConftoken)
        EmployeeExperience("Experience") = "xxxxxxxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxxxxxxxxxx xxxxxxxxxx xxxxxxxxx"
        ' UpdateBy is set to -1, the same employee id used in the condition.
        EmployeeExperience("UpdateBy") = -1
        EmployeeExperience("LastUpdate") = DateTime.Now

        If Not EmployeeExperience.Update(True) Then
            Throw EmployeeExperience.LastException
        End If


    End Sub

    ''' <summary>
    ''' Deletes through the same entity the constructor opened with the EmployeeId=-1 condition.
    ''' </summary>
    Public Sub DeleteEmployeeExperience()

        If Not EmployeeExperience.Delete(True) Then
            Throw EmployeeExperience.LastException
        End If

    End Sub

End Class

''' <summary>
''' Inserts one performance evaluation in which the given employee is both the evaluated person and
''' the evaluator.
''' </summary>
Public Class NewPEvaluation
    Public Evaluation As OBRIVIA.Objects.EntityObject

    Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)

        Evaluation = New OBRIVIA.Objects.EntityObject("emp_Performance_Evaluation", aConftoken)

        ' RedId serves as the evaluation key here and is derived by max-plus-one over
        ' Performance_Evaluations.
        Evaluation("RedId") = Evaluation.DataManager.ExecuteSql("Select isnull(max(RedId)+1,0) from Performance_Evaluations")
        Evaluation("EmployeeId") = EmployeeId
        Evaluation("EvaluationDate") = DateTime.Now
        Evaluation("Result") = 1
        Evaluation("Improvement") = "xxxxxxxxxxxxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxxxxx xxxxxxxxxxxxxxxx xxxxxxxxxx"
        Evaluation("EvaluatedById") = EmployeeId
        Evaluation("InsertedBy") = EmployeeId
        Evaluation("UpdateBy") = EmployeeId
        Evaluation("Inserted") = DateTime.Now
        Evaluation("LastUpdate") = DateTime.Now

        If Not Evaluation.Insert(True) Then
            Throw Evaluation.LastException
        End If


    End Sub

    Public Sub DeleteEvaluation()

        If Not Evaluation.Delete(True) Then
            Throw Evaluation.LastException
        End If

    End Sub

End Class


''' <summary>
''' Registers a payroll document as three records sharing one fixed DocGuid. These are the document
''' itself, its link to the object emp_Employee_Payroll with ObjectId 1, and revision 0 of its file.
''' </summary>
Public Class NewPayroll
    Public PayrollDocuments As OBRIVIA.Objects.EntityObject
    Public PayrollDocuments_Objects As OBRIVIA.Objects.EntityObject
    Public PayrollDocuments_versions As OBRIVIA.Objects.EntityObject
    Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)

        PayrollDocuments = New OBRIVIA.Objects.EntityObject("Document", aConftoken)
        ' The same literal GUID is written into all three records, and it is the only value they
        ' share. It must stay identical in each of them.
        PayrollDocuments("DocGuid") = "500C567A-FD74-428A-B8AC-28A2B04886FF"
        ' The document name is the employee id itself.
        PayrollDocuments("Name") = EmployeeId
        PayrollDocuments("CategoryId") = "sysdoc-generic"
        PayrollDocuments("CreationDate") = DateTime.Now

        If PayrollDocuments.Insert(True) Then
            PayrollDocuments_Objects = New OBRIVIA.Objects.EntityObject("Document_Object", aConftoken)
            PayrollDocuments_Objects("DocGuid") = "500C567A-FD74-428A-B8AC-28A2B04886FF"
            PayrollDocuments_Objects("ObjectName") = "emp_Employee_Payroll"
            PayrollDocuments_Objects("ObjectId") = 1
            ' Each record is inserted only after the previous one succeeded.
            If PayrollDocuments_Objects.Insert(True) Then
                PayrollDocuments_versions = New OBRIVIA.Objects.EntityObject("Document_Version", aConftoken)
                PayrollDocuments_versions("DocGuid") = "500C567A-FD74-428A-B8AC-28A2B04886FF"
                PayrollDocuments_versions("Revision") = 0
                ' Path and link are built by concatenating the employee id, so EmployeeId 5 gives
                ' ~/custom/documents/Payroll/1/5.png.
                PayrollDocuments_versions("FilePath") = "~/custom/documents/Payroll/1/" & EmployeeId & ".png"
                PayrollDocuments_versions("DownloadLink") = "~/custom/documents/Payroll/1/" & EmployeeId & ".png"
                PayrollDocuments_versions("DocumentTypeName") = "diskfile"
                PayrollDocuments_versions("InProgress") = 0
                PayrollDocuments_versions("Origin") = "PNG"

                If Not PayrollDocuments_versions.Insert(True) Then
                    Throw PayrollDocuments_versions.LastException
                End If
            Else
                Throw PayrollDocuments_Objects.LastException
            End If


        Else
            Throw PayrollDocuments.LastException
        End If

    End Sub

    ''' <summary>
    ''' There are three separate delete methods, one per record, and the caller decides the order in
    ''' which they run.
    ''' </summary>
    Public Sub DeletePayrollDocuments()
        If Not PayrollDocuments.Delete(True) Then
            Throw PayrollDocuments.LastException
        End If
    End Sub

    Public Sub DeletePayrollDocuments_versions()
        If Not PayrollDocuments_versions.Delete(True) Then
            Throw PayrollDocuments_versions.LastException
        End If
    End Sub

    Public Sub DeletePayrollDocuments_Objects()
        If Not PayrollDocuments_Objects.Delete(True) Then
            Throw PayrollDocuments_Objects.LastException
        End If
    End Sub


End Class

''' <summary>
''' Only opens an EntityCollection over Documents_object; it inserts nothing and offers no cleanup.
''' </summary>
Public Class newCollectionBacth
    Public Collection As OBRIVIA.Objects.EntityCollection

    Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken)

        Collection = New OBRIVIA.Objects.EntityCollection("Documents_object", aConftoken)

    End Sub


End Class

''' <summary>
''' Inserts one contract row for the employee with fixed salary and bank sample values; the start
''' and end dates are both set to the current time.
''' </summary>
Public Class NewContract
    Public Contract As OBRIVIA.Objects.EntityObject

    Sub New(aConftoken As OBRIVIA.Configuration.Tokens.ConfToken, EmployeeId As Object)

        Contract = New OBRIVIA.Objects.EntityObject("emp_Employee_ContractData", aConftoken)

        ' ContractId uses the same max-plus-one rule, giving 0 for an empty
        ' Employees_ContractData.
        Contract("ContractId") = Contract.DataManager.ExecuteSql("Select isnull(max(ContractId)+1,0) from Employees_ContractData")
        Contract("EmployeeId") = EmployeeId
        Contract("ContractType") = 1
        Contract("StartDate") = DateTime.Now
        Contract("EndDate") = DateTime.Now
        Contract("AnualSalary") = 12000
        Contract("Incentive") = 10
        Contract("Plus") = 100
        Contract("Paymentes") = 12
        Contract("SSNumber") = "21700158H"
        Contract("BankNumberEntity") = 2468
        Contract("BankNumberOffice") = 1357
        Contract("BankNumberCD") = 66
        Contract("BankNumber") = 1234567890
        Contract("InsertedBy") = EmployeeId
        Contract("UpdateBy") = EmployeeId
        Contract("Inserted") = DateTime.Now
        Contract("LastUpdate") = DateTime.Now


        If Not Contract.Insert(True) Then
            Throw Contract.LastException
        End If

    End Sub

    ''' <summary>
    ''' Deletes the contract row inserted by the constructor.
    ''' </summary>
    Public Sub DeleteContract()

        If Not Contract.Delete(True) Then
            Throw Contract.LastException
        End If

    End Sub

End Class
