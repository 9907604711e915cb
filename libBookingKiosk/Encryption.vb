Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Object

Public Class Encryption

    Public Shared Function Encrypt(ByVal strText As String, ByVal strEncrKey As String) As String

        ' The same fixed 8-byte IV is declared in Decrypt; both must match, or the first block of
        ' decrypted text comes out wrong.
        Dim byIV() As Byte = {&H7C, &H2F, &H16, &H1B, &H99, &H82, &HF1, &HF2}

        Try
            ' Only the first eight characters of the key are used, since DES takes an 8-byte key.
            ' A shorter key, or characters that encode to more than one byte, gives a key length
            ' DES rejects, so CreateEncryptor throws.
            Dim byteKey() As Byte = Encoding.UTF8.GetBytes(Left(strEncrKey, 8))

            Dim byteText() As Byte = Encoding.UTF8.GetBytes(strText)

            Dim objDESCrypto As New  _
            System.Security.Cryptography.DESCryptoServiceProvider()

            Dim ms As New System.IO.MemoryStream

            Dim cs As New CryptoStream _
                (ms, objDESCrypto.CreateEncryptor(byteKey, byIV), _
                CryptoStreamMode.Write)

            cs.Write(byteText, 0, byteText.Length)
            ' FlushFinalBlock pads and writes the last block, without which the stream would lack
            ' it; output is a multiple of 8 bytes, so 5 text bytes give 8 cipher bytes, or 12
            ' Base64 characters.
            cs.FlushFinalBlock()

            Encrypt = Convert.ToBase64String(ms.ToArray())

        Catch exi As Exception

            ' Rethrows with the original stack trace, so callers see the underlying exception
            ' unchanged.
            Throw

        End Try

    End Function

    Public Shared Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String

        Dim byIV() As Byte = {&H7C, &H2F, &H16, &H1B, &H99, &H82, &HF1, &HF2}

        Dim inputByteArray(strText.Length) As Byte

        Try

            Dim byteKey() As Byte = System.Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 8))

            Dim objDESCrypto As New  _
            System.Security.Cryptography.DESCryptoServiceProvider()

            ' Input must be Base64 from Encrypt with the same key; malformed Base64 throws here,
            ' and a wrong key usually makes FlushFinalBlock throw on the padding check.
            inputByteArray = Convert.FromBase64String(strText)

            Dim ms As New System.IO.MemoryStream

            Dim cs As New CryptoStream _
                (ms, objDESCrypto.CreateDecryptor(byteKey, byIV), _
                CryptoStreamMode.Write)

            cs.Write(inputByteArray, 0, inputByteArray.Length)

            cs.FlushFinalBlock()

            Decrypt = System.Text.Encoding.UTF8.GetString(ms.ToArray())

        Catch exi As Exception

            Throw

        End Try

    End Function

End Class
