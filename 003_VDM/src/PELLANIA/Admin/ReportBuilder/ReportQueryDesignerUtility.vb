Namespace PELLANIA.Admin.ReportBuilder

Namespace DxAIChatUtility
    ''' <summary>
    ''' The report query designer an eval runs against: the connection its SQL runs on and the
    ''' report's metadata (field notes and business rules), which feeds the answer manifest.
    ''' </summary>
    Public Class ReportQueryDesignerUtility
        Public Property ConnectionName As String = ""
        Public Property ReportMetaData As String = ""
    End Class
End Namespace

End Namespace
