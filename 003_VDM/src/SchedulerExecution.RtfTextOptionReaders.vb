' Turns "||"-delimited settings strings into export options: ReadRTF and ReadText build and return
' new objects, while ReadDOCXDocument fills metadata into one the caller holds. Fields are read by
' position.
Option Compare Text

Imports System.Text

Partial Public Class SchedulerExecution

	Private Function ReadRTF(ByVal XLSXSettings As String) As ASRTF
		Dim asr As New ASRTF
		' A string with fewer than eight fields makes a later index throw
		' IndexOutOfRangeException.
		Dim Settings() As String = Split(XLSXSettings, "||")
		asr.Enabled = Settings(0)
		asr.Options.EmptyFirstPageHeaderFooter = Settings(1)
		asr.Options.ExportMode = Settings(2)
		asr.Options.ExportPageBreaks = Settings(3)
		asr.Options.ExportWatermarks = Settings(4)
		asr.Options.KeepRowHeight = Settings(5)
		asr.Options.PageRange = Settings(6)
		asr.Options.RasterizationResolution = Settings(7)
		Return asr
	End Function
	Private Function ReadText(ByVal XLSXSettings As String) As ASText
		Dim asr As New ASText
		Dim Settings() As String = Split(XLSXSettings, "||")
		asr.Enabled = Settings(0)
		' Option Compare Text makes this name match case-insensitive; an unknown name leaves
		' Encoding unchanged.
		Dim encodingInfo = Encoding.GetEncodings().FirstOrDefault(Function(e) e.DisplayName = Settings(1))
		If Not encodingInfo Is Nothing Then asr.Options.Encoding = encodingInfo.GetEncoding()
		asr.Options.QuoteStringsWithSeparators = Settings(2)
		' The stored separator spells "|" as PIPE, so "PIPE" becomes "|".
		asr.Options.Separator = Settings(3).Replace("PIPE", "|")
		asr.Options.TextExportMode = Settings(4)
		Return asr
	End Function

	Private Sub ReadDOCXDocument(ByVal Options As ASDOCX, ByVal XLSXDocument As String)
		' Needs six fields, author first and title last.
		Dim Settings() As String = Split(XLSXDocument, "||")
		Options.Options.DocumentOptions.Author = Settings(0)
		Options.Options.DocumentOptions.Category = Settings(1)
		Options.Options.DocumentOptions.Comments = Settings(2)
		Options.Options.DocumentOptions.Keywords = Settings(3)
		Options.Options.DocumentOptions.Subject = Settings(4)
		Options.Options.DocumentOptions.Title = Settings(5)
	End Sub

End Class
