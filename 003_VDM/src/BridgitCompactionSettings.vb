' Reads a compaction token threshold from the global settings and writes it into outgoing request
' payloads as a context_management array holding one compaction object. The same value is written
' in three payload forms: OpenAI response options through a JSON patch, a System.Text.Json object,
' and a Newtonsoft JObject. A threshold of zero or less disables every writer, which then leaves
' the payload untouched. HasContextManagement and TryGetCompactThreshold read the property back
' from a System.Text.Json payload.
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports OpenAI.Responses

Friend Module BridgitCompactionSettings

    Private Const ContextManagementPropertyName As String = "context_management"
    Private Const ContextManagementJsonPath As String = "$.context_management"

    Friend Function GetThresholdTokens() As Integer
        If GlobalVars.VDMSettings Is Nothing Then Return 0
        ' Missing settings or a negative value both give 0, which callers treat as disabled.
        Return Math.Max(0, GlobalVars.VDMSettings.Bridgit_CompactionThresholdTokens)
    End Function

    Friend Sub ApplyToResponseOptions(options As CreateResponseOptions)
        Dim thresholdTokens = GetThresholdTokens()
        If options Is Nothing OrElse thresholdTokens <= 0 Then Return
        ' The patch is addressed by the JSON path as UTF-8 bytes, and its value is the array
        ' serialized to JSON text.
        options.Patch.Set(Encoding.UTF8.GetBytes(ContextManagementJsonPath),
                          BinaryData.FromString(BuildSystemTextJsonCompactionArray(thresholdTokens).ToJsonString()))
    End Sub

    Friend Sub ApplyToJsonObject(payload As System.Text.Json.Nodes.JsonObject)
        Dim thresholdTokens = GetThresholdTokens()
        If payload Is Nothing OrElse thresholdTokens <= 0 Then Return
        ' Any context_management value already in the payload is replaced.
        payload(ContextManagementPropertyName) = BuildSystemTextJsonCompactionArray(thresholdTokens)
    End Sub

    Friend Function HasContextManagement(payload As System.Text.Json.Nodes.JsonObject) As Boolean
        If payload Is Nothing Then Return False
        Dim existing As System.Text.Json.Nodes.JsonNode = Nothing
        If Not payload.TryGetPropertyValue(ContextManagementPropertyName, existing) Then Return False
        ' A property that is present but holds JSON null counts as absent.
        Return existing IsNot Nothing
    End Function

    Friend Function TryGetCompactThreshold(payload As System.Text.Json.Nodes.JsonObject, ByRef thresholdTokens As Integer) As Boolean
        thresholdTokens = 0
        If payload Is Nothing Then Return False

        Dim existing As System.Text.Json.Nodes.JsonNode = Nothing
        If Not payload.TryGetPropertyValue(ContextManagementPropertyName, existing) OrElse existing Is Nothing Then Return False

        Dim contextArray = TryCast(existing, System.Text.Json.Nodes.JsonArray)
        If contextArray Is Nothing OrElse contextArray.Count = 0 Then Return False

        ' Only the first array element is examined, matching the single-element array the writers
        ' produce.
        Dim compaction = TryCast(contextArray(0), System.Text.Json.Nodes.JsonObject)
        If compaction Is Nothing Then Return False

        Dim threshold As System.Text.Json.Nodes.JsonNode = Nothing
        If Not compaction.TryGetPropertyValue("compact_threshold", threshold) OrElse threshold Is Nothing Then Return False

        ' The node's text must parse as an Integer, so 8000 gives True and 8000, while 1.5 gives
        ' False and leaves thresholdTokens at 0.
        Return Integer.TryParse(threshold.ToString(), thresholdTokens)
    End Function

    Friend Sub ApplyToJObject(payload As JObject)
        Dim thresholdTokens = GetThresholdTokens()
        If payload Is Nothing OrElse thresholdTokens <= 0 Then Return
        payload(ContextManagementPropertyName) = New JArray(
            New JObject From {
                {"type", "compaction"},
                {"compact_threshold", thresholdTokens}
            })
    End Sub

    ''' <summary>
    ''' For a threshold of 8000 this builds [{"type":"compaction","compact_threshold":8000}].
    ''' </summary>
    Private Function BuildSystemTextJsonCompactionArray(thresholdTokens As Integer) As System.Text.Json.Nodes.JsonArray
        Return New System.Text.Json.Nodes.JsonArray(
            New System.Text.Json.Nodes.JsonObject From {
                {"type", "compaction"},
                {"compact_threshold", thresholdTokens}
            })
    End Function

End Module
