''' <summary>
''' Result of EvaluateTrigger: whether recovery should run, plus its reason code and summary.
''' </summary>
Friend NotInheritable Class ReportBuilderIntentRecoveryTrigger
    Friend Property ShouldInvoke As Boolean
    Friend Property ReasonCode As String = ""
    Friend Property Summary As String = ""
End Class
