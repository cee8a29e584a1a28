' Loads one command definition from a delimited text file into the command text, a field-name flag
' and a list of command values. Each line is split on VGen.sParDelimiter: the second piece is a
' tag and the third is its payload. Under Option Compare Text, the tags match without regard to
' case.
Option Compare Text

Imports System.IO

Namespace VDM
Public Class CTable
    Public Property Name As String
    Public Property CommandText As String
    Public Property ReplaceFieldNames As Boolean
    Public Property CValues As New List(Of CommandValue)

    ''' <summary>
    ''' Every line needs at least three pieces, or indexing throws. Lines with unknown tags are
    ''' skipped, and Name is never set here.
    ''' </summary>
    Public Sub ReadCommandTable(File As String)
        Dim lines() As String = System.IO.File.ReadAllLines(File)
        Dim n As Integer = lines.Count - 1
        For i As Integer = 0 To n
            Dim words() As String = Split(lines(i), VGen.sParDelimiter, -1, CompareMethod.Text)
            Select Case words(1)
                Case "CVALUE"
                    ' The payload must hold at least five "¬"-separated parts, in the order used
                    ' below, or indexing throws.
                    Dim CArr() As String = Split(words(2), "¬", -1, CompareMethod.Text)
                    Dim Cmd As New CommandValue
                    Cmd.Name = CArr(0)
                    Cmd.Description = CArr(1)
                    Cmd.FieldName = CArr(2)
                    Cmd.DataType = CArr(3)
                    Cmd.FieldEndCharacter = CArr(4)
                    CValues.Add(Cmd)
                Case "CTEXT"
                    CommandText = words(2).Replace(vbNewLine, vbCrLf)
                Case "FMTNM"
                    ' CBool accepts "True"/"False" text or numbers, so "1" gives True; other text
                    ' throws InvalidCastException.
                    ReplaceFieldNames = CBool(words(2))
            End Select
        Next
    End Sub
End Class
End Namespace
