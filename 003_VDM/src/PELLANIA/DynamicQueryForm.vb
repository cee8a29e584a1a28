Option Compare Text

Imports DevExpress.Office.Utils
Imports DevExpress.Portable
Imports DevExpress.XtraRichEdit.Services
Imports DevExpress.XtraRichEdit.API.Native

Namespace PELLANIA
Public Class DynamicQueryForm
    ' Define the Query field to hold the user's input
    Public Query As String = ""
    ' Add a field to hold the original query
    Public OriginalQuery As String = ""

    ' This method initializes the RichEdit control for the dynamic query form
    Public Sub InitializeRichedit()
        ' Any exception here is swallowed, so the steps after the failing one are skipped and the
        ' form still opens with default editor settings.
        Try
            TxtDynamicQuery.ActiveViewType = DevExpress.XtraRichEdit.RichEditViewType.Simple
            ' Option Compare Text makes this check case-insensitive. The caller must set the
            ' caption before the form loads for a criteria dialog to open without syntax
            ' colouring.
            If Me.Text <> "Criteria" Then
                Dim customHighlightService As ISyntaxHighlightService = TxtDynamicQuery.ReplaceService(Of ISyntaxHighlightService)(
                        New CustomSyntaxHighlightService(TxtDynamicQuery.Document, ""))
            End If
            TxtDynamicQuery.Document.Sections(0).Page.Width = Units.InchesToDocumentsF(9999)
            TxtDynamicQuery.Document.DefaultCharacterProperties.FontName = "Consolas"
            ' The 80-unit left padding leaves room for the line numbers drawn in the margin.
            TxtDynamicQuery.Views.SimpleView.Padding = New PortablePadding(80, 4, 0, 0)
            TxtDynamicQuery.Views.DraftView.Padding = New PortablePadding(80, 4, 0, 0)
            TxtDynamicQuery.Document.Sections(0).LineNumbering.RestartType = LineNumberingRestart.Continuous
            TxtDynamicQuery.Document.Sections(0).LineNumbering.Start = 1
            TxtDynamicQuery.Document.Sections(0).LineNumbering.CountBy = 1
            TxtDynamicQuery.Document.Sections(0).LineNumbering.Distance = 0.1F
            TxtDynamicQuery.Options.DocumentCapabilities.ParagraphFormatting = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Hyperlinks = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Numbering.Bulleted = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Numbering.Simple = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Numbering.MultiLevel = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Comments = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Bookmarks = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.InlinePictures = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Catch ex As Exception
        End Try
    End Sub

    ' Handle the Click event for the Okay button
    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        ' Query changes only here and on Cancel, so closing from the title bar leaves it as the
        ' caller set it.
        Query = TxtDynamicQuery.Text ' Set the Query field to the text in the RichEdit control
        ' Close on a modal form gives a Cancel result, so callers read Query rather than
        ' DialogResult.
        Me.Close()
    End Sub

    ' Handle the Click event for the Cancel button
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' If the caller never set OriginalQuery, this returns an empty string.
        Query = OriginalQuery ' Set the Query field to the original query
        Me.Close()
    End Sub

    ' Handle the Load event for the form
    Private Sub DynamicQueryForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Initialize the RichEdit control
        InitializeRichedit()
        ' Set the text in the RichEdit control to the value of Query
        TxtDynamicQuery.Text = Query

    End Sub
End Class
End Namespace
