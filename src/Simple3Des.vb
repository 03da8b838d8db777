Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Wraps TripleDES with a key and IV that are both derived from one string, so text can only be
''' decrypted with the same string that encrypted it.
''' </summary>
Public NotInheritable Class Simple3Des
    Private TripleDes As New  _
        TripleDESCryptoServiceProvider

    ''' <summary>
    ''' Hashes the UTF-16 bytes of the key with SHA-1, which gives 20 bytes, and then resizes the
    ''' result. A 24-byte key keeps all 20 hash bytes plus 4 zero bytes, and an 8-byte IV keeps the
    ''' first 8.
    ''' </summary>
    Private Function TruncateHash( _
    ByVal key As String, _
    ByVal length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider

        ' Hash the key.  
        Dim keyBytes() As Byte = _
            System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)
        sha1.Dispose()

        ' Truncate or pad the hash.  
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    Sub New(ByVal key As String)
        ' Initialize the crypto provider.
        TripleDes.Key = TruncateHash(key, _
            TripleDes.KeySize \ 8)
        ' The IV never depends on the key, so every instance uses the same IV.
        TripleDes.IV = TruncateHash("", _
            TripleDes.BlockSize \ 8)
    End Sub

    Public Function EncryptData( _
    ByVal plaintext As String) As String

        ' Convert the plaintext string to a byte array.  
        Dim plaintextBytes() As Byte = _
            System.Text.Encoding.Unicode.GetBytes(plaintext)

        ' Create the stream.  
        Dim ms As New System.IO.MemoryStream
        ' Create the encoder to write to the stream.  
        Using encryptor As ICryptoTransform = TripleDes.CreateEncryptor(), encStream As New CryptoStream(ms, _
            encryptor, _
            System.Security.Cryptography.CryptoStreamMode.Write)

            ' Use the crypto stream to write the byte array to the stream.
            encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
            ' This writes the padded final block. Without it, ms.ToArray would miss the last block.
            encStream.FlushFinalBlock()
        End Using

        ' Convert the encrypted stream to a printable string.
        Return Convert.ToBase64String(ms.ToArray)
    End Function

    ''' <summary>
    ''' Expects Base64 produced by EncryptData under the same key. A wrong key or bad padding throws
    ''' CryptographicException, and input that is not Base64 throws FormatException.
    ''' </summary>
    Public Function DecryptData( _
    ByVal encryptedtext As String) As String

        ' Convert the encrypted text string to a byte array.  
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

        ' Create the stream.  
        Dim ms As New System.IO.MemoryStream
        ' Create the decoder to write to the stream.  
        Using decryptor As ICryptoTransform = TripleDes.CreateDecryptor(), decStream As New CryptoStream(ms, _
            decryptor, _
            System.Security.Cryptography.CryptoStreamMode.Write)

            ' Use the crypto stream to write the byte array to the stream.  
            decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
            decStream.FlushFinalBlock()
        End Using

        ' Convert the plaintext stream to a string.  
        Return System.Text.Encoding.Unicode.GetString( _
            ms.ToArray)
    End Function

End Class
