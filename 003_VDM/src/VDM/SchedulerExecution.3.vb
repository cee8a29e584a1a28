' Turns dotted selector strings such as "Details.PDF.FileName" into file-related text for a
' scheduled export. Tokennize splits the selector into a report kind, a format and a query. It
' then takes FName from the matching member of the held export object for that kind. Inline turns
' the query and that name into the full name, the export location or the bare file name. Option
' Compare Text makes every root, format and query comparison here case-insensitive, so
' "details.pdf.name" resolves the same as "Details.PDF.Name".
Option Compare Text

Namespace VDM
Partial Public Class SchedulerExecution
    ''' <summary>
    ''' One held export object per report kind; Tokennize reads FName through whichever field a
    ''' selector's root names, so that field must be assigned before a selector for it is resolved.
    ''' </summary>
    Dim _ASFinishedReport As ASFinishedReport
    Dim _ASDetails As ASDetails
    Dim _ASSummary As ASSummary
    Dim _ASPivot As ASPivot
    Dim _ASGauge As ASGauge
    Dim _ASChart As ASChart
    ''' <summary>
    ''' Reached only through the "Query" root, and only for its XLSX member.
    ''' </summary>
    Dim _ASCombined As ASCombined

    ''' <summary>
    ''' Returns the resolved text, or an empty string when the root or format is not recognised; a
    ''' selector whose root matches must have at least three dot-separated parts, because Token(1)
    ''' and Token(2) are indexed directly.
    ''' </summary>
    Private Function Tokennize(Selector As String) As String
        Dim Result As String = ""
        ' Parts after the third are ignored, e.g. "Summary.CSV.FileName.extra" still resolves with
        ' Token(2) = "FileName".
        Dim Token() As String = Split(Selector, ".", , CompareMethod.Text)
        Dim Root As String = Token(0)
        ' "Query" accepts only the XLSX format; any other format falls through to the empty
        ' result.
        If (Root = "Query") Then
            Dim Option0 As String = Token(1)
            If (Option0 = "XLSX") Then
                ' Example: "Query.XLSX.Name" returns _ASCombined.FName unchanged.
                Return Inline(Token(2), _ASCombined.FName)
            End If
        ElseIf (Root = "Details") Then
            ' Each of the ten format names selects the same-named member of _ASDetails; the
            ' Summary, Pivot, Chart, Gauge and Finished branches repeat this pattern against their
            ' own fields.
            Dim Option0 As String = Token(1)
            If (Option0 = "PDF") Then
                Return Inline(Token(2), _ASDetails.PDF.FName)
            ElseIf (Option0 = "XLSX") Then
                Return Inline(Token(2), _ASDetails.XLSX.FName)
            ElseIf (Option0 = "XLS") Then
                Return Inline(Token(2), _ASDetails.XLS.FName)
            ElseIf (Option0 = "HTML") Then
                Return Inline(Token(2), _ASDetails.HTML.FName)
            ElseIf (Option0 = "MHT") Then
                Return Inline(Token(2), _ASDetails.MHT.FName)
            ElseIf (Option0 = "RTF") Then
                Return Inline(Token(2), _ASDetails.RTF.FName)
            ElseIf (Option0 = "DOCX") Then
                Return Inline(Token(2), _ASDetails.DOCX.FName)
            ElseIf (Option0 = "CSV") Then
                Return Inline(Token(2), _ASDetails.CSV.FName)
            ElseIf (Option0 = "Text") Then
                ' Matches "Text" in any casing because of Option Compare Text.
                Return Inline(Token(2), _ASDetails.Text.FName)
            ElseIf (Option0 = "Image") Then
                Return Inline(Token(2), _ASDetails.Image.FName)
            End If
        ElseIf (Root = "Summary") Then
            Dim Option0 As String = Token(1)
            If (Option0 = "PDF") Then
                Return Inline(Token(2), _ASSummary.PDF.FName)
            ElseIf (Option0 = "XLSX") Then
                Return Inline(Token(2), _ASSummary.XLSX.FName)
            ElseIf (Option0 = "XLS") Then
                Return Inline(Token(2), _ASSummary.XLS.FName)
            ElseIf (Option0 = "HTML") Then
                Return Inline(Token(2), _ASSummary.HTML.FName)
            ElseIf (Option0 = "MHT") Then
                Return Inline(Token(2), _ASSummary.MHT.FName)
            ElseIf (Option0 = "RTF") Then
                Return Inline(Token(2), _ASSummary.RTF.FName)
            ElseIf (Option0 = "DOCX") Then
                Return Inline(Token(2), _ASSummary.DOCX.FName)
            ElseIf (Option0 = "CSV") Then
                Return Inline(Token(2), _ASSummary.CSV.FName)
            ElseIf (Option0 = "Text") Then
                Return Inline(Token(2), _ASSummary.Text.FName)
            ElseIf (Option0 = "Image") Then
                Return Inline(Token(2), _ASSummary.Image.FName)
            End If
        ElseIf (Root = "Pivot") Then
            Dim Option0 As String = Token(1)
            If (Option0 = "PDF") Then
                Return Inline(Token(2), _ASPivot.PDF.FName)
            ElseIf (Option0 = "XLSX") Then
                Return Inline(Token(2), _ASPivot.XLSX.FName)
            ElseIf (Option0 = "XLS") Then
                Return Inline(Token(2), _ASPivot.XLS.FName)
            ElseIf (Option0 = "HTML") Then
                Return Inline(Token(2), _ASPivot.HTML.FName)
            ElseIf (Option0 = "MHT") Then
                Return Inline(Token(2), _ASPivot.MHT.FName)
            ElseIf (Option0 = "RTF") Then
                Return Inline(Token(2), _ASPivot.RTF.FName)
            ElseIf (Option0 = "DOCX") Then
                Return Inline(Token(2), _ASPivot.DOCX.FName)
            ElseIf (Option0 = "CSV") Then
                Return Inline(Token(2), _ASPivot.CSV.FName)
            ElseIf (Option0 = "Text") Then
                Return Inline(Token(2), _ASPivot.Text.FName)
            ElseIf (Option0 = "Image") Then
                Return Inline(Token(2), _ASPivot.Image.FName)
            End If
        ElseIf (Root = "Chart") Then
            Dim Option0 As String = Token(1)
            If (Option0 = "PDF") Then
                Return Inline(Token(2), _ASChart.PDF.FName)
            ElseIf (Option0 = "XLSX") Then
                Return Inline(Token(2), _ASChart.XLSX.FName)
            ElseIf (Option0 = "XLS") Then
                Return Inline(Token(2), _ASChart.XLS.FName)
            ElseIf (Option0 = "HTML") Then
                Return Inline(Token(2), _ASChart.HTML.FName)
            ElseIf (Option0 = "MHT") Then
                Return Inline(Token(2), _ASChart.MHT.FName)
            ElseIf (Option0 = "RTF") Then
                Return Inline(Token(2), _ASChart.RTF.FName)
            ElseIf (Option0 = "DOCX") Then
                Return Inline(Token(2), _ASChart.DOCX.FName)
            ElseIf (Option0 = "CSV") Then
                Return Inline(Token(2), _ASChart.CSV.FName)
            ElseIf (Option0 = "Text") Then
                Return Inline(Token(2), _ASChart.Text.FName)
            ElseIf (Option0 = "Image") Then
                Return Inline(Token(2), _ASChart.Image.FName)
            End If
        ElseIf (Root = "Gauge") Then
            Dim Option0 As String = Token(1)
            If (Option0 = "PDF") Then
                Return Inline(Token(2), _ASGauge.PDF.FName)
            ElseIf (Option0 = "XLSX") Then
                Return Inline(Token(2), _ASGauge.XLSX.FName)
            ElseIf (Option0 = "XLS") Then
                Return Inline(Token(2), _ASGauge.XLS.FName)
            ElseIf (Option0 = "HTML") Then
                Return Inline(Token(2), _ASGauge.HTML.FName)
            ElseIf (Option0 = "MHT") Then
                Return Inline(Token(2), _ASGauge.MHT.FName)
            ElseIf (Option0 = "RTF") Then
                Return Inline(Token(2), _ASGauge.RTF.FName)
            ElseIf (Option0 = "DOCX") Then
                Return Inline(Token(2), _ASGauge.DOCX.FName)
            ElseIf (Option0 = "CSV") Then
                Return Inline(Token(2), _ASGauge.CSV.FName)
            ElseIf (Option0 = "Text") Then
                Return Inline(Token(2), _ASGauge.Text.FName)
            ElseIf (Option0 = "Image") Then
                Return Inline(Token(2), _ASGauge.Image.FName)
            End If
        ElseIf (Root = "Finished") Then
            ' The "Finished" root reads from _ASFinishedReport.
            Dim Option0 As String = Token(1)
            If (Option0 = "PDF") Then
                Return Inline(Token(2), _ASFinishedReport.PDF.FName)
            ElseIf (Option0 = "XLSX") Then
                Return Inline(Token(2), _ASFinishedReport.XLSX.FName)
            ElseIf (Option0 = "XLS") Then
                Return Inline(Token(2), _ASFinishedReport.XLS.FName)
            ElseIf (Option0 = "HTML") Then
                Return Inline(Token(2), _ASFinishedReport.HTML.FName)
            ElseIf (Option0 = "MHT") Then
                Return Inline(Token(2), _ASFinishedReport.MHT.FName)
            ElseIf (Option0 = "RTF") Then
                Return Inline(Token(2), _ASFinishedReport.RTF.FName)
            ElseIf (Option0 = "DOCX") Then
                Return Inline(Token(2), _ASFinishedReport.DOCX.FName)
            ElseIf (Option0 = "CSV") Then
                Return Inline(Token(2), _ASFinishedReport.CSV.FName)
            ElseIf (Option0 = "Text") Then
                Return Inline(Token(2), _ASFinishedReport.Text.FName)
            ElseIf (Option0 = "Image") Then
                Return Inline(Token(2), _ASFinishedReport.Image.FName)
            End If
        End If
        ' Only reached when no branch returned, so the caller gets "" for an unknown root, or for
        ' a known root with an unknown format.
        Return Result
    End Function

    ''' <summary>
    ''' Maps the query word onto FName: "Name" and any unrecognised word both return FName as given,
    ''' so a misspelt query silently yields the full name.
    ''' </summary>
    Private Function Inline(Query As String, FName As String) As String
        Select Case Query
            Case "Name"
                Return FName
            Case "Location"
                ' Taken from _ASDetails whatever field supplied FName, so a "Chart.PDF.Location"
                ' selector still needs _ASDetails to be assigned.
                Return _ASDetails.ExportLocation
            Case "FileName"
                ' Keeps only the part after the last directory separator, e.g. "C:\Out\report.pdf"
                ' gives "report.pdf"; a name ending in a separator gives "".
                Return IO.Path.GetFileName(FName)
            Case Else
                Return FName
        End Select
    End Function

End Class
End Namespace
