' Turns a parsed Responses API envelope and its token usage into a metadata record for
' observability. ExtractResponsesMetadata first derives token figures from the usage object. It
' then walks the envelope's output array, counting items per type and counting compaction items
' separately. Token figures that cannot be derived stay Nothing, so a missing value is
' distinguishable from a real zero.
#Region "Imports"

Imports System.Text.Json.Nodes

#End Region


#Region "ReportBuilderResponsesMetadata"

Friend NotInheritable Class ReportBuilderResponsesMetadata

#Region "Properties"

    Public Property InputTokens As Integer?
    Public Property CachedInputTokens As Integer?
    Public Property UncachedInputTokens As Integer?
    Public Property CacheHitRatio As Double?
    Public Property InputTokensOverCompactionThreshold As Integer?
    ''' <summary>
    ''' Keys compare case-insensitively, so "Message" and "message" items share one count.
    ''' </summary>
    Public Property OutputItemTypeCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Public Property CompactionItemCount As Integer

#End Region

End Class


' Extracts observability metadata from the parsed Responses API JSON envelope.
Friend Module ReportBuilderResponsesMetadataExtractor

#Region "Methods"

    Friend Function ExtractResponsesMetadata(rawJson As JsonObject, usage As BridgitTokenUsage, compactionThresholdTokens As Integer) As ReportBuilderResponsesMetadata
        Dim metadata As New ReportBuilderResponsesMetadata()

        If usage IsNot Nothing Then
            metadata.InputTokens = usage.InputTokens
            metadata.CachedInputTokens = usage.CachedInputTokens

            If usage.InputTokens.HasValue Then
                If usage.CachedInputTokens.HasValue Then
                    ' Example: 1000 input tokens with 750 cached gives 250 uncached and a ratio of
                    ' 0.75. Max clamps to zero if cached ever exceeds input.
                    metadata.UncachedInputTokens = Math.Max(0, usage.InputTokens.Value - usage.CachedInputTokens.Value)
                    ' Zero input skips the division and leaves the ratio Nothing.
                    If usage.InputTokens.Value > 0 Then
                        metadata.CacheHitRatio = Math.Round(CDbl(usage.CachedInputTokens.Value) / CDbl(usage.InputTokens.Value), 4)
                    End If
                End If
            End If

            ' A threshold of zero or less disables this figure. Example: a threshold of 800 gives
            ' 200 for 1000 input tokens and 0 for 500.
            If compactionThresholdTokens > 0 Then
                If usage.InputTokens.HasValue Then
                    metadata.InputTokensOverCompactionThreshold = Math.Max(0, usage.InputTokens.Value - compactionThresholdTokens)
                End If
            End If
        End If

        ' The null-conditional index means a Nothing envelope, or one with no array under
        ' "output", returns with only the usage figures set.
        Dim outputArray As JsonArray = TryCast(rawJson?("output"), JsonArray)
        If outputArray Is Nothing Then Return metadata

        For Each outputNode In outputArray
            Dim item As JsonObject = TryCast(outputNode, JsonObject)
            If item Is Nothing Then
                Continue For
            End If

            Dim itemType As String = GetStringValue(item, "type")
            If String.IsNullOrWhiteSpace(itemType) Then
                itemType = "(missing)"
            End If

            If metadata.OutputItemTypeCounts.ContainsKey(itemType) Then
                metadata.OutputItemTypeCounts(itemType) += 1
            Else
                metadata.OutputItemTypeCounts(itemType) = 1
            End If

            ' Substring match, so any type containing "compaction" in any case is counted here as
            ' well as in its per-type count.
            If itemType.IndexOf("compaction", StringComparison.OrdinalIgnoreCase) >= 0 Then
                metadata.CompactionItemCount += 1
            End If
        Next

        Return metadata
    End Function

    Private Function GetStringValue(node As JsonNode, propertyName As String) As String
        If node Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then Return ""

        Dim obj As JsonObject = TryCast(node, JsonObject)
        If obj Is Nothing Then Return ""

        Dim valueNode As JsonNode = Nothing
        If Not obj.TryGetPropertyValue(propertyName, valueNode) OrElse valueNode Is Nothing Then Return ""

        Return If(valueNode.GetValue(Of String)(), "")
    End Function

#End Region

End Module

#End Region
