' Evaluation checks for the report builder. Each function builds fixed inputs, calls one
' production service or agent path, and reduces the result either to a "key=value" summary string
' or to a single Boolean. The Booleans come mostly from case-insensitive substring tests on
' generated text or JSON. The functions do not call one another and share no module state. The
' ones that change process-wide state (the global compaction threshold, an environment variable,
' the context-block reuse cache) save it first and restore it in a Finally block, so a failing
' call cannot leak the change into later checks.
Imports System.Text.Json.Nodes
Imports System.Threading
Imports Microsoft.Extensions.AI
Imports Newtonsoft.Json

Partial Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Reports three flags from the knowledge policy for a "modify_current" turn on the SQL Builder
    ''' Agent stage: compact examples, repair stage and suppress examples. The result reflects the
    ''' payload-optimizer adjustment, not the base policy alone.
    ''' </summary>
    Private Function BuildKnowledgeCurrentSqlPolicySummary() As String
        ' Every callback is stubbed with a fixed answer: a generic SQL provider, no complete
        ' schema result set, the narrow current-SQL revision path always chosen, an empty
        ' field-token set and no grounded query match. Only the request text and the current SQL
        ' come from the context, so the policy outcome depends on those two values.
        Dim policyCallbacks As New ReportBuilderKnowledgeContextPolicyCallbacks With {
            .BuildEffectiveTaskRequest = Function(value) If(value?.EffectiveUserRequest, ""),
            .ResolveCurrentProviderKind = Function(_connectionName) "generic-sql",
            .ResolveCurrentSqlForModification = Function(value) If(value?.CurrentOpenedReportSql, ""),
            .HasCompleteLastSchemaResultSet = Function(_value) False,
            .ShouldUseNarrowCurrentSqlRevisionPath = Function(_value) True,
            .ExtractKnowledgeFieldTokens = Function(_value) New HashSet(Of String)(StringComparer.OrdinalIgnoreCase),
            .HasGroundedSuccessfulQueryMatch = Function(_item) False
        }

        Dim policyService As New ReportBuilderKnowledgeContextPolicyService(policyCallbacks)
        ' The context describes revising an opened report. Its current SQL is a one-column select,
        ' and the follow-up request only adds a filter.
        Dim ctx As New ReportBuilderRequestContext With {
            .ChatId = "eval-knowledge-current-sql-policy",
            .ConnectionName = "Eval",
            .QueryAction = "modify_current",
            .CurrentOpenedReportSql = "SELECT AccountId FROM dbo.Accounts",
            .EffectiveUserRequest = "Only active rows."
        }
        ' The optimizer instance and a flag set with PayloadOptimizerEnabled are both supplied.
        ' The flags are assigned after construction, but before the scope opens.
        Dim payloadDeps As New ReportBuilderPipelineDependencies With {
            .PayloadOptimizer = New ReportBuilderPayloadOptimizer
        }
        payloadDeps.FeatureFlags = New ReportBuilderFeatureFlags With {
            .PayloadOptimizerEnabled = True
        }

        ' Both policy calls run inside the scope opened with these dependencies. The scope is
        ' disposed at End Using, including on the Return path.
        Using ReportBuilderPipelineDependencyScope.BeginScope(payloadDeps)
            ' The base policy is built first and then passed through ApplyPayloadOptimizerPolicy
            ' together with the context and an empty retrieval selection.
            Dim basePolicy = policyService.BuildPolicy("SQL Builder Agent")
            Dim policy = policyService.ApplyPayloadOptimizerPolicy(ctx, "SQL Builder Agent", basePolicy, New KnowledgeRetrievalSelection())
            Return $"compact={policy.CompactExamplesForCurrentSqlRevision};repair={policy.IsRepairStage};suppress={policy.SuppressExamplesForCurrentSqlRevision}"
        End Using
    End Function

    ''' <summary>
    ''' Counts how many of two saved example reports pass the stage relevance filter for a
    ''' customer-account balance request. The policy requires focused SQL overlap and at least 3
    ''' overlapping fields with successful queries.
    ''' </summary>
    Private Function BuildKnowledgeExampleRelevanceCountSummary() As String
        ' The same text is used as both the effective request and the latest message. The
        ' relevance callback reads only EffectiveUserRequest.
        Dim request = "Build a TOP 10 customer account balance report using the saved customer-account join path. Return customer number, customer name, account number, status, and current balance. Only positive balances."
        Dim ctx As New ReportBuilderRequestContext With {
            .ConnectionName = "Eval",
            .EffectiveUserRequest = request,
            .LatestUserMessage = request
        }
        Dim policy As New KnowledgeContextPolicy With {
            .RequiresFocusedSqlOverlap = True,
            .MinSuccessfulQueryFieldOverlap = 3
        }
        Dim relevanceCallbacks As New ReportBuilderKnowledgeRelevanceCallbacks With {
            .BuildEffectiveTaskRequest = Function(value) If(value?.EffectiveUserRequest, "")
        }
        Dim relevanceService As New ReportBuilderKnowledgeRelevanceService(relevanceCallbacks)

        ' The two examples select the same five output columns and the same positive-balance
        ' filter. They differ in join path: one goes through dbo.CustomerAccount, the other
        ' through dbo.CustomerAccountLink with different aliases. Their scores are 90 and 80. The
        ' result is "relevant=0", "relevant=1" or "relevant=2", depending on how many pass
        ' IsExampleReportRelevantToStage.
        Dim relevant = New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport)) From {
            New KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport) With {
                .Score = 90,
                .Item = New KnowledgeExampleReport With {
                    .Name = "Customer Account Overview",
                    .Description = "Shows customer accounts with balances and current account status.",
                    .UserRequest = "Customer account overview with balance and status",
                    .SqlTemplate = "SELECT c.CustomerNumber, c.CustomerName, a.AccountNumber, s.StatusCode, b.CurrentBalance FROM dbo.Customer c " &
                        "INNER JOIN dbo.CustomerAccount ca ON ca.CustomerId = c.CustomerId INNER JOIN dbo.Account a ON a.AccountId = ca.AccountId " &
                        "INNER JOIN dbo.AccountBalance b ON b.AccountId = a.AccountId INNER JOIN dbo.AccountStatus s ON s.AccountId = a.AccountId WHERE b.CurrentBalance > 0"
                }
            },
            New KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport) With {
                .Score = 80,
                .Item = New KnowledgeExampleReport With {
                    .Name = "Open Account Balances",
                    .Description = "Saved report joining customers to account balances and status history.",
                    .UserRequest = "Open balances by customer and account",
                    .SqlTemplate = "SELECT cu.CustomerNumber, cu.CustomerName, ac.AccountNumber, st.StatusCode, bal.CurrentBalance FROM dbo.CustomerAccountLink link " &
                        "INNER JOIN dbo.Customer cu ON cu.CustomerId = link.CustomerId INNER JOIN dbo.Account ac ON ac.AccountId = link.AccountId " &
                        "INNER JOIN dbo.AccountBalance bal ON bal.AccountId = ac.AccountId INNER JOIN dbo.AccountStatus st ON st.AccountId = ac.AccountId WHERE bal.CurrentBalance > 0"
                }
            }
        }.Where(Function(item) relevanceService.IsExampleReportRelevantToStage(item, ctx, policy)).Count()

        Return $"relevant={relevant}"
    End Function

    ''' <summary>
    ''' Replaces the input's learned optimization records with one positive record that matches this
    ''' input. It takes the request-shape signature from a Decide call on the same input and flags,
    ''' so the record carries the signature Decide reports for exactly this input.
    ''' </summary>
    Private Sub SeedPayloadOptimizerPositiveEvidence(input As ReportBuilderPayloadOptimizationInput, flags As ReportBuilderFeatureFlags)
        Dim optimizer As New ReportBuilderPayloadOptimizer
        Dim signature = optimizer.Decide(input, flags).RequestShapeSignature
        ' The record shows three pieces of evidence with a total outcome score of 3, and a last
        ' score of 1. The provider kind is copied from the input, and the schema fingerprint is
        ' hashed with the optimizer's own HashText. Any records already on the input are
        ' discarded.
        input.LearnedPayloadOptimizationRecords = New List(Of KnowledgePayloadOptimizationRecord) From {
            New KnowledgePayloadOptimizationRecord With {
                .RequestShapeSignature = signature,
                .PayloadDecisionSignature = "eval-positive",
                .OutcomeScoreTotal = 3,
                .LastOutcomeScore = 1,
                .EvidenceCount = 3,
                .ProviderKind = input.ProviderKind,
                .SchemaFingerprintHash = ReportBuilderPayloadOptimizer.HashText(input.SchemaFingerprint),
                .LastSeenAtUtc = Date.UtcNow,
                .LastSuccessfulAtUtc = Date.UtcNow,
                .LastReasonCode = "eval_positive"
            }
        }
    End Sub

    ''' <summary>
    ''' Checks the discovery contract by text alone. It looks for key phrases in the discovery agent
    ''' prompt and in the serialized discovery response schema, without calling any agent.
    ''' </summary>
    Private Function BuildReportDiscoveryContractSummary() As String
        Dim prompt = ReportBuilderPromptCatalog.ReportDiscoveryAgent()
        Dim schemaText = ReportBuilderAgentSchemaFactory.BuildReportDiscoverySchema().ToJsonString()
        ' promptBoundary requires that the prompt forbids SQL generation and also mentions
        ' effectiveUserRequest. Matching is case-insensitive.
        Dim promptBoundary = prompt.IndexOf("Do not generate SQL", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            prompt.IndexOf("effectiveUserRequest", StringComparison.OrdinalIgnoreCase) >= 0
        ' ungroundedCategoryBoundary requires all three phrases that forbid expanding categories,
        ' inventing common attributes and adding inferred output fields.
        Dim ungroundedCategoryBoundary = prompt.IndexOf("Do not expand broad report categories", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            prompt.IndexOf("do not invent common attributes such as gender", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            prompt.IndexOf("Do not add inferred output fields", StringComparison.OrdinalIgnoreCase) >= 0
        ' schemaBoundary requires that the schema JSON names userFacingReply, suggestedNextAction
        ' and the schema_lookup action value.
        Dim schemaBoundary = schemaText.IndexOf("userFacingReply", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            schemaText.IndexOf("suggestedNextAction", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            schemaText.IndexOf("schema_lookup", StringComparison.OrdinalIgnoreCase) >= 0
        Return $"promptBoundary={promptBoundary}|schemaBoundary={schemaBoundary}|ungroundedCategoryBoundary={ungroundedCategoryBoundary}"
    End Function

    ''' <summary>
    ''' Builds the local expression conversion context for a request to turn two grid expressions
    ''' into SQL. It then reports whether the text carries the contract heading, both expression
    ''' names, the alias dependency and the derived-query guidance.
    ''' </summary>
    Private Function BuildLocalExpressionConversionContextSummary() As String
        ' The current SQL already defines a computed column aliased DisplayName, and it contains
        ' the two expression tokens as string literals.
        Dim ctx As New ReportBuilderRequestContext With {
            .ConnectionName = "EvalProfile",
            .ViewName = "Default",
            .LatestUserMessage = "Convert @EXDisplayText and @EXElapsedSeconds into SQL logic.",
            .EffectiveUserRequest = "Convert the grid-level expressions @EXDisplayText and @EXElapsedSeconds into SQL logic.",
            .CurrentOpenedReportSql = "SELECT e.EventCode, e.EventData, (CASE WHEN e.EventCode = 'A' THEN e.EventData END) AS DisplayName, '@EXDisplayText', '@EXElapsedSeconds' FROM dbo.EventLog e"
        }
        ctx.WorkingContext = New ReportBuilderWorkingContext()
        ' The active saved example shares the context's SQL and holds two detail expressions.
        ' DisplayText references [DisplayName], the alias produced by the CASE expression in the
        ' SQL. ElapsedSeconds references [PreviousDateTime] and [CurrentDateTime], which do not
        ' appear in that SQL.
        ctx.WorkingContext.ActiveSavedExampleArtifact = New ReportBuilderSavedExampleArtifact With {
            .SourceKind = "example_report",
            .SourceName = "Generic Activity",
            .Sql = ctx.CurrentOpenedReportSql,
            .EmbeddedExpressions = New List(Of KnowledgeEmbeddedExpression) From {
                New KnowledgeEmbeddedExpression With {
                    .Source = "VDM",
                    .Name = "DisplayText",
                    .DetailExpression = True,
                    .Expression = "Iif([EventCode] = 'A', 'Activity ' + [DisplayName], [EventData])",
                    .DataType = "System.String"
                },
                New KnowledgeEmbeddedExpression With {
                    .Source = "VDM",
                    .Name = "ElapsedSeconds",
                    .DetailExpression = True,
                    .Expression = "DateDiffSecond([PreviousDateTime], [CurrentDateTime])",
                    .DataType = "System.Decimal"
                }
            }
        }

        Dim contextText = ReportBuilderRuntimeContextService.BuildLocalExpressionConversionContext(ctx, "SQL Builder Agent")
        Dim contract = contextText.IndexOf("Local expression conversion contract", StringComparison.OrdinalIgnoreCase) >= 0
        Dim requested = contextText.IndexOf("DisplayText", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            contextText.IndexOf("ElapsedSeconds", StringComparison.OrdinalIgnoreCase) >= 0
        ' Because DisplayText reads the DisplayName alias, this check expects the context to list
        ' DisplayName under aliasDependencies.
        Dim aliasDependency = contextText.IndexOf("aliasDependencies=DisplayName", StringComparison.OrdinalIgnoreCase) >= 0
        ' derivedGuidance needs both phrases, the inner derived query and the provider-supported
        ' CTE. The check is false if either is missing.
        Dim derivedGuidance = contextText.IndexOf("inner derived query", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            contextText.IndexOf("provider-supported CTE", StringComparison.OrdinalIgnoreCase) >= 0
        Return $"contract={contract}|requested={requested}|aliasDependency={aliasDependency}|derivedGuidance={derivedGuidance}"
    End Function

    ''' <summary>
    ''' Runs the discovery stage end to end through the orchestrator against a capturing client. It
    ''' reports the call count, the stage name, whether the request carried the discovery schema,
    ''' and whether the reply asked for clarification.
    ''' </summary>
    Private Function BuildReportDiscoveryStageCallableSummary() As String
        Dim capturedRequest As JsonObject = Nothing
        ' The callback keeps the last request JSON the client received, so the schema sent to the
        ' model can be inspected afterwards.
        Dim client As New CapturingReportDiscoveryAgentClient(Sub(request) capturedRequest = request)
        Dim deps As New ReportBuilderPipelineDependencies With {
            .AgentClient = client,
            .TurnStateStore = New EvalReportBuilderTurnStateStore(),
            .RequestContextBuilder = New ReportBuilderRequestContextBuilder()
        }
        ' All three explicit dependencies are set before EnsureDefaults is called. EnsureDefaults
        ' gets the same key that the orchestrator receives next.
        deps.EnsureDefaults("eval-api-key")
        Dim orchestrator As New ReportBuilderOpenAiOrchestrator("eval-api-key", deps)
        Dim messages As New List(Of ChatMessage) From {
            New ChatMessage(ChatRole.User, "I need a summary report of open items by owner for this month.")
        }
        ' The async discovery call is blocked on synchronously with GetAwaiter().GetResult(), so
        ' the checks below see its final result or its exception.
        Dim discovery = orchestrator.DiscoverReportRequestAsync("eval-report-discovery", messages, CancellationToken.None).GetAwaiter().GetResult()

        ' invoked requires exactly one client invocation. A retry or a second stage call makes it
        ' false.
        Dim invoked = client.InvocationCount = 1 AndAlso capturedRequest IsNot Nothing
        Dim schemaExposed = ExtractReportDiscoverySchemaText(capturedRequest).IndexOf("suggestedNextAction", StringComparison.OrdinalIgnoreCase) >= 0
        ' The request "open items by owner for this month" is expected to come back as
        ' ask_clarification, with a reply that mentions "group".
        Dim returned = discovery IsNot Nothing AndAlso
            String.Equals(discovery.suggestedNextAction, "ask_clarification", StringComparison.OrdinalIgnoreCase) AndAlso
            discovery.userFacingReply.IndexOf("group", StringComparison.OrdinalIgnoreCase) >= 0
        Return $"invoked={invoked}|stage={client.LastStageName}|schema={schemaExposed}|returned={returned}"
    End Function

    ''' <summary>
    ''' Shows how ShouldHandOffReportDiscovery decides across four payloads. "ready" uses
    ''' build_query with a request, "clarify" uses ask_clarification, and "schema" uses
    ''' schema_lookup. "empty" uses build_query with an empty effective request, which isolates the
    ''' effect of a missing request.
    ''' </summary>
    Private Function BuildReportDiscoveryHandoffDecisionSummary() As String
        Dim readyPayload As New ReportBuilderDiscoveryPayload With {
            .suggestedNextAction = "build_query",
            .effectiveUserRequest = "Build a report grouped by status for this month."
        }
        Dim clarifyPayload As New ReportBuilderDiscoveryPayload With {
            .suggestedNextAction = "ask_clarification",
            .effectiveUserRequest = "Build a report grouped by status."
        }
        Dim schemaPayload As New ReportBuilderDiscoveryPayload With {
            .suggestedNextAction = "schema_lookup",
            .effectiveUserRequest = "Show the available fields for status reporting."
        }
        Dim emptyPayload As New ReportBuilderDiscoveryPayload With {
            .suggestedNextAction = "build_query",
            .effectiveUserRequest = ""
        }
        Return $"ready={ToolsChatClient.ShouldHandOffReportDiscovery(readyPayload)}|schema={ToolsChatClient.ShouldHandOffReportDiscovery(schemaPayload)}|clarify={ToolsChatClient.ShouldHandOffReportDiscovery(clarifyPayload)}|empty={ToolsChatClient.ShouldHandOffReportDiscovery(emptyPayload)}"
    End Function

    ''' <summary>
    ''' Sends one agent call through the invoker and checks the payload the client received. The
    ''' payload must carry the stage-keyed prompt cache key, the previous response id seeded in the
    ''' state store, and a compaction threshold equal to the configured 43210.
    ''' </summary>
    Private Function ReportBuilderStagePayloadCacheCompactionPasses() As Boolean
        ' Without loaded settings the check returns False instead of throwing.
        If GlobalVars.VDMSettings Is Nothing Then
            Return False
        End If

        Dim capturedPayload As JsonObject = Nothing
        Dim client As New CapturingReportBuilderAgentClient(Sub(request) capturedPayload = request.Payload)
        Dim stateStore As New EvalReportBuilderTurnStateStore()
        ' The previous response id is stored under the same chat id and stage key that the invoke
        ' call below uses. Without this, previous_response_id would not match
        ' "resp_previous_eval".
        stateStore.SetLastAgentResponseId("eval-payload-cache", "sql-builder-knowledge", "resp_previous_eval")
        ' The global threshold is saved here and restored in Finally. The override then stays
        ' confined to this check even if InvokeAsync throws.
        Dim originalThreshold = GlobalVars.VDMSettings.Bridgit_CompactionThresholdTokens
        Try
            GlobalVars.VDMSettings.Bridgit_CompactionThresholdTokens = 43210
            Dim invoker As New ReportBuilderAgentInvoker(client, stateStore)
            invoker.InvokeAsync(Of EvalPayloadProbePayload)("eval-payload-cache", "SQL Builder Agent", "sql-builder-knowledge", "gpt-eval", "# Eval Bootstrap",
                "Latest user request:" & vbCrLf & "Build a compact cache test report.",
                New JsonObject From {{"type", "object"}, {"additionalProperties", True}},
                CancellationToken.None, True, True).GetAwaiter().GetResult()
            ' TryGetCompactThreshold fills this variable. The comparison with 43210 is evaluated
            ' only when that call returns True, because AndAlso short-circuits.
            Dim threshold As Integer
            Return capturedPayload IsNot Nothing AndAlso
                String.Equals(ReadJsonString(capturedPayload, "prompt_cache_key"), "vdm:reportbuilder:v2:sql-builder-knowledge", StringComparison.Ordinal) AndAlso
                String.Equals(ReadJsonString(capturedPayload, "previous_response_id"), "resp_previous_eval", StringComparison.Ordinal) AndAlso
                BridgitCompactionSettings.TryGetCompactThreshold(capturedPayload, threshold) AndAlso
                threshold = 43210
        Finally
            GlobalVars.VDMSettings.Bridgit_CompactionThresholdTokens = originalThreshold
        End Try
    End Function

    ''' <summary>
    ''' Applies compaction settings to empty JSON objects under two thresholds. With 0, no context
    ''' management may be added. With 24680, the same value must be read back.
    ''' </summary>
    Private Function ReportBuilderCompactionSettingsPassThrough() As Boolean
        Dim threshold As Integer
        If GlobalVars.VDMSettings Is Nothing Then
            Return False
        End If

        ' The settings threshold is global, so it is restored in Finally on every exit, including
        ' the early Return False.
        Dim originalThreshold = GlobalVars.VDMSettings.Bridgit_CompactionThresholdTokens
        Try
            GlobalVars.VDMSettings.Bridgit_CompactionThresholdTokens = 0
            Dim disabledPayload As New JsonObject()
            BridgitCompactionSettings.ApplyToJsonObject(disabledPayload)
            If BridgitCompactionSettings.HasContextManagement(disabledPayload) Then
                Return False
            End If

            GlobalVars.VDMSettings.Bridgit_CompactionThresholdTokens = 24680
            Dim enabledPayload As New JsonObject()
            BridgitCompactionSettings.ApplyToJsonObject(enabledPayload)
            Return BridgitCompactionSettings.TryGetCompactThreshold(enabledPayload, threshold) AndAlso threshold = 24680
        Finally
            GlobalVars.VDMSettings.Bridgit_CompactionThresholdTokens = originalThreshold
        End Try
    End Function

    ''' <summary>
    ''' Runs context-block reuse twice on the same three-section input under the default mode. The
    ''' first pass must keep the profile guidance text. The second pass must replace it with a
    ''' "Reused context: profile_guidance" marker while keeping the request and live schema sections
    ''' word for word.
    ''' </summary>
    Private Function ReportBuilderContextBlockReuseDefaultStable() As Boolean
        ' A fresh GUID in the scope key keeps this check from hitting blocks cached by earlier
        ' runs. The key is cleared before and after use.
        Dim scopeKey = "eval-context-block-reuse-" & Guid.NewGuid().ToString("N")
        ' The previous mode is saved. Setting the variable to Nothing removes it, so the check
        ' exercises the default behaviour. The Finally block puts the old value back, which also
        ' removes the variable again if it was unset.
        Dim originalMode = Environment.GetEnvironmentVariable("ASK_BRIDGIT_CONTEXT_BLOCK_REUSE_MODE")
        Try
            Environment.SetEnvironmentVariable("ASK_BRIDGIT_CONTEXT_BLOCK_REUSE_MODE", Nothing)
            ReportBuilderContextBlockReuseService.Clear(scopeKey)
            Dim inputText = String.Join(vbCrLf, {
                "Shared profile guidance and runtime context:",
                "Use the stable profile guidance for this connection.",
                "",
                "Latest user request:",
                "Build the current report.",
                "",
                "Live focused schema context:",
                "dbo.Account.AccountNumber"
            })
            ' The only difference between the two calls is the final argument: False first, then
            ' True. The key, stage and input are identical, so the marker in the second pass is
            ' the only change being tested.
            Dim firstPass = ReportBuilderContextBlockReuseService.Apply(scopeKey, "SQL Builder Agent", "sql-builder-knowledge", inputText, False)
            Dim reusedPass = ReportBuilderContextBlockReuseService.Apply(scopeKey, "SQL Builder Agent", "sql-builder-knowledge", inputText, True)
            Return firstPass.IndexOf("Use the stable profile guidance", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                reusedPass.IndexOf("Reused context: profile_guidance", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                reusedPass.IndexOf("Use the stable profile guidance", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                reusedPass.IndexOf("Latest user request:", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                reusedPass.IndexOf("Build the current report.", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                reusedPass.IndexOf("Live focused schema context:", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                reusedPass.IndexOf("dbo.Account.AccountNumber", StringComparison.OrdinalIgnoreCase) >= 0
        Finally
            Environment.SetEnvironmentVariable("ASK_BRIDGIT_CONTEXT_BLOCK_REUSE_MODE", originalMode)
            ReportBuilderContextBlockReuseService.Clear(scopeKey)
        End Try
    End Function

    ''' <summary>
    ''' Renders the relationship summary for the tables from BuildEvalRelationshipTables.
    ''' ACCOUNT_NUM must appear both as the primary key of Dbtr_General_Inf and Dbtr_Status and as
    ''' their shared identifier column.
    ''' </summary>
    Private Function ReportBuilderRelationshipSummaryRenderingPasses() As Boolean
        Dim summary = ReportBuilderSchemaContextService.BuildSelectedTableRelationshipContextForTest(BuildEvalRelationshipTables())
        Return summary.IndexOf("Provider/catalog primary keys on selected tables:", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            summary.IndexOf("Dbtr_General_Inf: ACCOUNT_NUM", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            summary.IndexOf("Dbtr_Status: ACCOUNT_NUM", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            summary.IndexOf("Selected-table shared identifier columns:", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            summary.IndexOf("Dbtr_General_Inf.ACCOUNT_NUM", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            summary.IndexOf("Dbtr_Status.ACCOUNT_NUM", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Looks up a declared column in two spellings. "ACCOUNT_NUM" must resolve to
    ''' Dbtr_General_Inf.Account_Num despite the case difference, and "account num" with a space
    ''' must resolve to Dbtr_Status.ACCOUNT_NUM. Neither summary may contain "Not found".
    ''' </summary>
    Private Function ReportBuilderIdentifierNormalizationFindsSelectedKey() As Boolean
        Dim exactSummary = ReportBuilderSchemaContextService.BuildModelDeclaredSchemaEvidenceLookupSummaryForTest("ACCOUNT_NUM", "Dbtr_General_Inf", "Account_Num", True)
        Dim spacedSummary = ReportBuilderSchemaContextService.BuildModelDeclaredSchemaEvidenceLookupSummaryForTest("account num", "Dbtr_Status", "ACCOUNT_NUM", True)
        Return exactSummary.IndexOf("Dbtr_General_Inf.Account_Num", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            exactSummary.IndexOf("Not found", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
            spacedSummary.IndexOf("Dbtr_Status.ACCOUNT_NUM", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            spacedSummary.IndexOf("Not found", StringComparison.OrdinalIgnoreCase) < 0
    End Function

    ''' <summary>
    ''' Gives the column selector three columns with a final argument of 1. The check passes only if
    ''' exactly one column comes back and it is ACCOUNT_NUM, the column marked IsPrimaryKey. This
    ''' holds even though Description has a descriptive text and comes first in the list.
    ''' </summary>
    Private Function ReportBuilderPrimaryKeyProtectionUnderBudget() As Boolean
        Dim selectedColumns = ReportBuilderSchemaContextService.SelectRelevantColumnNamesForTest(New ReportBuilderSchemaTableMetadata With {
            .Key = "dbo.Account",
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                New ReportBuilderSchemaColumnMetadata With {
                    .TableKey = "dbo.Account",
                    .Name = "Description",
                    .NormalizedName = "description",
                    .DataType = "varchar",
                    .Description = "Friendly account description"
                },
                New ReportBuilderSchemaColumnMetadata With {
                    .TableKey = "dbo.Account",
                    .Name = "ACCOUNT_NUM",
                    .NormalizedName = "account_num",
                    .DataType = "varchar",
                    .IsPrimaryKey = True
                },
                New ReportBuilderSchemaColumnMetadata With {
                    .TableKey = "dbo.Account",
                    .Name = "Status",
                    .NormalizedName = "status",
                    .DataType = "varchar"
                }
            }
        }, 1)
        Return selectedColumns.Count = 1 AndAlso Enumerable.Contains(selectedColumns, "ACCOUNT_NUM", StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Builds the agent request log twice with identical arguments, changing only
    ''' ChatLogFullPayloads. The compact form must drop the input and schema text and carry
    ''' non-blank SHA-256 fields instead. The full form must carry both texts unchanged.
    ''' </summary>
    Private Function ReportBuilderAgentRequestLogCompacted() As Boolean
        ' Fixed bodies of 5000 "x" and 4000 "y" characters, so the full payload can be compared
        ' exactly against them.
        Dim inputText As New String("x"c, 5000)
        Dim schemaText As New String("y"c, 4000)
        Dim compactPayload As JsonObject = ReportBuilderAgentInvoker.BuildAgentRequestLogPayload("SQL Builder Agent", "sql-builder", "eval-model", "resp_prev", True, "prompt-cache", 1000, True, inputText, schemaText,
            New ReportBuilderFeatureFlags With {.ChatLogFullPayloads = False, .PayloadOptimizerLogExcerpts = False})
        Dim fullPayload As JsonObject = ReportBuilderAgentInvoker.BuildAgentRequestLogPayload("SQL Builder Agent", "sql-builder", "eval-model", "resp_prev", True, "prompt-cache", 1000, True, inputText, schemaText,
            New ReportBuilderFeatureFlags With {.ChatLogFullPayloads = True, .PayloadOptimizerLogExcerpts = False})
        ' A missing key becomes an empty string here, so the IsNullOrWhiteSpace checks below fail
        ' instead of throwing.
        Dim inputHash = If(compactPayload("inputSha256") Is Nothing, "", compactPayload("inputSha256").GetValue(Of String)())
        Dim schemaHash = If(compactPayload("schemaSha256") Is Nothing, "", compactPayload("schemaSha256").GetValue(Of String)())
        Dim fullInput = If(fullPayload("input") Is Nothing, "", fullPayload("input").GetValue(Of String)())
        Dim fullSchema = If(fullPayload("schema") Is Nothing, "", fullPayload("schema").GetValue(Of String)())
        Return compactPayload("input") Is Nothing AndAlso
            compactPayload("schema") Is Nothing AndAlso
            Not String.IsNullOrWhiteSpace(inputHash) AndAlso
            Not String.IsNullOrWhiteSpace(schemaHash) AndAlso
            String.Equals(fullInput, inputText, StringComparison.Ordinal) AndAlso
            String.Equals(fullSchema, schemaText, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Serializes a normalized log payload with Newtonsoft inside an anonymous wrapper and inspects
    ''' the resulting JSON text.
    ''' </summary>
    Private Function ReportBuilderAgentRequestLogPayloadJson() As Boolean
        Dim json = JsonConvert.SerializeObject(New With {
            .payload = BridgitChatLogger.NormalizeLogPayload(ReportBuilderAgentInvoker.BuildAgentRequestLogPayload("SQL Builder Agent", "sql-builder", "eval-model", "resp_prev", True, "prompt-cache", 1000, True, "SELECT 1", "Live focused schema context",
                New ReportBuilderFeatureFlags With {.ChatLogFullPayloads = False, .PayloadOptimizerLogExcerpts = False}))
        })
        ' The counts are exact lengths: "SELECT 1" has 8 characters and "Live focused schema
        ' context" has 27. An "Options" key would appear if the node were written out by its
        ' object properties instead of its JSON members, so the check requires that key to be
        ' absent.
        Return json.IndexOf("""stageName"":""SQL Builder Agent""", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            json.IndexOf("""inputCharacterCount"":8", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            json.IndexOf("""schemaCharacterCount"":27", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            json.IndexOf("""Options""", StringComparison.OrdinalIgnoreCase) < 0
    End Function

    ''' <summary>
    ''' Builds a small turn trace and serializes the log snapshot for two event names. The routing
    ''' event must include routing but not schemaSelection. The completed event must replace the
    ''' transition list with "stateTransitionCount":1 and keep the relationship hash.
    ''' </summary>
    Private Function ReportBuilderTraceDeltaLogCompact() As Boolean
        Dim trace As New ReportBuilderTurnTrace With {
            .ChatId = "eval-trace",
            .ConnectionName = "Eval",
            .ViewName = "ReportBuilder"
        }
        trace.Request.LatestUserMessage = "Build a report"
        trace.Routing.ResolvedIntent = "query"
        trace.SchemaSelection.SelectedTableCount = 2
        trace.SchemaSelection.RelationshipContextHash = "abc123"
        trace.StateTransitions.Add(New ReportBuilderStateTransitionTrace With {
            .StateArea = "working_context",
            .Action = "updated",
            .ReasonCode = "eval",
            .Summary = "state changed"
        })
        trace.FinalDisposition.Disposition = "sql_applied"

        ' Serialize(Of Object) makes System.Text.Json use the snapshot's runtime type, so all its
        ' properties are written rather than only those of a declared base type.
        Dim routingJson = System.Text.Json.JsonSerializer.Serialize(Of Object)(ReportBuilderTraceLogSnapshotBuilder.BuildForEvent(trace, "reportbuilder.turn_trace_routing"))
        Dim completedJson = System.Text.Json.JsonSerializer.Serialize(Of Object)(ReportBuilderTraceLogSnapshotBuilder.BuildForEvent(trace, "reportbuilder.turn_trace_completed"))
        Return routingJson.IndexOf("""routing""", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            routingJson.IndexOf("""schemaSelection""", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
            completedJson.IndexOf("""stateTransitions""", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
            completedJson.IndexOf("""stateTransitionCount"":1", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            completedJson.IndexOf("""relationshipContextHash"":""abc123""", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

End Module
