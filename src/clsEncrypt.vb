Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts text with TripleDES; key and IV come from a SHA-256 hash of the key string, so the same
''' text and key always give the same Base64 result, which the callers compare.
''' </summary>
Public Class clsEncrypt

    Private ReadOnly tripleDes As New TripleDESCryptoServiceProvider

    Public Sub New(ByVal key As String)
        Dim hash() As Byte = SHA256.Create().ComputeHash(Encoding.Unicode.GetBytes(key))
        tripleDes.Key = hash.Take(24).ToArray()
        tripleDes.IV = hash.Skip(24).Take(8).ToArray()
    End Sub

    ''' <summary>The Base64 text of the encrypted text; useUnicode encrypts its UTF-16 bytes, else UTF-8.</summary>
    Public Function EncryptData(ByVal plainText As String, ByVal useUnicode As Boolean) As String
        Dim plainBytes() As Byte = If(useUnicode, Encoding.Unicode, Encoding.UTF8).GetBytes(plainText)
        Using enc = tripleDes.CreateEncryptor()
            Return Convert.ToBase64String(enc.TransformFinalBlock(plainBytes, 0, plainBytes.Length))
        End Using
    End Function

End Class
