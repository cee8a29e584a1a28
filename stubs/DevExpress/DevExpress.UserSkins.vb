' Stands in for DevExpress.UserSkins: the bonus skins only change how controls look, so there is nothing to register.
Namespace DevExpress.UserSkins
    Public NotInheritable Class BonusSkins
        Public Shared Sub Register()
        End Sub
    End Class
End Namespace
