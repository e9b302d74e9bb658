Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' TripleDES with key and IV taken from a SHA-256 hash of the key string; text in and out as
''' UTF-8 plain text and Base64 cipher text.
''' </summary>
Public NotInheritable Class Simple3Des
    Private ReadOnly TripleDes As TripleDES = TripleDES.Create()

    Sub New(ByVal key As String)
        Dim hash = SHA256.HashData(Encoding.UTF8.GetBytes(key))
        TripleDes.Key = hash.Take(24).ToArray()
        TripleDes.IV = hash.Skip(24).Take(8).ToArray()
    End Sub

    Public Function EncryptData(ByVal plaintext As String) As String
        Dim plaintextBytes = Encoding.UTF8.GetBytes(plaintext)
        Return Convert.ToBase64String(TripleDes.CreateEncryptor().TransformFinalBlock(plaintextBytes, 0, plaintextBytes.Length))
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String
        Dim encryptedBytes = Convert.FromBase64String(encryptedtext)
        Return Encoding.UTF8.GetString(TripleDes.CreateDecryptor().TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length))
    End Function
End Class
