' Encrypts and decrypts strings with a password using Rijndael, moving the ciphertext around as
' Base64. Each call derives a key and IV from the shared secret and the class-wide salt with
' Rfc2898DeriveBytes. The text then goes through a CryptoStream over a MemoryStream. A round trip
' only works when both sides use the same secret, the same salt and the same order of key and IV
' derivation. An empty text or secret returns "", while bad Base64 or a wrong secret raises an
' exception to the caller.
Imports System
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Public Class Crypto
    ' Note: It is highly recommended that you set your own salt value here
    Private Shared _salt As Byte() = Encoding.ASCII.GetBytes("YOUR_SALT_VALUE")

    Public Shared Function EncryptStringAES(ByVal plainText As String, ByVal sharedSecret As String) As String

        If String.IsNullOrEmpty(plainText) Then
            Return ""
        End If

        If String.IsNullOrEmpty(sharedSecret) Then
            Return ""
        End If

        Dim outStr As String = Nothing
        Dim aesAlg As RijndaelManaged = Nothing

        Try
            Dim key As New Rfc2898DeriveBytes(sharedSecret, _salt)
            aesAlg = New RijndaelManaged()
            ' With the default 256-bit key and 128-bit block, this draws the first 32 derived
            ' bytes for the key and the next 16 for the IV.
            aesAlg.Key = key.GetBytes(CInt((aesAlg.KeySize / 8)))
            aesAlg.IV = key.GetBytes(CInt((aesAlg.BlockSize / 8)))
            Dim encrypto As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            Using msEncrypt As MemoryStream = New MemoryStream()

                ' These Using blocks must close before ToArray so the CryptoStream flushes its
                ' final padded block into msEncrypt.
                Using csEncrypt As CryptoStream = New CryptoStream(msEncrypt, encrypto, CryptoStreamMode.Write)

                    Using swEncrypt As StreamWriter = New StreamWriter(csEncrypt)
                        swEncrypt.Write(plainText)
                    End Using

                End Using

                outStr = Convert.ToBase64String(msEncrypt.ToArray())

            End Using
        Finally
            ' Finally also runs when an exception escapes, so the algorithm is always cleared, but
            ' the exception still reaches the caller.
            If aesAlg IsNot Nothing Then
                aesAlg.Clear()
            End If

            If outStr Is Nothing Then
                outStr = ""
            End If

        End Try

        Return outStr

    End Function


    Public Shared Function DecryptStringAES(ByVal cipherText As String, ByVal sharedSecret As String) As String

        If String.IsNullOrEmpty(cipherText) Then
            Return ""
        End If

        If String.IsNullOrEmpty(sharedSecret) Then
            Return ""
        End If

        Dim aesAlg As RijndaelManaged = Nothing
        Dim plaintext As String = Nothing

        Try
            Dim key As New Rfc2898DeriveBytes(sharedSecret, _salt)
            aesAlg = New RijndaelManaged()
            ' This must mirror EncryptStringAES: key bytes are drawn first, then IV bytes, from
            ' the same secret and salt.
            aesAlg.Key = key.GetBytes(CInt((aesAlg.KeySize / 8)))
            aesAlg.IV = key.GetBytes(CInt((aesAlg.BlockSize / 8)))
            Dim decrypto As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
            ' Input that is not Base64 throws here, and a wrong secret usually fails on padding
            ' during ReadToEnd.
            Dim bytes() As Byte = Convert.FromBase64String(cipherText)

            Using msDecrypt As MemoryStream = New MemoryStream(bytes)

                Using csDecrypt As CryptoStream = New CryptoStream(msDecrypt, decrypto, CryptoStreamMode.Read)

                    Using srDecrypt As StreamReader = New StreamReader(csDecrypt)
                        plaintext = srDecrypt.ReadToEnd()
                    End Using

                End Using

            End Using
        Finally
            If aesAlg IsNot Nothing Then
                aesAlg.Clear()
            End If

            If plaintext Is Nothing Then
                plaintext = ""
            End If

        End Try

        Return plaintext

    End Function

End Class
