' Bundles one phase run's input: user text, vendor, designer utility, models, and the admin and
' clarification flags. Each new request gets its own Options and Trace unless they are replaced.
Namespace PELLANIA.Admin.ReportBuilder

Public NotInheritable Class ReportBuilderPhaseRequest
    Public Property HistoryId As String = "-1"
    Public Property Vendor As String = ""
    Public Property Utility As DxAIChatUtility.ReportQueryDesignerUtility
    Public Property Modelers As Chat.ChatVendorModelItem
    Public Property UserInput As String = ""
    Public Property Options As New ReportBuilderPhaseOptions
    Public Property IsAdmin As Boolean
    Public Property HasPendingClarification As Boolean
    Public Property Trace As New ReportBuilderPhaseTrace
End Class

End Namespace
