Imports System.IO
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General
Namespace UI
''' <summary>Documents: files under the documents folder (ConfToken.MapDocumentPath) and rows Documents, Documents_Versions, Documents_Objects, Documents_Extensions of the configuration database.</summary>
Public Class DocumentManager
    ''' <summary>The stored document.</summary>
    Public Class DocumentResult
        ''' <summary>
        ''' On return this holds the GUID of the document that was written or appended to.
        ''' </summary>
        Public docGuid As String
    End Class

    ''' <summary>SetDocumentFLX without a revision comment.</summary>
    Public Shared Function SetDocument(objectName As String, objectId As String, fileName As String, documentTypeName As String, base64 As String, Optional categoryId As String = Nothing, Optional docGuid As String = Nothing, Optional description As String = Nothing, Optional docAction As String = "upload", Optional partialUpload As Boolean = False, Optional lastAppend As Boolean = False, Optional confToken As ConfToken = Nothing, Optional subFolder As String = "") As DocumentResult
        Return SetDocumentFLX(objectName, objectId, fileName, documentTypeName, base64, categoryId, docGuid, description, docAction, Nothing, partialUpload, lastAppend, confToken, subFolder)
    End Function

    ''' <summary>"upload": base64 as a new document of the object (with docGuid: its next revision) under subFolder (default objectName); "append": added to docGuid's last revision; partialUpload/lastAppend start/end an in-progress revision.</summary>
    Public Shared Function SetDocumentFLX(objectName As String, objectId As String, fileName As String, documentTypeName As String, base64 As String, Optional categoryId As String = Nothing, Optional docGuid As String = Nothing, Optional description As String = Nothing, Optional docAction As String = "upload", Optional comment As String = Nothing, Optional partialUpload As Boolean = False, Optional lastAppend As Boolean = False, Optional confToken As ConfToken = Nothing, Optional subFolder As String = "") As DocumentResult
        ' When no token is passed, the token from the current user's session is used for
        ' MapDocumentPath.
        Dim tok = If(confToken, Web.GlobalVars.ConfToken)
        ' The data is decoded before the connection is used, so invalid base64 throws
        ' FormatException before any row or file is written.
        Dim bytes = Convert.FromBase64String(base64)
        Dim dm As New DataManager("ConfConnectionString")
        Try
            ' Starts with only DocGuid. This is enough for the append lookup and for the
            ' next-revision query.
            Dim p As New BaseCollection From {{"DocGuid", docGuid}}
            If docAction = "append" Then
                ' The newest revision comes first. A docGuid with no versions leaves no Rows(0),
                ' and indexing it throws.
                Dim last = Rows(dm, "SELECT [FilePath],[Revision] FROM [Documents_Versions] WHERE [DocGuid]=@DocGuid ORDER BY [Revision] DESC", p).Rows(0)
                ' FileMode.Append writes at the end of the existing file, so chunks must arrive in
                ' order.
                Using f As New FileStream(tok.MapDocumentPath(last("FilePath").ToString()), FileMode.Append)
                    f.Write(bytes, 0, bytes.Length)
                End Using
                p("Revision") = last("Revision")
                ' Only the chunk marked lastAppend clears InProgress on that revision. On append,
                ' fileName, documentTypeName and the other arguments are not used.
                If lastAppend Then Exec(dm, "UPDATE [Documents_Versions] SET [InProgress]=0 WHERE [DocGuid]=@DocGuid AND [Revision]=@Revision", p)
                Return New DocumentResult With {.docGuid = docGuid}
            End If
            ' The first version of a new document is revision 0.
            Dim revision As Object = 0
            If Util.IsBlank(docGuid) Then
                docGuid = Guid.NewGuid().ToString().ToUpper()
                ' Name is the file name without its extension. ObjectName and ObjectId are
                ' included because LinkSql, two steps below, reads them from this same collection.
                p = New BaseCollection From {{"DocGuid", docGuid}, {"Name", Path.GetFileNameWithoutExtension(fileName)}, {"Description", description}, {"CategoryId", categoryId}, {"ObjectName", objectName}, {"ObjectId", objectId}}
                Exec(dm, "INSERT INTO [Documents] ([DocGuid],[Name],[Description],[CategoryId]) VALUES (@DocGuid,@Name,@Description,@CategoryId)", p)
                Exec(dm, LinkSql, p)
            Else
                ' The next revision is the highest existing one plus 1, or 0 when none exists.
                ' Revisions 0 and 1 give 2.
                revision = Exec(dm, "SELECT ISNULL(MAX([Revision])+1,0) FROM [Documents_Versions] WHERE [DocGuid]=@DocGuid", p)
            End If
            Dim ext = Path.GetExtension(fileName)
            ' Builds the relative path that is stored in the row. For example, objectName
            ' "Invoice", a blank subFolder, revision 2 and ".pdf" give "Invoice/<docGuid>_2.pdf".
            Dim filePath = If(Util.IsBlank(subFolder), objectName, subFolder) & "/" & docGuid & "_" & revision & ext
            Dim full = tok.MapDocumentPath(filePath)
            ' Creates the object's folder the first time, before the file is written.
            Directory.CreateDirectory(Path.GetDirectoryName(full))
            File.WriteAllBytes(full, bytes)
            ' For ".pdf", Origin is "PDF" and Extension is ".pdf". Extension is used only when the
            ' origin is registered below.
            p = New BaseCollection From {{"DocGuid", docGuid}, {"Revision", revision}, {"FilePath", filePath}, {"DocumentTypeName", documentTypeName},
                {"InProgress", partialUpload}, {"Origin", ext.TrimStart("."c).ToUpper()}, {"Extension", ext.ToLower()}, {"Comment", comment}}
            ' InProgress carries partialUpload, so later "append" calls with lastAppend are needed
            ' to clear it.
            Exec(dm, "INSERT INTO [Documents_Versions] ([DocGuid],[Revision],[FilePath],[DocumentTypeName],[InProgress],[Origin],[Comment]) VALUES (@DocGuid,@Revision,@FilePath,@DocumentTypeName,@InProgress,@Origin,@Comment)", p)
            ' Each Origin is registered once; later files with the same origin add no row.
            If Exec(dm, "SELECT COUNT(*) FROM [Documents_Extensions] WHERE [Origin]=@Origin", p) = 0 Then Exec(dm, "INSERT INTO [Documents_Extensions] ([Origin],[Extension]) VALUES (@Origin,@Extension)", p)
            Return New DocumentResult With {.docGuid = docGuid}
        Finally
            dm.Close()
        End Try
    End Function

    ''' <summary>
    ''' Shared by SetDocumentFLX and LinkDocument. Its parameters must be named DocGuid, ObjectName
    ''' and ObjectId.
    ''' </summary>
    Private Const LinkSql As String = "INSERT INTO [Documents_Objects] ([DocGuid],[ObjectName],[ObjectId]) VALUES (@DocGuid,@ObjectName,@ObjectId)"

    ''' <summary>Links document docGuid to one more object.</summary>
    Public Shared Sub LinkDocument(docGuid As String, objectName As String, objectId As Object)
        Dim dm As New DataManager("ConfConnectionString")
        Try
            ' objectId is stored as its text, so a Nothing objectId throws here.
            Exec(dm, LinkSql, New BaseCollection From {{"DocGuid", docGuid}, {"ObjectName", objectName}, {"ObjectId", objectId.ToString()}})
        Finally
            dm.Close()
        End Try
    End Sub

    ''' <summary>Unlinks document docGuid from the object; once no object links it, deletes its rows and files.</summary>
    Public Shared Sub RemoveDocument(docGuid As String, objectName As String, objectId As String)
        Dim dm As New DataManager("ConfConnectionString")
        Try
            Dim p As New BaseCollection From {{"DocGuid", docGuid}, {"ObjectName", objectName}, {"ObjectId", objectId}}
            ' Only the link of this one object is removed; other objects keep theirs.
            Exec(dm, "DELETE FROM [Documents_Objects] WHERE [DocGuid]=@DocGuid AND [ObjectName]=@ObjectName AND [ObjectId]=@ObjectId", p)
            ' Returns while another object still links the document, which leaves its rows and
            ' files in place.
            If Exec(dm, "SELECT COUNT(*) FROM [Documents_Objects] WHERE [DocGuid]=@DocGuid", p) > 0 Then Return
            ' Every revision's file is removed before the rows go, and files already missing are
            ' skipped. Paths are mapped with the session token.
            For Each r As DataRow In Rows(dm, "SELECT [FilePath] FROM [Documents_Versions] WHERE [DocGuid]=@DocGuid", p).Rows
                Dim full = Web.GlobalVars.ConfToken.MapDocumentPath(r("FilePath").ToString())
                If File.Exists(full) Then File.Delete(full)
            Next
            Exec(dm, "DELETE FROM [Documents] WHERE [DocGuid]=@DocGuid", p) ' its versions go with it (on delete cascade)
        Finally
            dm.Close()
        End Try
    End Sub

    ''' <summary>ExecuteSql that throws the database error.</summary>
    Private Shared Function Exec(dm As DataManager, sql As String, p As BaseCollection) As Object
        Dim r = dm.ExecuteSql(sql, p)
        ' Turns the error DataManager reports into an exception, so callers stop and their Finally
        ' still closes the connection.
        If dm.LastException IsNot Nothing Then Throw dm.LastException
        Return r
    End Function

    ''' <summary>DataTable that throws the database error.</summary>
    Private Shared Function Rows(dm As DataManager, sql As String, p As BaseCollection) As DataTable
        Dim t = dm.DataTable(sql, p)
        If dm.LastException IsNot Nothing Then Throw dm.LastException
        Return t
    End Function
End Class
End Namespace
