' Defines a Word export mode choice and two rich-edit modifiers: one sets a document's default
' character formatting from the inherited _font, the other resets one paragraph's character
' formatting; both reject Nothing with ArgumentNullException.
Imports DevExpress.XtraRichEdit.API.Native

Namespace VDMLive
Public Enum WordExportOptions
    OverwriteExisting
    IncrementFileName
End Enum

Public Class RestoreDefaultFormatting
    Inherits RichEditModifcator
    Public Overrides Sub Modify(ByVal RichServer As DevExpress.XtraRichEdit.RichEditControl, ByVal eventArgs As EventArgs)
        If (RichServer Is Nothing) Then
            Throw New ArgumentNullException(NameOf(RichServer))
        End If

        RichServer.Document.SetDefaultCharacterProperties(_font)
    End Sub
End Class

Public Class RestoreDefaultFormattingForParagraph
    Inherits RichEditModifcatorForParagraph
    Public Overrides Sub Modify(ByVal paragraph As Paragraph)
        If (paragraph Is Nothing) Then
            Throw New ArgumentNullException(NameOf(paragraph))
        End If

        ' Resets character properties over the paragraph's whole range, dropping its direct
        ' character formatting.
        paragraph.Range.CharacterProperties.Reset()
    End Sub
End Class

End Namespace
