' Stands in for DevExpress Office (Utils, NumberConverters): document-unit conversions and number-to-words.
Namespace DevExpress.Office.Utils

    Public Enum RichEditClipboardMode
        [Default]
        Enabled
        Disabled
    End Enum

    ''' <summary>Document units are 1/300 inch.</summary>
    Public NotInheritable Class Units
        Private Sub New()
        End Sub

        Public Shared Function InchesToDocumentsF(value As Single) As Single
            Return value * 300.0F
        End Function

        Public Shared Function DocumentsToPixels(value As Rectangle, dpiX As Single, dpiY As Single) As Rectangle
            Return New Rectangle(CInt(value.X * dpiX / 300), CInt(value.Y * dpiY / 300), CInt(value.Width * dpiX / 300), CInt(value.Height * dpiY / 300))
        End Function

        Public Shared Function PixelsToDocuments(value As Point, dpiX As Single, dpiY As Single) As Point
            Return New Point(CInt(value.X * 300 / dpiX), CInt(value.Y * 300 / dpiY))
        End Function
    End Class

End Namespace

Namespace DevExpress.Office.NumberConverters

    Public Enum NumberingFormat
        [Decimal]
        CardinalText
    End Enum

    Public Enum LanguageId
        English
    End Enum

    ''' <summary>Writes a number in English words ("one hundred twenty-three").</summary>
    Public Class OrdinalBasedNumberConverter
        Private Shared ReadOnly Small As String() = {"zero", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten",
            "eleven", "twelve", "thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen"}
        Private Shared ReadOnly Tens As String() = {"", "", "twenty", "thirty", "forty", "fifty", "sixty", "seventy", "eighty", "ninety"}
        Private Shared ReadOnly Scales As String() = {"", " thousand", " million", " billion"}

        ''' <summary>
        ''' Both arguments are ignored and every converter writes English words, unlike DevExpress,
        ''' which picks the converter by format and language, so NumberingFormat.Decimal would give
        ''' digits such as "123" rather than "one hundred twenty-three".
        ''' </summary>
        Public Shared Function CreateConverter(format As NumberingFormat, language As LanguageId) As OrdinalBasedNumberConverter
            Return New OrdinalBasedNumberConverter()
        End Function

        Public Function ConvertNumber(value As Long) As String
            If value < 0 Then Return "minus " & ConvertNumber(-value)
            If value < 20 Then Return Small(CInt(value))
            Dim parts As New List(Of String)
            Dim scale = 0
            While value > 0
                Dim chunk = CInt(value Mod 1000)
                If chunk > 0 Then parts.Insert(0, Hundreds(chunk) & Scales(scale))
                value \= 1000
                scale += 1
            End While
            Return String.Join(" ", parts)
        End Function

        Private Shared Function Hundreds(n As Integer) As String
            Dim words As New List(Of String)
            If n >= 100 Then words.Add(Small(n \ 100) & " hundred")
            n = n Mod 100
            If n >= 20 Then
                words.Add(Tens(n \ 10) & If(n Mod 10 > 0, "-" & Small(n Mod 10), ""))
            ElseIf n > 0 Then
                words.Add(Small(n))
            End If
            Return String.Join(" ", words)
        End Function
    End Class

End Namespace
