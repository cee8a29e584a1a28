''' <summary>
''' Checks a report viewer answer before it is shown: it must have text, must not be marked
''' unverified by the assistant, and an answer that needs the report artifact inspected must have
''' inspection output behind it.
''' </summary>
Friend NotInheritable Class ReportViewerResponseVerifier

    Private Sub New()
    End Sub

    Friend NotInheritable Class Result
        Friend Property IsVerified As Boolean
        Friend Property Reason As String = ""
    End Class

    Friend Shared Function Verify(response As Microsoft.Extensions.AI.ChatResponse, snapshot As ReportViewerRequestSnapshot, toolOutputs As IEnumerable(Of String)) As Result
        If response Is Nothing OrElse String.IsNullOrWhiteSpace(response.Text) Then
            Return New Result With {.Reason = "The answer is empty."}
        End If

        Dim properties = response.AdditionalProperties
        Dim status As Object = Nothing
        If properties IsNot Nothing AndAlso properties.TryGetValue("verificationStatus", status) AndAlso
           String.Equals(TryCast(status, String), "not_verified", StringComparison.OrdinalIgnoreCase) Then
            Dim missing As Object = Nothing
            properties.TryGetValue("missingEvidence", missing)
            Return New Result With {.Reason = If(TryCast(missing, String), "The assistant marked the answer as not verified.")}
        End If

        Dim inspection As Object = Nothing
        If properties IsNot Nothing AndAlso properties.TryGetValue("reportViewerInspectionRequired", inspection) AndAlso
           Object.Equals(inspection, True) AndAlso Not If(toolOutputs, Enumerable.Empty(Of String)()).Any() Then
            Return New Result With {.Reason = "The answer needs the report inspected, and no inspection ran."}
        End If

        Return New Result With {.IsVerified = True}
    End Function

End Class
