' Stand-in for the maker's AES helper: encrypts text with the framework's AES, the key derived
' from a pass phrase and salt, and gives it back as Base64.
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.GaldeLio.Common5
    Public NotInheritable Class CryptoAES
        Public Shared Function Encrypt(plainText As String, passPhrase As String, salt As String, initVector As String) As String
            If String.IsNullOrEmpty(plainText) Then Return ""
            Using algorithm = CreateAes(passPhrase, salt, initVector), encryptor = algorithm.CreateEncryptor()
                Dim plain = Encoding.UTF8.GetBytes(plainText)
                Return Convert.ToBase64String(encryptor.TransformFinalBlock(plain, 0, plain.Length))
            End Using
        End Function

        Public Shared Function Decrypt(cipherText As String, passPhrase As String, salt As String, initVector As String) As String
            If String.IsNullOrEmpty(cipherText) Then Return ""
            Using algorithm = CreateAes(passPhrase, salt, initVector), decryptor = algorithm.CreateDecryptor()
                Dim cipher = Convert.FromBase64String(cipherText)
                Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipher, 0, cipher.Length))
            End Using
        End Function

        Private Shared Function CreateAes(passPhrase As String, salt As String, initVector As String) As Aes
            Dim algorithm = Aes.Create()
            Using key As New Rfc2898DeriveBytes(passPhrase, Encoding.UTF8.GetBytes(salt), 1000)
                algorithm.Key = key.GetBytes(32)
            End Using
            algorithm.IV = Encoding.ASCII.GetBytes(initVector)
            Return algorithm
        End Function
    End Class
End Namespace
