Imports System.IO
Imports OBRIVIA.Utilities.General

Namespace UI
    ''' <summary>Files of an object's row: folder "module folder/object name/key values" under the documents folder; no path leaves it.</summary>
    Public Class FileBrowser
        ''' <summary>The row's folder (ObjectWhere selects the row).</summary>
        Private Shared Function Root(objectName As String, objectWhere As String, moduleName As String) As String
            ' The module row's "folder" column gives the top folder under the documents folder.
            Dim m = ModuleRow(moduleName, objectName)
            Dim e = Find(objectName, objectWhere)
            ' Key values are joined with "_": keys 12 and "A" give "<module folder>/<object
            ' name>/12_A", mapped to a physical path.
            Return Tok().MapDocumentPath(m("folder") & "/" & objectName & "/" & String.Join("_", e.Configuration.KeyFields.Select(Function(k) e(k).ToString())))
        End Function

        ''' <summary>Physical path of rel inside root.</summary>
        Private Shared Function Inside(root As String, rel As String) As String
            ' Backslashes become slashes and leading slashes are trimmed, so rel stays relative; a
            ' rooted rel would make Path.Combine drop root. GetFullPath resolves "..": with root
            ' C:\d\X, rel "../Y" gives C:\d\Y, which the next line rejects.
            Dim full = Path.GetFullPath(Path.Combine(root, If(rel, "").Replace("\"c, "/"c).TrimStart("/"c)))
            ' The separator is appended so a sibling sharing the prefix, such as C:\d\X2 beside
            ' C:\d\X, does not count as inside; root itself is allowed.
            If full <> root AndAlso Not full.StartsWith(root & Path.DirectorySeparatorChar) Then Throw Fail("The path '{0}' is outside the object's folder.", rel)
            Return full
        End Function

        ''' <summary>File (or folder) documentName in folder currentPath of root.</summary>
        Private Shared Function Target(root As String, currentPath As String, documentName As String) As String
            ' A name is one path segment: slashes are among the invalid file name characters, and
            ' a leading dot excludes "." and "..".
            If Util.IsBlank(documentName) OrElse documentName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse documentName.StartsWith(".") Then Throw Fail("'{0}' is not a valid name.", documentName)
            Return Inside(root, currentPath & "/" & documentName)
        End Function

        ''' <summary>Action "newfolder" (NewFolderName in folderPath), "delete" (the SelectedEntries of folderPath) or "list" (also blank); then the folder's entries.</summary>
        Public Shared Function GetData(objectName As String, objectWhere As String, moduleName As String, actionType As String, selectedEntries As List(Of String), newFolderName As String, folderPath As String) As Object
            ' Root and folder are both checked before the action, so a folderPath outside the
            ' row's folder changes nothing.
            Dim r = Root(objectName, objectWhere, moduleName), dir = Inside(r, folderPath)
            Select Case If(actionType, "").ToLowerInvariant()
                Case "newfolder"
                    Directory.CreateDirectory(Target(r, folderPath, newFolderName))
                Case "delete"
                    For Each n In If(selectedEntries, New List(Of String))
                        ' Each entry goes through Inside, so names with ".." may reach anywhere
                        ' below the root but nowhere above it.
                        Dim f = Inside(r, folderPath & "/" & n)
                        If f = r Then Throw Fail("The object's folder itself can't be deleted.")
                        ' A folder is deleted with everything in it; File.Delete raises no error
                        ' for a missing file.
                        If Directory.Exists(f) Then Directory.Delete(f, True) Else File.Delete(f)
                    Next
                ' Blank and "list" only fall through to the listing below.
                Case "", "list"
                Case Else
                    Throw Fail("Unknown action '{0}'.", actionType)
            End Select
            ' The row's folder is created on first listing, so a row without files gets an empty
            ' list; a missing subfolder still fails on the next line.
            If dir = r Then Directory.CreateDirectory(r)
            If Not Directory.Exists(dir) Then Throw Fail("The folder '{0}' does not exist.", folderPath)
            Dim d As New DirectoryInfo(dir)
            ' Path is relative to the root with forward slashes, "" for the root: dir C:\d\X\a\b
            ' under root C:\d\X gives "a/b". Folders come first with Size 0.
            Return New With {.Path = dir.Substring(r.Length).Replace("\"c, "/"c).TrimStart("/"c),
                .Entries = d.GetDirectories().Select(Function(x) New With {.Name = x.Name, .IsFolder = True, .Size = 0L, .Modified = x.LastWriteTime}).Concat(
                    d.GetFiles().Where(Function(x) x.Extension <> ".part").Select(Function(x) New With {.Name = x.Name, .IsFolder = False, .Size = x.Length, .Modified = x.LastWriteTime})).ToList()}
        End Function

        ''' <summary>Stores documentName in currentPath: the whole file, or its first part (partialUpload) to be completed by AppendToDocument; an existing file is only overwritten with docAction "replace".</summary>
        Public Shared Function SetDocument(objectName As String, objectWhere As String, moduleName As String, documentName As String, documentType As String, base64 As String, docAction As String, partialUpload As Boolean, currentPath As String) As Object
            Dim f = Target(Root(objectName, objectWhere, moduleName), currentPath, documentName), b = Bytes(base64)
            ' Only the final name is checked; a leftover ".part" of the same name is simply
            ' overwritten.
            If File.Exists(f) AndAlso Not String.Equals(docAction, "replace", StringComparison.OrdinalIgnoreCase) Then Throw Fail("'{0}' already exists.", documentName)
            Directory.CreateDirectory(Path.GetDirectoryName(f))
            ' A partial upload writes only the ".part" file; the final name is untouched until the
            ' last append.
            File.WriteAllBytes(If(partialUpload, f & ".part", f), b)
            Return New With {.Name = documentName, .Size = b.Length, .Complete = Not partialUpload}
        End Function

        ''' <summary>Adds a part to the upload of documentName in progress; lastAppend completes it.</summary>
        Public Shared Function AppendToDocument(objectName As String, objectWhere As String, moduleName As String, documentName As String, currentPath As String, base64 As String, lastAppend As Boolean) As Object
            Dim f = Target(Root(objectName, objectWhere, moduleName), currentPath, documentName), b = Bytes(base64)
            ' Appending needs the ".part" started by SetDocument with partialUpload.
            If Not File.Exists(f & ".part") Then Throw Fail("No upload of '{0}' is in progress.", documentName)
            ' Append mode writes at the end, so parts must arrive in order.
            Using s As New FileStream(f & ".part", FileMode.Append)
                s.Write(b, 0, b.Length)
            End Using
            If lastAppend Then
                ' File.Move fails when the destination exists, so the old file goes first; the
                ' replace check was made at SetDocument time.
                File.Delete(f)
                File.Move(f & ".part", f)
            End If
            ' Size is the total stored so far: the ".part" file while incomplete, the final file
            ' once complete.
            Return New With {.Name = documentName, .Size = New FileInfo(If(lastAppend, f, f & ".part")).Length, .Complete = lastAppend}
        End Function

        ''' <summary>Deletes the row's folder with all its files.</summary>
        Public Shared Function RemoveDocument(objectName As String, objectWhere As String, moduleName As String) As Object
            ' The folder is mapped through the module and row, so the row must still be found for
            ' its folder to be removed.
            Dim r = Root(objectName, objectWhere, moduleName), existed = Directory.Exists(r)
            If existed Then Directory.Delete(r, True)
            Return New With {.Removed = existed}
        End Function
    End Class
End Namespace
