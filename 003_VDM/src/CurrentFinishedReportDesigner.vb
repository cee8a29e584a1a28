Imports System.Text.Json
Imports Microsoft.Extensions.AI

''' <summary>
''' Reads a Finished Reports Designer reply as the contract for the designer's current revision.
''' </summary>
Friend Module CurrentFinishedReportDesigner

    ''' <summary>
    ''' True when the reply is a designer contract made against <paramref name="revision"/> (a
    ''' contract naming no expected revision counts as current). Text that is not a contract gives
    ''' False and leaves the reply as it is.
    ''' </summary>
    Friend Function TryCapture(response As ChatResponse, revision As String, ByRef contract As FinishedReportDesignerAssistantContract) As Boolean
        contract = Nothing
        If response Is Nothing OrElse String.IsNullOrWhiteSpace(response.Text) Then Return False
        Dim parsed As FinishedReportDesignerAssistantContract
        Try
            parsed = JsonSerializer.Deserialize(Of FinishedReportDesignerAssistantContract)(response.Text, FinishedReportDesignerBridgitRegistry.JsonOptions)
        Catch ex As JsonException
            Return False
        End Try
        If parsed Is Nothing Then Return False
        If Not String.IsNullOrWhiteSpace(parsed.expectedRevision) AndAlso
           Not String.IsNullOrWhiteSpace(revision) AndAlso
           Not String.Equals(parsed.expectedRevision, revision, StringComparison.Ordinal) Then
            Return False
        End If
        contract = parsed
        Return True
    End Function

End Module
