Namespace PELLANIA.BridgitChat
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChatBubble
    Inherits DevExpress.XtraEditors.XtraUserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ButtonImages As DevExpress.Utils.SvgImageCollection
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChatBubble))
        Me.ButtonImages = New DevExpress.Utils.SvgImageCollection(Me.components)
        CType(Me.ButtonImages, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonImages
        '
        Me.ButtonImages.Add("Copy16x16.svg", CType(resources.GetObject("ButtonImages.Images"), DevExpress.Utils.Svg.SvgImage))
        Me.ButtonImages.Add("Link16x16.svg", CType(resources.GetObject("ButtonImages.Images1"), DevExpress.Utils.Svg.SvgImage))
        Me.ButtonImages.Add("thoughts.svg", CType(resources.GetObject("ButtonImages.Images2"), DevExpress.Utils.Svg.SvgImage))
        '
        'ChatBubble
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Name = "ChatBubble"
        CType(Me.ButtonImages, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
