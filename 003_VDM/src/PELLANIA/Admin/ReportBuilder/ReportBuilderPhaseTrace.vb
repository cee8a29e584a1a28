Namespace PELLANIA.Admin.ReportBuilder

''' <summary>Model calls counted while a request runs through its phases.</summary>
Public NotInheritable Class ReportBuilderPhaseTrace
    Public Property SemanticModelCallCount As Integer
    Public Property ConditionalRepairCallCount As Integer
End Class

End Namespace
