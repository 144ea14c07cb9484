' Stand-in for LLCryptoLib, which no registry serves: the Rijndael text crypter that
' encrypt_function and decrypt_function call, over System.Security.Cryptography.
Imports System.Security.Cryptography
Imports System.Text

Namespace LLCryptoLib.Crypto

    Public Enum SupportedTextAlgorithms
        Rijndael
    End Enum

    Public Class TextAlgorithmParameters
        Public ReadOnly Property Password As String

        Public Sub New(ByVal password As String)
            Me.Password = password
        End Sub
    End Class

    Public NotInheritable Class TextCrypterFactory
        Public Shared Function Create(ByVal algorithm As SupportedTextAlgorithms, ByVal parameters As TextAlgorithmParameters) As TextCrypter
            Return New TextCrypter(parameters)
        End Function
    End Class

    Public Class TextCrypter
        Private ReadOnly parameters As TextAlgorithmParameters

        Friend Sub New(ByVal parameters As TextAlgorithmParameters)
            Me.parameters = parameters
        End Sub

        ' True: the input's cipher text as Base64; False: the plain text of such Base64 cipher text
        Public Function Base64EncryptDecrypt(ByVal input As String, ByVal encrypt As Boolean) As String
            Using aes As New RijndaelManaged()
                Using derive As New Rfc2898DeriveBytes(parameters.Password, Encoding.UTF8.GetBytes("LLCryptoLib.Rijndael"), 1000)
                    aes.Key = derive.GetBytes(32)
                    aes.IV = derive.GetBytes(16)
                End Using
                If encrypt Then
                    Dim plain As Byte() = Encoding.UTF8.GetBytes(input)
                    Return Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))
                End If
                Try
                    Dim cipher As Byte() = Convert.FromBase64String(input)
                    Return New UTF8Encoding(False, True).GetString(aes.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length))
                Catch ex As Exception When TypeOf ex Is CryptographicException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException
                    Return "Rijndael decryption failed: wrong password or invalid input data."
                End Try
            End Using
        End Function
    End Class

End Namespace
