' Binds every step of the schema lookup flow service to code outside it. A
' ReportBuilderSchemaLookupFlowCallbacks object is filled in one object initializer, and the
' finished callbacks go to the ReportBuilderSchemaLookupFlowService constructor. Control passes
' from the flow service into a callback, and from there to an orchestrator member, to
' ProtectedSchemaFields, to a freshly created working context service, or to the query planner
' held in _dependencies. Function entries return the target's result unchanged. The lambdas hold
' no state of their own, so whatever steps share has to travel in arguments such as the context,
' catalog, plan and lookup terms. Because the initializer completes before New runs, the service
' never receives a partly filled callbacks object.
Imports System.Text.Json.Nodes
Imports System.Threading
Imports DevExpress.AIIntegration
Imports DevExpress.Utils
Imports Microsoft.Extensions.AI
Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

    ''' <summary>
    ''' Builds the schema lookup flow service. The service gets all of its behavior through the
    ''' callbacks object below, so every step it can run has to be bound here.
    ''' </summary>
    Private Function CreateSchemaLookupFlowService() As ReportBuilderSchemaLookupFlowService
        ' Most entries are lambdas that pass their arguments straight through in the same order.
        ' If a delegate signature on the callbacks type changes, the lambda's parameter list and
        ' its forwarding call must change together.
        Dim callbacks As New ReportBuilderSchemaLookupFlowCallbacks With {
            .BuildSchemaLookupRetrievalPlanAsync = AddressOf BuildSchemaLookupRetrievalPlanAsync,
            .ShouldForceSchemaObjectLookup = Function(effectiveTaskRequest As String, plan As SchemaLookupRetrievalPlanPayload)
                                                 ' Forwards the request text and the retrieval plan
                                                 ' as received. The lambda's return type is inferred
                                                 ' from this call, so if the member's return type
                                                 ' changes, it must still convert to the delegate's
                                                 ' return type.
                                                 Return ShouldForceSchemaObjectLookup(effectiveTaskRequest, plan)
                                             End Function,
            .IsSchemaLookupConceptPlan = Function(plan As SchemaLookupRetrievalPlanPayload)
                                             ' Only the plan is passed in. The request text and
                                             ' the catalog are not among this check's arguments.
                                             Return IsSchemaLookupConceptPlan(plan)
                                         End Function,
            .ResolveSchemaLookupObjectMatches = Function(catalog As ReportBuilderSchemaCatalog,
                                                         effectiveTaskRequest As String,
                                                         plan As SchemaLookupRetrievalPlanPayload)
                                                    ' The match list and the match count come from two
                                                    ' separate resolvers that take the same catalog,
                                                    ' request and plan. Change the argument passing in
                                                    ' both places so the count keeps describing the same
                                                    ' lookup.
                                                    Return ResolveSchemaLookupObjectMatches(catalog, effectiveTaskRequest, plan)
                                                End Function,
            .ResolveSchemaLookupObjectMatchCount = Function(catalog As ReportBuilderSchemaCatalog,
                                                            effectiveTaskRequest As String,
                                                            plan As SchemaLookupRetrievalPlanPayload)
                                                       ' Forwards the same three arguments as the match
                                                       ' resolver above.
                                                       Return ResolveSchemaLookupObjectMatchCount(catalog, effectiveTaskRequest, plan)
                                                   End Function,
            .IsSchemaTableInventoryPlan = Function(plan As SchemaLookupRetrievalPlanPayload)
                                              ' Like the concept-plan check above, this takes only
                                              ' the plan. The inventory prompt builder bound next
                                              ' needs the context, request, catalog and plan.
                                              Return IsSchemaTableInventoryPlan(plan)
                                          End Function,
            .BuildSchemaTableInventoryPrompt = Function(ctx As ReportBuilderRequestContext,
                                                        effectiveTaskRequest As String,
                                                        catalog As ReportBuilderSchemaCatalog,
                                                        plan As SchemaLookupRetrievalPlanPayload)
                                                   ' The argument order here is context, request,
                                                   ' catalog, plan. The object match resolvers above
                                                   ' put the catalog first, so each forwarding call
                                                   ' follows its own target's parameter order, not a
                                                   ' shared one.
                                                   Return BuildSchemaTableInventoryPrompt(ctx, effectiveTaskRequest, catalog, plan)
                                               End Function,
            .ResolveSchemaLookupPlanTables = Function(catalog As ReportBuilderSchemaCatalog, plan As SchemaLookupRetrievalPlanPayload)
                                                 ' Resolves tables from the catalog and plan only.
                                                 ' Unlike the object match resolvers, it gets no
                                                 ' effectiveTaskRequest.
                                                 Return ResolveSchemaLookupPlanTables(catalog, plan)
                                             End Function,
            .ResolveSchemaLookupTermTables = Function(catalog As ReportBuilderSchemaCatalog, lookupTerms As List(Of SchemaLookupTerm))
                                                 ' The term-table list and count resolvers share
                                                 ' their inputs, as the object match pair above does.
                                                 Return ResolveSchemaLookupTermTables(catalog, lookupTerms)
                                             End Function,
            .ResolveSchemaLookupTermTableCount = Function(catalog As ReportBuilderSchemaCatalog, lookupTerms As List(Of SchemaLookupTerm))
                                                     ' Takes the same catalog and term list as
                                                     ' ResolveSchemaLookupTermTables. Here the terms are
                                                     ' a List(Of SchemaLookupTerm), while the capture
                                                     ' callbacks below accept them as IEnumerable(Of
                                                     ' SchemaLookupTerm).
                                                     Return ResolveSchemaLookupTermTableCount(catalog, lookupTerms)
                                                 End Function,
            .RequestsSchemaTableNameResults = Function(plan As SchemaLookupRetrievalPlanPayload)
                                                  ' A plan-only check, bound in the same shape as the
                                                  ' other plan predicates in this initializer, with
                                                  ' the result returned as is.
                                                  Return RequestsSchemaTableNameResults(plan)
                                              End Function,
            .ResolveExplicitSchemaLookupTables = Function(catalog As ReportBuilderSchemaCatalog, effectiveTaskRequest As String)
                                                     ' Uses the request text and the catalog but no plan.
                                                     ' Explicit table resolution therefore gets nothing
                                                     ' from the retrieval plan through this callback.
                                                     Return ResolveExplicitSchemaLookupTables(catalog, effectiveTaskRequest)
                                                 End Function,
            .BuildSchemaLookupCandidates = Function(catalog As ReportBuilderSchemaCatalog)
                                               ' Only the catalog is passed. The protected field
                                               ' resolver and the multi-required match builder in
                                               ' this initializer take their candidates as List(Of
                                               ' SchemaLookupCandidate).
                                               Return BuildSchemaLookupCandidates(catalog)
                                           End Function,
            .ShouldResolveProtectedSchemaFields = Function(effectiveTaskRequest As String,
                                                           plan As SchemaLookupRetrievalPlanPayload)
                                                      ' Protected field handling goes to
                                                      ' ProtectedSchemaFields rather than to an
                                                      ' orchestrator member. The same holds for the match
                                                      ' resolution, logging and local match building
                                                      ' below.
                                                      Return ProtectedSchemaFields.ShouldResolveProtectedSchemaFields(effectiveTaskRequest, plan)
                                                  End Function,
            .BuildSchemaLookupTermsAsync = AddressOf BuildSchemaLookupTermsAsync,
            .ResolveProtectedSchemaFieldMatches = Function(ctx As ReportBuilderRequestContext,
                                                           catalog As ReportBuilderSchemaCatalog,
                                                           candidates As List(Of SchemaLookupCandidate),
                                                           lookupTerms As List(Of SchemaLookupTerm),
                                                           effectiveTaskRequest As String)
                                                      ' The candidates and lookup terms come from the flow
                                                      ' service's earlier steps, and this call passes them
                                                      ' through without changes.
                                                      Return ProtectedSchemaFields.ResolveProtectedSchemaFieldMatches(ctx, catalog, candidates, lookupTerms, effectiveTaskRequest)
                                                  End Function,
            .LogProtectedSchemaFieldResolution = AddressOf ProtectedSchemaFields.LogProtectedSchemaFieldResolution,
            .CaptureSchemaLookupWorkingContext = Sub(ctx As ReportBuilderRequestContext,
                                                     catalog As ReportBuilderSchemaCatalog,
                                                     matches As IEnumerable(Of SchemaLookupResolvedMatch),
                                                     lookupTerms As IEnumerable(Of SchemaLookupTerm),
                                                     effectiveTaskRequest As String,
                                                     catalogColumnCount As Integer)
                                                     ' The working context service is fetched each time
                                                     ' this callback runs, not once when the callbacks
                                                     ' are built. The captures below do the same, so they
                                                     ' only share what travels through ctx, catalog and
                                                     ' the other arguments.
                                                     CreateSchemaLookupWorkingContextService().CaptureWorkingContext(ctx, catalog, matches, lookupTerms, effectiveTaskRequest, catalogColumnCount)
                                                 End Sub,
            .BuildSchemaLookupResultPrompt = Function(ctx As ReportBuilderRequestContext,
                                                       effectiveTaskRequest As String,
                                                       catalog As ReportBuilderSchemaCatalog,
                                                       candidateCount As Integer,
                                                       matches As List(Of SchemaLookupResolvedMatch))
                                                  ' The candidate count travels beside the match list
                                                  ' instead of being computed here. The prompt
                                                  ' therefore receives whatever count the flow service
                                                  ' supplies, which this lambda never checks against
                                                  ' the list.
                                                  Return BuildSchemaLookupResultPrompt(ctx, effectiveTaskRequest, catalog, candidateCount, matches)
                                              End Function,
            .CaptureMatchedOwnerTableSchemaResultSet = Sub(ctx As ReportBuilderRequestContext,
                                                            catalog As ReportBuilderSchemaCatalog,
                                                            effectiveTaskRequest As String,
                                                            matches As IEnumerable(Of SchemaLookupResolvedMatch),
                                                            lookupTerms As IEnumerable(Of SchemaLookupTerm),
                                                            catalogColumnCount As Integer)
                                                           ' Owner-table capture takes the request before the
                                                           ' matches, which is a different order from
                                                           ' CaptureWorkingContext above. Keep each call in the
                                                           ' order of its own target method.
                                                           CreateSchemaLookupWorkingContextService().CaptureMatchedOwnerTableSchemaResultSet(ctx, catalog, effectiveTaskRequest, matches, lookupTerms, catalogColumnCount)
                                                       End Sub,
            .BuildMatchedOwnerTableSchemaResultPrompt = Function(ctx As ReportBuilderRequestContext,
                                                                effectiveTaskRequest As String,
                                                                catalog As ReportBuilderSchemaCatalog,
                                                                candidateCount As Integer,
                                                                matches As List(Of SchemaLookupResolvedMatch))
                                                           ' Takes the same five parameters, in the same order,
                                                           ' as BuildSchemaLookupResultPrompt above. Only the
                                                           ' target member differs, so the flow service can
                                                           ' call either prompt builder with identical
                                                           ' arguments.
                                                           Return BuildMatchedOwnerTableSchemaResultPrompt(ctx, effectiveTaskRequest, catalog, candidateCount, matches)
                                                       End Function,
            .ShouldIncludeSchemaLookupRelationships = Function(plan As SchemaLookupRetrievalPlanPayload)
                                                          ' Decides on relationships from the plan alone. The
                                                          ' columns check bound next takes a Boolean named
                                                          ' includeRelationships beside the plan.
                                                          Return ShouldIncludeSchemaLookupRelationships(plan)
                                                      End Function,
            .ShouldIncludeSchemaLookupColumns = Function(plan As SchemaLookupRetrievalPlanPayload,
                                                         includeRelationships As Boolean)
                                                    ' Receives the plan together with
                                                    ' includeRelationships, so the column decision can
                                                    ' depend on the relationship decision. Both are
                                                    ' passed in the order the delegate declares.
                                                    Return ShouldIncludeSchemaLookupColumns(plan, includeRelationships)
                                                End Function,
            .SelectJoinRulesForTables = Function(connectionName As String, tables As List(Of ReportBuilderSchemaTableMetadata))
                                            ' Join rules are chosen from a connection name and a
                                            ' table list only. No catalog or context is passed, so
                                            ' the caller has to supply the connection name itself.
                                            Return SelectJoinRulesForTables(connectionName, tables)
                                        End Function,
            .TrimForPrompt = Function(value As String, maxCharacters As Integer)
                                 ' The character limit is passed through unchanged, so the flow
                                 ' service decides how much text each prompt section gets.
                                 Return TrimForPrompt(value, maxCharacters)
                             End Function,
            .CaptureSchemaLookupTableScope = Sub(ctx As ReportBuilderRequestContext,
                                                 catalog As ReportBuilderSchemaCatalog,
                                                 tables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
                                                 sourceStage As String)
                                                 ' sourceStage is handed on as given and labels which
                                                 ' stage recorded the table scope.
                                                 CreateSchemaLookupWorkingContextService().CaptureTableScope(ctx, catalog, tables, sourceStage)
                                             End Sub,
            .CaptureExplicitTableSchemaResultSet = Sub(ctx As ReportBuilderRequestContext,
                                                       catalog As ReportBuilderSchemaCatalog,
                                                       effectiveTaskRequest As String,
                                                       tables As IEnumerable(Of ReportBuilderSchemaTableMetadata),
                                                       columnSelectionMode As String)
                                                       ' columnSelectionMode is a String handed unchanged
                                                       ' to the working context service. The request comes
                                                       ' before the tables here, which matches the
                                                       ' parameter order of
                                                       ' CaptureExplicitTableSchemaResultSet.
                                                       CreateSchemaLookupWorkingContextService().CaptureExplicitTableSchemaResultSet(ctx, catalog, effectiveTaskRequest, tables, columnSelectionMode)
                                                   End Sub,
            .BuildExplicitTableSchemaLookupPrompt = AddressOf BuildExplicitTableSchemaLookupPrompt,
            .BuildSchemaTableNameLookupPrompt = Function(ctx As ReportBuilderRequestContext,
                                                         effectiveTaskRequest As String,
                                                         catalog As ReportBuilderSchemaCatalog,
                                                         matchedTables As List(Of ReportBuilderSchemaTableMetadata),
                                                         totalMatchedObjectCount As Integer)
                                                    ' totalMatchedObjectCount arrives as its own
                                                    ' argument. The count is not derived here from
                                                    ' matchedTables, so the prompt gets the caller's
                                                    ' total as given.
                                                    Return BuildSchemaTableNameLookupPrompt(ctx, effectiveTaskRequest, catalog, matchedTables, totalMatchedObjectCount)
                                                End Function,
            .BuildLocalSchemaLookupMatch = Function(candidate As SchemaLookupCandidate,
                                                    lookupTerms As List(Of SchemaLookupTerm),
                                                    connectionName As String)
                                               ' Builds a single local match from one candidate,
                                               ' while the multi-required builder below works on
                                               ' the whole candidate list.
                                               Return ProtectedSchemaFields.BuildLocalSchemaLookupMatch(candidate, lookupTerms, connectionName)
                                           End Function,
            .BuildMultiRequiredSchemaLookupMatches = Function(candidates As List(Of SchemaLookupCandidate),
                                                              lookupTerms As List(Of SchemaLookupTerm),
                                                              connectionName As String)
                                                         ' Unlike BuildLocalSchemaLookupMatch above, which
                                                         ' goes to ProtectedSchemaFields, this builder is an
                                                         ' orchestrator member. Both take the lookup terms
                                                         ' and the connection name in the same positions.
                                                         Return BuildMultiRequiredSchemaLookupMatches(candidates, lookupTerms, connectionName)
                                                     End Function,
            .ShouldSearchCurrentSqlRevisionMissingFields = Function(ctx As ReportBuilderRequestContext,
                                                                    effectiveTaskRequest As String)
                                                               ' Takes the context and the request text. The
                                                               ' current SQL revision entries after it (request
                                                               ' building, the per-match append check, current SQL
                                                               ' resolution and logging) are all given the same
                                                               ' context type.
                                                               Return ShouldSearchCurrentSqlRevisionMissingFields(ctx, effectiveTaskRequest)
                                                           End Function,
            .BuildCurrentSqlRevisionFieldLookupRequest = Function(ctx As ReportBuilderRequestContext,
                                                                  effectiveTaskRequest As String)
                                                             ' Builds the field lookup request from the same two
                                                             ' arguments as the check above, with ctx first.
                                                             Return BuildCurrentSqlRevisionFieldLookupRequest(ctx, effectiveTaskRequest)
                                                         End Function,
            .ShouldAppendCurrentSqlRevisionSchemaMatch = Function(match As SchemaLookupResolvedMatch,
                                                                  focusedSchemaPrompt As String,
                                                                  currentSql As String)
                                                             ' Decides per match whether it is added, based on
                                                             ' the focused schema prompt and the current SQL text
                                                             ' given with it.
                                                             Return ShouldAppendCurrentSqlRevisionSchemaMatch(match, focusedSchemaPrompt, currentSql)
                                                         End Function,
            .ResolveCurrentSqlForModification = Function(ctx As ReportBuilderRequestContext)
                                                    ' Resolves the current SQL from the context alone.
                                                    ' The append check above takes currentSql as a plain
                                                    ' String, and no link between the two exists in
                                                    ' these lambdas. Whatever this returns reaches that
                                                    ' check only through the flow service.
                                                    Return ResolveCurrentSqlForModification(ctx)
                                                End Function,
            .LogCurrentSqlRevisionSchemaSearch = Sub(ctx As ReportBuilderRequestContext,
                                                     effectiveTaskRequest As String,
                                                     catalog As ReportBuilderSchemaCatalog,
                                                     lookupTerms As List(Of SchemaLookupTerm),
                                                     matches As List(Of SchemaLookupResolvedMatch),
                                                     supplementalMatches As List(Of SchemaLookupResolvedMatch),
                                                     outcome As String)
                                                     ' Logs the primary matches, the supplemental matches
                                                     ' and an outcome string, together with the request,
                                                     ' catalog and lookup terms. All seven arguments keep
                                                     ' the order of LogCurrentSqlRevisionSchemaSearch.
                                                     LogCurrentSqlRevisionSchemaSearch(ctx, effectiveTaskRequest, catalog, lookupTerms, matches, supplementalMatches, outcome)
                                                 End Sub,
            .IsExplainSlashCommand = Function(ctx As ReportBuilderRequestContext)
                                         ' The slash command check and the explainable-context
                                         ' check below both take only the request context.
                                         Return IsExplainSlashCommand(ctx)
                                     End Function,
            .HasExplainableReportOrQueryContext = Function(ctx As ReportBuilderRequestContext)
                                                      ' Forwards ctx alone and returns the member's result
                                                      ' unchanged.
                                                      Return HasExplainableReportOrQueryContext(ctx)
                                                  End Function,
            .ClearPendingQueryClarification = Sub(ctx As ReportBuilderRequestContext)
                                                  ' Clears the pending clarification for the given
                                                  ' context. StorePendingQueryClarification at the end
                                                  ' of this initializer is the storing counterpart and
                                                  ' takes the same context type.
                                                  ClearPendingQueryClarification(ctx)
                                              End Sub,
            .BuildContractResponse = Function(payload As ReportBuilderAssistantPayload,
                                              responseId As String,
                                              ctx As ReportBuilderRequestContext)
                                         ' The response id and context are forwarded with the
                                         ' payload, so the contract response is tied to the
                                         ' request that produced it.
                                         Return BuildContractResponse(payload, responseId, ctx)
                                     End Function,
            .BuildEffectiveTaskRequest = Function(ctx As ReportBuilderRequestContext)
                                             ' Builds the String that many callbacks above receive
                                             ' as effectiveTaskRequest, working from the context
                                             ' alone.
                                             Return BuildEffectiveTaskRequest(ctx)
                                         End Function,
            .EnsureKnowledgeSelection = Sub(ctx As ReportBuilderRequestContext)
                                            ' This is a Sub and returns nothing, so any effect of
                                            ' ensuring the knowledge selection has to land on ctx
                                            ' or on orchestrator state.
                                            EnsureKnowledgeSelection(ctx)
                                        End Sub,
            .TryBuildSchemaResultSetRefinementAnswerAsync = AddressOf TryBuildSchemaResultSetRefinementAnswerAsync,
            .ShouldRenderFullSchemaResultSetDirectly = Function(ctx As ReportBuilderRequestContext)
                                                           ' Decides from the context alone whether the full
                                                           ' result set is rendered directly. The answer
                                                           ' builder bound next also takes only the context.
                                                           Return ShouldRenderFullSchemaResultSetDirectly(ctx)
                                                       End Function,
            .BuildFullSchemaResultSetAnswer = Function(ctx As ReportBuilderRequestContext)
                                                  ' Builds the full result set answer from ctx with no
                                                  ' further arguments.
                                                  Return BuildFullSchemaResultSetAnswer(ctx)
                                              End Function,
            .BuildSchemaCurrentContext = Function(ctx As ReportBuilderRequestContext)
                                             ' Builds the current schema context from ctx and
                                             ' returns it without change.
                                             Return BuildSchemaCurrentContext(ctx)
                                         End Function,
            .BuildSelectionSeed = Function(ctx As ReportBuilderRequestContext)
                                      ' Builds the selection seed from ctx. Like the entries
                                      ' around it, the lambda adds nothing to the call.
                                      Return BuildSelectionSeed(ctx)
                                  End Function,
            .BuildSchemaCatalogUnavailableResponse = Function(ctx As ReportBuilderRequestContext,
                                                               responseId As String)
                                                      ' Used instead of the normal answer path when no
                                                      ' schema catalog is available for the request.
                                                      Return BuildSchemaCatalogUnavailableResponse(ctx, responseId)
                                                  End Function,
            .InvokeAnswerAgentAsync = Function(chatId As String,
                                               stageName As String,
                                               stageKey As String,
                                               model As String,
                                               bootstrap As String,
                                               input As String,
                                               schema As JsonObject,
                                               token As CancellationToken)
                                          ' The type argument fixes the expected reply as
                                          ' AnswerAgentPayload, the type that EnsureAnswerPayload
                                          ' below accepts. The two trailing flags are always True
                                          ' for this stage.
                                          Return InvokeAgentAsync(Of AnswerAgentPayload)(chatId, stageName, stageKey, model, bootstrap, input, schema, token, True, True)
                                      End Function,
            .ResolveStageModel = Function(stageName As String)
                                     ' Model resolution is keyed by stage name only. The answer
                                     ' agent callback above takes stageName and model as separate
                                     ' arguments.
                                     Return ResolveStageModel(stageName)
                                 End Function,
            .BuildAnswerBootstrap = Function(usesSchema As Boolean)
                                        ' The bootstrap depends on the single usesSchema flag. The
                                        ' answer agent callback takes its bootstrap as a String
                                        ' argument.
                                        Return BuildAnswerBootstrap(usesSchema)
                                    End Function,
            .BuildAnswerInput = Function(ctx As ReportBuilderRequestContext,
                                         intentSummary As String,
                                         schemaSummary As String,
                                         schemaQuestion As Boolean)
                                    ' The intent summary, schema summary and schemaQuestion flag
                                    ' are forwarded with the context, in that order.
                                    Return BuildAnswerInput(ctx, intentSummary, schemaSummary, schemaQuestion)
                                End Function,
            .BuildAnswerSchema = Function()
                                     ' Takes no arguments. The answer agent callback's schema
                                     ' parameter is a JsonObject from System.Text.Json.Nodes,
                                     ' imported at the top.
                                     Return BuildAnswerSchema()
                                 End Function,
            .EnsureAnswerPayload = Function(payload As AnswerAgentPayload)
                                       ' EnsurePayload is overloaded. The parameter type here
                                       ' selects the AnswerAgentPayload version, and the planner
                                       ' entry below selects the QueryPlannerAgentPayload version.
                                       Return EnsurePayload(payload)
                                   End Function,
            .NormalizeSummary = Function(value As String, fallback As String)
                                    ' Passes value and fallback in that order. Both are String, so
                                    ' swapping them here would still compile, but each would reach
                                    ' the other's parameter.
                                    Return NormalizeSummary(value, fallback)
                                End Function,
            .PlanAsync = Function(chatId As String,
                                  model As String,
                                  useKnowledgeOverride As Boolean,
                                  input As String,
                                  schema As JsonObject,
                                  token As CancellationToken)
                             ' Planning goes straight to the injected query planner in
                             ' _dependencies, not to an orchestrator method. The knowledge
                             ' override flag is passed through as received.
                             Return _dependencies.QueryPlanner.PlanAsync(chatId, model, useKnowledgeOverride, input, schema, token)
                         End Function,
            .BuildPlannerInput = Function(ctx As ReportBuilderRequestContext,
                                          intentSummary As String,
                                          schemaPrompt As String)
                                     ' Builds the planner input from the context, the intent
                                     ' summary and a schema prompt. PlanAsync above takes its
                                     ' input as a String.
                                     Return BuildPlannerInput(ctx, intentSummary, schemaPrompt)
                                 End Function,
            .BuildPlannerSchema = Function()
                                      ' Builds the planner schema with no arguments, as
                                      ' BuildAnswerSchema does for the answer stage.
                                      Return BuildPlannerSchema()
                                  End Function,
            .EnsurePlannerPayload = Function(payload As QueryPlannerAgentPayload)
                                        ' The declared QueryPlannerAgentPayload parameter decides
                                        ' which EnsurePayload overload binds. Changing that type
                                        ' would change the target or fail to compile, so it has to
                                        ' match the delegate's payload type.
                                        Return EnsurePayload(payload)
                                    End Function,
            .ExtractPlannerSchemaGapRetryTerms = Function(plannerPayload As QueryPlannerAgentPayload)
                                                     ' The retry terms taken from a planner reply are the
                                                     ' input for the retry request built below.
                                                     Return ExtractPlannerSchemaGapRetryTerms(plannerPayload)
                                                 End Function,
            .BuildPlannerSchemaGapRetryRequest = Function(originalRequest As String,
                                                          retryTerms As List(Of String))
                                                     ' The retry request is built from the original
                                                     ' request text plus the extracted terms, so the
                                                     ' first request is not lost on retry.
                                                     Return BuildPlannerSchemaGapRetryRequest(originalRequest, retryTerms)
                                                 End Function,
            .StorePendingQueryClarification = Sub(ctx As ReportBuilderRequestContext,
                                                  question As String,
                                                  effectiveRequest As String,
                                                  queryAction As String,
                                                  summary As String)
                                                  ' The question, effective request, query action and
                                                  ' summary are stored together on the context, so a
                                                  ' later reply can be matched to the request that
                                                  ' asked for clarification.
                                                  StorePendingQueryClarification(ctx, question, effectiveRequest, queryAction, summary)
                                              End Sub
        }
        ' The same callbacks instance and three Integer.MaxValue settings are passed to each
        ' service this method creates.
        Return New ReportBuilderSchemaLookupFlowService(callbacks, Integer.MaxValue, Integer.MaxValue, Integer.MaxValue)
    End Function

End Class
