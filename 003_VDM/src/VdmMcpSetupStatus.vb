' Builds the advisory MCP setup-status report and the prompt that leads into it. Profile turns one
' connection's schema JSON, optional Knowledge evidence and index evidence into a per-profile
' object with a state, next action, suggestions and notes. Build then serializes those objects
' back to JSON, reads the properties Profile wrote, picks one overall next step and attaches the
' workflow Markdown. Workflow reads that Markdown from an embedded resource for both Build and the
' setup_vdm prompt. Option Compare Text makes every = and <> string comparison here
' case-insensitive, but LINQ Contains still compares exactly.
Option Compare Text

Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.Json
Imports ModelContextProtocol.Server

''' <summary>The setup workflow delegated to the connected assistant. The compiled workflow
''' Markdown teaches the assistant to use the tools VDM already exposes.</summary>
Friend NotInheritable Class VdmMcpSetupStatus

    ''' <summary>
    ''' Prompts uses this as the prompt name, and ServerInstruction spells the same name out
    ''' literally, so a rename has to change both.
    ''' </summary>
    Friend Const PromptName As String = "setup_vdm"
    Friend Const ServerInstruction As String =
        "When the user asks to finish, continue, check or prepare VDM MCP setup (including the first request after the client was configured and restarted), call get_vdm_setup_status and follow its workflow. The setup_vdm prompt starts the same workflow. Setup status is advisory only: never refuse or delay other VDM work because embeddings, example reports or other optional setup steps are incomplete."

    ''' <summary>
    ''' This must match the manifest resource name of the embedded Markdown exactly; otherwise
    ''' Workflow throws when it is called.
    ''' </summary>
    Friend Const WorkflowResourceName As String = "VDM.Prompts.MCP.setup-agent.md"

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; it is used only through
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The compiled MCP workflow guidance, agent-agnostic Markdown.</summary>
    Friend Shared Function Workflow() As String
        ' The resource is read again on every call with no caching, and each Build result and each
        ' prompt request calls this.
        Using stream = GetType(VdmMcpSetupStatus).Assembly.GetManifestResourceStream(WorkflowResourceName)
            If stream Is Nothing Then
                Throw New InvalidOperationException("The compiled agent guidance is missing: " & WorkflowResourceName)
            End If
            ' A UTF-8 byte order mark is consumed here rather than returned as text, and a
            ' different mark switches the decoding.
            Using reader = New StreamReader(stream, Encoding.UTF8, detectEncodingFromByteOrderMarks:=True)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>The public prompt is an entry point into the workflow above, not a second
    ''' source of truth.</summary>
    Friend Shared Function Prompts() As IEnumerable(Of McpServerPrompt)
        ' The lambda defers reading the resource until a client requests the prompt, so a missing
        ' resource fails at that point, not at registration.
        Dim handler As Func(Of String) = Function() "Finish setting up VDM MCP for me." & vbCrLf & vbCrLf & Workflow()
        Return {
            McpServerPrompt.Create(handler, New McpServerPromptCreateOptions With {
                .Name = PromptName,
                .Title = "Finish VDM setup",
                .Description = "Guide this assistant through VDM MCP setup after it is connected: refresh each enabled profile, then offer optional MCP embeddings and example reports."})
        }
    End Function

    ''' <summary>
    ''' Profiles are expected to be objects returned by Profile; serializing them lets
    ''' anonymous-type properties be read by name, and GetProperty throws if state, next_action or
    ''' suggestions is absent.
    ''' </summary>
    Friend Shared Function Build(profiles As IReadOnlyList(Of Object), access As VdmMcpHelpAccess) As Object
        Dim values = profiles.Select(Function(p) JsonSerializer.SerializeToElement(p)).ToArray()
        Dim states = values.Select(Function(p) p.GetProperty("state").GetString()).ToArray()
        Dim usable = values.Any(Function(p) p.GetProperty("state").GetString() = "usable" AndAlso p.GetProperty("next_action").GetString() <> "none")
        Dim hasSuggestions = values.Any(Function(p) p.GetProperty("suggestions").GetArrayLength() > 0)

        Dim pair As (Action As String, Summary As String)
        ' Precedence is no profiles, then any needs_schema, then any usable profile with an
        ' action, then any suggestions, then complete. For example, one needs_schema profile plus
        ' one ready profile asking for examples gives continue_profile_actions.
        If profiles.Count = 0 Then
            pair = ("enable_profile_in_vdm", "No profiles are shared. In VDM Settings > MCP, tick Enabled for at least one profile, then stop and start MCP.")
        ElseIf states.Contains("needs_schema") Then
            pair = ("continue_profile_actions", "Refresh schema for profiles in state needs_schema. Profiles already usable can be used now.")
        ElseIf usable Then
            pair = ("optional_profile_actions", "Every profile is usable now. Embeddings and index work are optional improvements; offer them once and skip them if the user declines.")
        ElseIf hasSuggestions Then
            pair = ("ask_suggestions", "Every profile is usable now. Optionally ask the combined questions in each profile's suggestions.")
        Else
            pair = ("complete", "Every enabled profile is ready. Summarize the results.")
        End If
        Dim action = pair.Action
        Dim summary = pair.Summary

        ' usable_count counts usable_now, which can be true for a needs_schema profile that has
        ' objects, while ready_count counts only state ready. For example, needs_schema with 5
        ' objects, usable and ready give usable_count 3 and ready_count 1. knowledge_access
        ' becomes "unavailable" when access.Knowledge is Nothing.
        Return New With {
            .overall = New With {
                .next_step = action,
                .message = summary,
                .profile_count = profiles.Count,
                .usable_count = values.Count(Function(p) p.GetProperty("usable_now").GetBoolean()),
                .ready_count = states.Count(Function(s) s = "ready"),
                .advisory_only = True,
                .vdm_version = VdmMcpReleaseNotes.RunningVersion.ToString(),
                .knowledge_access = If(access.Knowledge, "unavailable")},
            .profiles = profiles,
            .workflow = Workflow(),
            .read_only = True,
            .sql_executed = False,
            .vdm_api_called = False}
    End Function

    ''' <summary>One item per disclosed profile. Evidence is reported separately: failing to
    ''' read optional embeddings never makes a refreshed, usable profile require a schema
    ''' refresh.</summary>
    Friend Shared Function Profile(connectionId As String, schema As JsonElement,
                                   knowledge As Evidence, index As Evidence, knowledgeAccess As String) As Object
        Dim limitations As New List(Of String)
        Dim blockers As New List(Of String)
        ' A schema counts as ready only when all four tests pass. For example,
        ' live_provider_schema with object_count 0, or any source without a refresh timestamp, is
        ' not ready.
        Dim objectCount = IntProperty(schema, "object_count")
        Dim schemaSource = StringProperty(schema, "schema_source")
        Dim schemaRefreshed = StringProperty(schema, "schema_refreshed_at_utc")
        Dim schemaReady = BoolProperty(schema, "schema_available") AndAlso objectCount > 0 AndAlso
            schemaRefreshed.Length > 0 AndAlso (schemaSource = "mcp_discovery_catalog" OrElse schemaSource = "live_provider_schema")

        ' A non-string warning value still gets noted, as its raw JSON text.
        Dim metadataWarnings = StringProperty(schema, "metadata_warnings")
        If metadataWarnings.Length > 0 Then limitations.Add("Schema metadata warning: " & metadataWarnings)

        ' Missing Knowledge, or ready Knowledge without any example report, asks for examples.
        Dim knowledgeState = ""
        ' This stays Nothing when no example_reports category exists; if several such categories
        ' appear, the last one's count wins.
        Dim exampleCount As Integer? = Nothing
        If knowledge.Value.HasValue Then
            knowledgeState = StringProperty(knowledge.Value.Value, "state")
            Dim categories As JsonElement
            If knowledge.Value.Value.TryGetProperty("categories", categories) AndAlso categories.ValueKind = JsonValueKind.Array Then
                For Each category In categories.EnumerateArray()
                    If StringProperty(category, "category") = "example_reports" Then exampleCount = IntProperty(category, "active_count")
                Next
            End If
            ' GetValueOrDefault treats a missing category as zero, so ready Knowledge without
            ' example_reports still suggests asking for examples.
            If knowledgeState = "missing" OrElse (knowledgeState = "ready" AndAlso exampleCount.GetValueOrDefault() = 0) Then
                blockers.Add("ask_for_examples")
            End If
            ' Any other non-empty Knowledge state becomes only a note, never a suggestion.
            If knowledgeState <> "ready" AndAlso knowledgeState <> "missing" AndAlso knowledgeState.Length > 0 Then
                limitations.Add("Saved Knowledge state is " & knowledgeState & "; review it in VDM's Knowledge editor.")
            End If
        ElseIf knowledge.Blocker.Length > 0 Then
            limitations.Add(knowledge.Blocker)
        End If

        ' Generic-index facts. Absence - or doubt about it - is an optional add-on below.
        Dim documentCount As Integer = 0, embeddedCount As Integer = 0
        Dim indexPresent As Boolean = False, indexStale As Boolean = False
        Dim indexState As String = ""
        If index.Value.HasValue Then
            Dim facts = index.Value.Value
            documentCount = IntProperty(facts, "document_count")
            embeddedCount = IntProperty(facts, "embedded_count")
            indexPresent = BoolProperty(facts, "external_index_present")
            indexStale = BoolProperty(facts, "external_index_stale")
            Dim preparation As JsonElement
            If facts.TryGetProperty("preparation", preparation) AndAlso preparation.ValueKind = JsonValueKind.Object Then
                indexState = StringProperty(preparation, "state")
            End If
            ' Evidence is a class, so this assignment changes the caller's object too. Without
            ' this status, any blocker the caller passed in is kept, including when no index value
            ' exists.
            If StringProperty(facts, "external_read_status") = "unavailable" Then
                index.Blocker = "The MCP embedding index file is unreadable. Review or relocate it locally; native search remains available."
            End If
        End If

        ' Only the first matching branch applies, in the order schema, Knowledge access, index
        ' blocker, running, failed, missing or stale, partial embeddings. For example, 40
        ' documents with 25 embedded gives generate_embeddings with "15 of 40".
        Dim action As String, summary As String, actionDetail As String = ""
        If Not schemaReady Then
            action = "refresh_schema"
            summary = If(schemaRefreshed.Length = 0, "MCP has not refreshed this profile's schema yet.",
                         "The captured schema is unavailable or empty.")
        ElseIf knowledgeAccess <> "manage" Then
            action = "none"
            summary = "Schema is ready."
            limitations.Add(If(knowledgeAccess = "browse",
                "Knowledge is Browse only; MCP index preparation and embeddings need Knowledge Manage.",
                "Knowledge sharing is off, so MCP index preparation and examples are skipped."))
        ElseIf index.Blocker.Length > 0 Then
            action = "resolve_blocker"
            summary = "Optional: the MCP embedding index cannot be read."
            actionDetail = index.Blocker
        ElseIf indexState = "running" Then
            action = "wait_for_index_preparation"
            summary = "Optional: the MCP index is being prepared in the background after the last refresh."
        ElseIf indexState = "failed" Then
            action = "resolve_blocker"
            summary = "Optional: the last MCP index preparation failed."
            actionDetail = "MCP index preparation failed. Read get_external_knowledge_status preparation.error for details, then fix the cause before refreshing again."
        ElseIf Not indexPresent OrElse indexStale Then
            action = "refresh_schema"
            summary = If(indexPresent,
                "Optional: the MCP embedding index is stale for the current schema or Knowledge.",
                "Optional: the MCP embedding index has not been prepared yet.")
        ElseIf embeddedCount < documentCount Then
            action = "generate_embeddings"
            summary = $"Optional: {documentCount - embeddedCount} of {documentCount} MCP Knowledge documents need embeddings for semantic search."
        Else
            action = "none"
            summary = "Schema and MCP embeddings are ready."
        End If

        ' A profile with captured objects is usable now even when its schema is not ready, for
        ' example when it has no refresh timestamp.
        Dim disclosed = schemaReady OrElse objectCount > 0
        ' Build depends on these state strings: needs_schema when the schema is not ready, ready
        ' when the action is none, otherwise usable.
        Return New With {
            .connection_id = connectionId,
            .state = If(Not schemaReady, "needs_schema", If(action = "none", "ready", "usable")),
            .usable_now = disclosed,
            .next_action = action,
            .required = Not schemaReady,
            .reason = summary,
            .blocker = actionDetail,
            .suggestions = blockers.ToArray(),
            .schema = New With {
                .ready = schemaReady,
                .source = schemaSource,
                .object_count = objectCount,
                .refreshed_at_utc = If(schemaRefreshed.Length = 0, Nothing, schemaRefreshed)},
            .knowledge = New With {
                .state = If(knowledgeState.Length = 0, Nothing, knowledgeState),
                .example_reports = exampleCount},
            .embeddings = New With {
                .index_present = indexPresent,
                .index_stale = indexStale,
                .document_count = documentCount,
                .embedded_count = embeddedCount,
                .preparation = If(indexState.Length = 0, Nothing, indexState)},
            .notes = limitations.ToArray()}
    End Function

    ''' <summary>
    ''' Returns "" for a non-object, a missing property or JSON null. Strings come back unquoted and
    ''' anything else as raw JSON, so 3 becomes "3" and true becomes "true".
    ''' </summary>
    Private Shared Function StringProperty(value As JsonElement, name As String) As String
        Dim [property] As JsonElement
        If value.ValueKind <> JsonValueKind.Object OrElse Not value.TryGetProperty(name, [property]) Then Return ""
        If [property].ValueKind = JsonValueKind.String Then Return If([property].GetString(), "")
        If [property].ValueKind = JsonValueKind.Null OrElse [property].ValueKind = JsonValueKind.Undefined Then Return ""
        Return [property].GetRawText()
    End Function

    ''' <summary>
    ''' Returns 0 unless the property is a whole number within Int32 range, so 3.5, 3000000000 or
    ''' "7" all read as 0.
    ''' </summary>
    Private Shared Function IntProperty(value As JsonElement, name As String) As Integer
        Dim [property] As JsonElement, number As Integer
        If value.ValueKind = JsonValueKind.Object AndAlso value.TryGetProperty(name, [property]) AndAlso [property].ValueKind = JsonValueKind.Number AndAlso [property].TryGetInt32(number) Then Return number
        Return 0
    End Function

    ''' <summary>
    ''' Only a JSON true counts; the string "true", 1 or a missing property all give False.
    ''' </summary>
    Private Shared Function BoolProperty(value As JsonElement, name As String) As Boolean
        Dim [property] As JsonElement
        Return value.ValueKind = JsonValueKind.Object AndAlso value.TryGetProperty(name, [property]) AndAlso [property].ValueKind = JsonValueKind.True
    End Function

    ''' <summary>
    ''' Value holds the facts when they could be read; otherwise Blocker carries the explanation.
    ''' Profile may overwrite Blocker on the index evidence.
    ''' </summary>
    Friend NotInheritable Class Evidence
        Friend Property Value As JsonElement?
        Friend Property Blocker As String = ""
    End Class

End Class
