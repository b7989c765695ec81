Imports System.Configuration
Imports System.Security.Cryptography
Imports System.Text
Namespace Utilities.Cryptography
''' <summary>AES with a key derived from appSettings "EncryptionKey"; cipher text is URL-safe base64 ("-" and "_" for "+" and "/") of IV + data, so a link's token survives URL decoding, even twice.</summary>
Public Class Encryption
    Private ReadOnly _key As Byte()
    Public Sub New()
        Dim k = ConfigurationManager.AppSettings("EncryptionKey")
        If String.IsNullOrEmpty(k) Then Throw New ConfigurationErrorsException("appSettings EncryptionKey is missing")
        Using h = SHA256.Create()
            _key = h.ComputeHash(Encoding.UTF8.GetBytes(k))
        End Using
    End Sub
    Public Function Encrypt(text As String) As String
        Using a = Aes.Create()
            a.Key = _key
            a.GenerateIV()
            Dim data = Encoding.UTF8.GetBytes(text)
            Return Convert.ToBase64String(a.IV.Concat(a.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)).ToArray()).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Using
    End Function
    ''' <summary>The plain text; empty when text is no cipher text of this key (an unknown download token reads as no document).</summary>
    Public Function DeCrypt(text As String) As String
        Try
            Dim data = Convert.FromBase64String(If(text, "").Replace("-"c, "+"c).Replace("_"c, "/"c))
            Using a = Aes.Create()
                a.Key = _key
                a.IV = data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(a.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is CryptographicException
            Return ""
        End Try
    End Function
End Class
End Namespace
