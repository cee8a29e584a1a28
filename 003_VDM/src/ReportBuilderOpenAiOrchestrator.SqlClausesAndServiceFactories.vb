' Gathers shared helpers for the report-builder orchestrator. It builds the request text used for
' destructive-SQL safety checks and resets the conversation task frame. It forwards SQL clause
' inspection and preview limiting to the unbounded-query guard service and agent calls to the
' agent invoker. It also hashes text to SHA-256 hex and builds helper services whose callbacks
' point back at this class's shared functions. Chat state is read from two places, the request
' context's ConversationState and the BuilderChatContextRegistry entry keyed by ChatId, so resets
' must touch both.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Linq
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports DevExpress.XtraReports.UI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Prefers the current turn's request text and uses the wider conversation state only when all
    ''' three focus sources are blank. Example: an envelope request of "drop old rows" plus the same
    ''' text in the payload's effectiveUserRequest gives "drop old rows drop old rows", because
    ''' duplicates are not removed. If every source is blank the result is an empty string.
    ''' </summary>
    Private Shared Function BuildDestructiveSqlRequestSafetyText(context As ReportBuilderRequestContext, intentPayload As IntentAgentPayload) As String

        ' The null-conditional access with an empty-string default means a missing context,
        ' envelope or payload adds nothing instead of throwing.
        Dim focusCandidates = {
            If(context?.TurnEnvelope?.EffectiveUserRequest, ""),
            If(intentPayload?.latestTurnActionEvidence, ""),
            If(intentPayload?.effectiveUserRequest, "")
        }

        ' Blank and whitespace-only entries are dropped before joining, so they never add stray
        ' separators.
        Dim focusText = String.Join(
            " ",
            focusCandidates.Where(Function(value) Not String.IsNullOrWhiteSpace(value)))

        ' Returning early keeps older conversation text out of the safety text whenever the latest
        ' turn says anything.
        If Not String.IsNullOrWhiteSpace(focusText) Then
            Return focusText

        End If

        ' The list order sets the order of the joined fallback text: request context fields first,
        ' then the payload summary and state fields.
        Dim fallbackCandidates As New List(Of String) From {
            If(context?.EffectiveUserRequest, ""),
            If(context?.LatestUserMessage, ""),
            If(context?.PriorSubstantiveUserMessage, ""),
            If(context?.PendingQueryClarificationQuestion, ""),
            If(context?.PendingQueryClarificationEffectiveRequest, ""),
            If(intentPayload?.summary, ""),
            If(intentPayload?.stateActiveObjective, ""),
            If(intentPayload?.stateTaskSummary, "")
        }

        ' Constraint and unresolved-ask lists are appended after the scalar fields and are skipped
        ' when null. Null or blank items inside them are removed by the filter below.
        If intentPayload?.stateConstraints IsNot Nothing Then
            fallbackCandidates.AddRange(intentPayload.stateConstraints)

        End If

        If intentPayload?.stateUnresolvedAsks IsNot Nothing Then
            fallbackCandidates.AddRange(intentPayload.stateUnresolvedAsks)

        End If

        ' The result can be an empty string when neither the context nor the payload carries any
        ' text.
        Return String.Join(
            " ",
            fallbackCandidates.Where(Function(value) Not String.IsNullOrWhiteSpace(value)))

    End Function

    ''' <summary>
    ''' Replaces the task frame with a new, empty one on the request context and, when present, on
    ''' the registry entry for the same chat. The reasonCode argument does not affect what is
    ''' cleared.
    ''' </summary>
    Private Shared Sub ClearConversationTaskFrame(context As ReportBuilderRequestContext, reasonCode As String)

        ' With no context or a blank ChatId nothing is reset, not even the local state.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ChatId) Then
            Return

        End If

        Dim registryContext As BuilderChatContext = Nothing
        ' When the registry has no entry, only the local frame is reset and no registry entry is
        ' created.
        If Not BuilderChatContextRegistry.TryGet(context.ChatId, registryContext) OrElse registryContext Is Nothing Then
            context.ConversationState = New ReportBuilderConversationTaskFrame()
            Return

        End If

        ' Each side gets its own new instance, so later edits to one frame do not show up in the
        ' other.
        context.ConversationState = New ReportBuilderConversationTaskFrame()
        registryContext.ConversationState = New ReportBuilderConversationTaskFrame()
        ' Upsert writes the reset back to the registry so later requests for this chat start from
        ' the empty frame.
        BuilderChatContextRegistry.Upsert(registryContext)

    End Sub

    ''' <summary>
    ''' Forwards unchanged to ReportBuilderUnboundedQueryGuardService, as do the clause and keyword
    ''' helpers below through FindSqlKeyword. Behaviour changes belong in that service.
    ''' </summary>
    Private Shared Function IsPotentiallyUnboundedQuery(sql As String) As Boolean

        Return ReportBuilderUnboundedQueryGuardService.IsPotentiallyUnboundedQuery(sql)

    End Function

    Private Shared Function HasTopLevelWhereClause(sql As String) As Boolean

        Return ReportBuilderUnboundedQueryGuardService.HasTopLevelWhereClause(sql)

    End Function

    Private Shared Function HasSqlWhereClause(sql As String) As Boolean

        Return ReportBuilderUnboundedQueryGuardService.HasSqlWhereClause(sql)

    End Function

    Private Shared Function HasTopLevelRowLimit(sql As String) As Boolean

        Return ReportBuilderUnboundedQueryGuardService.HasTopLevelRowLimit(sql)

    End Function

    ''' <summary>
    ''' The limit is chosen from the connection name. replaceExisting defaults to False and is
    ''' passed through as given.
    ''' </summary>
    Private Shared Function ApplyProviderPreviewLimit(connectionName As String,
                                                      sql As String,
                                                      rowLimit As Integer,
                                                      Optional replaceExisting As Boolean = False) As String

        Return ReportBuilderUnboundedQueryGuardService.ApplyProviderPreviewLimit(connectionName, sql, rowLimit, replaceExisting)

    End Function

    ''' <summary>
    ''' Friend, so other types in the assembly can apply a preview limit from provider capabilities
    ''' instead of a connection name.
    ''' </summary>
    Friend Shared Function ApplyProviderPreviewLimitForCapabilities(sql As String,
                                                                    rowLimit As Integer,
                                                                    capabilities As ReportBuilderProviderCapabilities,
                                                                    Optional replaceExisting As Boolean = False) As String

        Return ReportBuilderUnboundedQueryGuardService.ApplyProviderPreviewLimitForCapabilities(sql, rowLimit, capabilities, replaceExisting)

    End Function

    Private Shared Function ExtractTopLevelSelectClause(sql As String) As String

        Return ReportBuilderUnboundedQueryGuardService.ExtractTopLevelSelectClause(sql)

    End Function

    Private Shared Function ExtractTopLevelFromAndTail(sql As String) As String

        Return ReportBuilderUnboundedQueryGuardService.ExtractTopLevelFromAndTail(sql)

    End Function

    Private Shared Function FindTopLevelKeyword(text As String, keyword As String, startIndex As Integer) As Integer

        Return ReportBuilderUnboundedQueryGuardService.FindTopLevelKeyword(text, keyword, startIndex)

    End Function

    Private Shared Function FindFirstTopLevelKeyword(text As String, keywords As IEnumerable(Of String), startIndex As Integer) As Integer

        Return ReportBuilderUnboundedQueryGuardService.FindFirstTopLevelKeyword(text, keywords, startIndex)

    End Function

    Private Shared Function FindSqlKeyword(text As String, keyword As String, startIndex As Integer, requireTopLevel As Boolean) As Integer

        Return ReportBuilderUnboundedQueryGuardService.FindSqlKeyword(text, keyword, startIndex, requireTopLevel)

    End Function

    ''' <summary>
    ''' Instance method because it uses the injected _agentInvoker. It continues the previous
    ''' response and stores the new one unless a caller turns these flags off.
    ''' </summary>
    Private Async Function InvokeAgentAsync(Of TPayload)(chatId As String,
                                                         stageName As String,
                                                         stageConversationKey As String,
                                                         model As String,
                                                         bootstrapInput As String,
                                                         inputText As String,
                                                         schema As JsonObject,
                                                         cancellationToken As Threading.CancellationToken,
                                                         Optional usePreviousResponse As Boolean = True,
                                                         Optional storeResponse As Boolean = True) As Task(Of AgentInvocationResult(Of TPayload))

        Return Await _agentInvoker.InvokeAsync(Of TPayload)(
            chatId,
            stageName,
            stageConversationKey,
            model,
            bootstrapInput,
            inputText,
            schema,
            cancellationToken,
            usePreviousResponse,
            storeResponse)

    End Function

    ''' <summary>
    ''' A null value hashes as the empty string. Text is encoded as UTF-8 before hashing.
    ''' </summary>
    Private Shared Function ComputeSha256Hex(value As String) As String

        Dim bytes = System.Text.Encoding.UTF8.GetBytes(If(value, ""))
        Using sha = Security.Cryptography.SHA256.Create()
            ' BitConverter yields uppercase pairs such as "AB-0F". Removing dashes and lowering
            ' case gives a 64-character lowercase hex string like "ab0f...".
            Return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", "").ToLowerInvariant()

        End Using

    End Function

    ''' <summary>
    ''' Friend wrapper so other types can reach the invoker's markdown formatting through this
    ''' class.
    ''' </summary>
    Friend Shared Function FormatPromptMarkdown(promptText As String) As String

        Return ReportBuilderAgentInvoker.FormatPromptMarkdown(promptText)

    End Function

    ''' <summary>
    ''' Each factory call builds a new service whose callbacks are delegates to this class's shared
    ''' helpers. Nothing here caches the instance.
    ''' </summary>
    Private Shared Function CreateConversationTaskFrameService() As ReportBuilderConversationTaskFrameService

        Return New ReportBuilderConversationTaskFrameService(New ReportBuilderConversationTaskFrameCallbacks() With {
            .NormalizeSummary = AddressOf NormalizeSummary,
            .TrimForPrompt = AddressOf TrimForPrompt,
            .ResolvePendingUnboundedRunSql = AddressOf ResolvePendingUnboundedRunSql,
            .HasCompleteLastSchemaResultSet = AddressOf HasCompleteLastSchemaResultSet,
            .ResolveCurrentSqlForModification = AddressOf ResolveCurrentSqlForModification,
            .ResolveExistingConversationSql = AddressOf ResolveExistingConversationSql
        })

    End Function

    ''' <summary>
    ''' Wires saved-example follow-up routing to the active-selection check, current-SQL lookup and
    ''' search-text normalisation.
    ''' </summary>
    Private Shared Function CreateSavedExampleFollowupRoutingService() As ReportBuilderSavedExampleFollowupRoutingService

        Return New ReportBuilderSavedExampleFollowupRoutingService(New ReportBuilderSavedExampleFollowupRoutingCallbacks() With {
            .HasActiveSavedExampleSelectionContext = AddressOf HasActiveSavedExampleSelectionContext,
            .ResolveCurrentSqlForModification = AddressOf ResolveCurrentSqlForModification,
            .NormalizeSearchText = AddressOf NormalizeSearchText
        })

    End Function

    ''' <summary>
    ''' The slash-command router gets ShouldRunCurrentSqlForSlashRun as its run test, alongside the
    ''' current and pending-unbounded SQL lookups.
    ''' </summary>
    Private Shared Function CreateSlashCommandRoutingService() As ReportBuilderSlashCommandRoutingService

        Return New ReportBuilderSlashCommandRoutingService(New ReportBuilderSlashCommandRoutingCallbacks() With {
            .ResolveCurrentSqlForModification = AddressOf ResolveCurrentSqlForModification,
            .ResolvePendingUnboundedRunSql = AddressOf ResolvePendingUnboundedRunSql,
            .ShouldRunCurrentSqlForSlashRun = AddressOf ShouldRunCurrentSqlForSlashRun
        })

    End Function

    ''' <summary>
    ''' Returns True only when there is SQL to act on and the last query action was build_new,
    ''' modify_current or run_current_sql.
    ''' </summary>
    Private Shared Function ShouldRunCurrentSqlForSlashRun(context As ReportBuilderRequestContext) As Boolean

        ' Without current SQL there is nothing to run, so the last action is not checked.
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(ResolveCurrentSqlForModification(context)) Then
            Return False

        End If

        ' The context's own state is used first; the registry is consulted only when that value is
        ' blank and a ChatId exists. Example: local "" and registry " Modify_Current " trims to a
        ' value that matches case-insensitively, giving True.
        Dim lastQueryAction = If(context.ConversationState?.LastQueryAction, "").Trim()
        If String.IsNullOrWhiteSpace(lastQueryAction) AndAlso Not String.IsNullOrWhiteSpace(context.ChatId) Then
            Dim registryContext As BuilderChatContext = Nothing
            If BuilderChatContextRegistry.TryGet(context.ChatId, registryContext) AndAlso registryContext IsNot Nothing Then
                lastQueryAction = If(registryContext.LastQueryAction, "").Trim()

            End If

        End If

        ' Any other action, including a blank one, returns False.
        Return String.Equals(lastQueryAction, "build_new", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(lastQueryAction, "modify_current", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(lastQueryAction, "run_current_sql", StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' The repair-feedback service gets read-only SQL detection, date-token extraction and prompt
    ''' trimming.
    ''' </summary>
    Private Shared Function CreateRuntimeRepairFeedbackService() As ReportBuilderRuntimeRepairFeedbackService

        Return New ReportBuilderRuntimeRepairFeedbackService(New ReportBuilderRuntimeRepairFeedbackCallbacks() With {
            .LooksLikeReadOnlySql = AddressOf LooksLikeReadOnlySql,
            .ExtractVdmAdvancedQueryDateTokens = AddressOf ExtractVdmAdvancedQueryDateTokens,
            .TrimForPrompt = AddressOf TrimForPrompt
        })

    End Function

    ''' <summary>
    ''' Request focus needs the most callbacks here: SQL lookup, table-sequence extraction at both
    ''' levels, pending-request lookup and working-context prompt building.
    ''' </summary>
    Private Shared Function CreateRequestFocusService() As ReportBuilderRequestFocusService

        Return New ReportBuilderRequestFocusService(New ReportBuilderRequestFocusCallbacks() With {
            .ResolveCurrentSqlForModification = AddressOf ResolveCurrentSqlForModification,
            .LooksLikeReadOnlySql = AddressOf LooksLikeReadOnlySql,
            .TrimForPrompt = AddressOf TrimForPrompt,
            .ResolvePendingUnboundedUserRequest = AddressOf ResolvePendingUnboundedUserRequest,
            .ExtractTopLevelSqlTableSequence = AddressOf ExtractTopLevelSqlTableSequence,
            .ExtractSqlTableSequence = AddressOf ExtractSqlTableSequence,
            .BuildWorkingContextPrompt = AddressOf BuildWorkingContextPrompt
        })

    End Function

    ''' <summary>
    ''' Rendering uses the top-level join predicates and WHERE clause, plus table sequence and
    ''' result-column summaries.
    ''' </summary>
    Private Shared Function CreateSavedExampleRenderingService() As ReportBuilderSavedExampleRenderingService

        Return New ReportBuilderSavedExampleRenderingService(New ReportBuilderSavedExampleRenderingCallbacks() With {
            .NormalizeSearchText = AddressOf NormalizeSearchText,
            .TrimForPrompt = AddressOf TrimForPrompt,
            .BuildResultColumnsSummary = AddressOf BuildResultColumnsSummary,
            .ExtractSqlTableSequence = AddressOf ExtractSqlTableSequence,
            .ExtractTopLevelJoinPredicates = AddressOf ExtractTopLevelJoinPredicates,
            .ExtractTopLevelWhereClause = AddressOf ExtractTopLevelWhereClause
        })

    End Function

    ''' <summary>
    ''' Search callbacks supply text normalisation, identifier and projection extraction, and the
    ''' description and shape-signature builders used to describe saved queries.
    ''' </summary>
    Private Shared Function CreateSavedExampleSearchService() As ReportBuilderSavedExampleSearchService

        Return New ReportBuilderSavedExampleSearchService(New ReportBuilderSavedExampleSearchCallbacks() With {
            .NormalizeSearchText = AddressOf NormalizeSearchText,
            .TrimForPrompt = AddressOf TrimForPrompt,
            .ContainsNormalizedPhrase = AddressOf ContainsNormalizedPhrase,
            .ExtractIdentifierTokens = AddressOf ExtractIdentifierTokens,
            .ExtractSqlProjections = AddressOf ExtractSqlProjections,
            .BuildSuccessfulQueryDescription = AddressOf BuildSuccessfulQueryDescription,
            .BuildSuccessfulQueryShapeSignature = AddressOf BuildSuccessfulQueryShapeSignature,
            .ExtractSqlTableSequence = AddressOf ExtractSqlTableSequence
        })

    End Function

End Class
