Imports System.IO
Imports System.Security.Cryptography
Imports System.Collections

Public Class FileEncrypt

#Region " Class Variables "
	Private strFileToEncrypt As String
	Private strFileToDecrypt As String
	Private strOutputEncrypt As String
	Private strOutputDecrypt As String
	Private fsInput As System.IO.FileStream
	Private fsOutput As System.IO.FileStream
#End Region

	Public Function CreateKey(ByVal strPassword As String) As Byte()
		'Convert strPassword to an array and store in chrData.
		Dim chrData As Char() = strPassword.ToCharArray
		'Use intLength to get strPassword size.
		Dim intLength As Integer = chrData.GetUpperBound(0)

		'Declare bytDataToHash and make it the same size as chrData.
		Dim bytDataToHash(intLength) As Byte

		'Use For Next to convert and store chrData into bytDataToHash.
		For i As Integer = 0 To chrData.GetUpperBound(0)
			bytDataToHash(i) = CByte(Asc(chrData(i)))
		Next

		'Declare what hash to use.
		Dim SHA512 As New System.Security.Cryptography.SHA512Managed
		'Declare bytResult, Hash bytDataToHash and store it in bytResult.
		Dim bytResult As Byte() = SHA512.ComputeHash(bytDataToHash)

		'Declare bytKey(31).  It will hold 256 bits.
		Dim bytKey(31) As Byte

		'Use For Next to put a specific size (256 bits) of 
		'bytResult into bytKey. The 0 To 31 will put the first 256 bits
		'of 512 bits into bytKey.
		For i As Integer = 0 To 31
			bytKey(i) = bytResult(i)
		Next

		Return bytKey 'Return the key.
	End Function

	Public Function CreateIV(ByVal strPassword As String) As Byte()
		'Convert strPassword to an array and store in chrData.
		Dim chrData As Char() = strPassword.ToCharArray
		'Use intLength to get strPassword size.
		Dim intLength As Integer = chrData.GetUpperBound(0)

		'Declare bytDataToHash and make it the same size as chrData.
		Dim bytDataToHash(intLength) As Byte

		'Use For Next to convert and store chrData into bytDataToHash
		For i As Integer = 0 To chrData.GetUpperBound(0)
			bytDataToHash(i) = CByte(Asc(chrData(i)))
		Next

		'Declare what hash to use.
		Dim SHA512 As New System.Security.Cryptography.SHA512Managed
		'Declare bytResult, Hash bytDataToHash and store it in bytResult.
		Dim bytResult As Byte() = SHA512.ComputeHash(bytDataToHash)

		'Declare bytIV(15).  It will hold 128 bits.
		Dim bytIV(15) As Byte

		'Use For Next to put a specific size (128 bits) of bytResult into bytIV.
		'Starts at the 32nd byte of bytResult and copies 128 bits into bytIV.
		For i As Integer = 32 To 47
			bytIV(i - 32) = bytResult(i)
		Next

		Return bytIV 'Return the IV.
	End Function

	Public Function DecryptFile(ByVal strInputFile As String, _
	 ByVal bytKey As Byte(), _
	 ByVal bytIV As Byte()) As System.Collections.ArrayList
		' Declare a new MemoryStream object.
		Dim msOutput As New MemoryStream

		fsInput = New FileStream(strInputFile, FileMode.Open, FileAccess.Read)
		Try

		'Declare bytBuffer and declare its size.
		Dim bytBuffer(fsInput.Length - 1) As Byte
		Dim lngPosition As Long = 0
		Dim lngFileLength As Long = fsInput.Length
		Dim intBytesRead As Integer

		Dim cspRijndael As New RijndaelManaged

		Dim csDecrypt As New CryptoStream(msOutput, _
		    cspRijndael.CreateDecryptor(bytKey, bytIV), _
		    CryptoStreamMode.Write)

		' Decrypt the input file and write the result 
		' to the memory stream.
		Do While lngPosition < lngFileLength
			intBytesRead = fsInput.Read(bytBuffer, 0, fsInput.Length)
			csDecrypt.Write(bytBuffer, 0, intBytesRead)
			lngPosition = lngPosition + intBytesRead
		Loop

		csDecrypt.FlushFinalBlock()

		' Set the current position to 0 to read from 
		' the beginning of the memory stream.
		msOutput.Position = 0

		Dim sr As New StreamReader(msOutput)

		Dim allLines As New ArrayList

		While sr.Peek >= 0
			allLines.Add(sr.ReadLine())
		End While

		csDecrypt.Close()
		fsInput.Close()

		Return allLines
		Finally
			fsInput.Close()
		End Try
	End Function

	Public Sub Encrypt(ByVal strInputFile As String, _
		ByVal strOutputFile As String, _
		 ByVal bytKey As Byte(), _
		 ByVal bytIV As Byte())
		'Open the input & output files.
		fsInput = New FileStream(strInputFile, FileMode.Open, FileAccess.Read)
		Try
		fsOutput = New FileStream(strOutputFile, FileMode.Create, FileAccess.Write)
		'Empty the output file.
		fsOutput.SetLength(0)

		'Declare & Initialize variables.
		'This will hold 1 block of data at a time.
		Dim bytBuffer(4096) As Byte
		'This will hold our position in the file. Starts at 0.
		Dim lngPosition As Long = 0
		Dim lngFileLength As Long = fsInput.Length
		Dim intBytesRead As Integer

		' Declare variables for encrypting and decrypting.
		Dim cspRijndael As New RijndaelManaged

		' Since we need both the encryptor/decryptor we 
		' would normally put this code into a seperate 
		' function that both the Encrpt and Decrypt functions
		' could call.  To keep things all in one place I placed
		' it here. Normally all we would need to do is call 
		' cspRijndael.CreateEncryptor(key, IV) or .CreateDecryptor(key, IV)
		' depending on our action.
		Dim csEncrypt As New CryptoStream(fsOutput, _
		    cspRijndael.CreateEncryptor(bytKey, bytIV), _
		    CryptoStreamMode.Write)

		Do While lngPosition < lngFileLength
			intBytesRead = fsInput.Read(bytBuffer, 0, 4096)
			csEncrypt.Write(bytBuffer, 0, intBytesRead)
			lngPosition = lngPosition + intBytesRead
		Loop

		' Close all inputs and outputs.
		csEncrypt.Close()
		fsInput.Close()
		fsOutput.Close()
		Finally
			fsInput.Close()
			If fsOutput IsNot Nothing Then fsOutput.Close()
		End Try
	End Sub

	Public Enum CryptoAction
		ActionEncrypt = 1
		ActionDecrypt = 2
	End Enum

End Class
