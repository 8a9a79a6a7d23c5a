Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption
''' <summary>
''' Encrypts the portal password kept in the settings (AES, key derived from the user and machine,
''' random IV in front of the cipher text, Base64). An empty text stays empty.
''' </summary>
Public Class AesEncryption

    Private Shared ReadOnly Salt As Byte() = Encoding.Unicode.GetBytes("MeldeRioPro")

    Private Shared Function CreateAes() As Aes
        Dim aes = Security.Cryptography.Aes.Create()
        Using derive As New Rfc2898DeriveBytes(Environment.UserName & "@" & Environment.MachineName, Salt, 10000)
            aes.Key = derive.GetBytes(32)
        End Using
        Return aes
    End Function

    Public Shared Function EncryptString(plainText As String) As String
        If String.IsNullOrEmpty(plainText) Then Return ""
        Using aes = CreateAes()
            aes.GenerateIV()
            Using encryptor = aes.CreateEncryptor()
                Dim data = Encoding.UTF8.GetBytes(plainText)
                Dim cipher = encryptor.TransformFinalBlock(data, 0, data.Length)
                Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
            End Using
        End Using
    End Function

    ''' <summary>Text that is not one this class encrypted (another user, a damaged setting) gives "".</summary>
    Public Shared Function DecryptString(cipherText As String) As String
        If String.IsNullOrEmpty(cipherText) Then Return ""
        Try
            Dim data = Convert.FromBase64String(cipherText)
            Using aes = CreateAes()
                aes.IV = data.Take(16).ToArray()
                Using decryptor = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException OrElse TypeOf ex Is ArgumentException
            Return ""
        End Try
    End Function

End Class
End Namespace
