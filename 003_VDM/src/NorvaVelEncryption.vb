Imports System
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Public Class NorvaVelEncryption
    Private TripleDes As New TripleDESCryptoServiceProvider

    ' Truncates The Hash Of The Passed Key: to the correct length for fitting in
    'the key and initial number of bytes.
    Private Function TruncateHash(ByVal key As String,
      ByVal length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider
        ' Hash The Key 
        Dim HashArray() As Byte
        Dim KeyArray() As Byte
        KeyArray = UnicodeEncoding.Unicode.GetBytes(key)
        HashArray = sha1.ComputeHash(KeyArray)

        ' Truncate The Hash And Return
        ReDim Preserve HashArray(length - 1)
        Return HashArray

    End Function

    ' Initializes triple des object with given values.
    ' Truncates the supplied key to fit the triple des
    ' requirements Of 24 bytes.
    Sub New(ByVal key As String)
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

    ' Decrypts the data encrypted with this file's encrypt
    ' function.
    Function DecryptData(ByVal encryptedtext As String) As String
        ' Convert The Encrypted Text From A Base64 String
        ' To an array of Bytes.
        Dim encryptedBytes() As Byte
        encryptedBytes = Convert.FromBase64String(encryptedtext)

        ' Decrypt The Encrypted Bytes Using The TripleDes
        ' Object With The Given Key And Initialization Vector
        Dim ms As New MemoryStream
        Dim cs As CryptoStream = New CryptoStream(ms,
           TripleDes.CreateDecryptor,
           CryptoStreamMode.Write)
        cs.Write(encryptedBytes, 0, encryptedBytes.Length)
        cs.FlushFinalBlock()

        ' And Get The Bytes From The Memory Stream And Convert
        ' Them To An Unencrypted String.
        Return UnicodeEncoding.Unicode.GetString(ms.ToArray)
    End Function 'Decrypt Data
End Class
