Namespace Global.co
''' <summary>Pieces of the download link (Utilities.Download.GetLink).</summary>
Public Class cs
    Public Shared Function al() As String
        Return Nothing ' text hidden by the product owner; not supplied
    End Function
    Public Shared Function aM() As String
        Return Nothing ' text hidden by the product owner; not supplied
    End Function
End Class
End Namespace
