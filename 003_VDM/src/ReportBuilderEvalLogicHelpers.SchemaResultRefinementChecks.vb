' Evaluation checks for schema lookup, plan normalization, and result-set refinement routing. Each
' function builds its own small in-memory fixture (schema catalog, lookup terms, retrieval plan
' payload or request context), calls one or two service methods, and returns True or "PASS" only
' when every expected outcome holds. The functions share no state, and each constructs its own
' services with default or partially wired callbacks. Several checks normalize a plan or term list
' first and then feed that result to a resolution service, so the normalize-then-resolve order
' inside them matters.
Partial Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Returns "PASS" when each legacy identifier resolves to exactly its own candidate and neither
    ''' distractor table is matched; otherwise it returns a diagnostic string describing the
    ''' mismatch.
    ''' </summary>
    Private Function GenericSchemaDescriptionIdentifierMappingResult() As String
        ' Each triple is identifier, table, column. The identifier appears nowhere in the column
        ' name, so a correct match can only come from the candidate description.
        Dim candidates As New List(Of System.Tuple(Of String, String, String)) From {
            Tuple.Create("DBCLACCT", "app.Account", "ClientAccountNumber"),
            Tuple.Create("DBLSTDTI", "app.Account", "ListedAt"),
            Tuple.Create("DSLPYDTI", "app.Status", "LastPaymentAt"),
            Tuple.Create("DSDISP", "app.Status", "DispositionCode"),
            Tuple.Create("DSINIBAL", "app.Balance", "InitialBalance"),
            Tuple.Create("DBBAL", "app.Balance", "CurrentBalance"),
            Tuple.Create("DBCITY", "app.Contact", "City"),
            Tuple.Create("DBSTATE", "app.Contact", "StateCode"),
            Tuple.Create("DBZIP", "app.Contact", "PostalCode"),
            Tuple.Create("DBRPHONE", "app.Contact", "PrimaryPhone"),
            Tuple.Create("DBPPHONE", "app.Contact", "SecondaryPhone")
        }
        ' Every description embeds its identifier, e.g. "Legacy metadata identifier DBBAL" for
        ' app.Balance.CurrentBalance, making the description the only text that links a term to
        ' its column.
        Dim schemaCandidates = candidates.Select(Function(definition) New SchemaLookupCandidate() With {
            .TableName = definition.Item2,
            .ColumnName = definition.Item3,
            .DataType = "varchar",
            .Description = $"Legacy metadata identifier {definition.Item1}"
        }).ToList()
        ' Distractor whose description contains none of the identifiers; any match landing here
        ' counts as a failure.
        schemaCandidates.Add(New SchemaLookupCandidate() With {
            .TableName = "app.FACSFields",
            .ColumnName = "UnrelatedField",
            .DataType = "varchar",
            .Description = "Unrelated metadata"
        })
        ' Distractor whose description token STDSDISP contains DSDISP as a substring, so
        ' substring-style matching would wrongly pull this column in for the DSDISP term.
        schemaCandidates.Add(New SchemaLookupCandidate() With {
            .TableName = "app.LegacyStatement",
            .ColumnName = "DispositionArchive",
            .DataType = "varchar",
            .Description = "Legacy metadata identifier STDSDISP"
        })
        ' One required term per identifier, with scope "any" and the identifier as its only
        ' variant, so the eleven terms line up one-to-one with the eleven real candidates.
        Dim terms = candidates.Select(Function(definition) New SchemaLookupTerm() With {
            .Term = definition.Item1,
            .Variants = New List(Of String) From {definition.Item1},
            .MatchScope = "any",
            .Required = True
        }).ToList()
        Dim schema As New ReportBuilderSchemaCatalog() With {
            .ConnectionName = "GenericLegacyProfile",
            .SchemaFingerprint = "generic-description-identifier-mapping-v1"
        }
        Dim matches = New ReportBuilderProtectedSchemaFieldResolutionService(
            New ReportBuilderProtectedSchemaFieldResolutionCallbacks(), 50
        ).ResolveProtectedSchemaFieldMatches(New ReportBuilderRequestContext() With {.ConnectionName = ""}, schema,
                                             schemaCandidates, terms,
                                             "Map these legacy field identifiers to their SQL table and field names.")
        ' With eleven terms, exactly eleven matches are expected. On any other count, every match
        ' is dumped as table.column:term:source; for example, twelve matches would point to a
        ' distractor or a duplicate hit.
        If matches.Count <> candidates.Count Then
            Return $"match-count={matches.Count}; matches={String.Join(";", matches.Select(Function(match) $"{match.Candidate?.TableName}.{match.Candidate?.ColumnName}:{match.MatchedTerm}:{match.Source}"))}"
        End If

        ' Identifiers that no match reports as its MatchedTerm, compared case-insensitively.
        Dim missing = candidates.
            Where(Function(definition) matches.All(Function(match) Not String.Equals(match.MatchedTerm, definition.Item1, StringComparison.OrdinalIgnoreCase))).
            Select(Function(definition) definition.Item1).
            ToList()
        ' Matches whose candidate sits in either distractor table; null candidates compare as not
        ' equal and are ignored.
        Dim distractorMatches = matches.
            Where(Function(match) String.Equals(match.Candidate?.TableName, "app.FACSFields", StringComparison.OrdinalIgnoreCase) OrElse
                                  String.Equals(match.Candidate?.TableName, "app.LegacyStatement", StringComparison.OrdinalIgnoreCase)).
            Select(Function(match) $"{match.Candidate?.TableName}.{match.Candidate?.ColumnName}").
            ToList()
        ' An equal count can still hide a swap, such as one missing identifier plus one distractor
        ' hit giving eleven, so both lists are checked after the count.
        If missing.Count > 0 OrElse distractorMatches.Count > 0 Then
            Return $"missing={String.Join(",", missing)}; distractors={String.Join(",", distractorMatches)}"
        End If

        Return "PASS"
    End Function

    ''' <summary>
    ''' Checks scope gating of the column index. table_name scope must skip it while column_name
    ''' uses it. partial_normalized_column hits are allowed for column_name and any but not for
    ''' description, and description_token hits are allowed for description.
    ''' </summary>
    Private Function ProtectedSchemaTableNameLookupSkipsColumnIndex() As Boolean
        Return Not ReportBuilderProtectedSchemaFieldResolutionService.ShouldSearchSchemaColumnIndexForScope("table_name") AndAlso
               ReportBuilderProtectedSchemaFieldResolutionService.ShouldSearchSchemaColumnIndexForScope("column_name") AndAlso
               ReportBuilderProtectedSchemaFieldResolutionService.SchemaColumnIndexMatchAllowedForScope(
                   "column_name",
                   "partial_normalized_column") AndAlso
               Not ReportBuilderProtectedSchemaFieldResolutionService.SchemaColumnIndexMatchAllowedForScope(
                   "description",
                   "partial_normalized_column") AndAlso
               ReportBuilderProtectedSchemaFieldResolutionService.SchemaColumnIndexMatchAllowedForScope(
                   "description",
                   "description_token") AndAlso
               ReportBuilderProtectedSchemaFieldResolutionService.SchemaColumnIndexMatchAllowedForScope(
                   "any",
                   "partial_normalized_column")
    End Function

    ''' <summary>
    ''' Checks that a table_names plan survives normalization and that resolution returns only
    ''' tables whose own names contain DBTR.
    ''' </summary>
    Private Function SchemaTableNameResultKindResolvesTableNames() As Boolean
        Dim payload As New SchemaLookupRetrievalPlanPayload() With {
            .retrievalMode = "concept",
            .requestedResultKind = "table_names",
            .includeColumns = True,
            .includeRelationships = False,
            .summary = "Find table names containing DBTR."
        }
        ' The plan is normalized with empty request text and True; if it no longer requests
        ' table-name results afterward, the check fails before any schema is built.
        ReportBuilderSchemaLookupPromptService.NormalizeRetrievalPlan(payload, "", True)
        If Not ReportBuilderSchemaLookupResolutionService.RequestsTableNameResults(payload) Then
            Return False
        End If

        Dim schema As New ReportBuilderSchemaCatalog() With {
            .ConnectionName = "EvalSchemaTableNames",
            .SchemaFingerprint = "schema-table-name-eval-v1"
        }
        ' Builds twelve tables named dbo.SQLUser_Dbtr_Test_01 through _12. The 00 format zero-pads
        ' the index, e.g. 7 becomes "07", and the normalized keys come from the same helpers the
        ' lookup uses.
        For tableIndex = 1 To 12
            Dim tableKey = $"dbo.SQLUser_Dbtr_Test_{tableIndex:00}"
            schema.Tables.Add(New ReportBuilderSchemaTableMetadata() With {
                .Key = tableKey,
                .NormalizedKey = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(tableKey),
                .NormalizedTailKey = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken($"SQLUser_Dbtr_Test_{tableIndex:00}"),
                .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                    New ReportBuilderSchemaColumnMetadata() With {
                        .TableKey = tableKey,
                        .Name = "ACCOUNT_NUM",
                        .DataType = "int"
                    }
                }
            })
        Next
        ' Distractor whose table name lacks DBTR but whose column Non_Dbtr_Pay_Rt contains it. A
        ' table-name lookup must not return it through the column. Its normalized keys are written
        ' by hand as uppercase text without separators.
        schema.Tables.Add(New ReportBuilderSchemaTableMetadata() With {
            .Key = "dbo.SQLUser_UU_Collection_Supervisor",
            .NormalizedKey = "DBOSQLUSERUUCOLLECTIONSUPERVISOR",
            .NormalizedTailKey = "SQLUSERUUCOLLECTIONSUPERVISOR",
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                New ReportBuilderSchemaColumnMetadata() With {
                    .TableKey = "dbo.SQLUser_UU_Collection_Supervisor",
                    .Name = "Non_Dbtr_Pay_Rt",
                    .DataType = "nvarchar"
                }
            }
        })

        Dim terms = New List(Of SchemaLookupTerm) From {
            New SchemaLookupTerm() With {
                .Term = "DBTR",
                .Variants = New List(Of String) From {"DBTR"},
                .MatchScope = "any",
                .Required = True
            }
        }
        Dim resolutionService = New ReportBuilderSchemaLookupResolutionService(8, 20, 20)
        Dim resolved = resolutionService.ResolveTermTables(schema, terms)
        ' Counting and resolving must both yield 12, every returned key must contain Dbtr, and the
        ' supervisor table must be absent.
        Return resolutionService.CountTermTables(schema, terms) = 12 AndAlso
               resolved.Count = 12 AndAlso
               resolved.All(Function(table) table.Key.IndexOf("Dbtr", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso
               Not resolved.Any(Function(table) String.Equals(table.Key, "dbo.SQLUser_UU_Collection_Supervisor", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Checks that plan normalization turns table_owners into table_names with columns off for a
    ''' plain "what tables contain dial" request, but keeps table_owners and includeColumns when the
    ''' request mentions columns.
    ''' </summary>
    Private Function SchemaTableOwnerPlanCoercesPlainTableSearch() As Boolean
        Dim payload As New SchemaLookupRetrievalPlanPayload() With {
            .retrievalMode = "concept",
            .requestedResultKind = "table_owners",
            .includeColumns = True,
            .includeRelationships = False,
            .summary = "Planner drift: treated a plain table search as table owners."
        }
        ' Normalization mutates the payload in place; the assertions below read its fields
        ' afterward.
        ReportBuilderSchemaLookupPromptService.NormalizeRetrievalPlan(payload, "what tables contain dial in", True)
        Dim columnScopedPayload As New SchemaLookupRetrievalPlanPayload() With {
            .retrievalMode = "concept",
            .requestedResultKind = "table_owners",
            .includeColumns = True,
            .includeRelationships = False,
            .summary = "Tables with columns containing dial."
        }
        ReportBuilderSchemaLookupPromptService.NormalizeRetrievalPlan(
            columnScopedPayload,
            "what tables have columns containing dial",
            True)
        ' Both payloads start the same apart from the summary, so the different outcomes must come
        ' from the request text passed to normalization.
        Return String.Equals(payload.requestedResultKind, "table_names", StringComparison.OrdinalIgnoreCase) AndAlso
               Not payload.includeColumns AndAlso
               String.Equals(columnScopedPayload.requestedResultKind, "table_owners", StringComparison.OrdinalIgnoreCase) AndAlso
               columnScopedPayload.includeColumns
    End Function

    ''' <summary>
    ''' Checks that a "check the whole schema" prompt counts as broadening and not as refinement,
    ''' while an "only fields … from the prior result set" prompt counts as the reverse. Each prompt
    ''' must be classified exactly one way.
    ''' </summary>
    Private Function SchemaResultRefinementBroadeningBypassesPriorSet() As Boolean
        Dim service As New ReportBuilderSchemaResultSetRefinementService(
            New ReportBuilderSchemaResultSetRefinementCallbacks())
        Dim broadeningPrompt =
            "nothing else with call inside the table or fields? check the whole schema for any additional tables or fields containing ""call"""
        Dim refinementPrompt = "only fields containing dial from the prior result set"
        Return service.RequestBroadensBeyondPriorResultSet(broadeningPrompt) AndAlso
               Not service.LooksLikeRefinementText(broadeningPrompt) AndAlso
               Not service.RequestBroadensBeyondPriorResultSet(refinementPrompt) AndAlso
               service.LooksLikeRefinementText(refinementPrompt)
    End Function

    ''' <summary>
    ''' Same split for a table search: "what tables contain dbtr" must target schema objects rather
    ''' than prior fields and must not read as refinement, while the "only fields" prompt reads as
    ''' refinement.
    ''' </summary>
    Private Function SchemaResultRefinementTableSearchBypassesPriorSet() As Boolean
        Dim service As New ReportBuilderSchemaResultSetRefinementService(
            New ReportBuilderSchemaResultSetRefinementCallbacks())
        Dim tableSearchPrompt = "what tables contain dbtr in the /schema"
        Dim refinementPrompt = "only fields containing date from the prior result set"
        Return service.RequestTargetsSchemaObjectsInsteadOfPriorFields(tableSearchPrompt) AndAlso
               Not service.LooksLikeRefinementText(tableSearchPrompt) AndAlso
               Not service.RequestTargetsSchemaObjectsInsteadOfPriorFields(refinementPrompt) AndAlso
               service.LooksLikeRefinementText(refinementPrompt)
    End Function

    ''' <summary>
    ''' Checks that a question about a report layout's calculated fields is not answered from the
    ''' prior schema result set, even though that set is complete and covers the table the prompt
    ''' names.
    ''' </summary>
    Private Function SchemaResultRefinementLayoutRequestBypassesPriorSet() As Boolean
        Dim prompt = "List all calculated fields in the finished report layout for DialerPoolPerformance and show the InboundRPCs expression."
        ' The context carries a complete two-column result set from SQLUser.DIALERPOOL, so the
        ' prior set looks reusable unless the layout wording is recognized.
        Dim requestContext As New ReportBuilderRequestContext() With {
            .LatestUserMessage = prompt,
            .EffectiveUserRequest = prompt,
            .WorkingContext = New ReportBuilderWorkingContext() With {
                .LastSchemaResultSet = New ReportBuilderSchemaResultSet() With {
                    .SourceStage = "schema_lookup_explicit_tables",
                    .IsComplete = True,
                    .ReturnedColumnCount = 2,
                    .SearchBasis = "explicit table lookup: SQLUser.DIALERPOOL",
                    .Columns = New List(Of ReportBuilderSchemaResultColumn) From {
                        New ReportBuilderSchemaResultColumn() With {
                            .TableKey = "SQLUser.DIALERPOOL",
                            .ColumnName = "INB_ANSWERED",
                            .DataType = "int"
                        },
                        New ReportBuilderSchemaResultColumn() With {
                            .TableKey = "SQLUser.DIALERPOOL",
                            .ColumnName = "INB_HELD",
                            .DataType = "int"
                        }
                    }
                }
            }
        }
        Dim refinementService As New ReportBuilderSchemaResultSetRefinementService(
            New ReportBuilderSchemaResultSetRefinementCallbacks())
        ' The prompt must be seen as a layout request, not as refinement or schema-object search,
        ' and the prior set must not be rendered directly.
        Return refinementService.RequestTargetsReportLayoutSurface(prompt) AndAlso
               Not refinementService.LooksLikeRefinementText(prompt) AndAlso
               Not refinementService.RequestTargetsSchemaObjectsInsteadOfPriorFields(prompt) AndAlso
               Not refinementService.ShouldRenderFullDirectly(requestContext)
    End Function

    ''' <summary>
    ''' Checks that a bare "check the whole schema" follow-up keeps DBTR from the prior turn as its
    ''' target instead of terms derived literally from the latest message.
    ''' </summary>
    Private Function SchemaTableNameBroadeningPreservesPriorTarget() As Boolean
        Dim requestContext As New ReportBuilderRequestContext() With {
            .ConnectionName = "EvalSchemaTableNames",
            .LatestUserMessage = "check the whole schema",
            .EffectiveUserRequest = "check the whole schema",
            .PriorSubstantiveUserMessage = "what tables contain dbtr in the /schema",
            .PriorAssistantMessage = "No fields in the prior schema result set matched DBTR."
        }
        Dim payload As New SchemaLookupRetrievalPlanPayload() With {
            .retrievalMode = "concept",
            .requestedResultKind = "table_names",
            .includeColumns = False,
            .includeRelationships = False,
            .summary = "The latest request asks to check the whole schema for table names containing the term DBTR."
        }
        ' Terms as if resolved from the latest message alone: DATABASE and an optional ALL.
        ' Neither relates to DBTR.
        Dim resolvedTerms = New List(Of SchemaLookupTerm) From {
            New SchemaLookupTerm() With {
                .Term = "DATABASE",
                .Variants = New List(Of String) From {"DATABASE", "DATAMODEL", "DATA", "MODEL"},
                .MatchScope = "any",
                .Required = True
            },
            New SchemaLookupTerm() With {
                .Term = "ALL",
                .Variants = New List(Of String) From {"ALL", "ENTIRE", "ALLOBJECTS", "OBJECTS", "FULL"},
                .MatchScope = "table_name",
                .Required = False
            }
        }
        ' Normalization receives the context, latest message, plan and resolved terms, and is
        ' expected to replace them with a single DBTR term.
        Dim focusedTerms = ReportBuilderSchemaLookupFlowService.NormalizeTableNameLookupTerms(
            requestContext,
            requestContext.LatestUserMessage,
            payload,
            resolvedTerms)
        ' The result passes only as exactly one required DBTR term scoped to table_name; any other
        ' shape fails.
        If focusedTerms.Count <> 1 OrElse
           Not String.Equals(focusedTerms(0).Term, "DBTR", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(focusedTerms(0).MatchScope, "table_name", StringComparison.OrdinalIgnoreCase) OrElse
           Not focusedTerms(0).Required Then
            Return False
        End If

        ' Two tables: one whose name contains Dbtr, and DataTypeTest, whose key contains DATA and
        ' would match the DATA variant if the original terms leaked through.
        Dim schema As New ReportBuilderSchemaCatalog() With {
            .ConnectionName = "EvalSchemaTableNames",
            .SchemaFingerprint = "schema-table-name-prior-focus-eval-v1"
        }
        schema.Tables.Add(New ReportBuilderSchemaTableMetadata() With {
            .Key = "dbo.SQLUser_Dbtr_General_Inf",
            .NormalizedKey = "DBOSQLUSERDBTRGENERALINF",
            .NormalizedTailKey = "SQLUSERDBTRGENERALINF",
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata)()
        })
        schema.Tables.Add(New ReportBuilderSchemaTableMetadata() With {
            .Key = "dbo.DataTypeTest",
            .NormalizedKey = "DBODATATYPETEST",
            .NormalizedTailKey = "DATATYPETEST",
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata)()
        })

        Dim schemaResolutionService As New ReportBuilderSchemaLookupResolutionService(20, 20, 250)
        Dim matchedTables = schemaResolutionService.ResolveTermTables(schema, focusedTerms)
        ' Exactly one table, the Dbtr one, must be returned.
        Return matchedTables.Count = 1 AndAlso
               String.Equals(matchedTables(0).Key, "dbo.SQLUser_Dbtr_General_Inf", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Checks that rewriting a request onto a corrected object name keeps the quoted "name" filter,
    ''' and that the refinement service then filters instead of rendering the whole prior set.
    ''' </summary>
    Private Function SchemaCorrectedObjectPreservesFieldFilter() As Boolean
        Const prompt = "give me all the fields in SQLUser_Clnt_General that contain ""name"""
        ' Built from the corrected key and the original prompt. The result must still contain both
        ' the table name and the quoted filter text.
        Dim effectiveRequest = ReportBuilderSchemaFollowupRoutingService.BuildCorrectedSchemaObjectEffectiveRequest(
            "dbo.SQLUser_Clnt_General",
            prompt)
        If effectiveRequest.IndexOf("SQLUser_Clnt_General", StringComparison.OrdinalIgnoreCase) < 0 OrElse
           effectiveRequest.IndexOf("contain ""name""", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return False
        End If

        ' The prior set has three columns. CLIENT_NAME and Contact_Name contain "name" but City
        ' does not, so rendering the full set directly would wrongly include City.
        Dim requestContext As New ReportBuilderRequestContext() With {
            .LatestUserMessage = prompt,
            .EffectiveUserRequest = effectiveRequest,
            .WorkingContext = New ReportBuilderWorkingContext() With {
                .LastSchemaResultSet = New ReportBuilderSchemaResultSet() With {
                    .SourceStage = "schema_lookup_explicit_tables",
                    .IsComplete = True,
                    .ReturnedColumnCount = 3,
                    .SearchBasis = "explicit table lookup: dbo.SQLUser_Clnt_General",
                    .Columns = New List(Of ReportBuilderSchemaResultColumn) From {
                        New ReportBuilderSchemaResultColumn() With {
                            .TableKey = "dbo.SQLUser_Clnt_General",
                            .ColumnName = "CLIENT_NAME",
                            .DataType = "varchar"
                        },
                        New ReportBuilderSchemaResultColumn() With {
                            .TableKey = "dbo.SQLUser_Clnt_General",
                            .ColumnName = "Contact_Name",
                            .DataType = "varchar"
                        },
                        New ReportBuilderSchemaResultColumn() With {
                            .TableKey = "dbo.SQLUser_Clnt_General",
                            .ColumnName = "City",
                            .DataType = "varchar"
                        }
                    }
                }
            }
        }
        ' These callbacks route to the schema lookup matching service, so filter detection uses
        ' the same tokenizing, stop words and normalization as schema lookup.
        Dim callbacks As New ReportBuilderSchemaResultSetRefinementCallbacks()
        callbacks.NormalizeSchemaLookupMatchScope =
            Function(value) ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupMatchScope(value)
        callbacks.ExtractSchemaTextTokens = Function(value) ReportBuilderSchemaLookupMatchingService.ExtractSchemaTextTokens(value)
        callbacks.NormalizeSchemaLookupSeparatorless =
            Function(value) ReportBuilderSchemaLookupMatchingService.NormalizeSchemaLookupSeparatorless(value)
        callbacks.IsSchemaLookupStopWord = Function(value) ReportBuilderSchemaLookupMatchingService.IsSchemaLookupStopWord(value)
        callbacks.BuildSchemaLookupTextProfile =
            Function(value) ReportBuilderSchemaLookupMatchingService.BuildSchemaLookupTextProfile(value)
        Dim refinementService As New ReportBuilderSchemaResultSetRefinementService(callbacks)
        ' The prompt must be seen as a field filter, and the prior set must not be rendered in
        ' full.
        Return refinementService.RequestFiltersFieldSet(prompt) AndAlso
               Not refinementService.ShouldRenderFullDirectly(requestContext)
    End Function

    ''' <summary>
    ''' Checks that a vague "pull a list … table and field names" follow-up inherits the field codes
    ''' from the prior message instead of becoming a generic schema object lookup.
    ''' </summary>
    Private Function SchemaFieldCodeFollowupPreservesPriorTerms() As Boolean
        Const prompt = "pull a list up of the SQL table and field names for me"
        ' The prior message holds twelve codes separated by line feeds. It includes DBACCT, which
        ' is not among the eleven used in the mapping check above.
        Dim requestContext As New ReportBuilderRequestContext() With {
            .LatestUserMessage = prompt,
            .PriorSubstantiveUserMessage = "DBCLACCT" & vbLf &
                                           "DBACCT" & vbLf &
                                           "DBLSTDTI" & vbLf &
                                           "DSLPYDTI" & vbLf &
                                           "DSDISP" & vbLf &
                                           "DSINIBAL" & vbLf &
                                           "DBBAL" & vbLf &
                                           "DBCITY" & vbLf &
                                           "DBSTATE" & vbLf &
                                           "DBZIP" & vbLf &
                                           "DBRPHONE" & vbLf &
                                           "DBPPHONE",
            .ConversationState = New ReportBuilderConversationTaskFrame() With {
                .ActiveObjective = "Resolve the meaning and schema grounding of the supplied field codes/names.",
                .UnresolvedAsks = New List(Of String) From {
                    "Map or explain DBCLACCT, DBACCT, DBLSTDTI, DSLPYDTI, DSDISP, DSINIBAL, DBBAL, DBCITY, DBSTATE, DBZIP, DBRPHONE, DBPPHONE"
                }
            }
        }
        ' Schema intent, with every other action set to "none", so only the table/field routing
        ' path applies.
        Dim intentPayload As New IntentAgentPayload() With {
            .intent = "schema",
            .queryAction = "none",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none"
        }
        ' Stub callbacks: no request asks for executable output, the summary falls back when the
        ' primary is blank, and clearing pending SQL does nothing.
        Dim callbacks As New ReportBuilderSchemaFollowupRoutingCallbacks()
        callbacks.RequestTextAsksForExecutableQueryOutput = Function(value) False
        callbacks.NormalizeSummary = Function(primary, fallback) If(String.IsNullOrWhiteSpace(primary), fallback, primary)
        callbacks.ClearPendingUnboundedRunSql = Sub(ctx, reasonCode)
                                                End Sub
        Dim service As New ReportBuilderSchemaFollowupRoutingService(callbacks)
        ' A False return means the normalization did not apply. Otherwise the call writes
        ' followUpMode and effectiveUserRequest onto intentPayload, which the checks below read.
        If Not service.NormalizeTableFieldSchemaQuestion(requestContext, intentPayload) Then
            Return False
        End If

        ' A null request becomes empty text, so the IndexOf checks fail cleanly instead of
        ' throwing.
        Dim effectiveRequest = If(intentPayload.effectiveUserRequest, "")
        ' Codes must appear joined with ", " in their prior order, checked at the first three and
        ' the last two, along with the preservation phrase. The two listed fragments must not
        ' appear.
        Return String.Equals(intentPayload.followUpMode, "uses_prior_request", StringComparison.OrdinalIgnoreCase) AndAlso
               effectiveRequest.IndexOf("DBCLACCT, DBACCT, DBLSTDTI", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               effectiveRequest.IndexOf("DBRPHONE, DBPPHONE", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               effectiveRequest.IndexOf("Preserve these field-code terms", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               effectiveRequest.IndexOf("schema table/object ""lookup", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               effectiveRequest.IndexOf("REPORTING, VIEW", StringComparison.OrdinalIgnoreCase) < 0
    End Function

End Module
