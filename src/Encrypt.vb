Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' AES encryption keyed from IdxMem.encryptkey. The cipher text is a random IV followed by the
''' encrypted UTF-8 bytes, carried as hexadecimal text, so it is safe in a form body or a file.
''' </summary>
Friend NotInheritable Class Encrypt
    Private Sub New()
    End Sub

    Private Shared Function CreateCipher() As Aes
        Dim cipher As Aes = Aes.Create()
        Using hash As SHA256 = SHA256.Create()
            cipher.Key = hash.ComputeHash(Encoding.UTF8.GetBytes(IdxMem.encryptkey))
        End Using
        Return cipher
    End Function

    Friend Shared Function EncryptString(ByVal text As String) As String
        Using cipher As Aes = CreateCipher()
            cipher.GenerateIV()
            Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
            Using transform As ICryptoTransform = cipher.CreateEncryptor()
                Dim body As Byte() = transform.TransformFinalBlock(plain, 0, plain.Length)
                Return ConversionHelpers.BytesToHex(cipher.IV) & ConversionHelpers.BytesToHex(body)
            End Using
        End Using
    End Function

    Friend Shared Function DecryptString(ByVal text As String) As String
        Dim data As Byte() = ConversionHelpers.HexToBytes(text)
        Using cipher As Aes = CreateCipher()
            Dim iv(15) As Byte
            Array.Copy(data, iv, 16)
            cipher.IV = iv
            Using transform As ICryptoTransform = cipher.CreateDecryptor()
                Return Encoding.UTF8.GetString(transform.TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Using
    End Function
End Class
