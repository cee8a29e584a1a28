Namespace VDM
Partial Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

End Class
End Namespace
