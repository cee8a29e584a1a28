' Turns intent-agent memory instructions and chat text into memory changes and memory recall
' answers, stored either as global user memories or in the current connection's knowledge profile.
' BuildIntentGuidedMemoryMutation checks and normalizes a save, update or delete payload into a
' KnowledgeMemoryAutomationResult, and ApplyMemoryMutation loads the target list, applies it and
' saves it before returning a confirmation sentence. TryBuildMemoryRecallRequest gathers saved
' memories from both stores and returns either a ready answer or context lines for a later model
' prompt. The private helpers find names and memory references in free text using regular
' expressions and shared word tokens. Option Compare Text makes plain = string comparisons in this
' file case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderMemoryWorkflowService
    ''' <summary>
    ''' Result of TryBuildMemoryRecallRequest: a returned instance has either DirectAnswer set (no
    ''' memories, or a catalog listing) or RetrievedMemoryContext set (one line per memory), and the
    ''' other stays empty.
    ''' </summary>
    Friend NotInheritable Class MemoryRecallRequest
        Public Property DirectAnswer As String = ""
        Public Property RetrievedMemoryContext As String = ""
    End Class

    ''' <summary>
    ''' Private constructor: the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty result, not Nothing, whenever the action or payload cannot be turned into a
    ''' change, so callers can always pass the result to ApplyMemoryMutation, which treats an empty
    ''' mutation as a no-op.
    ''' </summary>
    Friend Shared Function BuildIntentGuidedMemoryMutation(context As ReportBuilderRequestContext,
                                                           intentPayload As IntentAgentPayload,
                                                           action As String) As KnowledgeMemoryAutomationResult
        Dim normalizedAction = If(action, "").Trim().ToLowerInvariant()
        If intentPayload Is Nothing OrElse
           Not {"save", "update", "delete"}.Contains(normalizedAction, StringComparer.OrdinalIgnoreCase) Then
            Return New KnowledgeMemoryAutomationResult()
        End If

        Dim scope = ResolveStructuredMemoryScope(intentPayload)
        Dim kind = ConnectionKnowledgeStore.NormalizeMemoryKind(intentPayload.memoryKind)
        Dim importance = ConnectionKnowledgeStore.NormalizeMemoryImportance(intentPayload.memoryImportance)
        Dim content = NormalizeStructuredMemoryContent(intentPayload.memoryContent)
        ' Blank ids are dropped and ids are trimmed and de-duplicated case-insensitively, so " a1
        ' " and "A1" count as one target when the update branch checks for exactly one id.
        Dim targetIds = If(intentPayload.memoryTargetIds, New List(Of String)) _
            .Where(Function(id) Not String.IsNullOrWhiteSpace(id)) _
            .Select(Function(id) id.Trim()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()

        Dim mutation = New KnowledgeMemoryAutomationResult With {
            .Scope = scope,
            .Summary = $"{normalizedAction} {scope} memory"
        }

        Select Case normalizedAction
            Case "save"
                ' Blank content, including content emptied for being over 1000 characters, cancels
                ' the whole save.
                If String.IsNullOrWhiteSpace(content) Then
                    Return New KnowledgeMemoryAutomationResult()
                End If
                mutation.MemoriesToUpsert.Add(New KnowledgeUserMemory With {
                    .Kind = kind,
                    .Importance = importance,
                    .Scope = scope,
                    .Content = content
                })

            Case "update"
                If String.IsNullOrWhiteSpace(content) Then
                    Return New KnowledgeMemoryAutomationResult()
                End If
                ' Exactly one target id updates that memory in place. With no ids, every memory of
                ' the kind is replaced by this one, except for instruction memories. Two or more
                ' ids are ambiguous and give an empty result.
                If targetIds.Count = 1 Then
                    mutation.MemoriesToUpsert.Add(New KnowledgeUserMemory With {
                        .Id = targetIds(0),
                        .Kind = kind,
                        .Importance = importance,
                        .Scope = scope,
                        .Content = content
                    })
                ElseIf targetIds.Count = 0 AndAlso Not String.Equals(kind, "instruction", StringComparison.OrdinalIgnoreCase) Then
                    mutation.ReplaceKinds.Add(kind)
                    mutation.MemoriesToUpsert.Add(New KnowledgeUserMemory With {
                        .Kind = kind,
                        .Importance = importance,
                        .Scope = scope,
                        .Content = content
                    })
                Else
                    Return New KnowledgeMemoryAutomationResult()
                End If

            Case "delete"
                ' Delete precedence: delete-all first, then explicit ids, then a whole kind. The
                ' kind test reads the raw memoryKind so that a missing or "none" kind never turns
                ' into a kind delete, while the normalized kind is what gets stored.
                If intentPayload.memoryDeleteAll Then
                    mutation.DeleteAll = True
                ElseIf targetIds.Count > 0 Then
                    mutation.DeleteMemoryIds.AddRange(targetIds)
                ElseIf Not String.IsNullOrWhiteSpace(intentPayload.memoryKind) _
                       AndAlso Not String.Equals(intentPayload.memoryKind, "none", StringComparison.OrdinalIgnoreCase) Then
                    mutation.DeleteKinds.Add(kind)
                Else
                    Return New KnowledgeMemoryAutomationResult()
                End If
        End Select

        Return mutation
    End Function

    ''' <summary>
    ''' An explicit "user" or "profile" scope wins. Otherwise identity and preference kinds go to
    ''' user scope and every other kind goes to profile. Example: scope "", kind "preference" gives
    ''' "user"; scope "", kind "instruction" gives "profile".
    ''' </summary>
    Private Shared Function ResolveStructuredMemoryScope(payload As IntentAgentPayload) As String
        Dim rawScope = (If(payload?.memoryScope, "")).Trim().ToLowerInvariant()
        If String.Equals(rawScope, "user", StringComparison.OrdinalIgnoreCase) Then
            Return "user"
        End If
        If String.Equals(rawScope, "profile", StringComparison.OrdinalIgnoreCase) Then
            Return "profile"
        End If

        Dim kind = ConnectionKnowledgeStore.NormalizeMemoryKind(payload?.memoryKind)
        ' Under Option Compare Text these = tests ignore case.
        If kind = "identity" OrElse kind = "preference" Then
            Return "user"
        End If
        Return "profile"
    End Function

    ''' <summary>
    ''' Collapses every run of whitespace to one space, so "  a\t\tb \n c " becomes "a b c". Content
    ''' still longer than 1000 characters after that returns "", which the callers treat as no
    ''' content.
    ''' </summary>
    Private Shared Function NormalizeStructuredMemoryContent(value As String) As String
        ' Passing a null Char array to Split makes it split on all whitespace characters.
        Dim normalized = String.Join(" ", (If(value, "")).Trim().Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)).Trim()
        If normalized.Length > 1000 Then
            Return ""
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Apply order is delete-all, id deletes, kind deletes, kind replacements, then upserts.
    ''' Replacements run before upserts so the new memory of a replaced kind is added after the old
    ''' ones are gone. Returns "" when nothing was done, otherwise a confirmation sentence.
    ''' </summary>
    Friend Shared Function ApplyMemoryMutation(context As ReportBuilderRequestContext,
                                               mutation As KnowledgeMemoryAutomationResult,
                                               Optional phaseLogger As Action(Of String, Long) = Nothing) As String
        Dim lastPhaseMs As Long = 0
        Dim phaseStopwatch = Stopwatch.StartNew()
        ' The lambda captures lastPhaseMs, so each logged value is the time since the previous
        ' phase, not since the start. A negative difference is clamped to 0.
        Dim LogPhase As Action(Of String) =
            Sub(phase As String)
                If phaseLogger Is Nothing Then Return
                Dim elapsedMs = phaseStopwatch.ElapsedMilliseconds
                Dim deltaMs = Math.Max(0L, elapsedMs - lastPhaseMs)
                lastPhaseMs = elapsedMs
                phaseLogger(phase, deltaMs)
            End Sub

        If context Is Nothing OrElse mutation Is Nothing Then
            LogPhase("invalid_context")
            Return ""
        End If

        Dim hasUpserts = mutation.MemoriesToUpsert IsNot Nothing AndAlso mutation.MemoriesToUpsert.Count > 0
        ' ReplaceKinds counts as a delete here because it removes memories even when there are no
        ' upserts.
        Dim hasDeletes = mutation.DeleteAll OrElse
                         (mutation.DeleteMemoryIds IsNot Nothing AndAlso mutation.DeleteMemoryIds.Count > 0) OrElse
                         (mutation.DeleteKinds IsNot Nothing AndAlso mutation.DeleteKinds.Count > 0) OrElse
                         (mutation.ReplaceKinds IsNot Nothing AndAlso mutation.ReplaceKinds.Count > 0)
        If Not hasUpserts AndAlso Not hasDeletes Then
            LogPhase("empty_mutation")
            Return ""
        End If

        ' Any scope other than "user", including null or blank, is treated as profile, and profile
        ' work needs a connection name to open the store.
        Dim scope = If(String.Equals((If(mutation.Scope, "")).Trim(), "user", StringComparison.OrdinalIgnoreCase), "user", "profile")
        If String.Equals(scope, "profile", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrWhiteSpace(context.ConnectionName) Then
            LogPhase("missing_connection")
            Return ""
        End If

        ' store and profile are assigned only in the profile branch and are read only in the
        ' matching profile save branch below.
        Dim store As ConnectionKnowledgeStore = Nothing
        Dim profile As ConnectionKnowledgeProfile = Nothing
        Dim memories As List(Of KnowledgeUserMemory)
        If String.Equals(scope, "user", StringComparison.OrdinalIgnoreCase) Then
            memories = BridgitUserMemoryStore.LoadMemories(True)
            LogPhase("user_memory_loaded")
        Else
            store = New ConnectionKnowledgeStore(context.ConnectionName)
            profile = store.LoadProfile()
            LogPhase("profile_loaded")
            If profile.UserMemories Is Nothing Then
                profile.UserMemories = New List(Of KnowledgeUserMemory)
            End If
            ' memories is the profile's own list, so the removals and upserts below change the
            ' loaded profile directly.
            memories = profile.UserMemories
        End If

        Dim changed = False
        Dim appliedMemories As New List(Of KnowledgeUserMemory)

        If mutation.DeleteAll Then
            ' DeleteAll marks a change only if the list had entries. Clearing an already empty
            ' list does not force a save.
            changed = memories.Count > 0
            memories.Clear()
        End If

        If mutation.DeleteMemoryIds IsNot Nothing Then
            Dim deleteIds = New HashSet(Of String)(
                mutation.DeleteMemoryIds _
                    .Where(Function(id) Not String.IsNullOrWhiteSpace(id)) _
                    .Select(Function(id) id.Trim()),
                StringComparer.OrdinalIgnoreCase)
            If deleteIds.Count > 0 Then
                ' RemoveAll stays on the left of OrElse so the removal always runs. Putting
                ' changed first would skip the removal by short-circuit once changed is already
                ' True.
                changed = memories.RemoveAll(Function(memory)
                                                 Return memory IsNot Nothing AndAlso deleteIds.Contains((If(memory.Id, "")).Trim())
                                             End Function) > 0 OrElse changed
            End If
        End If

        If mutation.DeleteKinds IsNot Nothing Then
            ' Kinds are normalized and de-duplicated before matching, and each RemoveAll drops
            ' every memory of that kind whatever its id.
            For Each kind In mutation.DeleteKinds _
                    .Where(Function(rawKind) Not String.IsNullOrWhiteSpace(rawKind)) _
                    .Select(Function(rawKind) ConnectionKnowledgeStore.NormalizeMemoryKind(rawKind)) _
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                Dim selectedKind = kind
                changed = memories.RemoveAll(Function(memory)
                                                 Return String.Equals(memory.Kind, selectedKind, StringComparison.OrdinalIgnoreCase)
                                             End Function) > 0 OrElse changed
            Next
        End If

        If mutation.ReplaceKinds IsNot Nothing Then
            For Each kind In mutation.ReplaceKinds _
                    .Where(Function(rawKind) Not String.IsNullOrWhiteSpace(rawKind)) _
                    .Select(Function(rawKind) ConnectionKnowledgeStore.NormalizeMemoryKind(rawKind)) _
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                Dim selectedKind = kind
                changed = memories.RemoveAll(Function(memory)
                                                 Return String.Equals(memory.Kind, selectedKind, StringComparison.OrdinalIgnoreCase)
                                             End Function) > 0 OrElse changed
            Next
        End If

        For Each candidate In If(mutation.MemoriesToUpsert, New List(Of KnowledgeUserMemory))
            ' Each candidate's Scope is overwritten with the resolved scope before the upsert,
            ' which also changes the object held in the mutation.
            candidate.Scope = scope
            ' Only memories that UpsertUserMemory returns are counted as applied, and clones are
            ' kept so the confirmation check does not hold references into the live list.
            Dim stored = ConnectionKnowledgeStore.UpsertUserMemory(memories, candidate)
            If stored IsNot Nothing Then
                appliedMemories.Add(ConnectionKnowledgeStore.CloneUserMemory(stored))
            End If
        Next
        LogPhase("mutation_applied")

        ' A mutation that matched nothing and stored nothing skips the save and returns "", just
        ' like an empty mutation.
        If Not changed AndAlso appliedMemories.Count = 0 Then
            LogPhase("no_changes")
            Return ""
        End If

        If String.Equals(scope, "user", StringComparison.OrdinalIgnoreCase) Then
            BridgitUserMemoryStore.SaveMemories(memories)
            LogPhase("user_memory_saved")
        Else
            profile.UserMemories = memories
            store.SaveProfile(profile, False)
            LogPhase("profile_saved")
            ' The profile is already saved at this point, so an indexing failure is logged and
            ' ignored, and the caller still gets a confirmation.
            Try
                KnowledgeRetrievalIndexService.UpdatePersistedIndex(context.ConnectionName, profile)
                LogPhase("retrieval_index_updated")
            Catch
                LogPhase("retrieval_index_update_failed")
                ' Keep memory application successful even if retrieval indexing cannot be updated immediately.
            End Try
        End If

        Return BuildMemoryMutationConfirmation(mutation, appliedMemories.Count > 0, scope)
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no latest message, when the message does not look like a
    ''' memory question and neither flag forces it, or when loading fails. requestedScope "user" or
    ''' "profile" limits the sources, and anything else reads both.
    ''' </summary>
    Friend Shared Function TryBuildMemoryRecallRequest(context As ReportBuilderRequestContext,
                                                      Optional forceCatalog As Boolean = False,
                                                      Optional forceRecall As Boolean = False,
                                                      Optional requestedScope As String = "") As MemoryRecallRequest
        Dim latest = If(context?.LatestUserMessage, "").Trim()
        If String.IsNullOrWhiteSpace(latest) Then Return Nothing
        If Not forceCatalog AndAlso
           Not forceRecall AndAlso
           Not IsMemoryRecallRequest(latest) Then
            Return Nothing
        End If

        Try
            Dim normalizedScope = (If(requestedScope, "")).Trim().ToLowerInvariant()
            Dim recalled = New List(Of KnowledgeUserMemory)()
            If Not String.Equals(normalizedScope, "profile", StringComparison.OrdinalIgnoreCase) Then
                recalled.AddRange(BridgitUserMemoryStore.LoadMemories())
            End If

            ' context is known to be non-null here, because a null context gives an empty latest
            ' message and returns earlier.
            If Not String.Equals(normalizedScope, "user", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.IsNullOrWhiteSpace(context.ConnectionName) Then
                Dim store As New ConnectionKnowledgeStore(context.ConnectionName)
                Dim profile = store.LoadProfile()
                recalled.AddRange((If(profile?.UserMemories, New List(Of KnowledgeUserMemory))).Select(AddressOf ConnectionKnowledgeStore.CloneUserMemory))
            End If

            ' Rows without content are dropped, and rows that share scope and id keep only the
            ' first. High-importance rows come first, then newest by CreatedAtUtc, capped at 40.
            ' Example: a high memory from last month sorts before a normal memory from today.
            recalled = recalled _
                .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Content)) _
                .GroupBy(Function(item) $"{If(item.Scope, "")}|{If(item.Id, "")}", StringComparer.OrdinalIgnoreCase) _
                .Select(Function(group) group.First()) _
                .OrderByDescending(Function(item) If(String.Equals(item.Importance, "high", StringComparison.OrdinalIgnoreCase), 1, 0)) _
                .ThenByDescending(Function(item) item.CreatedAtUtc) _
                .Take(40) _
                .ToList()

            If recalled.Count = 0 Then
                Return New MemoryRecallRequest With {
                    .DirectAnswer = BuildNoSavedMemoryMessage(normalizedScope)
                }
            End If

            ' A catalog shows at most 20 of the up to 40 recalled rows as a direct answer. A plain
            ' recall returns all of them as prompt context instead.
            If forceCatalog OrElse IsExplicitMemoryCatalogRequest(latest) Then
                Dim catalogLines = recalled _
                    .Take(20) _
                    .Select(Function(item) $"- [{item.Scope}/{item.Id}/{item.Kind}/{item.Importance}] {item.Content.Trim()}") _
                    .ToList()
                Return New MemoryRecallRequest With {
                    .DirectAnswer = BuildMemoryCatalogHeading(normalizedScope) & vbCrLf & vbCrLf & String.Join(vbCrLf, catalogLines)
                }
            End If

            Dim memoryLines = recalled _
                .Select(Function(item) $"- [{item.Scope}/{item.Id}/{item.Kind}/{item.Importance}] {item.Content.Trim()}") _
                .ToList()
            Return New MemoryRecallRequest With {
                .RetrievedMemoryContext = String.Join(vbCrLf, memoryLines)
            }
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delete-all wins. Otherwise any stored upsert produces a "saved" message, or an "updated"
    ''' message when kinds were replaced, and a mutation with only removals produces the "removed"
    ''' message. A single-id update carries no ReplaceKinds, so it gets the "saved" wording.
    ''' </summary>
    Private Shared Function BuildMemoryMutationConfirmation(mutation As KnowledgeMemoryAutomationResult,
                                                            hasSavedMemories As Boolean,
                                                            scope As String) As String
        Dim scopeLabel = If(String.Equals(scope, "user", StringComparison.OrdinalIgnoreCase), "across VDM", "for this connection")
        If mutation.DeleteAll Then
            Return $"I cleared all saved memories {scopeLabel}."
        End If
        If hasSavedMemories Then
            If mutation.ReplaceKinds IsNot Nothing AndAlso mutation.ReplaceKinds.Count > 0 Then
                Return $"I updated the saved memory {scopeLabel} and will use the new version going forward."
            End If
            Return $"I saved that to memory {scopeLabel} and will use it in future chats."
        End If
        Return $"I removed that saved memory {scopeLabel}."
    End Function

    Private Shared Function BuildNoSavedMemoryMessage(scope As String) As String
        If String.Equals(scope, "user", StringComparison.OrdinalIgnoreCase) Then
            Return "I do not have any global user memories saved yet."
        End If
        If String.Equals(scope, "profile", StringComparison.OrdinalIgnoreCase) Then
            Return "I do not have any saved memories for this connection yet."
        End If
        Return "I do not have any saved user or connection memories yet."
    End Function

    Private Shared Function BuildMemoryCatalogHeading(scope As String) As String
        If String.Equals(scope, "user", StringComparison.OrdinalIgnoreCase) Then
            Return "Here is the global user memory that applies across VDM:"
        End If
        If String.Equals(scope, "profile", StringComparison.OrdinalIgnoreCase) Then
            Return "Here is the saved memory for this connection:"
        End If
        Return "Here are the saved global user and connection memories:"
    End Function

    ''' <summary>
    ''' True when any text contains a referring word such as that, it or previous. A null sequence
    ''' or null items count as no match.
    ''' </summary>
    Private Shared Function IsContextualMemoryReference(requestTexts As IEnumerable(Of String)) As Boolean
        Return (If(requestTexts, Enumerable.Empty(Of String)())).Any(Function(text)
                                                                          Return Regex.IsMatch(If(text, ""), "\b(?:that|it|this|previous|mentioned|shown|listed)\b", RegexOptions.IgnoreCase)
                                                                      End Function)
    End Function

    ''' <summary>
    ''' Same test as the hasUpserts/hasDeletes check in ApplyMemoryMutation, with a null mutation
    ''' counted as empty.
    ''' </summary>
    Private Shared Function HasMeaningfulMemoryMutation(mutation As KnowledgeMemoryAutomationResult) As Boolean
        If mutation Is Nothing Then Return False
        Return mutation.DeleteAll OrElse
               (mutation.DeleteMemoryIds IsNot Nothing AndAlso mutation.DeleteMemoryIds.Count > 0) OrElse
               (mutation.DeleteKinds IsNot Nothing AndAlso mutation.DeleteKinds.Count > 0) OrElse
               (mutation.ReplaceKinds IsNot Nothing AndAlso mutation.ReplaceKinds.Count > 0) OrElse
               (mutation.MemoriesToUpsert IsNot Nothing AndAlso mutation.MemoriesToUpsert.Count > 0)
    End Function

    ''' <summary>
    ''' Builds an identity replacement only when a name can be pulled from the request and either
    ''' the request mentions a name or identity or the prior assistant reply showed one. Example:
    ''' "change my preferred name to River Stone please" gives content "My name is River Stone.",
    ''' replacing all identity memories in profile scope.
    ''' </summary>
    Private Shared Function BuildContextualMemoryUpdateMutation(context As ReportBuilderRequestContext,
                                                                intentPayload As IntentAgentPayload) As KnowledgeMemoryAutomationResult
        Dim requestText = BuildMemoryMutationRequestText(context, intentPayload)
        Dim requestedName = ExtractRequestedIdentityName(requestText)
        If String.IsNullOrWhiteSpace(requestedName) Then Return Nothing
        If Not IsIdentityMemoryUpdateRequest(requestText, If(context?.PriorAssistantMessage, "")) Then Return Nothing

        Dim mutation As New KnowledgeMemoryAutomationResult With {
            .Summary = "Updated identity memory."
        }
        mutation.ReplaceKinds.Add("identity")
        mutation.MemoriesToUpsert.Add(New KnowledgeUserMemory With {
            .Kind = "identity",
            .Importance = "normal",
            .Scope = "profile",
            .Content = $"My name is {requestedName}."
        })
        Return mutation
    End Function

    ''' <summary>
    ''' Works only on the current connection's profile memories. Each memory is matched either
    ''' through the prior assistant reply, when the request uses a referring word, or through words
    ''' shared with the request. Any failure while loading or matching returns Nothing.
    ''' </summary>
    Private Shared Function BuildContextualMemoryDeleteMutation(context As ReportBuilderRequestContext,
                                                                intentPayload As IntentAgentPayload) As KnowledgeMemoryAutomationResult
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ConnectionName) Then Return Nothing

        Dim requestText = BuildMemoryMutationRequestText(context, intentPayload)
        If String.IsNullOrWhiteSpace(requestText) Then Return Nothing

        Try
            Dim store As New ConnectionKnowledgeStore(context.ConnectionName)
            Dim profile = store.LoadProfile()
            Dim memories = (If(profile?.UserMemories, New List(Of KnowledgeUserMemory))) _
                .Where(Function(memory) memory IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(memory.Content)) _
                .ToList()
            If memories.Count = 0 Then Return Nothing

            Dim priorAssistantText = If(context.PriorAssistantMessage, "")
            Dim hasReferentialReference = Regex.IsMatch(requestText, "\b(?:that|it|this|previous|mentioned|shown|listed)\b", RegexOptions.IgnoreCase)
            Dim matched = New List(Of KnowledgeUserMemory)
            For Each memory In memories
                If hasReferentialReference AndAlso PriorAssistantReferencesMemory(priorAssistantText, memory) Then
                    matched.Add(memory)
                ElseIf RequestTextReferencesMemory(requestText, memory) Then
                    matched.Add(memory)
                End If
            Next
            ' Fallback: if nothing matched, there is exactly one memory and the request talks
            ' about memory, that single memory is taken.
            If matched.Count = 0 AndAlso
               memories.Count = 1 AndAlso
               Regex.IsMatch(requestText, "\b(?:memory|memories|remember|remembered|saved)\b", RegexOptions.IgnoreCase) Then
                matched.Add(memories(0))
            End If
            ' Grouping by trimmed id removes duplicates. All memories with no id fall into one
            ' group under "", so only the first of them is kept.
            matched = matched _
                .GroupBy(Function(memory) (If(memory.Id, "")).Trim(), StringComparer.OrdinalIgnoreCase) _
                .Select(Function(group) group.First()) _
                .ToList()
            If matched.Count = 0 Then Return Nothing

            ' Scope is not set here, and ApplyMemoryMutation resolves any value other than user to
            ' profile, which matches where these memories were read from.
            Dim mutation As New KnowledgeMemoryAutomationResult With {
                .Summary = "Removed referenced memory."
            }
            For Each memory In matched
                If Not String.IsNullOrWhiteSpace(memory.Id) Then
                    ' A memory without an id can only be removed by its kind, which removes every
                    ' memory of that kind when applied.
                    mutation.DeleteMemoryIds.Add(memory.Id)
                ElseIf Not String.IsNullOrWhiteSpace(memory.Kind) Then
                    mutation.DeleteKinds.Add(memory.Kind)
                End If
            Next

            Return mutation
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function BuildMemoryMutationRequestText(context As ReportBuilderRequestContext,
                                                           intentPayload As IntentAgentPayload) As String
        ' Joins the user's latest message and the intent agent's rewritten request with a space,
        ' skipping blank parts, so matching sees both wordings.
        Dim requestParts = {If(context?.LatestUserMessage, "").Trim(), If(intentPayload?.effectiveUserRequest, "").Trim()}
        Return String.Join(" ", requestParts.Where(Function(text) Not String.IsNullOrWhiteSpace(text))).Trim()
    End Function

    Private Shared Function IsIdentityMemoryUpdateRequest(requestText As String, priorAssistantText As String) As Boolean
        Return Regex.IsMatch(If(requestText, ""), "\b(?:my\s+)?(?:remembered\s+|preferred\s+)?name\b|\bidentity\b", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(If(priorAssistantText, ""), "\bmy\s+name\s+is\b|\[identity/", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function ExtractRequestedIdentityName(requestText As String) As String
        Dim normalized = (If(requestText, "")).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""

        ' The first pattern needs a name phrase and the second a change/update/set/replace verb.
        ' The greedy .{0,60} backtracks, so the last to/as/is/= within that span is used, and the
        ' value runs up to the next . , ; ! ? or /.
        Dim patterns = {
            "\b(?:my\s+)?(?:remembered\s+|preferred\s+)?name\b.{0,60}\b(?:to|as|is|=)\s+(?<value>[^.,;!?/]+)",
            "\b(?:change|update|set|replace)\b.{0,60}\b(?:to|as)\s+(?<value>[^.,;!?/]+)"
        }
        Dim nameMatch As Match = Nothing
        For Each pattern In patterns
            nameMatch = Regex.Match(normalized, pattern, RegexOptions.IgnoreCase)
            If nameMatch.Success Then Exit For
        Next

        If Not nameMatch Is Nothing AndAlso nameMatch.Success Then
            Return NormalizeRequestedIdentityName(nameMatch.Groups("value").Value)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Cuts a trailing "in/from/for memory..." phrase and anything from "please" onward, then trims
    ''' spaces, punctuation and quotes. Example: "River Stone in memory" becomes "River Stone". More
    ''' than four words, or any word with digits or other symbols ("R2"), gives "".
    ''' </summary>
    Private Shared Function NormalizeRequestedIdentityName(value As String) As String
        Dim candidate = (If(value, "")).Trim()
        candidate = Regex.Replace(candidate, "\b(?:in|from|for)\s+/?(?:memory|memories)\b.*$", "", RegexOptions.IgnoreCase)
        candidate = Regex.Replace(candidate, "\bplease\b.*$", "", RegexOptions.IgnoreCase)
        candidate = Regex.Replace(candidate, "\s+", " ").Trim(" "c, "."c, ","c, ";"c, ":"c, "'"c, """"c)
        If String.IsNullOrWhiteSpace(candidate) Then Return ""

        Dim parts = candidate.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length > 4 Then Return ""
        If parts.Any(Function(token) Not Regex.IsMatch(token, "^[A-Za-z][A-Za-z'\-]*$")) Then
            Return ""
        End If

        Return String.Join(" ", parts)
    End Function

    ''' <summary>
    ''' Checks three cues in order: a "[kind/" tag in the reply, a "my name is" phrase for identity
    ''' memories, and finally shared words between the reply and the memory content.
    ''' </summary>
    Private Shared Function PriorAssistantReferencesMemory(priorAssistantText As String,
                                                           memory As KnowledgeUserMemory) As Boolean
        Dim assistantText = If(priorAssistantText, "")
        If memory Is Nothing OrElse String.IsNullOrWhiteSpace(assistantText) Then Return False

        Dim kind = (If(memory.Kind, "")).Trim()
        If Not String.IsNullOrWhiteSpace(kind) Then
            If Regex.IsMatch(assistantText, $"\[{Regex.Escape(kind)}/", RegexOptions.IgnoreCase) Then
                Return True
            End If
        End If

        If String.Equals(kind, "identity", StringComparison.OrdinalIgnoreCase) AndAlso
           Regex.IsMatch(assistantText, "\bmy\s+name\s+is\b", RegexOptions.IgnoreCase) Then
            Return True
        End If

        Return RequestTextReferencesMemory(assistantText, memory)
    End Function

    ''' <summary>
    ''' Matches when the request and the memory content share at least one non-stop-word token.
    ''' Example: "forget the dashboard colors" and "Prefers dark dashboard colors" share dashboard
    ''' and colors.
    ''' </summary>
    Private Shared Function RequestTextReferencesMemory(requestText As String,
                                                        memory As KnowledgeUserMemory) As Boolean
        If memory Is Nothing OrElse String.IsNullOrWhiteSpace(memory.Content) OrElse String.IsNullOrWhiteSpace(requestText) Then
            Return False
        End If

        Dim requestTokens = ExtractMemoryReferenceTokens(requestText)
        If requestTokens.Count = 0 Then Return False

        Dim memoryTokens = ExtractMemoryReferenceTokens(memory.Content)
        Return requestTokens.Intersect(memoryTokens, StringComparer.OrdinalIgnoreCase).Any()
    End Function

    ''' <summary>
    ''' Tokens are words of three or more characters that start with a letter and may contain
    ''' apostrophes or hyphens, with command and memory words removed. Words such as "the" are not
    ''' in the stop list, so they can also produce a match.
    ''' </summary>
    Private Shared Function ExtractMemoryReferenceTokens(text As String) As HashSet(Of String)
        Dim stopWords = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "change", "delete", "forget", "memory", "memories", "name", "please", "remember",
            "remembered", "remove", "saved", "that", "this", "update", "with", "your"
        }

        Return New HashSet(Of String)(
            Regex.Matches(If(text, ""), "\b[A-Za-z][A-Za-z'\-]{2,}\b").
                Cast(Of Match)().
                Select(Function(tokenMatch) tokenMatch.Value.Trim()).
                Where(Function(token) Not stopWords.Contains(token)),
            StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Keyword test for recall: any mention of remember, memory, preferences, or direct questions
    ''' about the user's name or what is known about them.
    ''' </summary>
    Private Shared Function IsMemoryRecallRequest(latest As String) As Boolean
        Return Regex.IsMatch(latest, "\b(?:remember|memory|memories|what(?:'s| is)\s+my\s+name|do you know my name|preferred name|preference|preferences|what do you know about me|what do you remember about me)\b", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function IsExplicitMemoryCatalogRequest(latest As String) As Boolean
        ' Treats a show/list/display/dump/print verb followed within 30 characters by memory or
        ' memories, or the phrases "what memories" or "saved memories", as a request for the full
        ' listing.
        Return Regex.IsMatch(latest, "\b(?:show|list|display|dump|print)\b.{0,30}\b(?:memory|memories)\b|\bwhat memories\b|\bsaved memories\b", RegexOptions.IgnoreCase)
    End Function
End Class
