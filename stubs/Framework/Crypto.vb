' Stand-in for the maker's QUALERA.Security.Cryptography.Crypto, which can't be had: AES from the
' .NET library, keyed from the seed it is given; the random IV is stored before the cipher text.
Imports System.Security.Cryptography

Namespace QUALERA.Security.Cryptography

    Public Class Crypto

        Private Shared ReadOnly Salt As Byte() = System.Text.Encoding.ASCII.GetBytes("QUALERA.Crypto")

        Private Shared Function CreateAes(ByVal seed As String) As Aes
            Dim aes As Aes = Aes.Create()
            Using keyBytes As New Rfc2898DeriveBytes(seed, Salt, 10000)
                aes.Key = keyBytes.GetBytes(32)
            End Using
            Return aes
        End Function

        Public Function Encrypt(ByVal data As Byte(), ByVal seed As String) As Byte()
            Using aes As Aes = CreateAes(seed)
                aes.GenerateIV()
                Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                    Dim cipher As Byte() = encryptor.TransformFinalBlock(data, 0, data.Length)
                    Dim result(aes.IV.Length + cipher.Length - 1) As Byte
                    aes.IV.CopyTo(result, 0)
                    cipher.CopyTo(result, aes.IV.Length)
                    Return result
                End Using
            End Using
        End Function

        Public Function Decrypt(ByVal data As Byte(), ByVal seed As String) As Byte()
            Using aes As Aes = CreateAes(seed)
                Dim iv(15) As Byte
                Array.Copy(data, iv, iv.Length)
                aes.IV = iv
                Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                    Return decryptor.TransformFinalBlock(data, iv.Length, data.Length - iv.Length)
                End Using
            End Using
        End Function

    End Class

End Namespace
