' Merges a native knowledge document with an MCP-owned one into a single read-only view and
' derives one revision string for the pair. Owned list entries are deep-cloned, their Ids prefixed
' with "mcp:", and appended after the native entries. Links inside owned successful queries are
' rewritten to match those prefixed Ids. Owned prompt text is appended to the native prompt. The
' merge runs on the first read of Document and is cached, so later edits to either source document
' do not show in it. Option Compare Text makes every = and <> string test below case-insensitive.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class VdmMcpKnowledgeSources
    ''' <summary>
    ''' Rewrites the promoted example report link of an owned query in every case, but rewrites its
    ''' repair lineage only when the query, or one of its validation history entries, has the
    ''' "vdm_mcp_validated_execution" source. Matching uses the unprefixed Ids of the owned document
    ''' passed in, not the merged clones.
    ''' </summary>
    Friend Shared Sub QualifyOwnedQueryLinks(query As JObject, owned As JObject)
        QualifyLink(query, "PromotedExampleReportId", TryCast(owned("ExampleReports"), JArray))
        Dim History = TryCast(query("ValidationHistory"), JArray)
        If CStr(query("ValidationSource")) <> "vdm_mcp_validated_execution" AndAlso
            (History Is Nothing OrElse Not History.OfType(Of JObject)().Any(Function(item) CStr(item("ValidationSource")) = "vdm_mcp_validated_execution")) Then Return
        QualifyLink(query, "RepairLineage", TryCast(owned("RepairLessons"), JArray))
    End Sub

    ''' <summary>
    ''' A link is prefixed only when an owned target has exactly that Id. For example, "r1" becomes
    ''' "mcp:r1" if an owned ExampleReports entry has Id "r1". A blank or unmatched value is left as
    ''' is, so it keeps pointing at a native entry.
    ''' </summary>
    Private Shared Sub QualifyLink(query As JObject, field As String, targets As JArray)
        Dim target = CStr(query(field))
        If Not String.IsNullOrWhiteSpace(target) AndAlso targets IsNot Nothing AndAlso
           targets.OfType(Of JObject)().Any(Function(item) CStr(item("Id")) = target) Then query(field) = "mcp:" & target
    End Sub

    Friend Shared Function CombinedRevision(nativeHash As String, ownedHash As String) As String
        ' The "missing" marker means there is no owned document, so the revision stays equal to
        ' the native hash.
        If ownedHash = "missing" Then Return nativeHash
        ' Otherwise the label and both hashes, separated by line feeds, are hashed together and
        ' hex-encoded. A change in either hash changes the combined revision.
        Return Net48.ToHexString(
            Net48.HashData(Encoding.UTF8.GetBytes("VDM MCP Knowledge v1" & vbLf & nativeHash & vbLf & ownedHash)))
    End Function

    Friend ReadOnly NativeDocument As JObject
    Friend ReadOnly OwnedDocument As JObject
    Friend ReadOnly NativeRevision As String
    Friend ReadOnly OwnedRevision As String
    Friend ReadOnly Revision As String
    Private merged As JObject

    Friend Sub New(native As JObject, owned As JObject, nativeHash As String, ownedHash As String)
        NativeDocument = native
        OwnedDocument = owned
        NativeRevision = nativeHash
        OwnedRevision = ownedHash
        Revision = CombinedRevision(nativeHash, ownedHash)
    End Sub

    Friend ReadOnly Property Document As JObject
        Get
            If merged IsNot Nothing Then Return merged
            Dim result = CType(NativeDocument.DeepClone(), JObject)
            For Each list In {"JoinRules", "ExampleReports", "SuccessfulQueries",
                "RepairLessons", "UserMemories", "SchemaVocabulary",
                "RetrievalOutcomeRecords", "LearnedJoinEvidence",
                "PayloadOptimizationRecords"}
                Dim values = TryCast(OwnedDocument(list), JArray)
                If values Is Nothing OrElse values.Count = 0 Then Continue For
                ' A missing or null native list starts as an empty array. A native value that is
                ' present but not an array fails the cast on the next line.
                If result(list) Is Nothing OrElse result(list).Type = JTokenType.Null Then result(list) = New JArray()
                Dim combined = CType(result(list), JArray)
                For Each item In values
                    ' Each owned item must be a JSON object, or the cast fails. An item with no Id
                    ' or an empty Id is appended without a prefix.
                    Dim clone = CType(item.DeepClone(), JObject)
                    If Not String.IsNullOrEmpty(CStr(clone("Id"))) Then clone("Id") = "mcp:" & CStr(clone("Id"))
                    If list = "SuccessfulQueries" Then QualifyOwnedQueryLinks(clone, OwnedDocument)
                    combined.Add(clone)
                Next
            Next
            ' Preserve the native prompt, then append MCP guidance.
            For Each prompt In {"AgentInstructions", "SchemaDiscoveryInstructions"}
                Dim owned = CStr(OwnedDocument(prompt))
                If Not String.IsNullOrWhiteSpace(owned) Then
                    Dim native = CStr(result(prompt))
                    ' Only AgentInstructions falls back to ReportBuilderPrompt when the native
                    ' text is blank.
                    If prompt = "AgentInstructions" AndAlso String.IsNullOrWhiteSpace(native) Then
                        native = CStr(result("ReportBuilderPrompt"))
                    End If
                    ' With native "A" and owned "B", the result is "[Bridgit]", "A", "[MCP]", "B"
                    ' on separate lines. A blank native prompt gives "B" alone, and a blank owned
                    ' prompt leaves the native value untouched.
                    result(prompt) = If(String.IsNullOrWhiteSpace(native), owned,
                        "[Bridgit]" & vbLf & native & vbLf & "[MCP]" & vbLf & owned)
                End If
            Next
            merged = result
            Return merged
        End Get
    End Property
End Class
