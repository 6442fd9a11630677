''' <summary>
''' The encrypted log-in: AES-256 in CBC mode with PKCS7 padding. The key is the SHA-256 of the
''' password's UTF-8 bytes, and a message is the Base64 of a 16-byte IV followed by the cipher bytes.
''' </summary>
Public Class AES
    Private ReadOnly Key() As Byte

    Public Sub New(ByVal password As String)
        Key = System.Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(password))
    End Sub

    Public Function DecryptFromBase64(ByVal text As String) As String
        Dim data() As Byte = Convert.FromBase64String(text)
        Dim IV(15) As Byte
        Array.Copy(data, IV, 16)
        Using alg As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            alg.Mode = System.Security.Cryptography.CipherMode.CBC
            alg.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            Using decryptor As System.Security.Cryptography.ICryptoTransform = alg.CreateDecryptor(Key, IV)
                Return System.Text.Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Using
    End Function
End Class
