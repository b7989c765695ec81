Imports System.IO
Imports System.IO.Compression
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General

Namespace UI
    ''' <summary>Images of an object's row by class (images rows, object sysImage); each file is a document of the row (folder Images/object name).</summary>
    Public Class ImageRecognitionManager
        ''' <summary>Images of the object: of the row objectId and/or the one imageId, of the class, matching additionalWhere; main first, then by order.</summary>
        Private Shared Function Found(objectName As String, objectId As String, imageId As String, additionalWhere As String, imageClassId As String) As IEnumerable(Of DataRow)
            Settings(objectName)
            ' Value i belongs to column i and parameter @pi; a blank value drops its condition but
            ' stays in vals so numbering holds. objectName "Order", objectId blank, imageId "7",
            ' class blank give "[images].[ObjectName] = @p0 AND [images].[ImageId] = @p2".
            Dim vals As Object() = {objectName, objectId, imageId, imageClassId}, cols = {"ObjectName", "ObjectId", "ImageId", "ImageClassId"}
            Dim w = Enumerable.Range(0, 4).Where(Function(i) Not Util.IsBlank(vals(i))).Select(Function(i) "[images]." & SqlName(cols(i)) & " = @p" & i).ToList()
            If Not Util.IsBlank(additionalWhere) Then w.Add("(" & additionalWhere & ")")
            ' FilePath comes from revision 0 of the image's document; MainImage DESC puts the main
            ' image first, then OrderNumber, with ImageId settling ties.
            Return Rows(Conf, "SELECT [images].*, (SELECT [FilePath] FROM [documents_versions] WHERE [DocGuid] = [images].[DocGuid] AND [Revision] = 0) AS [FilePath] FROM [images] WHERE " &
                        String.Join(" AND ", w) & " ORDER BY [MainImage] DESC, [OrderNumber], [ImageId]", vals).Rows.Cast(Of DataRow)()
        End Function

        ''' <summary>The image imageId of objectName.</summary>
        Private Shared Function Image(imageId As String, objectName As String) As EntityObject
            ' Both the id and the object name must match, so an image id of another object is not
            ' reached through this object.
            Return Find("sysImage", "[ImageId] = " & SqlLiteral(imageId) & " AND [ObjectName] = " & SqlLiteral(objectName))
        End Function

        Private Shared Function Content(r As DataRow) As Byte()
            ' The stored path is mapped to the documents folder; a missing file makes ReadAllBytes
            ' throw.
            Return File.ReadAllBytes(Tok().MapDocumentPath(r("filepath").ToString()))
        End Function

        ''' <summary>The images with their content (Base64).</summary>
        Public Shared Function GetImages(objectId As String, objectName As String, imageId As String, additionalWhere As String, imageClassId As String) As Object
            ' Every found image's file is read and encoded in full.
            Return Found(objectName, objectId, imageId, additionalWhere, imageClassId).Select(Function(r) New With {.ImageId = r("imageid"), .Name = r("name"), .ImageClassId = r("imageclassid"),
                .MainImage = r("mainimage"), .OrderNumber = r("ordernumber"), .Base64 = Convert.ToBase64String(Content(r))}).ToList()
        End Function

        ''' <summary>Stores image name of the row and class; an image of that name is replaced, or kept when ignoreIfExists.</summary>
        Public Shared Function SetImage(objectName As String, objectId As String, name As String, base64 As String, ignoreIfExists As Boolean, token As ConfToken, imageClassId As String) As Object
            ' Content and name are handled before the row lookup and any write.
            Bytes(base64)
            If Util.IsBlank(name) Then Throw Fail("The image has no name.")
            Find(objectName, KeyWhere(objectName, objectId))
            ' The image is selected by row, class and name; a null class is stored and searched as
            ' "", so the same call finds its earlier image again.
            Dim img As New EntityObject("sysImage", "[ObjectName] = " & SqlLiteral(objectName) & " AND [ObjectId] = " & SqlLiteral(objectId) & " AND [ImageClassId] = " & SqlLiteral(If(imageClassId, "")) & " AND [Name] = " & SqlLiteral(name), token)
            ' With ignoreIfExists an existing image is returned untouched, Stored False.
            If Not img.IsNew AndAlso ignoreIfExists Then Return New With {.ImageId = img("ImageId"), .Stored = False}
            ' The previous document id is kept so the old file is removed only after the new one
            ' is stored and the row is updated.
            Dim old = img("DocGuid")
            img("DocGuid") = DocumentManager.SetDocument(objectName, objectId, name, "image", base64, confToken:=token, subFolder:="Images/" & objectName).docGuid
            img("ObjectName") = objectName
            img("ObjectId") = objectId
            img("ImageClassId") = If(imageClassId, "")
            img("Name") = name
            ' If the update fails, the new document stays stored and the old one is not removed.
            If Not img.Update() Then Throw img.LastException
            ' Null for a new image, which had no document yet.
            If Not IsDBNull(old) Then DocumentManager.RemoveDocument(old, objectName, objectId)
            Return New With {.ImageId = img("ImageId"), .Stored = True}
        End Function

        Private Shared Sub Remove(r As Object)
            ' Takes Object so both the EntityObject from RemoveImage and the DataRows from
            ' RemoveAllImages fit, read by column name; the document goes first, then the images
            ' row.
            DocumentManager.RemoveDocument(r("docguid").ToString(), r("objectname").ToString(), r("objectid").ToString())
            Exec(Conf, "DELETE FROM [images] WHERE [ImageId] = @p0", r("imageid"))
        End Sub

        Public Shared Function RemoveImage(imageId As String, objectName As String) As Object
            Remove(Image(imageId, objectName))
            ' Removed is always 1; it is not taken from the delete.
            Return New With {.Removed = 1}
        End Function

        ''' <summary>Sets the order; a main image is the only main one of its row and class.</summary>
        Public Shared Function UpdateImage(imageId As String, mainImage As Boolean, orderNumber As Integer, objectName As String) As Object
            Dim img = Image(imageId, objectName)
            ' Clears MainImage on every image of the same row and class, this one included, before
            ' setting it, so at most one stays main.
            If mainImage Then Exec(Conf, "UPDATE [images] SET [MainImage] = 0 WHERE [ObjectName] = @p0 AND [ObjectId] = @p1 AND [ImageClassId] = @p2", objectName, img("ObjectId"), img("ImageClassId"))
            img("MainImage") = mainImage
            img("OrderNumber") = orderNumber
            If Not img.Update() Then Throw img.LastException
            Return New With {.ImageId = img("ImageId"), .MainImage = mainImage, .OrderNumber = orderNumber}
        End Function

        Private Shared Function OfRow(objectName As String, objectId As String, additionalWhere As String, imageClassId As String) As List(Of DataRow)
            ' A row is required so these bulk calls never reach the images of every row of the
            ' object.
            If Util.IsBlank(objectId) Then Throw Fail("No row of '{0}' given.", objectName)
            Return Found(objectName, objectId, Nothing, additionalWhere, imageClassId).ToList()
        End Function

        Public Shared Function RemoveAllImages(objectName As String, objectId As String, additionalWhere As String, imageClassId As String) As Object
            Dim l = OfRow(objectName, objectId, additionalWhere, imageClassId)
            ' Each image's document and row are removed one at a time; the count is of the images
            ' found.
            l.ForEach(AddressOf Remove)
            Return New With {.Removed = l.Count}
        End Function

        ''' <summary>The images in one zip archive (entries "class/name"), as FileName and Base64.</summary>
        Public Shared Function DownloadAllImages(objectName As String, objectId As String, additionalWhere As String, imageClassId As String) As Object
            Dim l = OfRow(objectName, objectId, additionalWhere, imageClassId)
            ' An empty archive is refused.
            If l.Count = 0 Then Throw Fail("The row has no images.")
            Using ms As New MemoryStream()
                ' leaveOpen True keeps ms readable after the archive is disposed; disposing it
                ' writes the zip directory, so ms.ToArray must come after this block.
                Using z As New ZipArchive(ms, ZipArchiveMode.Create, True)
                    For Each r In l
                        Dim b = Content(r)
                        ' Entry name is "class/name", or just name for a blank class: class
                        ' "front", name "a.jpg" gives "front/a.jpg".
                        Using s = z.CreateEntry(If(r("imageclassid") = "", "", r("imageclassid") & "/") & r("name")).Open()
                            s.Write(b, 0, b.Length)
                        End Using
                    Next
                End Using
                ' Still inside the stream's Using, so ms is open; the file name is, e.g.,
                ' "Order_42.zip".
                Return New With {.FileName = objectName & "_" & objectId & ".zip", .Base64 = Convert.ToBase64String(ms.ToArray())}
            End Using
        End Function
    End Class
End Namespace
