''' <summary>Counts, per capability, the Visualize Designer requests that succeeded with it in context, and logs each success.</summary>
Friend NotInheritable Class VisualizeDesignerCapabilityTelemetry
    Private Shared ReadOnly successes As New Concurrent.ConcurrentDictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>False when there is no selection to record; logging failures never reach the caller.</summary>
    Public Shared Function TryRecordSuccess(chatId As String, selection As VisualizeDesignerCapabilitySelection) As Boolean
        If selection Is Nothing Then Return False
        Try
            For Each capabilityId In If(selection.capabilityIds, New List(Of String)()).Distinct(StringComparer.OrdinalIgnoreCase)
                successes.AddOrUpdate(capabilityId, 1, Function(key, count) count + 1)
            Next
            BridgitChatLogger.LogEvent(chatId, "visualize.capability.success", New With {selection.capabilityIds, selection.includeFullDashboardXml, selection.includeNativeCommands, selection.includeKnowledgeExamples}, "", "VisualizeDesigner")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function SuccessCount(capabilityId As String) As Integer
        Dim count As Integer
        Return If(successes.TryGetValue(If(capabilityId, ""), count), count, 0)
    End Function
End Class
