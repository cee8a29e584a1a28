Namespace PELLANIA.Admin.ReportBuilder

Namespace Chat
    ''' <summary>The chat vendor and model chosen for a run; a blank model uses the configured one.</summary>
    Public Class ChatVendorModelItem
        Public Property Vendor As String = ""
        Public Property Model As String = ""
    End Class
End Namespace

End Namespace
