Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class EncryptionManager

    ''' <summary>
    ''' A 24-byte key gives a 192-bit key, which the Rijndael class accepts. The 16-byte IV matches
    ''' its default 128-bit block. Encrypt and Decrypt share both arrays, so text only round-trips
    ''' within code that uses these same arrays.
    ''' </summary>
    Private Shared bKey() As Byte = New Byte(23) {}
    Private Shared bIV() As Byte = New Byte(15) {}

    ''' <summary>
    ''' Reverses Encrypt: decode Base64, decrypt with the class's default mode and padding, then
    ''' read the plaintext as text. Any failure, such as bad Base64 or bad padding, returns an empty
    ''' string, which cannot be told apart from an encrypted empty string.
    ''' </summary>
    Public Shared Function Decrypt(ByVal data As String) As String
        Dim bData() As Byte
        Dim msDecrypt As MemoryStream
        Dim csDecrypt As CryptoStream
        Dim rij As RijndaelManaged
        Dim loResult As StreamReader

        Try
            bData = Convert.FromBase64String(data)
            msDecrypt = New MemoryStream(bData, 0, bData.Length)
            rij = New System.Security.Cryptography.RijndaelManaged()
            csDecrypt = New CryptoStream(msDecrypt, rij.CreateDecryptor(bKey, bIV), CryptoStreamMode.Read)
            loResult = New StreamReader(csDecrypt)
            Decrypt = loResult.ReadToEnd
        Catch ex As Exception
            Decrypt = ""
        End Try

    End Function

    Public Shared Function Encrypt(ByVal data As String) As String
        Dim bIn() As Byte
        Dim msEncrypt As MemoryStream
        Dim csEncrypt As CryptoStream
        Dim rij As RijndaelManaged
        Dim utf8encoder As UTF8Encoding

        Try
            utf8encoder = New UTF8Encoding()
            bIn = utf8encoder.GetBytes(data)
            msEncrypt = New MemoryStream
            rij = New System.Security.Cryptography.RijndaelManaged()
            csEncrypt = New CryptoStream(msEncrypt, rij.CreateEncryptor(bKey, bIV), CryptoStreamMode.Write)
            csEncrypt.Write(bIn, 0, bIn.Length)
            ' FlushFinalBlock writes the padded last block. Without it, the end of the data would
            ' never reach the memory stream.
            csEncrypt.FlushFinalBlock()
            ' GetBuffer returns the stream's whole internal array, which can be longer than the
            ' data written. Length limits the Base64 output to the real ciphertext bytes.
            Encrypt = Convert.ToBase64String(msEncrypt.GetBuffer, 0, CInt(msEncrypt.Length))
        Catch ex As Exception
            Encrypt = ""
        End Try

    End Function

    ''' <summary>
    ''' These report the defaults of a fresh instance (128-bit block, 256-bit key), not the size of
    ''' the shared key above. They are instance methods, unlike Encrypt and Decrypt.
    ''' </summary>
    Public Function BlockSize() As Integer
        Dim rij As RijndaelManaged
        rij = New System.Security.Cryptography.RijndaelManaged()
        BlockSize = rij.BlockSize
    End Function

    Public Function KeySize() As Integer
        Dim rij As RijndaelManaged
        rij = New System.Security.Cryptography.RijndaelManaged()
        KeySize = rij.KeySize
    End Function

End Class
