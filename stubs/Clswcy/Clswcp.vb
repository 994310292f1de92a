''' <summary>
''' Stand-in for the outside Clswcy library, which can't be had: a string cipher keyed by a text key.
''' AES with a key derived from the text key; the output is hex (IV first), so it survives a raw form body.
''' </summary>
Public Class Clswcp
    Private ReadOnly keyBytes As Byte()

    Public Sub New(key As String)
        keyBytes = SHA256.HashData(Encoding.UTF8.GetBytes(key))
    End Sub

    Public Function Encrypt(plain As String) As String
        Using aesAlg = Aes.Create()
            aesAlg.Key = keyBytes
            Dim cipher = aesAlg.EncryptCbc(Encoding.UTF8.GetBytes(plain), aesAlg.IV)
            Return Convert.ToHexString(aesAlg.IV) & Convert.ToHexString(cipher)
        End Using
    End Function

    Public Function Decrypt(cipher As String) As String
        Dim data = Convert.FromHexString(cipher.Trim())
        Using aesAlg = Aes.Create()
            aesAlg.Key = keyBytes
            Return Encoding.UTF8.GetString(aesAlg.DecryptCbc(data.AsSpan(16), data.AsSpan(0, 16)))
        End Using
    End Function
End Class
