' Encrypts and decrypts strings with TripleDES, turning UTF-16 text into Base64 ciphertext and
' back. The constructor fixes the key and IV by hashing with SHA-1 and sizing the hash to the
' algorithm's lengths, so any instance built the same way can decrypt what another encrypted. Both
' directions catch every exception and return an empty string, so an empty result is the only
' failure signal.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class clsEncryptor
    ''' <summary>
    ''' Holds the key and IV set in Sub New; each call builds a fresh transform from it.
    ''' </summary>
    Private ReadOnly TripleDes As New TripleDESCryptoServiceProvider

    Public Function EncryptString(plaintext As String) As String
        Try
            Dim plaintextBytes As Byte() = UnicodeEncoding.Unicode.GetBytes(plaintext)
            Dim ms As New MemoryStream
            Using encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write)
                encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
                ' Writes the padded final block before ms is read; without it the last partial
                ' block would be missing from the output.
                encStream.FlushFinalBlock()
                Return Convert.ToBase64String(ms.ToArray)
            End Using
        Catch
            Return ""
        End Try
    End Function

    Public Function DecryptString(encryptedtext As String) As String
        Try
        Dim CipherBytes As Byte() = Convert.FromBase64String(encryptedtext)
        Dim ms As New MemoryStream
        Using decStream As New CryptoStream(ms, TripleDes.CreateDecryptor, CryptoStreamMode.Write)
            decStream.Write(CipherBytes, 0, CipherBytes.Length)
            ' Checks and strips the padding; a wrong key or damaged input fails here and returns
            ' "" through the Catch.
            decStream.FlushFinalBlock()
            Return UnicodeEncoding.Unicode.GetString(ms.ToArray)
        End Using
        Catch
            Return ""
        End Try
    End Function

    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Using Sha1 As New SHA1CryptoServiceProvider
            ' Hash the key 
            Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
            Dim hash() As Byte = Sha1.ComputeHash(keyBytes)
            ' Truncate or pad the hash 
            ReDim Preserve hash(length - 1)
            Return hash
        End Using
    End Function

    Sub New()
        Dim KeyString As String = "ENCRYPTION_KEY_PLACEHOLDER"
        ' KeySize is in bits, so the default 192 \ 8 asks for 24 bytes.
        TripleDes.Key = TruncateHash(KeyString, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)

    End Sub
End Class
