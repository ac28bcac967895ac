Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace PasswordEncoder

    ''' <summary>
    ''' Reversible encryption of the firm's user name and password in up.txt: AES with the key and IV
    ''' below, written as one line of Base64 text.
    ''' </summary>
    Public Class pwdEncode

        Private ReadOnly Key As Byte() = {82, 65, 83, 32, 70, 105, 114, 109, 32, 84, 111, 111, 108, 32, 117, 112, 46, 116, 120, 116, 32, 107, 101, 121, 32, 50, 48, 50, 54, 32, 33, 33}
        Private ReadOnly IV As Byte() = {76, 79, 82, 86, 73, 82, 79, 32, 117, 112, 46, 116, 120, 116, 32, 73}

        Public Function EncryptWithByteArray(ByVal PlainText As String) As String
            Using aes As Aes = Aes.Create, ms As New MemoryStream
                Using cs As New CryptoStream(ms, aes.CreateEncryptor(Key, IV), CryptoStreamMode.Write)
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(PlainText)
                    cs.Write(bytes, 0, bytes.Length)
                End Using
                Return Convert.ToBase64String(ms.ToArray)
            End Using
        End Function

        Public Function DecryptWithByteArray(ByVal CipherText As String) As String
            Using aes As Aes = Aes.Create, ms As New MemoryStream(Convert.FromBase64String(CipherText))
                Using cs As New CryptoStream(ms, aes.CreateDecryptor(Key, IV), CryptoStreamMode.Read), sr As New StreamReader(cs, Encoding.UTF8)
                    Return sr.ReadToEnd
                End Using
            End Using
        End Function

    End Class

End Namespace
