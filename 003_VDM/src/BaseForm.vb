''' <summary>The common base of the program's plain editor forms (ReportsBuilder).</summary>
Public Class BaseForm
    Inherits DevExpress.XtraEditors.XtraForm
End Class
