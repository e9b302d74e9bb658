' Hashes text to a lower-case hex MD5 digest.
Imports System.Security.Cryptography
Imports System.Text

Public Class CommonClass

    Public Shared Function GetMd5(ByVal txt As String) As String
        Dim data As Byte() = Encoding.UTF8.GetBytes(txt)
        Dim hasher As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        ' BitConverter yields dash-separated upper-case pairs; lowercasing and removing the dashes
        ' gives 32 hex characters, so "abc" becomes 900150983cd24fb0d6963f7d28e17f72.
        Return BitConverter.ToString(hasher.ComputeHash(data)).ToLower().Replace("-", "")
    End Function

End Class
