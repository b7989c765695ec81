' Links uploaded payroll documents to employees and renames them, or deletes selected documents.
' InsertPayRoll splits each selected document's name on underscores and tries the pieces in order
' against the employee data. Depending on Mode, a piece is matched as an ID number, a full name or
' an ID-prefixed employee number. The first piece that matches repoints the document's object link
' from emp_Employee_Payroll to emp_Employee and renames the document, and the remaining pieces are
' skipped. Unmatched pieces leave an explanatory Description on the document. Both methods open a
' configuration and a data connection, close them in Finally, and report through Ret.
Imports System.Text.RegularExpressions
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager
Imports OBRIVIA.Utilities.General

Public Class Emp_AddPayroll
    ''' <summary>
    ''' Tipo and Fecha form the prefix of the new document name. The method returns True with
    ''' nothing done when Entity is empty, and returns False only when an exception is caught, with
    ''' Ret.LastException set.
    ''' </summary>
    Public Shared Function InsertPayRoll(Entity As EntityCollection, Tipo As String, Fecha As DateTime, Mode As Integer, ByRef Ret As ProcessHelper) As Boolean
        Dim DMCOnf As New OBRIVIA.Data.DataManager("ConfConnectionString", False, Nothing)
        Dim DMC As New OBRIVIA.Data.DataManager("DataConnectionString", False, Nothing)

        If Entity.Count > 0 Then
            Try


                For Each item As EntityObject In Entity
                    Dim check As Boolean = False
                    Dim docParams As BaseCollection = New BaseCollection()
                    docParams.Add("DocGuid", item("DocGuid"))
                    ' One row comes back per underscore-separated piece of the document name, and
                    ' only while the document is still linked as emp_Employee_Payroll, so a
                    ' document already moved to emp_Employee yields no rows. NewName is the raw
                    ' piece; FinalName is the piece with underscores turned into spaces, used for
                    ' the name lookup and for the new name.
                    Dim dt = DMCOnf.DataTable("SELECT Documents.*,do.ObjectName, dv.Origin, de.Extension, value NewName, REPLACE(value,'_',' ') as FinalName,0 as Error
                                                    FROM Documents
											cross apply STRING_SPLIT(Documents.Name,'_')
                                                    inner join Documents_Objects do on do.DocGuid=Documents.DocGuid
                                                    inner join Documents_versions dv on dv.DocGuid=do.DocGuid
											inner join Documents_Extensions de on de.Origin=dv.Origin
                                                    where ObjectName='emp_Employee_Payroll' and Documents.DocGuid=@DocGuid", docParams)
                    For Each e As DataRow In dt.Rows

                        ' check is reset for each document, so once one piece matches, the rest of
                        ' that document's pieces are jumped over. Example: in Mode 1 the name
                        ' 'Nomina_12345678A' gives the pieces 'Nomina' and '12345678A'. The first
                        ' fails and sets a Description; the second matches, relinks, renames and
                        ' clears the Description.
                        If check = True Then
                            GoTo SIGUIENTE
                        End If
                        Select Case Mode

                            Case 1

                                ' Mode 1 treats the piece as an ID number. Quotes are doubled so
                                ' that a piece containing an apostrophe stays inside the string
                                ' literal.
                                Dim identificacion As String = DMC.GetValue(String.Format("select IDNumber from Employees_PersonalData where IDNumber='" & Replace(e("NewName").ToString(), "'", "''")) & "'", Nothing)
                                If identificacion IsNot Nothing Then
                                    Dim EmpLook As String = DMC.GetValue(String.Format("Select EmployeeId from Employees_PersonalData where IDNumber='" & Replace(identificacion.ToString(), "'", "''") & "'"), Nothing)
                                    ' The existing link row is loaded by DocGuid and the old
                                    ' object name, then pointed at the employee. The rename that
                                    ' follows gives 'Tipo_<short date>_FinalName' and clears any
                                    ' Description left by earlier failed pieces.
                                    Dim EmpUpdate As New EntityObject("Document_Object", "DocGuid='" & e("DocGuid").ToString() & "' and ObjectName='emp_Employee_Payroll'", Ret.ConfToken)
                                    EmpUpdate("ObjectId") = EmpLook
                                    EmpUpdate("ObjectName") = "emp_Employee"
                                    EmpUpdate.Update(True)
                                    DMCOnf.ExecuteSql("Update Documents set Name='" & Replace(Tipo & "_" & Fecha.ToShortDateString & "_" & e("FinalName").ToString(), "'", "''") & "' ,Description='' where DocGuid='" & e("DocGuid").ToString() & "'")

                                    check = True
                                Else
                                    ' A failing piece writes this Description, but later pieces
                                    ' still run; if none of them matches, the message from the
                                    ' last piece remains.
                                    Dim unmatchedDoc = New EntityObject("Document", "DocGuid='" & e("DocGuid").ToString() & "'", Ret.ConfToken)
                                    unmatchedDoc("Description") = "The document name doesn't have a valid DNI separated by _ "
                                    unmatchedDoc.Update(True)
                                End If

                            Case 2

                                ' Mode 2 compares the space-joined piece with Employees.FullName,
                                ' using the database's own string comparison.
                                Dim names As String = DMC.GetValue(String.Format("Select FullName from Employees where FullName='" & Replace(e("FinalName").ToString(), "'", "''")) & "'", Nothing)
                                If names IsNot Nothing Then
                                    Dim EmpLook As String = DMC.GetValue(String.Format("Select EmployeeId from Employees where FullName='" & Replace(names.ToString(), "'", "''") & "'"), Nothing)
                                    Dim EmpUpdate As New EntityObject("Document_Object", "DocGuid='" & e("DocGuid").ToString() & "' and ObjectName='emp_Employee_Payroll'", Ret.ConfToken)
                                    EmpUpdate("ObjectId") = EmpLook
                                    EmpUpdate("ObjectName") = "emp_Employee"
                                    EmpUpdate.Update(True)
                                    DMCOnf.ExecuteSql("Update Documents set Name='" & Replace(Tipo & "_" & Fecha.ToShortDateString & "_" & e("FinalName").ToString(), "'", "''") & "' ,Description='' where DocGuid='" & e("DocGuid").ToString() & "'")
                                    check = True
                                Else
                                    Dim unmatchedDoc = New EntityObject("Document", "DocGuid='" & e("DocGuid").ToString() & "'", Ret.ConfToken)
                                    unmatchedDoc("Description") = "The document name doesn't have a valid FullName separated by _ "
                                    unmatchedDoc.Update(True)
                                End If

                            Case 3
                                Dim patron As String = "^ID(\d)+$"
                                Dim EmpLook As String = Nothing
                                ' Mode 3 needs a piece such as 'id42'. It is upper-cased to
                                ' 'ID42', 'ID' is removed, and EmployeeId 42 is looked up. A piece
                                ' that doesn't fit the pattern leaves EmpLook as Nothing and falls
                                ' to the unmatched branch.
                                If Regex.IsMatch(e("NewName").ToString(), patron, RegexOptions.IgnoreCase) Then
                                    EmpLook = DMC.GetValue(String.Format("Select EmployeeId from Employees where EmployeeId={0}", Replace(e("NewName").ToString().ToUpper, "ID", ""), "EmployeeId"), Nothing)
                                End If
                                If EmpLook IsNot Nothing Then
                                    Dim EmpUpdate As New EntityObject("Document_Object", "DocGuid='" & e("DocGuid").ToString() & "' and ObjectName='emp_Employee_Payroll'", Ret.ConfToken)
                                    EmpUpdate("ObjectId") = EmpLook
                                    EmpUpdate("ObjectName") = "emp_Employee"
                                    EmpUpdate.Update(True)
                                    DMCOnf.ExecuteSql("Update Documents set Name='" & Replace(Tipo & "_" & Fecha.ToShortDateString & "_" & e("FinalName").ToString(), "'", "''") & "' ,Description='' where DocGuid='" & e("DocGuid").ToString() & "'")
                                    check = True
                                Else
                                    Dim unmatchedDoc = New EntityObject("Document", "DocGuid='" & e("DocGuid").ToString() & "'", Ret.ConfToken)
                                    unmatchedDoc("Description") = "The document name doesn't have a valid EmployeeId separated by _ID "
                                    unmatchedDoc.Update(True)
                                End If

                            Case Else
                                ' Any other Mode ends the whole call at the first name piece,
                                ' reporting success with a warning; Finally still closes both
                                ' connections.
                                Ret.Success = True
                                Ret.WarningMessage = "Not mode selected"
                                Return True
                        End Select
SIGUIENTE:
                    Next


                Next

                Ret.Success = True
                Ret.JSCode = "obrivia.selection.clear('Document_Object');" & ChrW(&H200B)
                ' JSCode is left holding the script that runs the pEmp_reloadPage process on the
                ' current view.
                Ret.JSCode = "obrivia.nav.execProcess('pEmp_reloadPage','','',null,null,'current',false,$(this));"
                Return True
            Catch ex As Exception
                ' Updates already made for earlier documents or pieces are not undone here.
                Ret.Success = False
                Ret.LastException = ex
                Return False
            Finally
                If DMCOnf IsNot Nothing Then
                    DMCOnf.Close()
                End If
                If DMC IsNot Nothing Then
                    DMC.Close()
                End If
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Deletes each Documents row whose DocGuid matches a selected item, going through the Document
    ''' entity. An item whose DocGuid has no Documents row is skipped without notice.
    ''' </summary>
    Public Shared Function Delete(Entity As EntityCollection, ByRef Ret As ProcessHelper) As Boolean
        Dim DMCOnf As New OBRIVIA.Data.DataManager("ConfConnectionString", False, Nothing)
        Dim DMC As New OBRIVIA.Data.DataManager("DataConnectionString", False, Nothing)

        If Entity.Count > 0 Then

            Try

                For Each item As EntityObject In Entity
                    Dim docParams As BaseCollection = New BaseCollection()
                    docParams.Add("DocGuid", item("DocGuid"))
                    Dim dt = DMCOnf.DataTable("Select * from  Documents where Documents.DocGuid=@DocGuid", docParams)
                    For Each e As DataRow In dt.Rows
                        Dim Doc = New EntityObject("Document", "DocGuid='" & e("DocGuid").ToString() & "'", Ret.ConfToken)
                        Doc.Delete(True)
                    Next

                Next
                Ret.Success = True

                Return True
            Catch ex As Exception
                Ret.Success = False
                Ret.LastException = ex
                Return False
            Finally
                If DMCOnf IsNot Nothing Then
                    DMCOnf.Close()
                End If
                If DMC IsNot Nothing Then
                    DMC.Close()
                End If
                ' Because this is set in Finally, the reload script is returned after both success
                ' and failure.
                Ret.JSCode = "obrivia.selection.clear('Documents_Objects');" & ChrW(&H200B)
                Ret.JSCode = "obrivia.nav.execProcess('pEmp_reloadPage','','',null,null,'current',false,$(this));"
            End Try
        End If
        Return True
    End Function
End Class
