' Encrypts strings to bytes and decrypts them back with Triple DES. The constructor sets one fixed
' key and IV, and both methods use them, so Decrypt only recovers data made by Encrypt with the
' same key and IV. Text goes in and out as UTF-8. The provider's defaults apply, which are CBC
' mode with PKCS7 padding.
Imports System
Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography

Namespace VDM
Public class TripleDES
    ' Define bytearrays to hold key value and initialisation vector 
    private key() as Byte 
    private iv() as Byte 
  
    ''' <summary>
    ''' The key is the ASCII bytes of a fixed string. Triple DES accepts only 16- or 24-byte keys;
    ''' any other length makes CreateEncryptor throw.
    ''' </summary>
    public Sub New
        ' We need a 24 byte key 
        key = Encoding.ASCII.GetBytes("KEY_PLACEHOLDER_24_BYTES")
        ' We need an 8 byte IV 
        iv = New Byte() {10, 28, 10, 18, 76, 11, 24, 80}
    End Sub 
    
    ''' <summary>
    ''' PKCS7 padding rounds the output up to the next whole 8-byte block. For example, 5 UTF-8
    ''' bytes give 8, 8 bytes give 16, and an empty string gives 8.
    ''' </summary>
    public Function Encrypt(plainText as string ) as byte()
        ' Next we need a crypto transform from the tds 
        Dim utf8encoder as new UTF8Encoding 
  
        Dim inputInBytes() as byte 
        inputInBytes=utf8encoder.GetBytes(plainText) 
  
        Dim tdsProvider as new TripleDESCryptoServiceProvider
        dim tdsEncryptor as ICryptoTransform = tdsProvider.CreateEncryptor(key, iv) 
        ' Create the streams used for encryption. 
        Dim msEncrypt as new MemoryStream 
  
        Dim csEncrypt as new CryptoStream(msEncrypt, tdsEncryptor, CryptoStreamMode.Write) 
        csEncrypt.Write(inputInBytes, 0, inputInBytes.Length) 
        ' FlushFinalBlock writes the last padded block; without it the final block would be
        ' missing from the stream.
        csEncrypt.FlushFinalBlock 
        msEncrypt.Position=0 
        ' The upper bound Length-1 makes the array exactly as long as the ciphertext.
        dim returnbuffer(msEncrypt.Length-1) as Byte 
  
        msEncrypt.Read(returnbuffer,0,msEncrypt.Length) 
        csEncrypt.Close 
        return returnbuffer 
    End Function

    ''' <summary>
    ''' FlushFinalBlock throws CryptographicException if the input length is not a multiple of 8 or
    ''' the padding is wrong.
    ''' </summary>
    public Function Decrypt(inputInBytes() as byte) as String
        Dim utf8encoder as new UTF8Encoding
  
        Dim tdsProvider as new TripleDESCryptoServiceProvider
        Dim tdsDecryptor as ICryptoTransform = tdsProvider.CreateDecryptor(key, iv) 
        ' Create the streams used for decryption. 
        Dim msDecrypt as new MemoryStream 
  
        Dim csDecrypt as new CryptoStream(msDecrypt, tdsDecryptor, CryptoStreamMode.Write) 
        csDecrypt.Write(inputInBytes, 0, inputInBytes.Length) 
        csDecrypt.FlushFinalBlock 
        msDecrypt.Position=0 
        ' The buffer is sized to the decrypted length with padding already removed, so the string
        ' has no trailing bytes.
        Dim returnbuffer(msDecrypt.Length-1) as Byte 
  
        Dim count as Integer 
        count=msDecrypt.Read(returnbuffer,0,msDecrypt.Length) 
        csDecrypt.Close 
        Dim returnText as New System.Text.UTF8Encoding 
        dim s as String = returnText.GetString(returnbuffer) 
        return s 
    End Function

End Class
End Namespace
