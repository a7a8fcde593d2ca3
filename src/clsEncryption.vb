Imports SelviRex.Modules.Logging
Imports System.Security.Cryptography
Imports System.IO


Public Class clsEncryption

    Private TripleDes As New TripleDESCryptoServiceProvider
    Dim Logger As Logger

    Sub New(ByVal key As String, ByVal LogConf As LogConfig)
        Logger = LogConf.GetLogger()
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

    Private Function TruncateHash(ByVal key As String,
                                  ByVal length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider

        ' Hash the key.  
        Dim keyBytes() As Byte =
            System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)

        ' Truncate or pad the hash.  
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    Public Function EncryptData(ByVal plaintext As String) As String

        ' Convert the plaintext string to a byte array.  
        Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes("<ENCRYPTION_PREFIX_PLACEHOLDER>" & plaintext)

        ' Create the stream.  
        Dim ms As New System.IO.MemoryStream
        ' Create the encoder to write to the stream.  
        Dim encStream As New CryptoStream(ms,
            TripleDes.CreateEncryptor(),
            System.Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        encStream.FlushFinalBlock()

        ' Convert the encrypted stream to a printable string. 
        EncryptData = Convert.ToBase64String(ms.ToArray)
    End Function


    Public Function DecryptData(ByVal encryptedtext As String) As String

        Dim encryptedBytes() As Byte
        Try
            ' Convert the encrypted text string to a byte array.  
            encryptedBytes = Convert.FromBase64String(encryptedtext)

            ' Create the stream.  
            Dim ms As New System.IO.MemoryStream
            ' Create the decoder to write to the stream.  
            Dim decStream As New CryptoStream(ms,
                TripleDes.CreateDecryptor(),
                System.Security.Cryptography.CryptoStreamMode.Write)

            ' Use the crypto stream to write the byte array to the stream.
            decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
            decStream.FlushFinalBlock()

            Dim result As String = System.Text.Encoding.Unicode.GetString(ms.ToArray)
            result = result.Replace("<ENCRYPTION_PREFIX_PLACEHOLDER>", "")

            ' Convert the plaintext stream to a string.  
            DecryptData = result

        Catch
            DecryptData = Nothing
        End Try

    End Function

End Class
