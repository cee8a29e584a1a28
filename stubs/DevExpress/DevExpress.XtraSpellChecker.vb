' Stands in for DevExpress XtraSpellChecker: a spell checker component that the forms only place.
Namespace DevExpress.XtraSpellChecker
    Public Class SpellChecker
        Inherits System.ComponentModel.Component
    End Class
End Namespace
