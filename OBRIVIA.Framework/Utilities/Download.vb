' Packs a Download's public fields into an encrypted, URL-encoded link token, and
' GetDocumentFromToken reverses this by decrypting a token and deserializing it back into a
' Download.
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.General
Imports Newtonsoft.Json
Imports System.Web
Namespace Utilities
<Serializable()>
Public Class Download
    Public Path As String
    Public DeleteAfterDownload As Boolean = 0
    Public ExpiredDate As DateTime? = Nothing
    ''' <summary>
    ''' The zoom flag is appended only when onZoom is True, and size is appended only if size is
    ''' also not blank; otherwise the link is just the prefix plus the token.
    ''' </summary>
    Public Function GetLink(Optional ByVal onZoom As Boolean = False, Optional ByVal size As Object = "") As String

        Dim encryption As New Encryption
        If onZoom AndAlso Not Util.IsBlank(size) Then
            Return co.cs.al() + HttpUtility.UrlEncode(encryption.Encrypt(JsonConvert.SerializeObject(Me))) + co.cs.aM() + onZoom.ToString + co.cs.am() + size.ToString()
        ElseIf onZoom Then
            Return co.cs.al() + HttpUtility.UrlEncode(encryption.Encrypt(JsonConvert.SerializeObject(Me))) + co.cs.aM() + onZoom.ToString()
        End If
        Return co.cs.al() + HttpUtility.UrlEncode(encryption.Encrypt(JsonConvert.SerializeObject(Me)))
    End Function

    Public Shared Function GetDocumentFromToken(Token As String) As Download
        Dim encryption As New Encryption
        ' Decrypts Token as given, without URL decoding, so callers pass the already-decoded
        ' value.
        Token = encryption.DeCrypt(Token)
        Return JsonConvert.DeserializeObject(Of Download)(Token)

    End Function
End Class
End Namespace
