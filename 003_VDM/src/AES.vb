' Encrypts and decrypts UTF-8 text with Rijndael in ECB mode, producing and accepting Base64. Each
' function derives its own key from the password, so decryption needs the password given to either
' AES_Encrypt overload, and any exception becomes an empty string.
Option Compare Text
Imports System.Security.Cryptography
Imports System.Text

Module AES
	Function AES_Encrypt(ByVal input As String, pass As String) As String
		Dim AES As New RijndaelManaged
		Dim Hash_AES As New MD5CryptoServiceProvider
		Dim encrypted As String = ""

		Try
			Dim hash(31) As Byte
			' The password is wrapped in fixed prefix and suffix text and hashed with MD5; ASCII
			' encoding turns each non-ASCII character into '?', so passwords differing only in
			' such characters give the same key.
			Dim temp() As Byte = Hash_AES.ComputeHash(ASCIIEncoding.ASCII.GetBytes("YOUR_SALT_PREFIX" + pass + "YOUR_SALT_SUFFIX"))
			Array.Copy(temp, 0, hash, 0, 16)
			' The 16-byte digest is copied twice into a 32-byte buffer, the second copy starting
			' at index 15, and that 32-byte buffer sets a 256-bit key.
			Array.Copy(temp, 0, hash, 15, 16)
			AES.Key = hash
			AES.Mode = Security.Cryptography.CipherMode.ECB
			Dim DESEncrypter As ICryptoTransform = AES.CreateEncryptor
			Dim Buffer As Byte() = UTF8Encoding.UTF8.GetBytes(input)
			' ECB with the default PKCS7 padding uses no IV, so equal input and password always
			' give equal output; "abc" pads to one 16-byte block, which is 24 Base64 characters.
			encrypted = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
			Return encrypted
		Catch ex As Exception
			Return ""
		End Try
	End Function


	Function AES_Encrypt(ByVal input As String, pass As String, IgnoreIfEmpty As Boolean) As String
		Dim AES As New RijndaelManaged
		Dim Hash_AES As New MD5CryptoServiceProvider
		Dim encrypted As String = ""

		' Empty input returns an empty string here instead of encrypting a lone padding block.
		If input = "" Then Return ""

		Try
			Dim hash(31) As Byte
			Dim temp() As Byte = Hash_AES.ComputeHash(ASCIIEncoding.ASCII.GetBytes("YOUR_SALT_PREFIX" + pass + "YOUR_SALT_SUFFIX"))
			Array.Copy(temp, 0, hash, 0, 16)
			Array.Copy(temp, 0, hash, 15, 16)
			AES.Key = hash
			AES.Mode = Security.Cryptography.CipherMode.ECB
			Dim DESEncrypter As ICryptoTransform = AES.CreateEncryptor
			Dim Buffer As Byte() = UTF8Encoding.UTF8.GetBytes(input)
			encrypted = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
			Return encrypted
		Catch ex As Exception
			Return ""
		End Try
	End Function


	Function AES_Decrypt(ByVal input As String, pass As String) As String
		Dim AES As New RijndaelManaged
		Dim Hash_AES As New MD5CryptoServiceProvider
		Dim decrypted As String = ""
		Try
			Dim hash(31) As Byte
			Dim temp() As Byte = Hash_AES.ComputeHash(ASCIIEncoding.ASCII.GetBytes("YOUR_SALT_PREFIX" + pass + "YOUR_SALT_SUFFIX"))
			Array.Copy(temp, 0, hash, 0, 16)
			Array.Copy(temp, 0, hash, 15, 16)
			AES.Key = hash
			AES.Mode = Security.Cryptography.CipherMode.ECB
			Dim DESEncrypter As ICryptoTransform = AES.CreateDecryptor
			Dim Buffer As Byte() = Convert.FromBase64String(input)
			decrypted = UTF8Encoding.UTF8.GetString(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
			Return decrypted
		Catch ex As Exception
			Return ""
		End Try
	End Function
End Module
