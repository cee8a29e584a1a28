' Evaluation checks for the report builder: each function builds its own request context, agent
' payload and stub callbacks, runs one routing, output-shape validation, upload extraction or
' schema lookup service on them, and reduces the result to a Boolean or a summary string. The
' output-shape checks give the SQL generation flow service a local projection parser in place of a
' real one, which cuts the text between the first SELECT and the first " FROM " at commas and
' reads a trailing AS alias. No state is shared between functions and every service is created
' fresh, so the checks can run in any order. Stub callbacks return empty strings, False or do
' nothing, so only the logic under test decides each outcome.
Imports System.Text
Imports System.Text.RegularExpressions

Partial Friend Module ReportBuilderEvalLogicHelpers

    ''' <summary>
    ''' Checks that "top 10 records" on an opened advanced-query report is routed as a preview of
    ''' the current SQL rather than a full run, with the row count kept and no clarification asked.
    ''' </summary>
    Private Function CurrentSqlPreviewSampleIntentRoutesToPreviewAction() As Boolean
        Dim requestContext As New ReportBuilderRequestContext With {
            .LatestUserMessage = "Let's do a sample, top 10 records.",
            .CurrentOpenedReportSql = "SELECT a.AccountId, a.AccountName FROM dbo.Account a",
            .ConnectionName = "AskBridgitEval",
            .OpenedReportUsesAdvancedQuery = True,
            .OpenedReportRunMode = "normal-run"
        }
        Dim payload As New IntentAgentPayload With {
            .intent = "query",
            .queryAction = "run_current_sql",
            .openedReportAction = "none",
            .pendingUnboundedAction = "none",
            .memoryAction = "none",
            .successfulQueryFeedbackAction = "none",
            .currentSqlEditKind = "run_existing",
            .safetyDecisionIntent = "preview_sample",
            .previewRowCount = 10,
            .effectiveUserRequest = "Run a limited sample preview of the latest visible SQL.",
            .summary = "User asked for a top-10 sample preview instead of a full report run."
        }
        ' Every Normalize...Routing stub returns False and no pending unbounded SQL or
        ' saved-example selection exists, so none of those alternative routings can claim the
        ' turn; the state-action stub maps blank to "standalone" and otherwise trims.
        Dim callbacks As New ReportBuilderIntentContractRoutingCallbacks With {
            .NormalizeStateAction = Function(value As String, intentPayload As IntentAgentPayload) If(String.IsNullOrWhiteSpace(value), "standalone", value.Trim()),
            .ResolvePendingUnboundedRunSql = Function(ctx As ReportBuilderRequestContext) "",
            .ApplyPendingUnboundedRunFullDecision = Sub(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload)
                                                        End Sub,
            .ApplyPendingUnboundedAddFiltersDecision = Sub(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload)
                                                           End Sub,
            .NormalizePendingUnboundedRouting = Sub(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload)
                                                End Sub,
            .NormalizePendingQueryClarificationRouting = Sub(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload)
                                                         End Sub,
            .HasActiveSavedExampleSelectionContext = Function(ctx As ReportBuilderRequestContext) False,
            .NormalizeSavedExampleNumberReferenceRouting = Function(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload) False,
            .NormalizeSavedExampleCollectiveFilterRouting = Function(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload) False,
            .NormalizeSchemaFieldAddRouting = Function(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload) False,
            .NormalizeLatestTurnFilterRouting = Function(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload) False,
            .NormalizeCorrectedSchemaObjectRouting = Function(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload) False,
            .NormalizeSchemaResultSetRefinementRouting = Function(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload) False,
            .NormalizeTableFieldSchemaQuestionRouting = Function(ctx As ReportBuilderRequestContext, intentPayload As IntentAgentPayload) False,
            .ClearPendingAssistantOffer = Sub(ctx As ReportBuilderRequestContext)
                                          End Sub,
            .NormalizeSummary = Function(primary As String, fallback As String) If(String.IsNullOrWhiteSpace(primary), fallback, primary)
        }
        Dim service As New ReportBuilderIntentContractRoutingService(callbacks)
        Dim routingMode = service.Apply(requestContext, payload)
        ' The payload went in with pendingUnboundedAction "none", so requiring "preview_sample"
        ' here proves the service rewrote it; the other fields must come back unchanged and
        ' clarificationQuestion must stay blank.
        Return String.Equals(routingMode, "local_current_sql_preview_sample_routing", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(payload.queryAction, "run_current_sql", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(payload.openedReportAction, "none", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(payload.pendingUnboundedAction, "preview_sample", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(payload.safetyDecisionIntent, "preview_sample", StringComparison.OrdinalIgnoreCase) AndAlso
               payload.previewRowCount = 10 AndAlso
               String.IsNullOrWhiteSpace(payload.clarificationQuestion)
    End Function

    ''' <summary>
    ''' Runs slash-command routing and returns the routing reason, saved-example mode and search
    ''' text as one pipe-joined string such as "reason=...|mode=retrieve|search=stale". The search
    ''' text starts as "stale", so a caller comparing the string can tell whether the slash command
    ''' replaced it.
    ''' </summary>
    Private Function BuildSlashExamplesRoutingModeSummary(input As String) As String
        Dim slashDirective = ReportBuilderSlashCommandParser.TryParse(input)
        Dim context As New ReportBuilderRequestContext With {
            .LatestUserMessage = input,
            .SlashCommand = slashDirective
        }
        Dim intentPayload As New IntentAgentPayload With {
            .intent = "query",
            .queryAction = "retrieve_saved_example",
            .savedExampleMode = "retrieve",
            .savedExampleSearchText = "stale"
        }
        Dim callbacks As New ReportBuilderSlashCommandRoutingCallbacks With {
            .ResolveCurrentSqlForModification = Function(requestContext As ReportBuilderRequestContext) "",
            .ResolvePendingUnboundedRunSql = Function(requestContext As ReportBuilderRequestContext) ""
        }
        Dim service As New ReportBuilderSlashCommandRoutingService(callbacks)
        Dim routingMode = service.Normalize(context, intentPayload)
        Return $"reason={routingMode}|mode={intentPayload.savedExampleMode}|search={intentPayload.savedExampleSearchText}"
    End Function

    ''' <summary>
    ''' Plain substring tests with a space on each side, so "SELECT TOP 10 x" counts, but a keyword
    ''' at the very start or followed by a line break does not; a WHERE clause also counts as
    ''' bounding, and null is read as empty, giving False.
    ''' </summary>
    Private Function HasBoundingClause(sql As String) As Boolean
        Dim text As String = If(sql, "")
        Return text.IndexOf(" TOP ", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               text.IndexOf(" LIMIT ", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               text.IndexOf(" FETCH ", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               text.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Collects the column names a query outputs, compared without regard to case so duplicates
    ''' collapse. For "SELECT a.Id AS [Account Id], a.Name FROM t" the set is {"Account Id",
    ''' "a.Name"}. Every comma splits, so a function call with commas turns into several items.
    ''' </summary>
    Private Function OutputShapeAliases(sql As String) As HashSet(Of String)
        Dim aliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim text As String = If(sql, "")
        Dim selectIndex As Integer = text.IndexOf("SELECT", StringComparison.OrdinalIgnoreCase)
        Dim fromIndex As Integer = text.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)
        ' No SELECT, or a " FROM " before it, yields an empty set; the check also keeps the
        ' Substring length below from going negative.
        If selectIndex < 0 OrElse fromIndex <= selectIndex Then Return aliases

        Dim projectionSection As String = text.Substring(selectIndex + "SELECT".Length, fromIndex - (selectIndex + "SELECT".Length))
        For Each item In projectionSection.Split(","c)
            Dim trimmed = item.Trim()
            If String.IsNullOrWhiteSpace(trimmed) Then Continue For

            ' The last " AS " wins, so "CAST(x AS int) AS Total" yields "Total"; the offset 4
            ' skips the four characters of " AS ".
            Dim asIndex = trimmed.LastIndexOf(" AS ", StringComparison.OrdinalIgnoreCase)
            If asIndex >= 0 Then
                aliases.Add(trimmed.Substring(asIndex + 4).Trim().Trim("["c, "]"c, """"c))
            Else
                ' Without AS, the last whitespace-separated word is taken: "a.Name Label" gives
                ' "Label" and "a.Name" gives "a.Name". The blank check above guarantees at least
                ' one part.
                Dim parts = trimmed.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                aliases.Add(parts(parts.Length - 1).Trim().Trim("["c, "]"c, """"c))
            End If
        Next

        Return aliases
    End Function

    ''' <summary>
    ''' Feeds the CSV text as UTF-8 bytes under a fixed file name and text/csv type, joins the
    ''' extracted aliases with "|" and compares them to the trimmed expected text by ordinal
    ''' comparison, so case and order both matter: "Id|Name" does not match "Name|Id". A missing
    ''' alias list joins to "" and matches only blank expected text.
    ''' </summary>
    Private Function UploadedCsvExtractAliasesMatch(csvText As String, expectedAliasesText As String) As Boolean
        Dim extract = ReportBuilderUploadedFileExtractionService.TryExtract("report-fields.csv", "text/csv", Encoding.UTF8.GetBytes(If(csvText, "")))
        If extract Is Nothing Then Return False

        Dim actualAliases As String = String.Join("|", If(extract.ExpectedOutputAliases, New List(Of String)))
        Return String.Equals(actualAliases, If(expectedAliasesText, "").Trim(), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Only the expected alias list is filled in; the planner payload is empty and the task request
    ''' is blank, so the validator has nothing else to work from. Only the outcome "advisory_passed"
    ''' counts; any other outcome, failing or not, returns False.
    ''' </summary>
    Private Function ExactOutputAliasValidationPasses(sql As String, expectedAliasesText As String) As Boolean
        Dim sqlFlowCallbacks As New ReportBuilderSqlGenerationFlowCallbacks With {
            .ExtractSqlProjections = AddressOf ExtractEvalSqlProjections,
            .BuildEffectiveTaskRequest = Function(requestContext As ReportBuilderRequestContext) "",
            .TrimForPrompt = Function(value As String, maxLength As Integer) If(value, "")
        }
        Dim executionService As New ReportBuilderSqlGenerationFlowService(sqlFlowCallbacks)
        Dim context As New ReportBuilderRequestContext With {
            .WorkingContext = New ReportBuilderWorkingContext With {
                .ExpectedOutputAliases = SplitPipeValues(expectedAliasesText)
            }
        }
        Dim validation = executionService.ValidateCompositeOutputShape(context, New QueryPlannerAgentPayload(), sql)
        Return validation IsNot Nothing AndAlso
               String.Equals(validation.Outcome, "advisory_passed", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True only when the outcome is not "failed", the forbidden alias list is empty and no issue
    ''' message mentions "forbidden output alias".
    ''' </summary>
    Private Function ForbiddenOutputAliasValidationFails(userRequest As String, sql As String) As Boolean
        Dim validation = ValidateEvalOutputShape(userRequest, sql)
        Return validation IsNot Nothing AndAlso
               Not String.Equals(validation.Outcome, "failed", StringComparison.OrdinalIgnoreCase) AndAlso
               validation.ForbiddenOutputAliases.Count = 0 AndAlso
               Not validation.Issues.Any(Function(issue) issue.IndexOf("forbidden output alias", StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    ''' <summary>
    ''' Looser than the check above: issue messages are ignored, only the outcome and the forbidden
    ''' alias list matter.
    ''' </summary>
    Private Function ReplacementOutputAliasValidationPasses(userRequest As String, sql As String) As Boolean
        Dim validation = ValidateEvalOutputShape(userRequest, sql)
        Return validation IsNot Nothing AndAlso
               Not String.Equals(validation.Outcome, "failed", StringComparison.OrdinalIgnoreCase) AndAlso
               validation.ForbiddenOutputAliases.Count = 0
    End Function

    ''' <summary>
    ''' The same request text is placed in the latest message, the effective request, the
    ''' task-request callback and the planner's summary and outputShape, so the validator reads one
    ''' wording from every source. TrimForPrompt ignores its length limit.
    ''' </summary>
    Private Function ValidateEvalOutputShape(userRequest As String, sql As String) As OutputShapeValidationResult
        Dim sqlFlowCallbacks As New ReportBuilderSqlGenerationFlowCallbacks With {
            .ExtractSqlProjections = AddressOf ExtractEvalSqlProjections,
            .BuildEffectiveTaskRequest = Function(requestContext As ReportBuilderRequestContext) userRequest,
            .TrimForPrompt = Function(value As String, maxLength As Integer) If(value, "")
        }
        Dim executionService As New ReportBuilderSqlGenerationFlowService(sqlFlowCallbacks)
        Dim context As New ReportBuilderRequestContext With {
            .LatestUserMessage = If(userRequest, ""),
            .EffectiveUserRequest = If(userRequest, "")
        }
        Dim planner As New QueryPlannerAgentPayload With {
            .summary = If(userRequest, ""),
            .outputShape = If(userRequest, "")
        }
        Return executionService.ValidateCompositeOutputShape(context, planner, sql)
    End Function

    Private Function UserFieldListDoesNotRequireCompositeOutput(userRequest As String, plannerOutputShape As String) As Boolean
        Dim sqlFlowCallbacks As New ReportBuilderSqlGenerationFlowCallbacks With {
            .ExtractSqlProjections = AddressOf ExtractEvalSqlProjections,
            .ExtractKnowledgeFieldTokens = Function(value As String) ExtractEvalKnowledgeFieldTokens(value),
            .BuildEffectiveTaskRequest = Function(requestContext As ReportBuilderRequestContext) userRequest,
            .TrimForPrompt = Function(value As String, maxLength As Integer) If(value, "")
        }
        Dim executionService As New ReportBuilderSqlGenerationFlowService(sqlFlowCallbacks)
        Dim context As New ReportBuilderRequestContext With {
            .LatestUserMessage = If(userRequest, "")
        }
        Dim planner As New QueryPlannerAgentPayload With {
            .outputShape = If(plannerOutputShape, "")
        }
        Dim sql As String = "SELECT t.Contact_Line_1 AS [Contact Line 1], t.Region AS Region, t.Code AS Code FROM dbo.Record t"
        Dim validation = executionService.ValidateCompositeOutputShape(context, planner, sql)

        Return validation IsNot Nothing AndAlso
               Not String.Equals(validation.Outcome, "failed", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Each run of two or more ASCII letters or digits becomes a token, compared without regard to
    ''' case. "Region, Code &amp; X" gives {Region, Code}; an underscore breaks a run, so
    ''' "Contact_Line_1" gives Contact and Line while the lone "1" is dropped.
    ''' </summary>
    Private Function ExtractEvalKnowledgeFieldTokens(value As String) As HashSet(Of String)
        Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each match As Match In Regex.Matches(If(value, ""), "[A-Za-z0-9]+")
            Dim item = match.Value.Trim()
            If item.Length >= 2 Then tokens.Add(item)
        Next
        Return tokens
    End Function

    ''' <summary>
    ''' Slices the projection list the same way as OutputShapeAliases, but keeps one entry per item,
    ''' including items with no alias, and records the whole item text as the expression.
    ''' </summary>
    Private Function ExtractEvalSqlProjections(sql As String) As List(Of SqlProjectionInfo)
        Dim projections As New List(Of SqlProjectionInfo)()
        Dim text = If(sql, "")
        Dim selectIndex = text.IndexOf("SELECT", StringComparison.OrdinalIgnoreCase)
        Dim fromIndex = text.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)
        If selectIndex < 0 OrElse fromIndex <= selectIndex Then Return projections

        Dim projectionSection = text.Substring(selectIndex + "SELECT".Length, fromIndex - selectIndex - "SELECT".Length)
        For Each part In projectionSection.Split(","c)
            Dim item = If(part, "").Trim()
            If String.IsNullOrWhiteSpace(item) Then Continue For

            Dim aliasMatch = Regex.Match(item, "(?is)\bAS\s+(?<alias>\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_ ]*)\s*$")
            ' Both the alias and the full expression text pass through the schema helper's
            ' NormalizeIdentifierToken for the normalized fields.
            Dim aliasName As String = If(aliasMatch.Success, StripProjectionAliasDelimiter(aliasMatch.Groups("alias").Value), "")
            projections.Add(New SqlProjectionInfo With {
                .AliasName = aliasName,
                .Expression = item,
                .NormalizedAlias = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(aliasName),
                .NormalizedExpression = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(item)
            })
        Next

        Return projections
    End Function

    ''' <summary>
    ''' Trims whitespace, then any mix of square brackets, double quotes and backticks from both
    ''' ends; null becomes empty.
    ''' </summary>
    Private Function StripProjectionAliasDelimiter(value As String) As String
        Return If(value, "").Trim().Trim("["c, "]"c, """"c, "`"c)
    End Function

    ''' <summary>
    ''' Splits on "|", trims each piece and drops blanks: "a| b ||c" gives [a, b, c] and null gives
    ''' an empty list.
    ''' </summary>
    Private Function SplitPipeValues(value As String) As List(Of String)
        Return If(value, "").Split("|"c).Select(Function(item) If(item, "").Trim()).Where(Function(item) Not String.IsNullOrWhiteSpace(item)).ToList()
    End Function

    ''' <summary>
    ''' Checks lookup by the description's field code. Only the first candidate's description
    ''' contains "DBCLACCT", while the third candidate contains "FACS" and "NUMBER" but not that
    ''' code. The check passes only when exactly one match comes back and it is AcctNUM_From_Client,
    ''' so the code term must decide even though all three terms are marked Required.
    ''' </summary>
    Private Function FacsSpecificFieldCodeLookupIgnoresGenericTerms() As Boolean
        Dim service As New ReportBuilderProtectedSchemaFieldResolutionService(
            New ReportBuilderProtectedSchemaFieldResolutionCallbacks(),
            20
        )
        Dim candidates As New List(Of SchemaLookupCandidate) From {
            New SchemaLookupCandidate With {
                .TableName = "SQLUser.Dbtr_Clnt_Generl_Inf",
                .ColumnName = "AcctNUM_From_Client",
                .Description = "DBCLACCT - Acct# From Client"
            },
            New SchemaLookupCandidate With {
                .TableName = "SQLUser.Dbtr_Clnt_Generl_Inf",
                .ColumnName = "Client",
                .Description = "DBCLNT - Client"
            },
            New SchemaLookupCandidate With {
                .TableName = "SQLUser.Some_Other_Table",
                .ColumnName = "FACS_NUMBER",
                .Description = "FACS NUMBER"
            }
        }
        Dim terms As New List(Of SchemaLookupTerm) From {
            New SchemaLookupTerm With {
                .Term = "FACS",
                .Variants = New List(Of String) From {"FACS"},
                .MatchScope = "description",
                .Required = True
            },
            New SchemaLookupTerm With {
                .Term = "NUMBER",
                .Variants = New List(Of String) From {"number"},
                .MatchScope = "description",
                .Required = True
            },
            New SchemaLookupTerm With {
                .Term = "DBCLACCT",
                .Variants = New List(Of String) From {"DBCLACCT"},
                .MatchScope = "description",
                .Required = True
            }
        }

        Dim matches = service.ResolveFacsDescriptionSchemaLookupMatches(candidates, terms, "FACSLocal")
        Return matches.Count = 1 AndAlso
               String.Equals(matches(0).Candidate.ColumnName, "AcctNUM_From_Client", StringComparison.OrdinalIgnoreCase)
    End Function

End Module
