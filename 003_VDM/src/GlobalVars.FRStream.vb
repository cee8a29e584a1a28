' Joins a list's items into one string and returns its UTF-8 bytes in a new memory stream, rewound
' for reading.
Imports DevExpress.XtraTreeList
Imports System.IO
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Windows
Imports Microsoft.VisualBasic


Partial Module GlobalVars

    Public Function ReturnFRStream(ByVal FRArray As ArrayList) As MemoryStream
        Dim FRStream As New MemoryStream
        Dim FRString As String = ""
        Dim FRBytes() As Byte

        For i As Integer = 0 To FRArray.Count - 1
            ' The & operator turns each item into text, and a Nothing item adds nothing.
            FRString &= FRArray(i)
        Next

        FRBytes = New UTF8Encoding().GetBytes(FRString)
        FRStream.Write(FRBytes, 0, FRBytes.Length)

        ' Writing leaves the position at the end, so without this rewind a caller would read no
        ' bytes.
        FRStream.Position = 0

        Return FRStream
    End Function


End Module
