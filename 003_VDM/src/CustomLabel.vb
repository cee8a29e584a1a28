Public Class CustomLabel
    Inherits DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' The skin's button text color is read only once here, so a later skin change does not recolor
    ''' existing labels.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Get the common skin
        Dim skin = DevExpress.Skins.CommonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default)

        ' Get a button's fore color from the skin
        Dim color = skin(DevExpress.Skins.CommonSkins.SkinButton).Color.ForeColor

        ' Translated to GDI+ color
        color = skin.TranslateColor(color)

        ' Set the label's foreColor to a color from the skin
        MyBase.ForeColor = color
    End Sub
End Class
