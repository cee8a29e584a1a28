' Stands in for DevExpress XtraGrid.Views.Card: a card view reads its grid's rows like any column view.
Namespace DevExpress.XtraGrid.Views.Card

    Public Class CardView
        Inherits DevExpress.XtraGrid.Views.Base.ColumnView
    End Class

End Namespace
