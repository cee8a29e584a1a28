' Shrinks ReportBuilder prompt text before a model call, in two passes. Apply splits the prompt
' into blocks at known headings and hashes each one. In stable mode, when a previous response
' exists, it swaps unchanged eligible blocks for short reuse markers. For this it keeps the last
' hash and a reuse count per chat, stage conversation and block in two process-wide dictionaries.
' ApplyFinalBudgetPreflight keeps no state: it replaces trimmable oversized blocks with excerpts
' or summaries until the text fits a character budget. Clear drops all stored state for one chat,
' and every decision is written to the chat log.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Conservative ReportBuilder context-block reuse for prompt-cache cooperation.
''' Only unchanged runtime context blocks are eligible. Current SQL, validation
''' feedback, task state, and prior assistant turns remain authoritative per call.
''' </summary>
Friend NotInheritable Class ReportBuilderContextBlockReuseService

    ''' <summary>
    ''' The constructor is private, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' With a limit of 5 and the &gt;= check in Apply, one full send is followed by at most five
    ''' consecutive markers before the block is sent in full again.
    ''' </summary>
    Private Const ReuseLimit As Integer = 5

    ''' <summary>
    ''' Budgets for ApplyFinalBudgetPreflight; the lower one applies when a previous response id is
    ''' present, and either is reduced by the caller's reserved characters.
    ''' </summary>
    Private Const MaxFinalInputCharacters As Integer = 240000
    Private Const MaxFinalInputCharactersWithPreviousResponse As Integer = 220000

    ''' <summary>
    ''' Cache reuse state is in-memory today. These exact blocks are materially
    ''' large and stable, so expensive providers can benefit during one app session
    ''' without storing run-level AI context state in the persisted token audit.
    ''' </summary>
    Private Shared ReadOnly BlockStates As New ConcurrentDictionary(Of String, ReuseBlockState)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Tracks selected subordinate artifacts separately from their parent evidence
    ''' block. Explicit artifact requests can then reuse static saved examples while
    ''' current workflow text, validation state, and latest task sections remain full.
    ''' </summary>
    Private Shared ReadOnly StaticSubBlockStates As New ConcurrentDictionary(Of String, ReuseBlockState)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Applies stable block reuse only when the configured mode allows it.
    ''' In off/log mode, block hashes are still persisted in the audit for operator visibility,
    ''' but prompt text remains unchanged.
    ''' </summary>
    Friend Shared Function Apply(chatId As String, stageName As String, stageConversationKey As String, inputText As String, havePreviousResponseId As Boolean) As String
        ' Null or blank input is returned as is, with no logging and no state change.
        If String.IsNullOrWhiteSpace(inputText) Then Return inputText

        ' The mode is read from the environment on every call, so a change to the process variable
        ' affects the next call.
        Dim mode As String = ResolveMode()
        ' Without any recognized heading at a line start there is nothing to reuse or track, and
        ' the input passes through unlogged.
        Dim blocks As List(Of ReuseBlock) = ExtractBlocks(inputText)
        If blocks.Count = 0 Then Return inputText
        ' The saved-example artifact pass runs first, inside the protected working context block
        ' that the main pass never reuses. Outside stable mode it is handed False for the
        ' previous-response flag, so it only records artifact hashes and never rewrites text.
        Dim staticReuse As StaticReuseResult = ApplyStaticSavedExampleArtifactReuse(chatId, stageName, stageConversationKey, inputText, blocks, havePreviousResponseId AndAlso String.Equals(mode, "stable", StringComparison.OrdinalIgnoreCase))
        If staticReuse IsNot Nothing AndAlso staticReuse.Replaced Then
            inputText = staticReuse.OutputText
            ' The artifact marker changes the text length, so blocks are extracted again; offsets
            ' and hashes must describe the rewritten text before the splice below. The working
            ' context block now hashes with the marker inside it.
            blocks = ExtractBlocks(inputText)
            If blocks.Count = 0 Then Return inputText
        End If

        ' The inventory is logged on every call that found blocks, in every mode, before any
        ' main-pass decision.
        BridgitChatLogger.LogEvent(
            chatId,
            "reportbuilder.payload_block_inventory",
            New With {
                .stage = If(stageName, ""),
                .stageConversationKey = If(stageConversationKey, ""),
                .mode = mode,
                .havePreviousResponseId = havePreviousResponseId,
                .characterCount = inputText.Length,
                .blocks = blocks.
                    Select(
                        Function(contextBlock)
                            ' This reason covers only mode, previous response and eligibility;
                            ' stored-hash changes and the reuse limit are decided in the loop
                            ' below, so an empty reason here does not mean the block was reused.
                            Dim assessment As BlockAssessment = AssessBlock(contextBlock)
                            Return New With {
                                .blockName = contextBlock.BlockName,
                                .heading = contextBlock.Heading,
                                .hash = PrefixHash(contextBlock.Hash),
                                .characterCount = contextBlock.Text.Length,
                                .eligible = assessment.Eligible,
                                .initialForcedFullReason = ResolveInitialForcedFullReason(mode, havePreviousResponseId, assessment)
                            }
                        End Function
                    ).
                    ToList()
            },
            Nothing,
            BridgitChatType.ReportBuilder.ToString()
        )

        ' In off and log modes no block is replaced, but each block's hash is stored with a zero
        ' count. A later switch to stable therefore starts from a known hash rather than
        ' first_full_block.
        If Not String.Equals(mode, "stable", StringComparison.OrdinalIgnoreCase) Then
            LogForcedFull(chatId, stageName, stageConversationKey, mode, blocks, havePreviousResponseId, "mode_" & mode)
            UpdateFullBlockState(chatId, stageConversationKey, blocks)
            Return inputText
        End If

        ' Each block runs through a fixed chain of checks, and the first that applies is the
        ' reason it is sent in full: no previous response, ineligible content, no stored hash,
        ' changed hash, then reuse limit.
        Dim replacements As New List(Of ReuseReplacement)()
        Dim forcedFull As New List(Of Object)()
        For Each contextBlock In blocks
            Dim assessment As BlockAssessment = AssessBlock(contextBlock)
            Dim key As String = BuildStateKey(chatId, stageConversationKey, contextBlock.BlockName)
            ' GetOrAdd creates an empty state the first time a chat, stage conversation and block
            ' name triple is seen; that empty Hash is what yields first_full_block below.
            Dim state As ReuseBlockState = BlockStates.GetOrAdd(key, Function(unusedKey) New ReuseBlockState())
            Dim forcedFullReason As String = ""
            ' Example for one eligible block with the same text and a previous response every
            ' time: call 1 stores the hash (first_full_block), and calls 2 to 6 are replaced with
            ' counts 1 to 5. Call 7 hits reuse_limit_reached and resets the count to 0, and call 8
            ' is replaced again.
            If Not havePreviousResponseId Then
                forcedFullReason = "no_previous_response"
            ElseIf Not assessment.Eligible Then
                forcedFullReason = assessment.Reason
            ElseIf String.IsNullOrWhiteSpace(state.Hash) Then
                forcedFullReason = "first_full_block"
            ElseIf Not String.Equals(state.Hash, contextBlock.Hash, StringComparison.OrdinalIgnoreCase) Then
                forcedFullReason = "hash_changed"
            ElseIf state.ReuseCount >= ReuseLimit Then
                forcedFullReason = "reuse_limit_reached"
            End If

            If String.IsNullOrWhiteSpace(forcedFullReason) Then
                ' BuildReuseMarker also appends a relationship/key digest of the block text when
                ' the block holds schema or relationship content.
                Dim marker As String = BuildReuseMarker(contextBlock.BlockName, stageName, contextBlock.Text)
                replacements.Add(New ReuseReplacement() With {
                    .Block = contextBlock,
                    .Marker = marker,
                    .ReuseCount = state.ReuseCount + 1
                })
                ' The state object lives in the shared dictionary, so this increment is what the
                ' next call for the same key sees.
                state.ReuseCount += 1
            Else
                ' Every full send, whatever the reason, stores the hash just sent and restarts the
                ' count. An identical block on the next call can then be replaced if it passes the
                ' other checks.
                state.Hash = contextBlock.Hash
                state.ReuseCount = 0
                forcedFull.Add(New With {
                    .blockName = contextBlock.BlockName,
                    .hash = PrefixHash(contextBlock.Hash),
                    .characterCount = contextBlock.Text.Length,
                    .reason = forcedFullReason
                })
            End If
        Next

        ' All forced-full blocks of this call go into one event, separate from the reuse event
        ' below.
        If forcedFull.Count > 0 Then
            BridgitChatLogger.LogEvent(
                chatId,
                "reportbuilder.payload_block_full_forced",
                New With {
                    .stage = If(stageName, ""),
                    .stageConversationKey = If(stageConversationKey, ""),
                    .mode = mode,
                    .blocks = forcedFull
                },
                Nothing,
                BridgitChatType.ReportBuilder.ToString()
            )
        End If

        ' With nothing replaced, the text is returned unchanged, though the states above were
        ' still updated.
        If replacements.Count = 0 Then Return inputText

        Dim output As String = inputText
        ' Splicing from the highest StartIndex down keeps earlier offsets valid, since each splice
        ' changes only the text after its own start. Blocks cannot overlap because ExtractBlocks
        ' cuts each one at the next heading.
        For Each replacement In replacements.OrderByDescending(Function(item) item.Block.StartIndex)
            output = output.Substring(0, replacement.Block.StartIndex) &
                     replacement.Marker &
                     output.Substring(replacement.Block.EndIndex)
        Next

        ' originalCharacterCount is the text after the artifact pass, not the caller's raw input,
        ' because inputText was reassigned there.
        BridgitChatLogger.LogEvent(
            chatId,
            "reportbuilder.payload_block_reused",
            New With {
                .stage = If(stageName, ""),
                .stageConversationKey = If(stageConversationKey, ""),
                .mode = mode,
                .originalCharacterCount = inputText.Length,
                .finalCharacterCount = output.Length,
                .blocks = replacements.
                    Select(
                        Function(item) New With {
                            .blockName = item.Block.BlockName,
                            .hash = PrefixHash(item.Block.Hash),
                            .characterCount = item.Block.Text.Length,
                            .markerCharacterCount = item.Marker.Length,
                            .reuseCount = item.ReuseCount
                        }
                    ).
                    ToList()
            },
            Nothing,
            BridgitChatType.ReportBuilder.ToString()
        )

        Return output
    End Function

    ''' <summary>
    ''' Applies a final budget only after stable block reuse has had first claim on repeated context.
    ''' Current workflow state is preserved; historical or currently unnecessary evidence can be compacted.
    ''' </summary>
    Friend Shared Function ApplyFinalBudgetPreflight(chatId As String, stageName As String, stageConversationKey As String,
                                                     inputText As String, havePreviousResponseId As Boolean,
                                                     Optional reservedCharacters As Integer = 0) As String
        ' Blank input is returned without logging.
        If String.IsNullOrWhiteSpace(inputText) Then Return inputText

        ' Example: with a previous response and reservedCharacters 20000, the budget is 220000 -
        ' 20000 = 200000. A negative reservation counts as zero, and one above the limit gives a
        ' budget of 0.
        Dim maxCharacters As Integer = Math.Max(0, If(havePreviousResponseId,
                                                     MaxFinalInputCharactersWithPreviousResponse,
                                                     MaxFinalInputCharacters) - Math.Max(0, reservedCharacters))
        ' Text already within budget is returned without extraction or logging.
        If inputText.Length <= maxCharacters Then Return inputText

        Dim blocks As List(Of ReuseBlock) = ExtractBlocks(inputText)
        ' With no recognized headings nothing can be compacted. The event is still logged, with
        ' allowed false, since the length already exceeded the budget.
        If blocks.Count = 0 Then
            LogFinalBudgetPreflight(chatId, stageName, stageConversationKey, inputText.Length, inputText.Length,
                                    maxCharacters, New List(Of Object)(), inputText.Length <= maxCharacters)
            Return inputText
        End If

        Dim replacements As New List(Of ReuseReplacement)()
        Dim trimmed As New List(Of Object)()
        ' currentCharacters is the projected length after the replacements chosen so far, so the
        ' loop can stop as soon as the text would fit.
        Dim currentCharacters As Integer = inputText.Length
        ' Candidates are taken by ascending priority number and, within one priority, longest
        ' first. Example: a 50000-character live schema block (priority 20) is compacted before a
        ' 30000-character saved knowledge block (priority 30).
        For Each contextBlock In blocks.
            Where(Function(block) CanTrimForFinalBudget(block)).
            OrderBy(Function(block) ResolveFinalBudgetTrimPriority(block)).
            ThenByDescending(Function(block) block.Text.Length)
            ' The budget is checked before each block, so later blocks stay whole once enough was
            ' removed; if every candidate is used the result can still exceed the budget.
            If currentCharacters <= maxCharacters Then Exit For

            Dim marker As String = BuildFinalBudgetMarker(contextBlock, stageName, havePreviousResponseId)
            ' A marker that is not shorter would grow the text, so the block stays whole. This
            ' happens, for example, when the head-tail excerpt returns the full text because the
            ' block is under its excerpt threshold.
            If marker.Length >= contextBlock.Text.Length Then Continue For

            ' No reuse count or stored state is touched; the budget pass remembers nothing between
            ' calls.
            replacements.Add(New ReuseReplacement() With {
                             .Block = contextBlock,
                             .Marker = marker
                             })
            trimmed.Add(New With {
                        .blockName = contextBlock.BlockName,
                        .hash = PrefixHash(contextBlock.Hash),
                        .characterCount = contextBlock.Text.Length,
                        .markerCharacterCount = marker.Length
                        })
            currentCharacters -= contextBlock.Text.Length - marker.Length
        Next

        Dim output As String = inputText
        ' Budget markers begin with the block's own heading, so the output still splits into
        ' blocks of the same names if extracted again.
        For Each replacement In replacements.OrderByDescending(Function(item) item.Block.StartIndex)
            output = output.Substring(0, replacement.Block.StartIndex) &
                     replacement.Marker &
                     output.Substring(replacement.Block.EndIndex)
        Next

        ' allowed reports whether the compacted text fits; the output is returned whether or not
        ' it does.
        LogFinalBudgetPreflight(chatId, stageName, stageConversationKey, inputText.Length, output.Length,
                                maxCharacters, trimmed, output.Length <= maxCharacters)
        Return output
    End Function

    ''' <summary>
    ''' Clears all stable/static subordinate block state for one ReportBuilder chat.
    ''' Mutually exclusive generate/revise/SQL/debug conversations are isolated by
    ''' their stage-owned continuation keys, so unrelated workflow material is not
    ''' invalidated wholesale.
    ''' </summary>
    Friend Shared Sub Clear(chatId As String)
        ' A blank chat id clears nothing.
        If String.IsNullOrWhiteSpace(chatId) Then Return

        ' Keys begin with the trimmed chat id and a pipe, as BuildStateKey builds them. The
        ' trailing pipe stops chat "ab" from matching keys of chat "abc", and matching ignores
        ' case like the dictionaries' comparer.
        Dim prefix As String = chatId.Trim() & "|"
        ' Matching keys are copied to a list first, so removal does not run while the key filter
        ' is still enumerating.
        Dim keys = BlockStates.Keys.
            Where(Function(key) key.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).
            ToList()

        For Each key As String In keys
            Dim removed As ReuseBlockState = Nothing
            BlockStates.TryRemove(key, removed)
        Next

        Dim staticKeys = StaticSubBlockStates.Keys.
            Where(Function(key) key.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).
            ToList()

        For Each key As String In staticKeys
            Dim removed As ReuseBlockState = Nothing
            StaticSubBlockStates.TryRemove(key, removed)
        Next
    End Sub

    ''' <summary>
    ''' Reuses the selected saved-example artifact inside the protected working context, a block the
    ''' main pass always sends in full. State lives in StaticSubBlockStates under the same key
    ''' scheme. Unlike Apply there is no eligibility test and no reuse limit, so an unchanged
    ''' artifact keeps being replaced while its hash matches. The result always carries usable text,
    ''' and Replaced tells Apply whether offsets changed.
    ''' </summary>
    Private Shared Function ApplyStaticSavedExampleArtifactReuse(chatId As String, stageName As String, stageConversationKey As String,
                                                                 inputText As String, blocks As IEnumerable(Of ReuseBlock),
                                                                 havePreviousResponseId As Boolean) As StaticReuseResult
        Dim result As New StaticReuseResult() With {.OutputText = inputText}
        ' Without a chat id or stage conversation key the pass is skipped and the text returned
        ' unchanged.
        If String.IsNullOrWhiteSpace(chatId) OrElse String.IsNullOrWhiteSpace(stageConversationKey) OrElse String.IsNullOrWhiteSpace(inputText) Then
            Return result
        End If

        Dim artifactBlocks As List(Of ReuseBlock) = ExtractStaticSavedExampleArtifactBlocks(inputText, blocks)
        If artifactBlocks.Count = 0 Then Return result

        Dim replacements As New List(Of ReuseReplacement)()
        Dim forcedFull As New List(Of Object)()
        For Each artifactBlock In artifactBlocks
            Dim key As String = BuildStateKey(chatId, stageConversationKey, artifactBlock.BlockName)
            Dim state As ReuseBlockState = StaticSubBlockStates.GetOrAdd(key, Function(unusedKey) New ReuseBlockState())
            Dim forcedReason As String = ""
            ' Decision order is no previous response, then no stored hash, then changed hash; the
            ' first match sends the artifact in full and stores its hash.
            If Not havePreviousResponseId Then
                forcedReason = "no_previous_response"
            ElseIf String.IsNullOrWhiteSpace(state.Hash) Then
                forcedReason = "first_static_artifact"
            ElseIf Not String.Equals(state.Hash, artifactBlock.Hash, StringComparison.OrdinalIgnoreCase) Then
                forcedReason = "static_artifact_changed"
            End If

            If String.IsNullOrWhiteSpace(forcedReason) Then
                ' Every reused artifact gets the same marker text, which varies only by stage
                ' name.
                replacements.Add(New ReuseReplacement() With {
                                 .Block = artifactBlock,
                                 .Marker = BuildStaticSavedExampleArtifactReuseMarker(stageName),
                                 .ReuseCount = state.ReuseCount + 1
                                 })
                state.ReuseCount += 1
            Else
                state.Hash = artifactBlock.Hash
                state.ReuseCount = 0
                forcedFull.Add(New With {
                               .blockName = artifactBlock.BlockName,
                               .hash = PrefixHash(artifactBlock.Hash),
                               .characterCount = artifactBlock.Text.Length,
                               .reason = forcedReason
                               })
            End If
        Next

        If forcedFull.Count > 0 Then
            BridgitChatLogger.LogEvent(chatId, "reportbuilder.payload_static_artifact_full_forced", New With {
                    .stage = If(stageName, ""),
                    .stageConversationKey = If(stageConversationKey, ""),
                    .blocks = forcedFull
                    }, Nothing, BridgitChatType.ReportBuilder.ToString())
        End If

        ' Replaced stays False here, so Apply keeps its original block list.
        If replacements.Count = 0 Then Return result

        Dim output As String = inputText
        For Each replacement In replacements.OrderByDescending(Function(item) item.Block.StartIndex)
            output = output.Substring(0, replacement.Block.StartIndex) &
                     replacement.Marker &
                     output.Substring(replacement.Block.EndIndex)
        Next
        result.OutputText = output
        result.Replaced = True

        BridgitChatLogger.LogEvent(chatId, "reportbuilder.payload_static_artifact_reused", New With {
                .stage = If(stageName, ""),
                .stageConversationKey = If(stageConversationKey, ""),
                .originalCharacterCount = inputText.Length,
                .finalCharacterCount = output.Length,
                .blocks = replacements.Select(Function(item) New With {
                                              .blockName = item.Block.BlockName,
                                              .hash = PrefixHash(item.Block.Hash),
                                              .characterCount = item.Block.Text.Length,
                                              .markerCharacterCount = item.Marker.Length,
                                              .reuseCount = item.ReuseCount
                                              }).ToList()
                }, Nothing, BridgitChatType.ReportBuilder.ToString())
        Return result
    End Function

    ''' <summary>
    ''' Cuts the artifact section out of each protected working context block. It runs from the
    ''' first "Active saved example artifact:" heading to just before the next "Validation
    ''' evidence:" line, or to the block's end. Only the first artifact heading in each block is
    ''' used.
    ''' </summary>
    Private Shared Function ExtractStaticSavedExampleArtifactBlocks(inputText As String, blocks As IEnumerable(Of ReuseBlock)) As List(Of ReuseBlock)
        Dim artifactBlocks As New List(Of ReuseBlock)()
        If String.IsNullOrWhiteSpace(inputText) Then Return artifactBlocks

        For Each contextBlock In If(blocks, Enumerable.Empty(Of ReuseBlock)()).Where(Function(block) block IsNot Nothing AndAlso String.Equals(block.BlockName, "protected_working_context", StringComparison.OrdinalIgnoreCase))
            Dim start As Integer = contextBlock.Text.IndexOf("Active saved example artifact:", StringComparison.OrdinalIgnoreCase)
            If start < 0 Then Continue For
            ' The CRLF form is tried first so the cut lands before the carriage return; the LF
            ' form covers text with bare line feeds.
            Dim [end] As Integer = contextBlock.Text.IndexOf(vbCrLf & "Validation evidence:", start, StringComparison.OrdinalIgnoreCase)
            If [end] < 0 Then [end] = contextBlock.Text.IndexOf(ControlChars.Lf & "Validation evidence:", start, StringComparison.OrdinalIgnoreCase)
            If [end] < 0 Then [end] = contextBlock.Text.Length

            ' Offsets within the block are shifted by the block's StartIndex, so the artifact can
            ' be spliced into the whole prompt. EndIndex follows the trimmed length, so trailing
            ' whitespace and the validation section stay in place.
            Dim absoluteStart As Integer = contextBlock.StartIndex + start
            Dim artifactText As String = contextBlock.Text.Substring(start, [end] - start).TrimEnd()
            If String.IsNullOrWhiteSpace(artifactText) Then Continue For
            artifactBlocks.Add(New ReuseBlock() With {
                               .BlockName = "static_saved_example_artifact",
                               .Heading = "Active saved example artifact:",
                               .StartIndex = absoluteStart,
                               .EndIndex = absoluteStart + artifactText.Length,
                               .Text = artifactText,
                               .Hash = ComputeSha256Hex(artifactText)
                               })
        Next

        Return artifactBlocks
    End Function

    ''' <summary>
    ''' Only off, log and stable are recognized, after trimming and ignoring case. A missing, blank
    ''' or unknown value, or any failure reading the variable, yields stable.
    ''' </summary>
    Private Shared Function ResolveMode() As String
        Try
            Dim raw As String = If(Environment.GetEnvironmentVariable("ASK_BRIDGIT_CONTEXT_BLOCK_REUSE_MODE"), "").Trim()
            If raw.Length = 0 Then Return "stable"
            Select Case raw.ToLowerInvariant()
                Case "off", "log", "stable"
                    Return raw.ToLowerInvariant()
                Case Else
                    Return "stable"
            End Select
        Catch
            Return "stable"
        End Try
    End Function

    ''' <summary>
    ''' Each block starts at a known heading that sits at the start of the text or right after a
    ''' line break, and runs to the next such heading or the end. Text before the first heading
    ''' belongs to no block and is never hashed or replaced.
    ''' </summary>
    Private Shared Function ExtractBlocks(inputText As String) As List(Of ReuseBlock)
        Dim headingHits As New List(Of HeadingCandidate)()
        For Each definition In BlockDefinitions()
            Dim searchIndex As Integer = 0
            Do
                ' Every occurrence is collected, not just the first, so a heading repeated on
                ' several lines yields several blocks with the same name.
                Dim found As Integer = inputText.IndexOf(definition.Heading, searchIndex, StringComparison.OrdinalIgnoreCase)
                If found < 0 Then Exit Do
                If IsHeadingBoundary(inputText, found) Then
                    headingHits.Add(New HeadingCandidate() With {
                                    .Definition = definition,
                                    .Index = found
                                    })
                End If
                ' The search resumes after the whole heading, so matches of one heading cannot
                ' overlap.
                searchIndex = found + definition.Heading.Length
            Loop
        Next

        ' When more than one heading matches at the same position, only the longest is kept; the
        ' survivors are then ordered by position.
        Dim ordered As List(Of HeadingCandidate) = headingHits.
                                                 GroupBy(Function(item) item.Index).
                                                 Select(Function(group)
                                                            Return group.OrderByDescending(Function(item) item.Definition.Heading.Length).First()
                                                        End Function).
                                                 OrderBy(Function(item) item.Index).
                                                 ToList()

        Dim blocks As New List(Of ReuseBlock)()
        For i As Integer = 0 To ordered.Count - 1
            Dim current = ordered(i)
            Dim nextIndex As Integer = If(i + 1 < ordered.Count, ordered(i + 1).Index, inputText.Length)
            ' Trailing whitespace is trimmed before hashing, so blank lines before the next
            ' heading do not change the hash. EndIndex marks the trimmed end, which leaves that
            ' whitespace outside any replaced span.
            Dim rawText As String = inputText.Substring(current.Index, nextIndex - current.Index).TrimEnd()
            If String.IsNullOrWhiteSpace(rawText) Then Continue For
            blocks.Add(New ReuseBlock() With {
                       .BlockName = current.Definition.BlockName,
                       .Heading = current.Definition.Heading,
                       .StartIndex = current.Index,
                       .EndIndex = current.Index + rawText.Length,
                       .Text = rawText,
                       .Hash = ComputeSha256Hex(rawText)
                       })
        Next

        Return blocks
    End Function

    ''' <summary>
    ''' Maps block names to headings; the list is rebuilt on every call. Of the protected_ names,
    ''' only context selection and the two live schema blocks are eligible in AssessBlock.
    ''' </summary>
    Private Shared Function BlockDefinitions() As List(Of BlockDefinition)
        Return New List(Of BlockDefinition)() From {
            New BlockDefinition("profile_guidance", "Shared profile guidance and runtime context:"),
            New BlockDefinition("saved_knowledge", "Most relevant saved knowledge for this request:"),
            New BlockDefinition("current_report_context", "Current report context:"),
            New BlockDefinition("conversation_bridge", "Conversation bridge:"),
            New BlockDefinition("slash_command_inventory", "Available ReportBuilder slash commands:"),
            New BlockDefinition("protected_context_selection", "Context selection contract:"),
            New BlockDefinition("protected_working_context", "ReportBuilder working context:"),
            New BlockDefinition("protected_latest_request", "Latest user request:"),
            New BlockDefinition("protected_effective_request", "Effective user request:"),
            New BlockDefinition("protected_current_sql_routing", "Current SQL context for routing:"),
            New BlockDefinition("protected_current_sql_modify", "Current SQL to modify:"),
            New BlockDefinition("protected_live_schema", "Live schema context:"),
            New BlockDefinition("protected_live_focused_schema", "Live focused schema context:"),
            New BlockDefinition("protected_validation_feedback", "Validation and runtime feedback:"),
            New BlockDefinition("protected_repair_discipline", "Repair discipline:"),
            New BlockDefinition("protected_pending_states", "Pending states:"),
            New BlockDefinition("protected_pending_query_clarification", "Pending query clarification state:"),
            New BlockDefinition("protected_intent_contract", "Intent diagnostic contract:"),
            New BlockDefinition("protected_slash_directive", "ReportBuilder slash command directive:"),
            New BlockDefinition("protected_voice_handoff", "Voice workflow handoff routing:"),
            New BlockDefinition("protected_current_report_flags", "Current opened report flags:"),
            New BlockDefinition("protected_clarification_recovery", "Clarification recovery guidance:"),
            New BlockDefinition("protected_short_report_summary", "Short current report summary:"),
            New BlockDefinition("protected_prior_assistant", "Most recent assistant message:"),
            New BlockDefinition("protected_query_summary", "Intent summary:"),
            New BlockDefinition("protected_planner_summary", "Planner summary:")
        }
    End Function

    ''' <summary>
    ''' A match counts only at index 0 or directly after a line feed or carriage return, so the same
    ''' words mid-sentence or after indentation are ignored.
    ''' </summary>
    Private Shared Function IsHeadingBoundary(inputText As String, index As Integer) As Boolean
        If index <= 0 Then Return True
        Dim previous As Char = inputText(index - 1)
        Return previous = ChrW(10) OrElse previous = ChrW(13)
    End Function

    Private Shared Function AssessBlock(contextBlock As ReuseBlock) As BlockAssessment
        ' Decides whether a block may ever be replaced by a reuse marker; the returned reason is
        ' what logs show for ineligible blocks.
        If contextBlock Is Nothing Then Return New BlockAssessment(False, "missing_block")

        ' Under Option Compare Text these Select Case name comparisons ignore case.
        Select Case contextBlock.BlockName
            Case "profile_guidance", "saved_knowledge", "conversation_bridge", "slash_command_inventory"
                Return New BlockAssessment(True, "")
            Case "protected_context_selection", "protected_live_schema", "protected_live_focused_schema"
                Return New BlockAssessment(True, "")
            Case "current_report_context"
                ' Example: a report context holding a ```sql fence is logged as
                ' protected_current_sql and sent in full even when its hash is unchanged.
                If contextBlock.Text.IndexOf("Current report query:", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   contextBlock.Text.IndexOf("```sql", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return New BlockAssessment(False, "protected_current_sql")
                End If
                Return New BlockAssessment(True, "")
            Case Else
                Return New BlockAssessment(False, "protected_or_unknown_block")
        End Select
    End Function

    ''' <summary>
    ''' Uses the same precedence as the main pass: a non-stable mode first, then no previous
    ''' response, then ineligibility. An empty string means the block is still a reuse candidate.
    ''' </summary>
    Private Shared Function ResolveInitialForcedFullReason(mode As String, havePreviousResponseId As Boolean, assessment As BlockAssessment) As String
        If Not String.Equals(mode, "stable", StringComparison.OrdinalIgnoreCase) Then Return "mode_" & mode
        If Not havePreviousResponseId Then Return "no_previous_response"
        If assessment IsNot Nothing AndAlso Not assessment.Eligible Then Return assessment.Reason
        Return ""
    End Function

    ''' <summary>
    ''' Logs every block as sent in full for a non-stable mode. A block's reason is
    ''' no_previous_response when there is none, else its ineligibility reason, else the passed mode
    ''' reason such as mode_log.
    ''' </summary>
    Private Shared Sub LogForcedFull(chatId As String, stageName As String, stageConversationKey As String, mode As String,
                                     blocks As IEnumerable(Of ReuseBlock), havePreviousResponseId As Boolean,
                                     defaultReason As String)
        Dim forcedFull = If(blocks, New List(Of ReuseBlock)()).
                         Select(Function(contextBlock)
                                    Dim assessment = AssessBlock(contextBlock)
                                    Dim reason = If(Not havePreviousResponseId,
                                                    "no_previous_response",
                                                    If(assessment IsNot Nothing AndAlso Not assessment.Eligible,
                                                       assessment.Reason,
                                                       defaultReason))
                                    Return New With {
                                        .blockName = contextBlock.BlockName,
                                        .hash = PrefixHash(contextBlock.Hash),
                                        .characterCount = contextBlock.Text.Length,
                                        .reason = reason
                                    }
                                End Function).
                         ToList()

        ' An empty list means there were no blocks, so no event is written.
        If forcedFull.Count = 0 Then Return

        BridgitChatLogger.LogEvent(
            chatId,
            "reportbuilder.payload_block_full_forced",
            New With {
                .stage = If(stageName, ""),
                .stageConversationKey = If(stageConversationKey, ""),
                .mode = mode,
                .blocks = forcedFull
            },
            Nothing,
            BridgitChatType.ReportBuilder.ToString()
        )
    End Sub

    ''' <summary>
    ''' Stores each block's hash with a zero count in BlockStates, the same reset the main pass
    ''' applies to a forced block.
    ''' </summary>
    Private Shared Sub UpdateFullBlockState(chatId As String, stageConversationKey As String, blocks As IEnumerable(Of ReuseBlock))
        For Each contextBlock In If(blocks, New List(Of ReuseBlock)())
            Dim key As String = BuildStateKey(chatId, stageConversationKey, contextBlock.BlockName)
            Dim state As ReuseBlockState = BlockStates.GetOrAdd(key, Function(unusedKey) New ReuseBlockState())
            state.Hash = contextBlock.Hash
            state.ReuseCount = 0
        Next
    End Sub

    ''' <summary>
    ''' Builds the text that replaces a reused block: a name line, a stage note and, when present,
    ''' the relationship/key digest, joined with CRLF.
    ''' </summary>
    Private Shared Function BuildReuseMarker(blockName As String, stageName As String, Optional blockText As String = "") As String
        Dim lines As New List(Of String) From {
            $"Reused context: {blockName}",
            $"Same unchanged context as the previous {If(stageName, "").Trim()} call in this conversation. Reuse the prior block; latest request, validation feedback, schema, SQL, and task state in this turn remain authoritative."
        }
        ' The digest comes from the full text being replaced, so a reused schema block still shows
        ' its key relationship counts and relationship hash.
        Dim relationshipKeyDigest As String = BuildRelationshipKeyDigest(blockText)
        If Not String.IsNullOrWhiteSpace(relationshipKeyDigest) Then
            lines.Add(relationshipKeyDigest)
        End If
        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Current SQL, validation feedback, repair discipline and slash directives are never
    ''' compacted. Any other block qualifies only above 2000 characters, which keeps short blocks
    ''' whole.
    ''' </summary>
    Private Shared Function CanTrimForFinalBudget(block As ReuseBlock) As Boolean
        If block Is Nothing OrElse String.IsNullOrWhiteSpace(block.Text) Then Return False

        Select Case block.BlockName
            Case "protected_current_sql_modify", "protected_current_sql_routing",
                 "protected_validation_feedback", "protected_repair_discipline", "protected_slash_directive"
                Return False
            Case Else
                Return block.Text.Length > 2000
        End Select
    End Function

    ''' <summary>
    ''' Lower numbers are compacted first: context selection, then schema, then guidance and
    ''' knowledge, then report context, then working state, then the user's request. Everything else
    ''' comes last at 90, and a missing block gets 100.
    ''' </summary>
    Private Shared Function ResolveFinalBudgetTrimPriority(block As ReuseBlock) As Integer
        If block Is Nothing Then Return 100

        Select Case block.BlockName
            Case "protected_context_selection" : Return 10
            Case "protected_live_focused_schema", "protected_live_schema" : Return 20
            Case "saved_knowledge", "profile_guidance", "conversation_bridge", "slash_command_inventory" : Return 30
            Case "current_report_context", "protected_short_report_summary" : Return 40
            Case "protected_pending_states", "protected_working_context" : Return 50
            Case "protected_latest_request", "protected_effective_request" : Return 60
            Case Else : Return 90
        End Select
    End Function

    ''' <summary>
    ''' The replacement starts with the block's own heading, then records the original length and
    ''' hash prefix before adding content chosen by block name.
    ''' </summary>
    Private Shared Function BuildFinalBudgetMarker(block As ReuseBlock, stageName As String, havePreviousResponseId As Boolean) As String
        Dim heading As String = If(block?.Heading, If(block?.BlockName, "Context block:"))
        Dim marker As New List(Of String) From {heading}
        marker.Add($"- Prompt budget note: this oversized {If(block?.BlockName, "context")} block was compacted before the {If(stageName, "").Trim()} model call.")
        marker.Add($"- originalCharacterCount={If(block Is Nothing, 0, block.Text.Length)}; blockHash={PrefixHash(If(block?.Hash, ""))}")
        If havePreviousResponseId Then
            marker.Add("- The response chain may reuse prior unchanged context; current SQL, validation feedback, and latest task routing remain authoritative.")
        End If

        Select Case If(block?.BlockName, "")
            ' Request and working-state blocks keep a head-tail excerpt of 3500 plus 1500
            ' characters; the Case Else branch keeps 2500 plus 1000.
            Case "protected_latest_request", "protected_effective_request", "protected_working_context", "protected_pending_states"
                marker.Add("Compacted excerpt:")
                marker.Add(BuildHeadTailExcerpt(block.Text, 3500, 1500))
            ' Schema blocks drop their listing but keep the relationship digest and the scope and
            ' count lines that BuildSchemaAuthoritySummary picks out.
            Case "protected_live_focused_schema", "protected_live_schema"
                Dim relationshipDigest As String = BuildRelationshipKeyDigest(block.Text)
                If Not String.IsNullOrWhiteSpace(relationshipDigest) Then marker.Add(relationshipDigest)
                Dim schemaSummary As String = BuildSchemaAuthoritySummary(block.Text)
                If Not String.IsNullOrWhiteSpace(schemaSummary) Then marker.Add(schemaSummary)
                marker.Add("- Detailed schema listings were too large for the final prompt budget. Use the preserved schema authority summary for catalog counts and result scope; request a focused retrieval substep only for details not retained here.")
            Case "protected_context_selection"
                marker.Add("- Context selection details were too large for the final prompt budget. Use the declared evidence needs and explicitly included schema context that remain in this request.")
            Case Else
                marker.Add("Compacted excerpt:")
                marker.Add(BuildHeadTailExcerpt(block.Text, 2500, 1000))
        End Select

        Return String.Join(vbCrLf, marker).Trim()
    End Function

    ''' <summary>
    ''' Returns the trimmed text whole when it is at most 100 characters longer than head plus tail.
    ''' Example: 12000 characters with 3500 and 1500 keeps both ends and reports 7000 omitted, more
    ''' if trimming the cut ends removed whitespace.
    ''' </summary>
    Private Shared Function BuildHeadTailExcerpt(text As String, headLength As Integer, tailLength As Integer) As String
        Dim normalized As String = If(text, "").Trim()
        If normalized.Length <= headLength + tailLength + 100 Then Return normalized

        Dim head As String = normalized.Substring(0, Math.Max(0, headLength)).TrimEnd()
        Dim tail As String = normalized.Substring(Math.Max(0, normalized.Length - tailLength)).TrimStart()
        Return $"{head}{vbCrLf}- ... prompt-budget excerpt omitted {normalized.Length - head.Length - tail.Length} character(s) ...{vbCrLf}{tail}"
    End Function

    ''' <summary>
    ''' Counts are clamped at zero, and a null block list is logged as empty.
    ''' </summary>
    Private Shared Sub LogFinalBudgetPreflight(chatId As String, stageName As String, stageConversationKey As String,
                                               originalCharacterCount As Integer, finalCharacterCount As Integer,
                                               budgetCharacterCount As Integer, blocks As List(Of Object), allowed As Boolean)
        BridgitChatLogger.LogEvent(chatId,
                                   "reportbuilder.payload_budget_preflight",
                                   New With {.stage = If(stageName, ""),
                                             .stageConversationKey = If(stageConversationKey, ""),
                                             .originalCharacterCount = Math.Max(0, originalCharacterCount),
                                             .finalCharacterCount = Math.Max(0, finalCharacterCount),
                                             .budgetCharacterCount = Math.Max(0, budgetCharacterCount),
                                             .allowed = allowed,
                                             .blocks = If(blocks, New List(Of Object)())},
                                   Nothing, BridgitChatType.ReportBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Hashes the relationship section, from its heading to "Candidate tables and columns:" or the
    ''' end, and counts three kinds of source tags. Schema text without such a section gets
    ''' relationshipBlock=none and a hash of the whole text. Any other text returns empty, so those
    ''' reuse markers carry no digest line.
    ''' </summary>
    Private Shared Function BuildRelationshipKeyDigest(blockText As String) As String
        Dim text As String = If(blockText, "")
        If String.IsNullOrWhiteSpace(text) Then Return ""

        Const relationshipHeading As String = "Selected-table relationship context for planning only:"
        Dim relationshipStart As Integer = text.IndexOf(relationshipHeading, StringComparison.OrdinalIgnoreCase)
        If relationshipStart < 0 Then
            If text.IndexOf("Live focused schema context:", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               text.IndexOf("Live schema context:", StringComparison.OrdinalIgnoreCase) < 0 Then
                Return ""
            End If
            Return $"Relationship/key digest: relationshipBlock=none; blockHash={PrefixHash(ComputeSha256Hex(text))}"
        End If

        Dim relationshipEnd As Integer = text.IndexOf("Candidate tables and columns:", relationshipStart, StringComparison.OrdinalIgnoreCase)
        If relationshipEnd < 0 Then relationshipEnd = text.Length
        Dim relationshipText As String = text.Substring(relationshipStart, relationshipEnd - relationshipStart).Trim()
        Dim primaryKeyLines As Integer = CountOccurrences(relationshipText, "(source: provider/catalog primary key;", StringComparison.OrdinalIgnoreCase)
        Dim sharedIdentifierGroups As Integer = CountOccurrences(relationshipText, "(source: shared identifier column;", StringComparison.OrdinalIgnoreCase)
        Dim inferredEdges As Integer = CountOccurrences(relationshipText, "(source: inferred_same_key;", StringComparison.OrdinalIgnoreCase)

        Return $"Relationship/key digest: relationshipHash={PrefixHash(ComputeSha256Hex(relationshipText))}; primaryKeyLines={primaryKeyLines}; sharedIdentifierGroups={sharedIdentifierGroups}; inferredSameKeyEdges={inferredEdges}"
    End Function

    ''' <summary>
    ''' Normalizes line endings and trims each line, then keeps lines that start with one of the
    ''' labels. Matches are deduplicated ignoring case and capped at 12. It returns empty when none
    ''' match, so no summary heading is added.
    ''' </summary>
    Private Shared Function BuildSchemaAuthoritySummary(blockText As String) As String
        Dim text As String = If(blockText, "")
        If String.IsNullOrWhiteSpace(text) Then Return ""

        Dim labels() As String = {
            "Connection profile:",
            "Schema delivery mode:",
            "Full catalog available locally:",
            "Full catalog searched:",
            "Catalog searched:",
            "Planner-declared table scope searched:",
            "Schema result scope:",
            "Matched live schema object count:",
            "Matched live schema objects included in this prompt:",
            "Complete local result retained:",
            "Prompt payload retained "
        }
        Dim lines As List(Of String) = (text.Replace(vbCrLf, vbLf).
                                  Replace(vbCr, vbLf).
                                  Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries).
                                  Select(Function(line) line.Trim()).
                                  Where(Function(line) labels.Any(Function(prefix) line.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))).
                                  Distinct(StringComparer.OrdinalIgnoreCase).
                                  Take(12)).
                                  ToList()
        If lines.Count = 0 Then Return ""
        Return "Preserved schema authority summary:" & vbNewLine &
               String.Join(vbNewLine, lines.Select(Function(line) "- " & line))
    End Function

    ''' <summary>
    ''' Counts non-overlapping matches by jumping past each one. An empty value or pattern counts
    ''' zero, which also avoids an endless loop on an empty pattern.
    ''' </summary>
    Private Shared Function CountOccurrences(value As String, pattern As String, comparison As StringComparison) As Integer
        If String.IsNullOrEmpty(value) OrElse String.IsNullOrEmpty(pattern) Then Return 0
        Dim count As Integer = 0
        Dim index As Integer = 0
        Do
            index = value.IndexOf(pattern, index, comparison)
            If index < 0 Then Exit Do
            count += 1
            index += pattern.Length
        Loop
        Return count
    End Function

    Private Shared Function BuildStaticSavedExampleArtifactReuseMarker(stageName As String) As String
        Return String.Join(vbCrLf, New String() {
            "Reused static saved example artifact:",
            $"Same unchanged selected saved-example artifact as the previous {If(stageName, "").Trim()} call in this response chain.",
            "Reuse the previously supplied selected saved-example artifact, including embedded expressions, finished report layout XML, visualize/dashboard XML, descriptions, and static metadata. Latest request, current SQL, validation feedback, and active workflow state in this turn remain authoritative."
                                                            }).Trim()
    End Function

    ''' <summary>
    ''' The key is the trimmed chat id, stage conversation key and block name, joined with pipes; a
    ''' null part becomes empty. Clear relies on the chat id coming first.
    ''' </summary>
    Private Shared Function BuildStateKey(chatId As String, stageConversationKey As String, blockName As String) As String
        Return $"{If(chatId, "").Trim()}|{If(stageConversationKey, "").Trim()}|{If(blockName, "").Trim()}"
    End Function

    ''' <summary>
    ''' Produces the lowercase 64-character hex SHA-256 of the UTF-8 bytes, and null hashes like an
    ''' empty string. State comparisons use this full form.
    ''' </summary>
    Private Shared Function ComputeSha256Hex(value As String) As String
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(If(value, ""))
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Shortens a hash to its first 12 characters for logs and markers; full hashes stay only in
    ''' state.
    ''' </summary>
    Private Shared Function PrefixHash(hash As String) As String
        Dim normalized As String = If(hash, "").Trim()
        Return If(normalized.Length <= 12, normalized, normalized.Substring(0, 12))
    End Function

    ''' <summary>
    ''' Provides BlockDefinition support for the containing BridgitAI workflow.
    ''' </summary>
    Private NotInheritable Class BlockDefinition
        Friend Sub New(blockName As String, heading As String)
            Me.BlockName = blockName
            Me.Heading = heading
        End Sub

        Friend Property BlockName As String
        Friend Property Heading As String
    End Class

    ''' <summary>
    ''' Provides HeadingCandidate support for the containing BridgitAI workflow.
    ''' </summary>
    Private NotInheritable Class HeadingCandidate
        ''' <summary>
        ''' Definition is the heading that matched, and Index is its position in the prompt text.
        ''' </summary>
        Friend Property Definition As BlockDefinition
        Friend Property Index As Integer
    End Class

    ''' <summary>
    ''' Provides ReuseBlock support for the containing BridgitAI workflow.
    ''' </summary>
    Private NotInheritable Class ReuseBlock
        Friend Property BlockName As String = ""
        Friend Property Heading As String = ""
        ''' <summary>
        ''' StartIndex is where the heading begins and EndIndex is one past the last kept character,
        ''' so Substring(0, StartIndex) and Substring(EndIndex) give the surrounding text.
        ''' </summary>
        Friend Property StartIndex As Integer
        Friend Property EndIndex As Integer
        Friend Property Text As String = ""
        ''' <summary>
        ''' Hash covers Text exactly as stored, after trailing whitespace was trimmed.
        ''' </summary>
        Friend Property Hash As String = ""
    End Class

    ''' <summary>
    ''' Provides BlockAssessment support for the containing BridgitAI workflow.
    ''' </summary>
    Private NotInheritable Class BlockAssessment
        Friend Sub New(eligible As Boolean, reason As String)
            Me.Eligible = eligible
            ' A null reason becomes empty, so callers can log it without a check.
            Me.Reason = If(reason, "")
        End Sub

        Friend Property Eligible As Boolean
        Friend Property Reason As String
    End Class

    ''' <summary>
    ''' Provides ReuseBlockState support for the containing BridgitAI workflow.
    ''' </summary>
    Private NotInheritable Class ReuseBlockState
        ''' <summary>
        ''' An empty Hash means no full send has been recorded for the key. ReuseCount counts
        ''' consecutive replacements since the last full send.
        ''' </summary>
        Friend Property Hash As String = ""
        Friend Property ReuseCount As Integer
    End Class

    ''' <summary>
    ''' Provides ReuseReplacement support for the containing BridgitAI workflow.
    ''' </summary>
    Private NotInheritable Class ReuseReplacement
        Friend Property Block As ReuseBlock
        Friend Property Marker As String = ""
        ''' <summary>
        ''' ReuseCount is the count after this replacement, used only for logging; budget
        ''' replacements leave it at 0.
        ''' </summary>
        Friend Property ReuseCount As Integer
    End Class

    ''' <summary>
    ''' Provides StaticReuseResult support for the containing BridgitAI workflow.
    ''' </summary>
    Private NotInheritable Class StaticReuseResult
        ''' <summary>
        ''' OutputText holds the input when nothing was replaced. Replaced tells the caller that
        ''' offsets in its old block list no longer match.
        ''' </summary>
        Friend Property OutputText As String = ""
        Friend Property Replaced As Boolean
    End Class

End Class
