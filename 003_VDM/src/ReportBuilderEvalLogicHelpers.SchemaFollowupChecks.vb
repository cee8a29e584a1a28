' Each function is a self-contained evaluation check that returns True only when a report-builder
' service handles one schema-related request in the expected way. Each check builds fresh request
' contexts, model-style intent payloads, in-memory catalogs or callback bags whose lambdas are
' fixed stubs, calls one or more services, and then combines its expectations with AndAlso.
' Nothing is shared between the functions, so they can run in any order. Several services mutate
' the payload they are given, so some checks inspect both the returned result and the payload
' afterwards.
#Disable Warning BC42105
#Disable Warning BC42106
#Disable Warning BC42353
#Disable Warning BC42356
#Disable Warning BC42376
Partial Friend Module ReportBuilderEvalLogicHelpers
    ''' <summary>
    ''' Passes only when a request about an opened report's layout is left as a plain answer, even
    ''' though the payload and callbacks all lean toward treating it as a correction or refinement
    ''' of the prior schema results.
    ''' </summary>
    Private Function SchemaFollowupLayoutInspectionSkipsSchemaOverrides() As Boolean
        Dim request As String = "Inspect the currently open DialerPoolPerformance report's finished layout and identify calculated fields defined within it."
        ' The prior result set is a complete two-column lookup of SQLUser.DIALERPOOL, while the
        ' request names the DialerPoolPerformance report, so the service has a stored schema
        ' result it could wrongly reuse.
        Dim context As New ReportBuilderRequestContext() With {
            .LatestUserMessage = request,
            .EffectiveUserRequest = request,
            .PriorSubstantiveUserMessage = "Show the currently open report context.",
            .WorkingContext = New ReportBuilderWorkingContext() With {
                .LastSchemaResultSet = New ReportBuilderSchemaResultSet() With {
                    .SourceStage = "schema_lookup_explicit_tables",
                    .IsComplete = True,
                    .ReturnedColumnCount = 2,
                    .SearchBasis = "explicit table lookup: SQLUser.DIALERPOOL",
                    .Columns = New List(Of ReportBuilderSchemaResultColumn) From {
                        New ReportBuilderSchemaResultColumn() With {.TableKey = "SQLUser.DIALERPOOL", .ColumnName = "INB_ANSWERED", .DataType = "int"},
                        New ReportBuilderSchemaResultColumn() With {.TableKey = "SQLUser.DIALERPOOL", .ColumnName = "INB_HELD", .DataType = "int"}
                    }
                }
            }
        }
        ' These payload fields are set as if the model had asked to act on prior schema results:
        ' pendingStateTarget points at them, requiresSchemaLookup is True and userCorrectionTarget
        ' is schema_object. Only intent is left as answer.
        Dim payload As New IntentAgentPayload() With {
            .intent = "answer",
            .queryAction = "none",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .pendingStateTarget = "prior_schema_results",
            .requiresSchemaLookup = True,
            .userCorrectionTarget = "schema_object",
            .effectiveUserRequest = request,
            .summary = "User asks to inspect the finished report layout and count calculated fields."
        }
        ' The stubs answer yes wherever they can: the refinement-text check and the
        ' different-explicit-table check always return True, and hint extraction returns the
        ' report name. A False from either normalizer therefore cannot come from these callbacks
        ' declining. ClearPendingUnboundedRunSql is a no-op.
        Dim callbacks As New ReportBuilderSchemaFollowupRoutingCallbacks() With {
            .HasCompleteLastSchemaResultSet = Function(ctx As ReportBuilderRequestContext) ctx?.WorkingContext?.LastSchemaResultSet IsNot Nothing,
            .BuildSchemaResultSetRefinementRequestText = Function(ctx As ReportBuilderRequestContext) If(ctx?.EffectiveUserRequest, ""),
            .RequestTextAsksForExecutableQueryOutput = Function(value As String) False,
            .SchemaResultRequestNamesDifferentExplicitTable = Function(requestText As String, resultSet As ReportBuilderSchemaResultSet) True,
            .ResolveCurrentSqlForModification = Function(ctx As ReportBuilderRequestContext) "",
            .LooksLikeSchemaResultSetRefinementText = Function(value As String) True,
            .ExtractSchemaObjectLookupHints = Function(value As String) New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"DialerPoolPerformance"},
            .NormalizeSummary = Function(primary As String, fallback As String) If(String.IsNullOrWhiteSpace(primary), fallback, primary),
            .ClearPendingUnboundedRunSql = Sub(ctx As ReportBuilderRequestContext, reasonCode As String)
                                           End Sub
        }
        Dim service As New ReportBuilderSchemaFollowupRoutingService(callbacks)

        ' AndAlso short-circuits, so if NormalizeCorrectedSchemaObject returns True, the
        ' refinement normalizer is never called and the check fails. The final intent test still
        ' catches a normalizer that rewrote payload.intent while returning False.
        Return Not service.NormalizeCorrectedSchemaObject(context, payload) AndAlso
            Not service.NormalizeSchemaResultSetRefinement(context, payload) AndAlso
            String.Equals(payload.intent, "answer", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Uses one context for two requests, so any difference between the two answers comes from the
    ''' request text alone. A data-type request must render entries as name plus type in
    ''' parentheses, and a plain listing must render the description placeholder without types.
    ''' </summary>
    Private Function SchemaFullResultDataTypeRequestIncludesTypes() As Boolean
        Dim request As String = "Can you list their data types next to the field name?"
        Dim context As New ReportBuilderRequestContext() With {
            .LatestUserMessage = request,
            .EffectiveUserRequest = request,
            .WorkingContext = New ReportBuilderWorkingContext() With {
                .LastSchemaResultSet = New ReportBuilderSchemaResultSet() With {
                    .SourceStage = "schema_lookup_explicit_tables",
                    .IsComplete = True,
                    .ReturnedColumnCount = 2,
                    .SearchBasis = "explicit table lookup: dbo.Example_Balances",
                    .Columns = New List(Of ReportBuilderSchemaResultColumn) From {New ReportBuilderSchemaResultColumn() With {.TableKey = "dbo.Example_Balances", .ColumnName = "Account_Balance", .DataType = "decimal"}, New ReportBuilderSchemaResultColumn() With {.TableKey = "dbo.Example_Balances", .ColumnName = "ACCOUNT_NUM", .DataType = "int"}}
                }
            }
        }
        ' The callbacks object is created with no members assigned, so BuildFullAnswer is
        ' exercised with whatever defaults that object carries.
        Dim service As New ReportBuilderSchemaResultSetRefinementService(New ReportBuilderSchemaResultSetRefinementCallbacks())
        Dim answer As String = service.BuildFullAnswer(context)

        ' IndexOf below zero means the text is missing. The first pass fails if either typed entry
        ' is absent or if the description placeholder appears at all.
        If answer.IndexOf("`Account_Balance` (decimal)", StringComparison.OrdinalIgnoreCase) < 0 OrElse
            answer.IndexOf("`ACCOUNT_NUM` (int)", StringComparison.OrdinalIgnoreCase) < 0 OrElse
            answer.IndexOf("no description listed in live metadata", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return False
        End If

        ' Only the request text changes here. Both LatestUserMessage and EffectiveUserRequest are
        ' updated, so the service sees the new wording whichever field it reads.
        context.LatestUserMessage = "List all fields in this table."
        context.EffectiveUserRequest = context.LatestUserMessage
        Dim plainAnswer As String = service.BuildFullAnswer(context)
        ' For the plain request, the balance field must appear with the placeholder text and must
        ' not carry its type. For example, "`Account_Balance` - no description listed in live
        ' metadata" passes, and "`Account_Balance` (decimal)" fails.
        Return plainAnswer.IndexOf("`Account_Balance` - no description listed in live metadata", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            plainAnswer.IndexOf("`Account_Balance` (decimal)", StringComparison.OrdinalIgnoreCase) < 0
    End Function

    ''' <summary>
    ''' Checks that full intent normalization turns an answer-intent payload with schema flags into
    ''' a schema turn, with local_schema_lookup_answer_contract as the override reason.
    ''' </summary>
    Private Function SchemaLookupAnswerContractRoutesSchema() As Boolean
        Dim request As String = "what about inside ACMELOG that have status fields?"
        ' The stored result set points at SQLUser.PRIOROBJECT, and ACMELOG appears only in the
        ' latest user message. EffectiveUserRequest is not set on the context.
        Dim context As New ReportBuilderRequestContext() With {
            .LatestUserMessage = request,
            .WorkingContext = New ReportBuilderWorkingContext() With {
                .LastSchemaResultSet = New ReportBuilderSchemaResultSet() With {.SourceStage = "schema_lookup_explicit_tables", .IsComplete = True, .ReturnedColumnCount = 1, .Columns = New List(Of ReportBuilderSchemaResultColumn) From {New ReportBuilderSchemaResultColumn() With {.TableKey = "SQLUser.PRIOROBJECT", .ColumnName = "STATUS_CODE"}}}
            }
        }
        ' effectiveUserRequest is left unset on the payload. The final check needs Normalize to
        ' have filled it with text that contains ACMELOG, and the latest message is the only place
        ' that name appears.
        Dim payload As New IntentAgentPayload() With {
            .intent = "answer",
            .queryAction = "none",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .rejectedQueryFeedbackAction = "none",
            .pendingStateTarget = "prior_schema_results",
            .requiresSchemaLookup = True,
            .userCorrectionTarget = "schema_object",
            .currentSqlEditKind = "none"
        }
        ' The callbacks supply only simple normalizers, so the override decision rests on the
        ' service itself. NormalizeVdmParameterValues always yields an empty list.
        Dim callbacks As New ReportBuilderIntentNormalizationCallbacks() With {
            .NormalizeIntent = Function(ctx As ReportBuilderRequestContext, value As String) As String
                                   ' If(value, "") turns Nothing into an empty string before Trim.
                                   ' For example, Nothing becomes "" and then "answer", and "
                                   ' Schema " becomes "schema".
                                   Dim normalized As String = If(value, "").Trim()
                                   If String.IsNullOrWhiteSpace(normalized) Then
                                       Return "answer"
                                   End If
                                   Return normalized.ToLowerInvariant()
                               End Function,
            .NormalizeEffectiveUserRequest = Function(ctx As ReportBuilderRequestContext, value As String) If(value, "").Trim(),
            .NormalizeVdmParameterValues = Function(values As IEnumerable(Of VdmParameterValuePayload)) New List(Of VdmParameterValuePayload)(),
            .NormalizeSavedExampleMode = Function(value As String) If(value, "").Trim()
        }
        Dim service As New ReportBuilderIntentNormalizationService(callbacks)
        ' Normalize returns a result and also rewrites the payload in place. The checks below read
        ' both.
        Dim result As ReportBuilderIntentNormalizationResult = service.Normalize(context, payload)

        ' A pass needs the intent changed to schema on both the result and the payload,
        ' queryAction still none, and latestTurnDisposition set to schema_question.
        Return String.Equals(result.RoutingOverrideReason, "local_schema_lookup_answer_contract", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(result.ResolvedIntent, "schema", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(payload.intent, "schema", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(payload.queryAction, "none", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(payload.latestTurnDisposition, "schema_question", StringComparison.OrdinalIgnoreCase) AndAlso
            payload.effectiveUserRequest.IndexOf("ACMELOG", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Runs the same latest-turn filter scenario with the model-fallback override feature flag on
    ''' or off, and checks that the outcome matches expectedEnabled.
    ''' </summary>
    Private Function ModelFallbackIntentOverrideSuppressionMatches(expectedEnabled As Boolean) As Boolean
        ' An open report with current SQL, plus a message that reads like a new filter, is the
        ' situation the latest-filter routing callback reacts to.
        Dim context As New ReportBuilderRequestContext() With {
            .LatestUserMessage = "Only show active records.",
            .CurrentOpenedReportSql = "SELECT AccountId, AccountName, IsActive FROM dbo.Account"
        }
        Dim payload As New IntentAgentPayload() With {
            .intent = "answer",
            .queryAction = "none",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .rejectedQueryFeedbackAction = "none",
            .pendingStateTarget = "none",
            .requiresSchemaLookup = False,
            .userCorrectionTarget = "none",
            .currentSqlEditKind = "none",
            .effectiveUserRequest = "Only show active records."
        }
        ' EnableModelFallbackIntentOverrides is the only flag set. The two expected outcomes below
        ' differ only on its value.
        Dim callbacks As New ReportBuilderIntentNormalizationCallbacks() With {
            .FeatureFlags = New ReportBuilderFeatureFlags() With {.EnableModelFallbackIntentOverrides = expectedEnabled},
            .NormalizeLatestTurnFilterRouting = Function(ctx As ReportBuilderRequestContext, candidate As IntentAgentPayload) As Boolean
                                                    candidate.intent = "query"
                                                    candidate.queryAction = "modify_current"
                                                    candidate.openedReportAction = "none"
                                                    candidate.pendingUnboundedAction = "none"
                                                    candidate.userCorrectionTarget = "current_sql"
                                                    candidate.currentSqlEditKind = "add_filter"
                                                    candidate.workflowPath = "modify_current_sql"
                                                    candidate.summary = "Apply the latest active-record filter to current SQL."
                                                    Return True
                                                End Function,
            .NormalizeIntent = Function(ctx As ReportBuilderRequestContext, value As String) As String
                                   Dim normalized As String = If(value, "").Trim()
                                   If String.IsNullOrWhiteSpace(normalized) Then
                                       Return "answer"
                                   End If
                                   Return normalized.ToLowerInvariant()
                               End Function,
            .NormalizeEffectiveUserRequest = Function(ctx As ReportBuilderRequestContext, value As String) If(value, "").Trim(),
            .NormalizeVdmParameterValues = Function(values As IEnumerable(Of VdmParameterValuePayload)) New List(Of VdmParameterValuePayload)(),
            .NormalizeSavedExampleMode = Function(value As String) If(value, "").Trim()
        }
        Dim service As New ReportBuilderIntentNormalizationService(callbacks)
        Dim result As ReportBuilderIntentNormalizationResult = service.Normalize(context, payload)

        ' With the flag on, the override must be recorded with kind ModelFallback and no
        ' suppression code, and the payload must carry the callback's query and modify_current
        ' values.
        If expectedEnabled Then
            Return String.Equals(result.RoutingOverrideReason, "local_latest_filter_override", StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(result.RoutingOverrideKind, ReportBuilderIntentOverrideKind.ModelFallback.ToString(), StringComparison.OrdinalIgnoreCase) AndAlso
                String.IsNullOrWhiteSpace(result.SuppressedModelFallbackReasonCode) AndAlso
                String.Equals(result.ResolvedIntent, "query", StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(payload.intent, "query", StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(payload.queryAction, "modify_current", StringComparison.OrdinalIgnoreCase)
        End If

        ' With the flag off, no override reason may be set and the would-be reason must appear as
        ' SuppressedModelFallbackReasonCode. The payload must also still read answer, none and
        ' none, so the callback's in-place edits must not survive in the payload.
        Return String.IsNullOrWhiteSpace(result.RoutingOverrideReason) AndAlso
            String.Equals(result.SuppressedModelFallbackReasonCode, "local_latest_filter_override", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(result.ResolvedIntent, "answer", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(payload.intent, "answer", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(payload.queryAction, "none", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(payload.currentSqlEditKind, "none", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Combines hint extraction, catalog resolution and result-set refinement for one request that
    ''' names a table and also narrows its fields to the status-related ones.
    ''' </summary>
    Private Function SchemaGenericObjectHintAndModifierFieldFilter() As Boolean
        Dim request As String = "what about inside ACMELOG that have status fields?"
        ' The same three constructor arguments are used by every resolution service in this
        ' module.
        Dim resolutionService As New ReportBuilderSchemaLookupResolutionService(20, 20, 250)
        Dim objectHints As HashSet(Of String) = resolutionService.ExtractObjectLookupHints(request)
        ' The catalog exists only in memory and holds a single table. Its normalized keys are
        ' written out literally here rather than produced by the metadata helpers.
        Dim catalog As New ReportBuilderSchemaCatalog() With {
            .ConnectionName = "EvalSchemaObjectHints",
            .ProviderKind = "generic-sql",
            .SchemaFingerprint = "schema-object-hint-eval-v1"
        }
        catalog.Tables.Add(New ReportBuilderSchemaTableMetadata() With {
            .Key = "SQLUser.ACMELOG",
            .NormalizedKey = "SQLUSERACMELOG",
            .NormalizedTailKey = "ACMELOG",
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                New ReportBuilderSchemaColumnMetadata() With {.TableKey = "SQLUser.ACMELOG", .Name = "STATUS_CODE", .DataType = "varchar"},
                New ReportBuilderSchemaColumnMetadata() With {.TableKey = "SQLUser.ACMELOG", .Name = "CREATED_AT", .DataType = "timestamp"}
            }
        })
        ' Resolution runs against the request text directly, with Nothing for the third argument
        ' and True for the fourth.
        Dim objectMatches As List(Of SchemaLookupObjectMatch) = resolutionService.ResolveObjectMatches(catalog, request, Nothing, True)
        Dim context As New ReportBuilderRequestContext() With {
            .LatestUserMessage = request,
            .EffectiveUserRequest = request,
            .WorkingContext = New ReportBuilderWorkingContext() With {
                .LastSchemaResultSet = New ReportBuilderSchemaResultSet() With {
                    .SourceStage = "schema_lookup_explicit_tables",
                    .IsComplete = True,
                    .ReturnedColumnCount = 2,
                    .SearchBasis = "explicit table lookup: SQLUser.ACMELOG",
                    .Columns = New List(Of ReportBuilderSchemaResultColumn) From {New ReportBuilderSchemaResultColumn() With {.TableKey = "SQLUser.ACMELOG", .ColumnName = "STATUS_CODE", .DataType = "varchar"}, New ReportBuilderSchemaResultColumn() With {.TableKey = "SQLUser.ACMELOG", .ColumnName = "CREATED_AT", .DataType = "timestamp"}}
                }
            }
        }
        ' Each refinement callback forwards to a shared method on
        ' ReportBuilderSchemaLookupMatchingService, so the refinement service uses the real
        ' tokenizing, stop-word and text-profile logic instead of stubs.
        Dim callbacks As New ReportBuilderSchemaResultSetRefinementCallbacks() With {
            .NormalizeSchemaLookupMatchScope = Function(value As String) ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchScope(value),
            .ExtractSchemaTextTokens = Function(value As String) ReportBuilderSchemaLookupMatchingService.ExtractSchemaTextTokens(value),
            .NormalizeSchemaLookupSeparatorless = Function(value As String) ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupSeparatorless(value),
            .IsSchemaLookupStopWord = Function(value As String) ReportBuilderSchemaLookupMatchingService.IsSchemaLookupStopWord(value),
            .BuildSchemaLookupTextProfile = Function(value As String) ReportBuilderSchemaLookupMatchingService.BuildSchemaLookupTextProfile(value)
        }
        Dim service As New ReportBuilderSchemaResultSetRefinementService(callbacks)

        ' Count = 1 is tested before objectMatches(0), so AndAlso prevents an index error when
        ' nothing matched. Beyond the object match, "that have status fields" must count as a
        ' filter on the field set, and the result must not be rendered as the full list.
        Return objectHints.Contains("ACMELOG") AndAlso objectMatches.Count = 1 AndAlso String.Equals(objectMatches(0).Table.Key, "SQLUser.ACMELOG", StringComparison.OrdinalIgnoreCase) AndAlso service.RequestFiltersFieldSet(request) AndAlso Not service.ShouldRenderFullDirectly(context)
    End Function

    ''' <summary>
    ''' Lists of uppercase or mixed-case field codes must stay field lookups: no object hints, no
    ''' forced object lookup, and any table-name plan rewritten into a column concept search. A
    ''' mixed-case name with underscores in a question about tables must still force object lookup.
    ''' </summary>
    Private Function SchemaFieldCodeLocationRequestStaysFieldLookup() As Boolean
        Dim request As String = "Please pull all the sql table and field names for these field codes DBCLACCT DBACCT DBLSTDTI DSLPYDTI DSDISP DSINIBAL DBBAL DBCITY DBSTATE DBZIP DBRPHONE DBPPHONE"
        Dim locationRequest As String = "Are these in my database? DBCLACCT DBACCT DBLSTDTI DSLPYDTI DSDISP DSINIBAL DBBAL DBCITY DBSTATE DBZIP DBRPHONE DBPPHONE"
        Dim lowercaseLocationRequest As String = "Are these in my database? dbclacct DbAcct dbLstDti dbrPhone"
        Dim likelyTableRequest As String = "Are these tables in my database? Dbtr_Clnt_Generl_Inf"
        Dim resolutionService As New ReportBuilderSchemaLookupResolutionService(20, 20, 250)
        Dim requestHints As HashSet(Of String) = resolutionService.ExtractObjectLookupHints(request)
        Dim locationRequestHints As HashSet(Of String) = resolutionService.ExtractObjectLookupHints(locationRequest)
        Dim lowercaseLocationHints As HashSet(Of String) = resolutionService.ExtractObjectLookupHints(lowercaseLocationRequest)
        ' These plans are shaped like a model that misread the codes as table names: table_columns
        ' mode, table_names result kind, and neither columns nor relationships included.
        Dim accountPayload As New SchemaLookupRetrievalPlanPayload() With {
            .retrievalMode = "table_columns",
            .requestedResultKind = "table_names",
            .tableNames = New List(Of String)() From {"DBCLACCT", "DBRPHONE"},
            .includeColumns = False,
            .includeRelationships = False
        }
        Dim lowercasePayload As New SchemaLookupRetrievalPlanPayload() With {
            .retrievalMode = "table_columns",
            .requestedResultKind = "table_names",
            .tableNames = New List(Of String)() From {"dbclacct", "dbrPhone"},
            .includeColumns = False,
            .includeRelationships = False
        }
        ' This plan carries a single name with underscores and mixed case. It is the one case
        ' where the table name is expected to survive.
        Dim mixedCaseTablePayload As New SchemaLookupRetrievalPlanPayload() With {
            .retrievalMode = "table_columns",
            .requestedResultKind = "table_names",
            .tableNames = New List(Of String)() From {"Dbtr_Clnt_Generl_Inf"},
            .includeColumns = False,
            .includeRelationships = False
        }
        ' The first two variables hold the negated result, so they are True when object lookup is
        ' not forced, whatever their names suggest.
        Dim objectLookupForced As Boolean = Not resolutionService.ShouldForceObjectLookup(locationRequest, accountPayload, True)
        Dim lowercaseLocationForced As Boolean = Not resolutionService.ShouldForceObjectLookup(lowercaseLocationRequest, lowercasePayload, True)
        Dim likelyTableForced As Boolean = resolutionService.ShouldForceObjectLookup(likelyTableRequest, mixedCaseTablePayload, True)

        ' NormalizeRetrievalPlan changes the payloads in place. It runs only after the force
        ' checks, so those checks see the plans as originally built, with their tableNames still
        ' filled.
        ReportBuilderSchemaLookupPromptService.NormalizeRetrievalPlan(accountPayload, locationRequest, True)
        ReportBuilderSchemaLookupPromptService.NormalizeRetrievalPlan(lowercasePayload, lowercaseLocationRequest, True)
        ReportBuilderSchemaLookupPromptService.NormalizeRetrievalPlan(mixedCaseTablePayload, likelyTableRequest, True)

        ' With no plan, none of the three code requests may force object lookup. The lowercase
        ' hints are checked using the request's own spellings.
        Return Not resolutionService.ShouldForceObjectLookup(request, Nothing, True) AndAlso
            Not resolutionService.ShouldForceObjectLookup(locationRequest, Nothing, True) AndAlso
            Not resolutionService.ShouldForceObjectLookup(lowercaseLocationRequest, Nothing, True) AndAlso
            Not requestHints.Contains("DBCLACCT") AndAlso
            Not requestHints.Contains("DBRPHONE") AndAlso
            Not locationRequestHints.Contains("DBCLACCT") AndAlso
            Not locationRequestHints.Contains("DBRPHONE") AndAlso
            Not lowercaseLocationHints.Contains("dbclacct") AndAlso
            Not lowercaseLocationHints.Contains("dbrPhone") AndAlso
            objectLookupForced AndAlso
            lowercaseLocationForced AndAlso
            likelyTableForced AndAlso
            String.Equals(accountPayload.retrievalMode, "concept", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(accountPayload.requestedResultKind, "columns", StringComparison.OrdinalIgnoreCase) AndAlso
            accountPayload.includeColumns AndAlso
            Not accountPayload.includeRelationships AndAlso
            accountPayload.tableNames.Count = 0 AndAlso
            String.Equals(lowercasePayload.retrievalMode, "concept", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(lowercasePayload.requestedResultKind, "columns", StringComparison.OrdinalIgnoreCase) AndAlso
            lowercasePayload.includeColumns AndAlso
            Not lowercasePayload.includeRelationships AndAlso
            lowercasePayload.tableNames.Count = 0 AndAlso
            mixedCaseTablePayload.tableNames.Count = 1
    End Function

    ''' <summary>
    ''' Passes when a natural phrase such as "that customer balances table" produces the hint
    ''' "customer balances", forces object lookup with no plan, and resolves to the table whose
    ''' stored name abbreviates the words.
    ''' </summary>
    Private Function SchemaNaturalObjectFieldListingPrefersObject() As Boolean
        Dim request As String = "What's inside of that customer balances table? Can you list the fields with their descriptions?"
        Dim resolutionService As New ReportBuilderSchemaLookupResolutionService(20, 20, 250)
        Dim objectHints As HashSet(Of String) = resolutionService.ExtractObjectLookupHints(request)
        Dim catalog As New ReportBuilderSchemaCatalog() With {
            .ConnectionName = "EvalNaturalObjectListing",
            .ProviderKind = "generic-sql",
            .SchemaFingerprint = "schema-natural-object-listing-v1"
        }
        ' Here the keys are built with the metadata helpers, so the check follows whatever
        ' normalized forms those helpers produce.
        catalog.Tables.Add(New ReportBuilderSchemaTableMetadata() With {
            .Key = "dbo.Cstmr_Balances",
            .NormalizedKey = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier("dbo.Cstmr_Balances"),
            .NormalizedTailKey = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken("Cstmr_Balances"),
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata)() From {
                New ReportBuilderSchemaColumnMetadata() With {.TableKey = "dbo.Cstmr_Balances", .Name = "Account_Balance", .DataType = "decimal"}
            }
        })
        ' This second table also starts with Customer but has no balance wording. It exists so
        ' that a match on the first word alone would return two tables and fail the Count = 1
        ' test.
        catalog.Tables.Add(New ReportBuilderSchemaTableMetadata() With {
            .Key = "dbo.Customer_General_Info",
            .NormalizedKey = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier("dbo.Customer_General_Info"),
            .NormalizedTailKey = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken("Customer_General_Info"),
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata)() From {
                New ReportBuilderSchemaColumnMetadata() With {.TableKey = "dbo.Customer_General_Info", .Name = "Customer_Name", .DataType = "varchar"}
            }
        })

        Dim objectMatches As List(Of SchemaLookupObjectMatch) = resolutionService.ResolveObjectMatches(catalog, request, Nothing, True)
        ' The count is checked before objectMatches(0) is indexed, so an empty match list ends the
        ' check without an error.
        Return objectHints.Contains("customer balances") AndAlso
            resolutionService.ShouldForceObjectLookup(request, Nothing, True) AndAlso
            objectMatches.Count = 1 AndAlso
            String.Equals(objectMatches(0).Table.Key, "dbo.Cstmr_Balances", StringComparison.OrdinalIgnoreCase)
    End Function

End Module
