' Declares the class in this namespace; this declaration adds no members.
Namespace PELLANIA
Public Class ServiceSettingsForm

End Class
End Namespace
