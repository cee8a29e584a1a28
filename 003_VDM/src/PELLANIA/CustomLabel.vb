' Label whose text color is taken, when constructed, from the button foreground color of the
' default look-and-feel skin.
Imports DevExpress.Skins

Namespace PELLANIA
Partial Public Class CustomLabel

    Inherits DevExpress.XtraEditors.LabelControl

    Public Sub New()
        MyBase.New()
        Dim CurrentSkin As Skin = CommonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default)
        ' TranslateColor turns the skin's stored button color into the color actually assigned.
        Me.ForeColor = CurrentSkin.TranslateColor(CurrentSkin(CommonSkins.SkinButton).Color.ForeColor)
    End Sub

End Class
End Namespace
