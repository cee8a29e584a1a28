' Switches a phase request carries; both flags start False and MaxRepairs starts at 1.
Namespace PELLANIA.Admin.ReportBuilder

Public NotInheritable Class ReportBuilderPhaseOptions
    Public Property AllowDataScan As Boolean
    Public Property AllowModelCuration As Boolean
    Public Property MaxRepairs As Integer = 1
End Class

End Namespace
