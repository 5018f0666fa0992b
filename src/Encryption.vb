Imports System.Security.Cryptography
Imports System.Text

Public Class Encryption

    ''' <summary>
    ''' Encrypts the text with AES under the given key and returns the cipher bytes as Base64. The
    ''' AES key is the SHA-256 hash of the key text and the IV its MD5 hash, so the same text and
    ''' key always give the same result.
    ''' </summary>
    Public Shared Function Encrypt(ByVal text As String, ByVal key As String) As String
        Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)
        Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
        Using cipher As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create(), md5Hash As MD5 = MD5.Create()
                cipher.Key = sha.ComputeHash(keyBytes)
                cipher.IV = md5Hash.ComputeHash(keyBytes)
            End Using
            Using encryptor As ICryptoTransform = cipher.CreateEncryptor()
                Return Convert.ToBase64String(encryptor.TransformFinalBlock(plain, 0, plain.Length))
            End Using
        End Using
    End Function

End Class
