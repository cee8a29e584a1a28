' Rebuilds export settings for PDF, RTF, text and DOCX output from strings whose fields are
' separated by Chr(255), reading each field by its fixed position. The three functions each create
' a new settings object. The subs fill nested option groups of an object passed in, so the
' password and permissions subs need an ASPDF that already exists. Each token is assigned as a
' string, so any conversion to the target property's type happens at assignment.
Option Compare Text

Imports System.ComponentModel
Imports System.Xml.Serialization
Imports DevExpress.Printing.Core
Imports DevExpress.Utils
Imports DevExpress.XtraPrinting
Imports security
Imports VB = Microsoft.VisualBasic

Namespace VDM
Partial Public Class SchedulerExecution
    Private Function Properties_PDF(ByVal value As String) As ASPDF
        Dim Prop As ASPDF = New ASPDF()
        ' Needs at least ten tokens (indexes 0 to 9); a shorter string throws
        ' IndexOutOfRangeException at the first missing index.
        Dim TOKENS() As String = Split(value, Chr(255))
        Prop.Enabled = TOKENS(0)
        Prop.Options.AdditionalMetadata = TOKENS(1)
        Prop.Options.ConvertImagesToJpeg = TOKENS(2)
        Prop.Options.ExportEditingFieldsToAcroForms = TOKENS(3)
        Prop.Options.ImageQuality = TOKENS(4)
        Prop.Options.NeverEmbeddedFonts = TOKENS(5)
        Prop.Options.PageRange = TOKENS(6)
        Prop.Options.PdfACompatibility = TOKENS(7)

        Prop.Options.RasterizationResolution = TOKENS(8)
        Prop.Options.ShowPrintDialogOnOpen = TOKENS(9)
        Return Prop
    End Function

    Private Sub Properties_PDF_DocumentOptions(ByVal PDF As ASPDF, ByVal value As String)
        Dim TOKENS() As String = Split(value, Chr(255))
        ' Fills the document fields of an existing PDF from six positional tokens.
        PDF.Options.DocumentOptions.Application = TOKENS(0)
        PDF.Options.DocumentOptions.Author = TOKENS(1)
        PDF.Options.DocumentOptions.Keywords = TOKENS(2)
        PDF.Options.DocumentOptions.Producer = TOKENS(3)
        PDF.Options.DocumentOptions.Subject = TOKENS(4)
        PDF.Options.DocumentOptions.Title = TOKENS(5)
    End Sub
    Private Sub Properties_PDF_PasswordSecurityOptions(ByVal PDF As ASPDF, ByVal value As String)
        Dim TOKENS() As String = Split(value, Chr(255))
        PDF.Options.PasswordSecurityOptions.EncryptionLevel = TOKENS(0)
        PDF.Options.PasswordSecurityOptions.OpenPassword = TOKENS(1)
        ' The permissions password is optional: with only two tokens, as in "level" & Chr(255) &
        ' "pwd", it becomes an empty string instead of throwing.
        PDF.Options.PasswordSecurityOptions.PermissionsPassword = If(TOKENS.Count > 2, TOKENS(2), "")
        ' Runs only after all three password fields are set, so it acts on the values just read.
        PDF.DecryptPasswords()
    End Sub
    Private Sub Properties_PDF_PasswordSecurityOptions_PermissionsOptions(ByVal PDF As ASPDF, ByVal value As String)
        Dim TOKENS() As String = Split(value, Chr(255))
        ' Four positional tokens set the permission flags on the PDF's password options.
        PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableScreenReaders = TOKENS(0)
        PDF.Options.PasswordSecurityOptions.PermissionsOptions.ChangingPermissions = TOKENS(1)
        PDF.Options.PasswordSecurityOptions.PermissionsOptions.EnableCopying = TOKENS(2)
        PDF.Options.PasswordSecurityOptions.PermissionsOptions.PrintingPermissions = TOKENS(3)
    End Sub

    ' RTF
    Private Function Properties_RTF(ByVal value As String) As ASRTF
        Dim Prop As ASRTF = New ASRTF()
        ' Needs eight tokens, indexes 0 to 7.
        Dim TOKENS() As String = Split(value, Chr(255))
        Prop.Enabled = TOKENS(0)
        prop.Options.EmptyFirstPageHeaderFooter = TOKENS(1)
        Prop.Options.ExportMode = TOKENS(2)
        Prop.Options.ExportPageBreaks = TOKENS(3)
        Prop.Options.ExportWatermarks = TOKENS(4)
        Prop.Options.KeepRowHeight = TOKENS(5)
        Prop.Options.PageRange = TOKENS(6)
        Prop.Options.RasterizationResolution = TOKENS(7)
        Return Prop
    End Function

    ' Text
    Private Function Properties_TEXT(ByVal value As String) As ASText
        Dim Prop As ASText = New ASText()
        Dim TOKENS() As String = Split(value, Chr(255))
        Prop.Enabled = TOKENS(0)
        ' Token 1 is skipped, but the string still needs at least five tokens.
        Prop.Options.QuoteStringsWithSeparators = TOKENS(2)
        ' A Chr(255) separator is stored escaped as "%255", because a raw one would be split as a
        ' delimiter; "%255" becomes the single character Chr(255).
        Prop.Options.Separator = TOKENS(3).Replace("%255", Chr(255))
        Prop.Options.TextExportMode = TOKENS(4)
        Return Prop
    End Function

    Private Sub Properties_DOCX_DocumentProperties(ByVal DOCX As ASDOCX, ByVal value As String)
        Dim TOKENS() As String = Split(value, Chr(255))
        ' Six positional tokens fill the DOCX document properties in place.
        DOCX.Options.DocumentOptions.Author = TOKENS(0)
        DOCX.Options.DocumentOptions.Category = TOKENS(1)
        DOCX.Options.DocumentOptions.Comments = TOKENS(2)
        DOCX.Options.DocumentOptions.Keywords = TOKENS(3)
        DOCX.Options.DocumentOptions.Subject = TOKENS(4)
        DOCX.Options.DocumentOptions.Title = TOKENS(5)
    End Sub

End Class
End Namespace
