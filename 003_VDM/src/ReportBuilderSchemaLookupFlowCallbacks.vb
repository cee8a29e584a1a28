' Bundles every operation a schema-lookup and report-answering flow needs into one object of
' replaceable delegates, so code holding an instance calls through these properties instead of
' fixed methods. Each property is a plain auto-property with no default and no checks, so it holds
' Nothing until assigned, and invoking it before then throws a NullReferenceException. The
' signatures show how data moves through the flow. The retrieval-plan payload from
' BuildSchemaLookupRetrievalPlanAsync feeds most predicates and resolvers. Catalog candidates and
' lookup terms feed the match builders, and the match and table lists feed the prompt builders and
' capture actions. Nearly every member takes the ReportBuilderRequestContext, the state shared
' across the whole request.
Option Explicit On
Option Infer Off
Option Strict On

''' <summary>
''' Friend and NotInheritable keep the class inside its assembly and closed to subclassing, so
''' behavior changes only by assigning different delegates to an instance. Option Strict On also
''' means each assigned method or lambda must match its delegate signature without narrowing
''' conversions.
''' </summary>
Friend NotInheritable Class ReportBuilderSchemaLookupFlowCallbacks

    ''' <summary>
    ''' Builds the prompt for tables named directly in the request. Its includeColumns and
    ''' relationshipRules parameters have the same types as the results of
    ''' ShouldIncludeSchemaLookupColumns and SelectJoinRulesForTables. Its objectMatches list has
    ''' the type returned by ResolveSchemaLookupObjectMatches.
    ''' </summary>
    Friend Delegate Function BuildExplicitTableSchemaLookupPromptDelegate(ByVal context As ReportBuilderRequestContext, ByVal effectiveTaskRequest As String, ByVal catalog As ReportBuilderSchemaCatalog, ByVal explicitTables As System.Collections.Generic.List(Of ReportBuilderSchemaTableMetadata), ByVal includeColumns As Boolean, ByVal relationshipRules As System.Collections.Generic.List(Of KnowledgeJoinRule), ByVal objectMatches As System.Collections.Generic.List(Of SchemaLookupObjectMatch)) As String

    ''' <summary>
    ''' Produces lookup terms asynchronously from the request and a list of planned table names. The
    ''' returned terms are the input that ResolveSchemaLookupTermTables,
    ''' ResolveProtectedSchemaFieldMatches and the local match builders take.
    ''' </summary>
    Friend Delegate Function BuildLookupTermsAsyncDelegate(ByVal context As ReportBuilderRequestContext, ByVal effectiveTaskRequest As String, ByVal unresolvedPlannedTableNames As System.Collections.Generic.List(Of String), ByVal cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of System.Collections.Generic.List(Of SchemaLookupTerm))

    ''' <summary>
    ''' Returns the SchemaLookupRetrievalPlanPayload that most Func properties below accept. Callers
    ''' therefore have to await this delegate before they can evaluate those predicates.
    ''' </summary>
    Friend Delegate Function BuildRetrievalPlanAsyncDelegate(ByVal context As ReportBuilderRequestContext, ByVal effectiveTaskRequest As String, ByVal cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of SchemaLookupRetrievalPlanPayload)

    ''' <summary>
    ''' Runs the answer agent for one stage. ResolveStageModel, BuildAnswerBootstrap,
    ''' BuildAnswerInput and BuildAnswerSchema return values with the types of its model, bootstrap,
    ''' input and schema parameters. EnsureAnswerPayload takes the payload type it returns.
    ''' </summary>
    Friend Delegate Function InvokeAnswerAgentAsyncDelegate(ByVal chatId As String, ByVal stageName As String, ByVal stageKey As String, ByVal model As String, ByVal bootstrap As String, ByVal input As String, ByVal schema As System.Text.Json.Nodes.JsonObject, ByVal cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of AgentInvocationResult(Of AnswerAgentPayload))

    ''' <summary>
    ''' Logging callback with no return value. It receives both the primary and the supplemental
    ''' match lists plus an outcome string, so one call records the whole current-SQL-revision
    ''' search.
    ''' </summary>
    Friend Delegate Sub LogCurrentSqlRevisionSchemaSearchDelegate(ByVal context As ReportBuilderRequestContext, ByVal effectiveTaskRequest As String, ByVal catalog As ReportBuilderSchemaCatalog, ByVal lookupTerms As System.Collections.Generic.List(Of SchemaLookupTerm), ByVal matches As System.Collections.Generic.List(Of SchemaLookupResolvedMatch), ByVal supplementalMatches As System.Collections.Generic.List(Of SchemaLookupResolvedMatch), ByVal outcome As String)

    ''' <summary>
    ''' Runs the query planner. Unlike the answer agent it takes a useKnowledgeOverride flag and no
    ''' stage name, key or bootstrap text. BuildPlannerInput, BuildPlannerSchema and
    ''' EnsurePlannerPayload supply and normalize its input, schema and result.
    ''' </summary>
    Friend Delegate Function PlanAsyncDelegate(ByVal chatId As String, ByVal model As String, ByVal useKnowledgeOverride As Boolean, ByVal input As String, ByVal schema As System.Text.Json.Nodes.JsonObject, ByVal cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of AgentInvocationResult(Of QueryPlannerAgentPayload))

    Friend Property BuildSchemaLookupRetrievalPlanAsync As BuildRetrievalPlanAsyncDelegate
    ''' <summary>
    ''' Decides from the request text and the retrieval plan whether object lookup runs regardless
    ''' of other plan checks.
    ''' </summary>
    Friend Property ShouldForceSchemaObjectLookup As Global.System.Func(Of String, SchemaLookupRetrievalPlanPayload, Boolean)
    Friend Property IsSchemaLookupConceptPlan As Global.System.Func(Of SchemaLookupRetrievalPlanPayload, Boolean)
    Friend Property ResolveSchemaLookupObjectMatches As Global.System.Func(Of ReportBuilderSchemaCatalog, String, SchemaLookupRetrievalPlanPayload, System.Collections.Generic.List(Of SchemaLookupObjectMatch))
    ''' <summary>
    ''' Takes the same inputs as ResolveSchemaLookupObjectMatches but returns only an Integer.
    ''' Nothing in this class links the two, so whoever assigns them must keep the count consistent
    ''' with the list.
    ''' </summary>
    Friend Property ResolveSchemaLookupObjectMatchCount As Global.System.Func(Of ReportBuilderSchemaCatalog, String, SchemaLookupRetrievalPlanPayload, Integer)
    Friend Property IsSchemaTableInventoryPlan As Global.System.Func(Of SchemaLookupRetrievalPlanPayload, Boolean)
    Friend Property BuildSchemaTableInventoryPrompt As Global.System.Func(Of ReportBuilderRequestContext, String, ReportBuilderSchemaCatalog, SchemaLookupRetrievalPlanPayload, String)
    Friend Property ResolveSchemaLookupPlanTables As Global.System.Func(Of ReportBuilderSchemaCatalog, SchemaLookupRetrievalPlanPayload, System.Collections.Generic.List(Of ReportBuilderSchemaTableMetadata))
    Friend Property ResolveSchemaLookupTermTables As Global.System.Func(Of ReportBuilderSchemaCatalog, System.Collections.Generic.List(Of SchemaLookupTerm), System.Collections.Generic.List(Of ReportBuilderSchemaTableMetadata))
    ''' <summary>
    ''' Count counterpart of ResolveSchemaLookupTermTables with identical inputs. It needs the same
    ''' consistency with the list version.
    ''' </summary>
    Friend Property ResolveSchemaLookupTermTableCount As Global.System.Func(Of ReportBuilderSchemaCatalog, System.Collections.Generic.List(Of SchemaLookupTerm), Integer)
    Friend Property RequestsSchemaTableNameResults As Global.System.Func(Of SchemaLookupRetrievalPlanPayload, Boolean)
    ''' <summary>
    ''' Resolves tables from the catalog and the request text alone, with no plan or terms. Its
    ''' result is the list type BuildExplicitTableSchemaLookupPromptDelegate takes as
    ''' explicitTables.
    ''' </summary>
    Friend Property ResolveExplicitSchemaLookupTables As Global.System.Func(Of ReportBuilderSchemaCatalog, String, System.Collections.Generic.List(Of ReportBuilderSchemaTableMetadata))
    ''' <summary>
    ''' Turns the whole catalog into candidates. The candidate list is the source for
    ''' ResolveProtectedSchemaFieldMatches and both local match builders below.
    ''' </summary>
    Friend Property BuildSchemaLookupCandidates As Global.System.Func(Of ReportBuilderSchemaCatalog, System.Collections.Generic.List(Of SchemaLookupCandidate))
    Friend Property ShouldResolveProtectedSchemaFields As Global.System.Func(Of String, SchemaLookupRetrievalPlanPayload, Boolean)
    Friend Property BuildSchemaLookupTermsAsync As BuildLookupTermsAsyncDelegate
    Friend Property ResolveProtectedSchemaFieldMatches As Global.System.Func(Of ReportBuilderRequestContext, ReportBuilderSchemaCatalog, System.Collections.Generic.List(Of SchemaLookupCandidate), System.Collections.Generic.List(Of SchemaLookupTerm), String, System.Collections.Generic.List(Of SchemaLookupResolvedMatch))
    Friend Property LogProtectedSchemaFieldResolution As Global.System.Action(Of ReportBuilderRequestContext, ReportBuilderSchemaCatalog, String, System.Collections.Generic.List(Of SchemaLookupCandidate), System.Collections.Generic.List(Of SchemaLookupTerm), System.Collections.Generic.List(Of SchemaLookupResolvedMatch))
    ''' <summary>
    ''' Takes IEnumerable sequences rather than List, so callers can pass filtered query results
    ''' without materializing them first.
    ''' </summary>
    Friend Property CaptureSchemaLookupWorkingContext As Global.System.Action(Of ReportBuilderRequestContext, ReportBuilderSchemaCatalog, System.Collections.Generic.IEnumerable(Of SchemaLookupResolvedMatch), System.Collections.Generic.IEnumerable(Of SchemaLookupTerm), String, Integer)
    Friend Property BuildSchemaLookupResultPrompt As Global.System.Func(Of ReportBuilderRequestContext, String, ReportBuilderSchemaCatalog, Integer, System.Collections.Generic.List(Of SchemaLookupResolvedMatch), String)
    ''' <summary>
    ''' Shares its parameter types with CaptureSchemaLookupWorkingContext but orders the String
    ''' before the sequences, so arguments cannot be passed positionally by copying one call to the
    ''' other.
    ''' </summary>
    Friend Property CaptureMatchedOwnerTableSchemaResultSet As Global.System.Action(Of ReportBuilderRequestContext, ReportBuilderSchemaCatalog, String, System.Collections.Generic.IEnumerable(Of SchemaLookupResolvedMatch), System.Collections.Generic.IEnumerable(Of SchemaLookupTerm), Integer)
    Friend Property BuildMatchedOwnerTableSchemaResultPrompt As Global.System.Func(Of ReportBuilderRequestContext, String, ReportBuilderSchemaCatalog, Integer, System.Collections.Generic.List(Of SchemaLookupResolvedMatch), String)
    Friend Property ShouldIncludeSchemaLookupRelationships As Global.System.Func(Of SchemaLookupRetrievalPlanPayload, Boolean)
    ''' <summary>
    ''' Takes the plan plus a Boolean, so the column decision can depend on a caller-supplied flag
    ''' as well as on the plan.
    ''' </summary>
    Friend Property ShouldIncludeSchemaLookupColumns As Global.System.Func(Of SchemaLookupRetrievalPlanPayload, Boolean, Boolean)
    Friend Property SelectJoinRulesForTables As Global.System.Func(Of String, System.Collections.Generic.List(Of ReportBuilderSchemaTableMetadata), System.Collections.Generic.List(Of KnowledgeJoinRule))
    Friend Property TrimForPrompt As Global.System.Func(Of String, Integer, String)
    ''' <summary>
    ''' Records a table scope on the request context. It pairs with
    ''' CaptureExplicitTableSchemaResultSet, which takes the same table sequence plus an extra
    ''' String.
    ''' </summary>
    Friend Property CaptureSchemaLookupTableScope As Global.System.Action(Of ReportBuilderRequestContext, ReportBuilderSchemaCatalog, System.Collections.Generic.IEnumerable(Of ReportBuilderSchemaTableMetadata), String)
    Friend Property CaptureExplicitTableSchemaResultSet As Global.System.Action(Of ReportBuilderRequestContext, ReportBuilderSchemaCatalog, String, System.Collections.Generic.IEnumerable(Of ReportBuilderSchemaTableMetadata), String)
    Friend Property BuildExplicitTableSchemaLookupPrompt As BuildExplicitTableSchemaLookupPromptDelegate
    Friend Property BuildSchemaTableNameLookupPrompt As Global.System.Func(Of ReportBuilderRequestContext, String, ReportBuilderSchemaCatalog, System.Collections.Generic.List(Of ReportBuilderSchemaTableMetadata), Integer, String)
    ''' <summary>
    ''' Builds one resolved match from one candidate. BuildMultiRequiredSchemaLookupMatches takes a
    ''' candidate list and returns many matches from the same terms and text.
    ''' </summary>
    Friend Property BuildLocalSchemaLookupMatch As Global.System.Func(Of SchemaLookupCandidate, System.Collections.Generic.List(Of SchemaLookupTerm), String, SchemaLookupResolvedMatch)
    Friend Property BuildMultiRequiredSchemaLookupMatches As Global.System.Func(Of System.Collections.Generic.List(Of SchemaLookupCandidate), System.Collections.Generic.List(Of SchemaLookupTerm), String, System.Collections.Generic.List(Of SchemaLookupResolvedMatch))
    ''' <summary>
    ''' The five members from here down to LogCurrentSqlRevisionSchemaSearch form the
    ''' current-SQL-revision group. The predicate gates the search, the request builder forms its
    ''' input, and ShouldAppendCurrentSqlRevisionSchemaMatch filters each match against two strings.
    ''' </summary>
    Friend Property ShouldSearchCurrentSqlRevisionMissingFields As Global.System.Func(Of ReportBuilderRequestContext, String, Boolean)
    Friend Property BuildCurrentSqlRevisionFieldLookupRequest As Global.System.Func(Of ReportBuilderRequestContext, String, String)
    Friend Property ShouldAppendCurrentSqlRevisionSchemaMatch As Global.System.Func(Of SchemaLookupResolvedMatch, String, String, Boolean)
    Friend Property ResolveCurrentSqlForModification As Global.System.Func(Of ReportBuilderRequestContext, String)
    Friend Property LogCurrentSqlRevisionSchemaSearch As LogCurrentSqlRevisionSchemaSearchDelegate
    Friend Property IsExplainSlashCommand As Global.System.Func(Of ReportBuilderRequestContext, Boolean)
    Friend Property HasExplainableReportOrQueryContext As Global.System.Func(Of ReportBuilderRequestContext, Boolean)
    ''' <summary>
    ''' Paired with StorePendingQueryClarification. Both act only on the request context, so the
    ''' pending-clarification state lives there rather than in this object.
    ''' </summary>
    Friend Property ClearPendingQueryClarification As Global.System.Action(Of ReportBuilderRequestContext)
    ''' <summary>
    ''' Wraps an assistant payload into the Microsoft.Extensions.AI ChatResponse that the flow
    ''' returns. BuildSchemaCatalogUnavailableResponse produces the same type for the case with no
    ''' catalog.
    ''' </summary>
    Friend Property BuildContractResponse As Global.System.Func(Of ReportBuilderAssistantPayload, String, ReportBuilderRequestContext, Global.Microsoft.Extensions.AI.ChatResponse)
    Friend Property BuildEffectiveTaskRequest As Global.System.Func(Of ReportBuilderRequestContext, String)
    Friend Property EnsureKnowledgeSelection As Global.System.Action(Of ReportBuilderRequestContext)
    ''' <summary>
    ''' Asynchronous and cancellable, unlike the other result-set builders. It yields a String
    ''' answer rather than a ChatResponse, so callers still need BuildContractResponse or similar to
    ''' reply.
    ''' </summary>
    Friend Property TryBuildSchemaResultSetRefinementAnswerAsync As Global.System.Func(Of ReportBuilderRequestContext, Global.System.Threading.CancellationToken, Global.System.Threading.Tasks.Task(Of String))
    Friend Property ShouldRenderFullSchemaResultSetDirectly As Global.System.Func(Of ReportBuilderRequestContext, Boolean)
    Friend Property BuildFullSchemaResultSetAnswer As Global.System.Func(Of ReportBuilderRequestContext, String)
    Friend Property BuildSchemaCurrentContext As Global.System.Func(Of ReportBuilderRequestContext, String)
    Friend Property BuildSelectionSeed As Global.System.Func(Of ReportBuilderRequestContext, String)
    Friend Property BuildSchemaCatalogUnavailableResponse As Global.System.Func(Of ReportBuilderRequestContext, String, Global.Microsoft.Extensions.AI.ChatResponse)
    Friend Property InvokeAnswerAgentAsync As InvokeAnswerAgentAsyncDelegate
    Friend Property ResolveStageModel As Global.System.Func(Of String, String)
    Friend Property BuildAnswerBootstrap As Global.System.Func(Of Boolean, String)
    Friend Property BuildAnswerInput As Global.System.Func(Of ReportBuilderRequestContext, String, String, Boolean, String)
    Friend Property BuildAnswerSchema As Global.System.Func(Of Global.System.Text.Json.Nodes.JsonObject)
    Friend Property EnsureAnswerPayload As Global.System.Func(Of AnswerAgentPayload, AnswerAgentPayload)
    Friend Property NormalizeSummary As Global.System.Func(Of String, String, String)
    Friend Property PlanAsync As PlanAsyncDelegate
    Friend Property BuildPlannerInput As Global.System.Func(Of ReportBuilderRequestContext, String, String, String)
    Friend Property BuildPlannerSchema As Global.System.Func(Of Global.System.Text.Json.Nodes.JsonObject)
    Friend Property EnsurePlannerPayload As Global.System.Func(Of QueryPlannerAgentPayload, QueryPlannerAgentPayload)
    ''' <summary>
    ''' Extracts retry terms from a planner payload. Their List(Of String) type is the second input
    ''' of BuildPlannerSchemaGapRetryRequest, whose String result can serve as a new request text
    ''' for another planning pass.
    ''' </summary>
    Friend Property ExtractPlannerSchemaGapRetryTerms As Global.System.Func(Of QueryPlannerAgentPayload, System.Collections.Generic.List(Of String))
    Friend Property BuildPlannerSchemaGapRetryRequest As Global.System.Func(Of String, System.Collections.Generic.List(Of String), String)
    ''' <summary>
    ''' Saves four strings on the context for a later turn. ClearPendingQueryClarification is the
    ''' only member here that removes that state.
    ''' </summary>
    Friend Property StorePendingQueryClarification As Global.System.Action(Of ReportBuilderRequestContext, String, String, String, String)

End Class
