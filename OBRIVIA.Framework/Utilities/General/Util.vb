Imports System.Drawing
Namespace Utilities.General
Public Module Util
    ''' <summary>True for Nothing, DBNull, an empty array and a value whose text is empty or white space.</summary>
    Public Function IsBlank(value As Object) As Boolean
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return True
        If TypeOf value Is Array Then Return value.Length = 0
        Return String.IsNullOrWhiteSpace(value.ToString())
    End Function

    ''' <summary>The image at path scaled to height x width, in its own format (a size of 0 keeps the ratio, both 0 the size); Nothing when the file is no image.</summary>
    Public Function GetMiniature(path As String, height As Integer, width As Integer) As Byte()
        Dim img As Image
        Try
            img = Image.FromFile(path)
        Catch ex As OutOfMemoryException ' GDI+'s answer to a file it can't read as an image
            Return Nothing
        End Try
        Using img
            If width <= 0 Then width = If(height > 0, img.Width * height \ img.Height, img.Width)
            If height <= 0 Then height = img.Height * width \ img.Width
            Using t As New Bitmap(img, width, height), ms As New IO.MemoryStream()
                t.Save(ms, img.RawFormat)
                Return ms.ToArray()
            End Using
        End Using
    End Function
End Module
End Namespace
