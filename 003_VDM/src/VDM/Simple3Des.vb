' Encrypts and decrypts strings with Triple DES from a key string passed to the constructor,
' exchanging ciphertext as Base64 text of the UTF-16 bytes.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Namespace VDM
Public Class Simple3Des
    Private cryptoService As New TripleDESCryptoServiceProvider

    Public Sub New(ByVal key As String)
        ' KeySize defaults to 192 bits, so the key is 24 bytes. The IV uses the 64-bit BlockSize
        ' and gets 8 bytes.
        Me.cryptoService.Key = GetLegalKey(key, Me.cryptoService.KeySize \ 8)
        Me.cryptoService.IV = GetLegalKey("", Me.cryptoService.BlockSize \ 8)
    End Sub

    Private Function GetLegalKey(ByVal key As String, ByVal size As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider
        Dim keybytes() As Byte = Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keybytes)
        ' Fits the 20-byte SHA-1 hash to size. For 24, four zero bytes are appended; for 8, only
        ' the first eight bytes remain.
        ReDim Preserve hash(size - 1)
        Return hash
    End Function

    Public Function EncryptData(ByVal plaintext As String) As String
        Dim plaintextbytes() As Byte = Encoding.Unicode.GetBytes(plaintext)
        Dim ms As New System.IO.MemoryStream
        Dim encStream As New CryptoStream(ms, Me.cryptoService.CreateEncryptor(), CryptoStreamMode.Write)
        encStream.Write(plaintextbytes, 0, plaintextbytes.Length)
        encStream.FlushFinalBlock()

        Return Convert.ToBase64String(ms.ToArray)
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String

        ' Expects Base64 output of EncryptData made with the same key. FromBase64String throws on
        ' text that is not Base64.
        Dim encryptedbytes() As Byte = Convert.FromBase64String(encryptedtext)
        Dim ms As New System.IO.MemoryStream
        Dim decStream As New CryptoStream(ms, Me.cryptoService.CreateDecryptor(), CryptoStreamMode.Write)
        decStream.Write(encryptedbytes, 0, encryptedbytes.Length)
        decStream.FlushFinalBlock()
        Return Encoding.Unicode.GetString(ms.ToArray)
    End Function
End Class
End Namespace
