Imports DevExpress.XtraRichEdit.API.Native

Namespace VDMLive
''' <summary>
''' A change made to a whole rich-text document; _font is the default character font the
''' modifiers restore.
''' </summary>
Public MustInherit Class RichEditModifcator
    Protected _font As Font = Control.DefaultFont

    Protected Sub New()
    End Sub

    Protected Sub New(ByVal font As Font)
        _font = font
    End Sub

    Public MustOverride Sub Modify(ByVal RichServer As DevExpress.XtraRichEdit.RichEditControl, ByVal eventArgs As EventArgs)
End Class

''' <summary>A change made to one paragraph of a rich-text document.</summary>
Public MustInherit Class RichEditModifcatorForParagraph
    Public MustOverride Sub Modify(ByVal paragraph As Paragraph)
End Class

End Namespace
