' Builds the plain-text runtime context given to each ReportBuilder agent stage: connection and
' view facts, provider dialect rules, optional saved knowledge, a filtered rendering of the
' structured working context, the conversation bridge and the latest request. BuildRuntimeContext
' is the entry point and assembles sections in a fixed order, calling
' BuildActiveProviderScopeContext, BuildLocalExpressionConversionContext and
' BuildWorkingContextPrompt itself. Pieces it cannot build are delegated to optional delegates in
' the callbacks bundle. The stage name string decides which sections appear. Normalized
' identifiers taken from the request decide which working-context items count as relevant. The
' local expression step may store a rebuilt saved example artifact on the working context, so it
' has to run before the working-context prompt that renders that artifact.
Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' Holds no state besides the callback bundle. All helpers are shared text processing, except the
''' local-expression artifact resolution, which writes to the caller's working context.
''' </summary>
Friend NotInheritable Class ReportBuilderRuntimeContextService
    ''' <summary>
    ''' Rendering caps. Items past a cap are not dropped silently: one summary line reports how many
    ''' were left out. For example, with 95 active mappings, 80 are listed and a single line reports
    ''' the remaining 15.
    ''' </summary>
    Private Const MaxRenderedWorkingSchemaMappings As Integer = 80
    ''' <summary>
    ''' Also passed as the limit argument to the last result observation's prompt summary in
    ''' BuildRuntimeContext, not just used for table scopes.
    ''' </summary>
    Private Const MaxRenderedWorkingTableScopes As Integer = 40
    ''' <summary>
    ''' Applies only to columns that survive the inactive-mapping filter, so the overflow count is
    ''' taken from the filtered list.
    ''' </summary>
    Private Const MaxRenderedLastSchemaResultColumns As Integer = 120
    ''' <summary>
    ''' Never Nothing after construction. Individual delegates inside the bundle may still be
    ''' Nothing, and each Invoke wrapper below checks its own delegate.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderRuntimeContextCallbacks

    Public Sub New(callbacks As ReportBuilderRuntimeContextCallbacks)
        ' Substitutes an empty bundle, so the rest of the class never needs a null check on the
        ' bundle itself.
        _callbacks = If(callbacks, New ReportBuilderRuntimeContextCallbacks())
    End Sub

    ''' <summary>
    ''' Renders the structured working context as prompt text, one section per populated kind of
    ''' state, in a fixed order. Returns an empty string when there is no context, no working
    ''' context, or nothing beyond the fixed header was added.
    ''' </summary>
    Friend Function BuildWorkingContextPrompt(context As ReportBuilderRequestContext, stageName As String) As String
        ' WorkingContext is checked before the EnsureWorkingContext callback runs. That callback
        ' can therefore only adjust an existing working context; it is never the thing that
        ' creates one here.
        If context Is Nothing OrElse context.WorkingContext Is Nothing Then Return ""

        ' The null-conditional invoke skips a missing delegate. It runs before the working context
        ' is read, so anything the callback fills in shows up in this rendering.
        _callbacks.EnsureWorkingContext?.Invoke(context)
        Dim working = context.WorkingContext
        ' These five fixed header lines are what the final count check compares against. They have
        ' to stay exactly five, or the empty-output test at the end breaks.
        Dim lines As New List(Of String) From {
            "ReportBuilder working context:",
            "- This structured context is authoritative handoff state between ReportBuilder stages.",
            "- Active table.column mappings are binding unless the latest request explicitly supersedes them.",
            "- Replaced or removed mappings are historical only and must not force source tables for the active query.",
            "- Conversation bridge is explanatory only when it conflicts with this structured context."
        }
        ' Normalized identifiers from the request and declared evidence needs. They are built once
        ' and reused by the mapping, table-scope and last-result-column relevance filters.
        Dim workingSchemaReferenceIdentifiers = BuildWorkingSchemaReferenceIdentifiers(context)
        Dim activeCurrentSqlTableKeys = BuildCurrentSqlTableKeySet(working)
        Dim activeCurrentSqlProjectionIdentifiers = BuildCurrentSqlProjectionIdentifierSet(working)
        ' Keeps mappings that are complete, active and relevant. Groups them by label token, table
        ' and column, keeps the highest-confidence entry per group, then orders newest revision
        ' first and confidence second. Example: two active mappings with the same label, table and
        ' column at confidence 0.6 and 0.9 collapse to the 0.9 one.
        Dim active = (If(working.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)) _
                    .Where(Function(item) item IsNot Nothing AndAlso _
                                          Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso _
                                          Not String.IsNullOrWhiteSpace(item.ColumnName)) _
                    .Where(Function(item) IsActiveSchemaMapping(item)) _
                    .Where(Function(item) ShouldRenderWorkingSchemaMapping(item, workingSchemaReferenceIdentifiers, activeCurrentSqlTableKeys, activeCurrentSqlProjectionIdentifiers)) _
                    .GroupBy(Function(item) $"{ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(item.UserLabel)}|{item.TableKey}|{item.ColumnName}", StringComparer.OrdinalIgnoreCase) _
                    .Select(Function(group) group.OrderByDescending(Function(item) item.Confidence).First()) _
                    .OrderByDescending(Function(item) item.SourceRequestRevision) _
                    .ThenByDescending(Function(item) item.Confidence) _
                    .ToList())
        If active.Count > 0 Then
            lines.Add("Resolved schema mappings:")
            ' Only the first 80 after sorting are listed, so older or lower-confidence mappings
            ' are the ones left out of the prompt.
            For Each item In active.Take(MaxRenderedWorkingSchemaMappings)
                ' A blank user label falls back to the column name, so every bullet still has a
                ' left-hand side.
                Dim label = If(item.UserLabel, "").Trim()
                If String.IsNullOrWhiteSpace(label) Then label = item.ColumnName
                ' The data type suffix is added only when a type is present, which avoids an empty
                ' "()" in the line.
                Dim dataType = If(String.IsNullOrWhiteSpace(item.DataType), "", $" ({item.DataType.Trim()})")
                lines.Add($"- {label} => {item.TableKey}.{item.ColumnName}{dataType}; confidence={item.Confidence}; source={(If(item.SourceStage, "")).Trim()}")
            Next
            If active.Count > MaxRenderedWorkingSchemaMappings Then
                lines.Add($"- {active.Count - MaxRenderedWorkingSchemaMappings} additional active schema mapping(s) retained in working state but omitted from this prompt budget.")
            End If
        End If

        ' Inactive mappings skip the relevance filter and are rendered without a cap. Each label,
        ' table and column group keeps its latest revision rather than its highest confidence,
        ' because the latest supersession is what matters for history.
        Dim inactive = (If(working.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)) _
                    .Where(Function(item) item IsNot Nothing AndAlso _
                                          Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso _
                                          Not String.IsNullOrWhiteSpace(item.ColumnName)) _
                    .Where(Function(item) Not IsActiveSchemaMapping(item)) _
                    .GroupBy(Function(item) $"{ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(item.UserLabel)}|{item.TableKey}|{item.ColumnName}", StringComparer.OrdinalIgnoreCase) _
                    .Select(Function(group) group.OrderByDescending(Function(item) item.SourceRequestRevision).First()) _
                    .OrderByDescending(Function(item) item.SourceRequestRevision) _
                    .ThenByDescending(Function(item) item.Confidence) _
                    .ToList())
        If inactive.Count > 0 Then
            lines.Add("Inactive schema mappings:")
            For Each item In inactive
                Dim label = If(item.UserLabel, "").Trim()
                If String.IsNullOrWhiteSpace(label) Then label = item.ColumnName
                ' Returns an empty string when there is no replacement, so the status field runs
                ' straight into the reason field.
                Dim replacementSummary = BuildMappingReplacementSummary(item)
                lines.Add($"- {label} => {item.TableKey}.{item.ColumnName}; status={(If(item.MappingStatus, "")).Trim()}{replacementSummary}; reason={(If(item.SupersededReason, "")).Trim()}")
            Next
        End If

        ' One scope per table key (case-insensitive), taking the latest revision. No further sort
        ' is applied, so output follows the order in which each table key first appears in the
        ' list.
        Dim activeScopes = (If(working.ResolvedTableScope, New List(Of ReportBuilderResolvedTableScope)) _
                    .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.TableKey)) _
                    .Where(Function(item) IsActiveTableScope(item)) _
                    .Where(Function(item) ShouldRenderWorkingTableScope(item, workingSchemaReferenceIdentifiers, activeCurrentSqlTableKeys)) _
                    .GroupBy(Function(item) item.TableKey, StringComparer.OrdinalIgnoreCase) _
                    .Select(Function(group) group.OrderByDescending(Function(item) item.SourceRequestRevision).First()) _
                    .ToList())
        If activeScopes.Count > 0 Then
            lines.Add("Resolved table scope:")
            For Each scope In activeScopes.Take(MaxRenderedWorkingTableScopes)
                lines.Add($"- {scope.TableKey}; source={(If(scope.SourceStage, "")).Trim()}; reason={(If(scope.SourceReason, "")).Trim()}")
            Next
            If activeScopes.Count > MaxRenderedWorkingTableScopes Then
                lines.Add($"- {activeScopes.Count - MaxRenderedWorkingTableScopes} additional active table scope item(s) retained in working state but omitted from this prompt budget.")
            End If
        End If

        ' Only extracts with tabular text are kept. Each extract adds a metadata line followed by
        ' its full trimmed text, with no cap on count or length.
        Dim fileExtracts = (If(working.UploadedFileExtracts, New List(Of ReportBuilderUploadedFileExtract)) _
            .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.TabularText)) _
            .ToList())
        If fileExtracts.Count > 0 Then
            lines.Add("Uploaded file extracts:")
            lines.Add("- Treat these extracts as durable attached-file context for follow-up turns. Do not ask the user to paste rows already present here.")
            For Each extract In fileExtracts
                lines.Add($"- file={(If(extract.FileName, "")).Trim()}; kind={(If(extract.FileKind, "")).Trim()}; summary={(If(extract.Summary, "")).Trim()}")
                lines.Add((If(extract.TabularText, "")).Trim())
            Next
        End If

        ' Empty unless the latest request uses prior-field wording such as "those fields". So this
        ' section only appears on follow-ups that point back at a listed answer.
        Dim priorAssistantSchemaAnswerFields = ExtractPriorAssistantSchemaAnswerFields(context)
        If priorAssistantSchemaAnswerFields.Count > 0 Then
            lines.Add("Prior assistant schema-answer projection:")
            lines.Add("- The latest request refers to prior/listed fields. Treat this field list as the requested projection set from the prior schema answer.")
            lines.Add("- Do not broaden this projection with similar-looking, same-prefix, or nearby schema fields. Add only fields explicitly requested in the latest user turn.")
            lines.Add("- If validation rejects one of these fields, remove or repair that exact rejected field using validation feedback; do not substitute a different unrequested field.")
            lines.Add($"- prior fields ({priorAssistantSchemaAnswerFields.Count}): {String.Join(", ", priorAssistantSchemaAnswerFields)}")
            ' Lists only all-caps tokens from the latest message that are not already in the prior
            ' list, matched case-insensitively. This marks them as explicit additions.
            Dim explicitLatestFields = ExtractLatestExplicitFieldTokens(context) _
                .Where(Function(value) Not priorAssistantSchemaAnswerFields.Contains(value, StringComparer.OrdinalIgnoreCase)) _
                .ToList()
            If explicitLatestFields.Count > 0 Then
                lines.Add($"- explicit latest-turn field additions: {String.Join(", ", explicitLatestFields)}")
            End If
        End If

        ' Blank entries are dropped and the rest trimmed. Case-insensitive duplicates collapse to
        ' the first spelling, and first-seen order is kept, since the prompt asks for alias order
        ' to be preserved.
        Dim expectedAliases = (If(working.ExpectedOutputAliases, New List(Of String)) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Select(Function(value) value.Trim()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList())
        If expectedAliases.Count > 0 Then
            lines.Add($"Expected output aliases from uploaded/requested structure ({expectedAliases.Count}): {String.Join(", ", expectedAliases)}")
            lines.Add("- Generated SQL must preserve the expected output alias count, exact alias names, and alias order unless the latest user request explicitly changes them.")
        End If

        Dim lastSchemaResultSet = working.LastSchemaResultSet
        ' Computed even when the result set has no usable columns. It only decides between full
        ' guidance with the column list and the short "not active" note.
        Dim renderLastSchemaResultColumns = ShouldRenderLastSchemaResultColumns(context, lastSchemaResultSet, workingSchemaReferenceIdentifiers)
        ' The header and metadata line appear whenever at least one column has both table and
        ' column. Relevance alone cannot suppress the summary.
        If lastSchemaResultSet IsNot Nothing AndAlso lastSchemaResultSet.Columns IsNot Nothing AndAlso _
           lastSchemaResultSet.Columns.Any(Function(item) item IsNot Nothing AndAlso _
                                                         Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso _
                                                         Not String.IsNullOrWhiteSpace(item.ColumnName)) Then
            lines.Add("Last schema result set:")
            If renderLastSchemaResultColumns Then
                lines.Add("- Treat this as the exact prior schema/field result the user can refer to in follow-up schema or query requests.")
                lines.Add("- If the latest request narrows, filters, searches, relists, reformats, or explains this result set, keep the turn on the schema/answer path unless the user explicitly asks for SQL/query/report output.")
                lines.Add("- If a follow-up query uses this result set, preserve these exact table.column owners. If the planned query would switch table families, omit material fields, or substitute a different set, ask one concise clarification or state the substitution before SQL is generated.")
            Else
                lines.Add("- Prior schema lookup result is retained locally but is not active for this turn unless the latest request explicitly refers to it.")
            End If
            lines.Add($"- source={(If(lastSchemaResultSet.SourceStage, "")).Trim()}; complete={lastSchemaResultSet.IsComplete}; returnedColumns={lastSchemaResultSet.ReturnedColumnCount}; schemaFingerprint={(If(lastSchemaResultSet.SchemaFingerprint, "")).Trim()}")
            If Not String.IsNullOrWhiteSpace(lastSchemaResultSet.SearchBasis) Then
                lines.Add($"- searchBasis: {lastSchemaResultSet.SearchBasis.Trim()}")
            End If
            If Not String.IsNullOrWhiteSpace(lastSchemaResultSet.ScopeSummary) Then
                lines.Add($"- scope: {lastSchemaResultSet.ScopeSummary.Trim()}")
            End If
            If Not String.IsNullOrWhiteSpace(lastSchemaResultSet.RequestText) Then
                lines.Add($"- originalRequest: {lastSchemaResultSet.RequestText.Trim()}")
            End If
            If renderLastSchemaResultColumns Then
                lines.Add("Last schema result columns:")
                ' Hides result columns that an inactive mapping with a matching label has retired.
                ' This stops superseded columns from being offered again as exact owners.
                Dim activeSchemaColumns = (If(lastSchemaResultSet.Columns, New List(Of ReportBuilderSchemaResultColumn)) _
                                           .Where(Function(item) item IsNot Nothing AndAlso _
                                                                 Not String.IsNullOrWhiteSpace(item.TableKey) AndAlso _
                                                                 Not String.IsNullOrWhiteSpace(item.ColumnName)) _
                                           .Where(Function(item) IsActiveSchemaResultColumn(working, item)) _
                                           .ToList())
                For Each column In activeSchemaColumns.Take(MaxRenderedLastSchemaResultColumns)
                    Dim dataType = If(String.IsNullOrWhiteSpace(column.DataType), "", $" ({column.DataType.Trim()})")
                    Dim description = If(String.IsNullOrWhiteSpace(column.Description), "", $" - {column.Description.Trim()}")
                    lines.Add($"- {column.TableKey}.{column.ColumnName}{dataType}{description}")
                Next
                If activeSchemaColumns.Count > MaxRenderedLastSchemaResultColumns Then
                    lines.Add($"- {activeSchemaColumns.Count - MaxRenderedLastSchemaResultColumns} additional schema result column(s) omitted from this prompt budget.")
                End If
            End If
        End If

        ' Table names are deduplicated case-insensitively. Projections are printed as stored,
        ' duplicates included.
        Dim currentSql = working.CurrentSqlState
        If currentSql IsNot Nothing Then
            If currentSql.CurrentQueryTables IsNot Nothing AndAlso currentSql.CurrentQueryTables.Count > 0 Then
                lines.Add($"Current SQL tables: {String.Join(", ", currentSql.CurrentQueryTables.Distinct(StringComparer.OrdinalIgnoreCase))}")
            End If
            If currentSql.CurrentQueryProjections IsNot Nothing AndAlso currentSql.CurrentQueryProjections.Count > 0 Then
                lines.Add($"Current SQL projections: {String.Join(", ", currentSql.CurrentQueryProjections)}")
            End If
        End If

        Dim savedExample = working.ActiveSavedExampleArtifact
        ' Renders the artifact only when it holds real content. An artifact carrying only kind,
        ' description or request text is skipped.
        If savedExample IsNot Nothing AndAlso HasActiveSavedExampleArtifact(savedExample) Then
            lines.Add("Active saved example artifact:")
            lines.Add("- Treat this as the selected saved Example Report or Successful Query artifact for follow-up turns.")
            lines.Add("- It may include SQL, embedded expressions/calculated fields, finished report layout context, and visualize/dashboard context. Use these details when the user asks to inspect or adapt the selected example.")
            lines.Add($"- sourceKind={(If(savedExample.SourceKind, "")).Trim()}; name={(If(savedExample.SourceName, "")).Trim()}; view={(If(savedExample.SourceViewName, "")).Trim()}")
            If Not String.IsNullOrWhiteSpace(savedExample.Description) Then
                lines.Add($"- description: {savedExample.Description.Trim()}")
            End If
            If Not String.IsNullOrWhiteSpace(savedExample.UserRequest) Then
                lines.Add($"- original request: {savedExample.UserRequest.Trim()}")
            End If
            ' Builds the expressions text from the artifact's embedded expressions. A blank result
            ' leaves the section out.
            Dim savedExampleExpressionsText = ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(savedExample.EmbeddedExpressions)
            If Not String.IsNullOrWhiteSpace(savedExampleExpressionsText) Then
                lines.Add("Embedded expressions and calculated fields:")
                lines.Add(savedExampleExpressionsText.Trim())
            End If
            If Not String.IsNullOrWhiteSpace(savedExample.FinishedReportDescription) Then
                lines.Add("Finished report description:")
                lines.Add(savedExample.FinishedReportDescription.Trim())
            End If
            If Not String.IsNullOrWhiteSpace(savedExample.VisualizeDescription) Then
                lines.Add("Visualize/dashboard description:")
                lines.Add(savedExample.VisualizeDescription.Trim())
            End If
            ' Stage names are compared case-sensitively here, unlike the ignore-case stage checks
            ' elsewhere in the class. A differently cased name therefore receives the full XML
            ' path.
            Dim intentReadsSavedExample = String.Equals(stageName, "Intent Agent", StringComparison.Ordinal) OrElse _
                                          String.Equals(stageName, "Intent Recovery Agent", StringComparison.Ordinal)
            ' Intent stages get only presence flags for the layout XML, which keeps large XML out
            ' of routing prompts. Every other stage gets both XML bodies below when they are
            ' present.
            If intentReadsSavedExample Then
                lines.Add($"- saved design evidence available: finishedReportLayout={Not String.IsNullOrWhiteSpace(savedExample.FinishedReportXml)}; visualizeLayout={Not String.IsNullOrWhiteSpace(savedExample.VisualizeXml)}")
                lines.Add("- Full design XML remains available to downstream stages; route from the request, descriptions and calculation evidence rather than reconstructing the layout here.")
            End If
            If Not intentReadsSavedExample AndAlso Not String.IsNullOrWhiteSpace(savedExample.FinishedReportXml) Then
                lines.Add("Finished report layout XML:")
                lines.Add(savedExample.FinishedReportXml.Trim())
            End If
            If Not intentReadsSavedExample AndAlso Not String.IsNullOrWhiteSpace(savedExample.VisualizeXml) Then
                lines.Add("Visualize/dashboard XML:")
                lines.Add(savedExample.VisualizeXml.Trim())
            End If
        End If

        Dim evidence = working.ValidationEvidence
        ' Validation evidence is rendered only when an outcome string exists. Issues on their own,
        ' without an outcome, are not shown.
        If evidence IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(evidence.LastOutcome) Then
            lines.Add("Validation evidence:")
            ' The "unavailable" default applies only when the scope is Nothing. A whitespace-only
            ' scope renders as empty after Trim.
            lines.Add($"- outcome={evidence.LastOutcome}; validationScope={(If(evidence.LastValidationScope, "unavailable")).Trim()}; source={(If(evidence.LastValidationSource, "")).Trim()}; schemaFingerprint={(If(evidence.LastSchemaFingerprint, "")).Trim()}")
            ' The preservation hint needs both a "passed" outcome (case-insensitive) and a
            ' recorded accepted SQL signature.
            If String.Equals(evidence.LastOutcome, "passed", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(evidence.LastAcceptedSqlSignature) Then
                lines.Add("- latest validated SQL signature passed; preserve its joins/tables unless the latest request changes them.")
            End If
            If evidence.Issues IsNot Nothing AndAlso evidence.Issues.Count > 0 Then
                ' Every issue is listed with no cap. A null issue entry is not filtered out here.
                For Each issue In evidence.Issues
                    lines.Add($"- issue rule={(If(issue.RuleCode, "")).Trim()}; target={(If(issue.TableKey, "")).Trim()}.{(If(issue.ColumnName, "")).Trim()}; fragment={(If(issue.SqlFragment, "")).Trim()}; hint={(If(issue.Hint, "")).Trim()}")
                Next
            End If
        End If

        ' Five lines means only the fixed header exists. Example: a single inactive mapping adds a
        ' header and a bullet, giving 7 lines, so the text is returned. With no populated state
        ' the count stays 5 and the result is empty.
        If lines.Count <= 5 Then Return ""
        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' An artifact counts as active when any of name, SQL, report or visualize description, either
    ''' XML body, or at least one normalized embedded expression is present.
    ''' </summary>
    Private Shared Function HasActiveSavedExampleArtifact(artifact As ReportBuilderSavedExampleArtifact) As Boolean
        If artifact Is Nothing Then Return False
        Return Not String.IsNullOrWhiteSpace(artifact.SourceName) OrElse _
               Not String.IsNullOrWhiteSpace(artifact.Sql) OrElse _
               Not String.IsNullOrWhiteSpace(artifact.FinishedReportDescription) OrElse _
               Not String.IsNullOrWhiteSpace(artifact.FinishedReportXml) OrElse _
               Not String.IsNullOrWhiteSpace(artifact.VisualizeDescription) OrElse _
               Not String.IsNullOrWhiteSpace(artifact.VisualizeXml) OrElse _
               ConnectionKnowledgeStore.NormalizeEmbeddedExpressions(artifact.EmbeddedExpressions).Count > 0
    End Function

    ''' <summary>
    ''' Collects field names that the previous assistant answer listed as bullets, in order of
    ''' appearance. Returns an empty list unless the latest request refers back to prior fields.
    ''' </summary>
    Private Shared Function ExtractPriorAssistantSchemaAnswerFields(context As ReportBuilderRequestContext) As List(Of String)
        If context Is Nothing OrElse Not LatestRequestReferencesPriorFields(context) Then Return New List(Of String)()

        Dim priorAssistantMessage = If(context.PriorAssistantMessage, "")
        If String.IsNullOrWhiteSpace(priorAssistantMessage) Then Return New List(Of String)()

        Dim fields As New List(Of String)()
        ' First pass: a hyphen bullet, then an identifier of at least three characters starting
        ' with a letter, then one of the separator forms in the pattern. Example: "- ACCT_NO -
        ' account number" yields ACCT_NO.
        For Each match As Match In Regex.Matches(priorAssistantMessage, "-\s+([A-Za-z][A-Za-z0-9_]{2,})\s+(?:\\u201[34]|\\\\u201[34]|[—–-])", RegexOptions.IgnoreCase)
            If match.Success AndAlso match.Groups(1).Success Then
                Dim token = match.Groups(1).Value.Trim()
                ' Tokens are deduplicated case-insensitively and keep their first spelling.
                ' Matches from the first pass come before those from the backtick pass.
                If IsUsablePriorSchemaFieldToken(token) AndAlso Not fields.Contains(token, StringComparer.OrdinalIgnoreCase) Then
                    fields.Add(token)
                End If
            End If
        Next
        ' Second pass for names wrapped in backticks, written literally or escaped. Any
        ' dash-punctuation character is accepted as the separator. Example: "- `ACCT_NO` - account
        ' number" yields ACCT_NO.
        Dim escapedFieldBulletPattern = "-\s+(?:\\u0060|\\\\u0060|`)(?<field>[A-Za-z][A-Za-z0-9_]{2,})(?:\\u0060|\\\\u0060|`)\s+(?:\\u201[34]|\\\\u201[34]|\p{Pd})"
        For Each match As Match In Regex.Matches(priorAssistantMessage, escapedFieldBulletPattern, RegexOptions.IgnoreCase)
            If match.Success AndAlso match.Groups("field").Success Then
                Dim token = match.Groups("field").Value.Trim()
                If IsUsablePriorSchemaFieldToken(token) AndAlso Not fields.Contains(token, StringComparer.OrdinalIgnoreCase) Then
                    fields.Add(token)
                End If
            End If
        Next

        Return fields
    End Function

    ''' <summary>
    ''' Joins the latest message and the effective request so either one can trigger. Matches
    ''' phrases like "these fields", "previously listed columns" or "using those". "Show fields"
    ''' alone does not match.
    ''' </summary>
    Private Shared Function LatestRequestReferencesPriorFields(context As ReportBuilderRequestContext) As Boolean
        Dim text = String.Join(" ", New String() {
            If(context?.LatestUserMessage, ""),
            If(context?.EffectiveUserRequest, "")
        })
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Regex.IsMatch(text,
                             "\b(?:these|those|prior|previous|previously\s+listed|listed|above)\s+(?:fields|columns)\b|\busing\s+(?:these|those)\b",
                             RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Reads only the latest message. The pattern is case-sensitive and needs all-caps tokens of
    ''' three or more characters. Example: "add BRANCH_ID and SELECT it" yields BRANCH_ID; SELECT is
    ''' rejected by the usability check and lowercase names are never picked up.
    ''' </summary>
    Private Shared Function ExtractLatestExplicitFieldTokens(context As ReportBuilderRequestContext) As List(Of String)
        Dim text = If(context?.LatestUserMessage, "")
        If String.IsNullOrWhiteSpace(text) Then Return New List(Of String)()
        Return Regex.Matches(text, "\b[A-Z][A-Z0-9_]{2,}\b") _
            .Cast(Of Match)() _
            .Select(Function(match) match.Value.Trim()) _
            .Where(Function(value) IsUsablePriorSchemaFieldToken(value)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Accepts 3 to 128 characters, a letter first, then only letters, digits and underscores. SQL
    ''' keywords and generic words like FIELD or SCHEMA are excluded, so wording in a message is not
    ''' mistaken for a field.
    ''' </summary>
    Private Shared Function IsUsablePriorSchemaFieldToken(value As String) As Boolean
        Dim token = If(value, "").Trim()
        If token.Length < 3 OrElse token.Length > 128 Then Return False
        If Not Regex.IsMatch(token, "^[A-Za-z][A-Za-z0-9_]*$") Then Return False
        Select Case token.ToUpperInvariant()
            Case "SQL", "SELECT", "FROM", "WHERE", "JOIN", "LEFT", "RIGHT", "INNER", "OUTER", _
                 "GROUP", "ORDER", "QUERY", "SCHEMA", "NOFILTER", "DATE", "FIELDS", "FIELD", _
                 "COLUMN", "COLUMNS"
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' A missing or blank status counts as active. Only an explicit non-"active" value, such as a
    ''' replaced or removed status, makes a mapping inactive.
    ''' </summary>
    Private Shared Function IsActiveSchemaMapping(mapping As ReportBuilderResolvedSchemaMapping) As Boolean
        Dim status = If(mapping?.MappingStatus, "").Trim()
        Return String.IsNullOrWhiteSpace(status) OrElse _
            String.Equals(status, "active", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsActiveTableScope(scope As ReportBuilderResolvedTableScope) As Boolean
        Dim status = If(scope?.ScopeStatus, "").Trim()
        Return String.IsNullOrWhiteSpace(status) OrElse _
            String.Equals(status, "active", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns True when either input is Nothing, so missing data never hides a column. Otherwise a
    ''' column is hidden only if some inactive mapping has the same trimmed table and column,
    ''' ignoring case, and a label that overlaps the column's matched term.
    ''' </summary>
    Private Shared Function IsActiveSchemaResultColumn(working As ReportBuilderWorkingContext, column As ReportBuilderSchemaResultColumn) As Boolean
        If working Is Nothing OrElse column Is Nothing Then Return True
        Return Not (If(working.ResolvedSchemaMappings, New List(Of ReportBuilderResolvedSchemaMapping)) _
                    .Any(Function(mapping) mapping IsNot Nothing AndAlso _
                                          Not IsActiveSchemaMapping(mapping) AndAlso _
                                          String.Equals(If(mapping.TableKey, "").Trim(), If(column.TableKey, "").Trim(), StringComparison.OrdinalIgnoreCase) AndAlso _
                                          String.Equals(If(mapping.ColumnName, "").Trim(), If(column.ColumnName, "").Trim(), StringComparison.OrdinalIgnoreCase) AndAlso _
                                          LabelsOverlap(mapping.UserLabel, column.MatchedTerm)))
    End Function

    ''' <summary>
    ''' Overlap here means equality of the two normalized tokens. A blank left token never overlaps,
    ''' so an inactive mapping without a label cannot hide a result column.
    ''' </summary>
    Private Shared Function LabelsOverlap(left As String, right As String) As Boolean
        Dim leftToken = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(left)
        Dim rightToken = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(right)
        Return Not String.IsNullOrWhiteSpace(leftToken) AndAlso _
            String.Equals(leftToken, rightToken, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Examples: label "Region" with table "dbo.R" and column "NAME" gives "; replacedBy=Region
    ''' =&gt; dbo.R.NAME". Only "dbo.R" with a blank column gives "; replacedBy=dbo.R", because the
    ''' trailing dot is trimmed. Everything blank leaves just "." trimmed to empty, so it returns
    ''' "".
    ''' </summary>
    Private Shared Function BuildMappingReplacementSummary(mapping As ReportBuilderResolvedSchemaMapping) As String
        If mapping Is Nothing Then Return ""
        Dim replacement = (If(mapping.SupersededByLabel, "")).Trim()
        Dim replacementColumn = $"{(If(mapping.SupersededByTableKey, "")).Trim()}.{(If(mapping.SupersededByColumnName, "")).Trim()}".Trim("."c)
        If String.IsNullOrWhiteSpace(replacement) AndAlso String.IsNullOrWhiteSpace(replacementColumn) Then Return ""
        If Not String.IsNullOrWhiteSpace(replacement) AndAlso Not String.IsNullOrWhiteSpace(replacementColumn) Then
            Return $"; replacedBy={replacement} => {replacementColumn}"
        End If
        Return $"; replacedBy={If(String.IsNullOrWhiteSpace(replacement), replacementColumn, replacement)}"
    End Function

    ''' <summary>
    ''' Assembles the full runtime prompt in this order: selection summary, connection facts,
    ''' runtime options, result observation, provider scope, task frame, system prompt, knowledge,
    ''' local expressions, working context, current report, conversation bridge, clarification
    ''' guidance, and finally the latest request. The last section is always added, so output is
    ''' non-empty whenever context exists.
    ''' </summary>
    Friend Function BuildRuntimeContext(context As ReportBuilderRequestContext,
                                       includeKnowledge As Boolean,
                                       includeSystemPrompt As Boolean,
                                       includeCurrentReport As Boolean,
                                       includeConversationBridge As Boolean,
                                       Optional stageName As String = "") As String
        If context Is Nothing Then Return ""

        Dim lines As New List(Of String)
        ' The selection contract is built before any section and recorded only after all sections
        ' are assembled. Any trace therefore follows the finished prompt.
        Dim selectionContract = ReportBuilderContextSelectionContractService.BuildForContext(context, stageName, Nothing, Nothing)
        Dim selectionSummary = ReportBuilderContextSelectionContractService.BuildPromptSummary(selectionContract)
        If Not String.IsNullOrWhiteSpace(selectionSummary) Then
            lines.Add(selectionSummary)
        End If
        If Not String.IsNullOrWhiteSpace(context.ConnectionName) Then
            lines.Add($"Connection profile: {context.ConnectionName}")
        End If
        If Not String.IsNullOrWhiteSpace(context.ViewName) Then
            lines.Add($"Active report/view: {context.ViewName}")
        End If
        If Not String.IsNullOrWhiteSpace(context.WorkspaceId) Then
            lines.Add($"Beltalor workspace: {context.WorkspaceId}")
        End If
        ' The options block appears when any one of the three flags is on. All three are then
        ' printed with yes or no, so the stage sees the off flags too.
        If context.ReportBuilderComposerOptionsAvailable OrElse context.ReportBuilderAutoRunEnabled OrElse context.ReportBuilderPreviewChangesEnabled Then
            lines.Add("ReportBuilder runtime options:")
            lines.Add($"- Composer options available: {If(context.ReportBuilderComposerOptionsAvailable, "yes", "no")}")
            lines.Add($"- Auto Run enabled: {If(context.ReportBuilderAutoRunEnabled, "yes", "no")}")
            lines.Add($"- Preview Changes enabled: {If(context.ReportBuilderPreviewChangesEnabled, "yes", "no")}")
        End If

        If context.LastResultObservation IsNot Nothing Then
            lines.Add(context.LastResultObservation.BuildPromptSummary(MaxRenderedWorkingTableScopes))
            ' The nullable result has three states: no value prints "unknown", True prints
            ' "current" and False prints "stale". Only the stale case adds the warning line below.
            Dim observationIsCurrent = BridgitResultObservationService.IsCurrentForSql(context.LastResultObservation, context.CurrentOpenedReportSql)
            lines.Add($"- Observation currency for current SQL: {If(Not observationIsCurrent.HasValue, "unknown", If(observationIsCurrent.Value, "current", "stale"))}")
            If observationIsCurrent.HasValue AndAlso Not observationIsCurrent.Value Then
                lines.Add("- The observation came from an earlier SQL revision. Do not use it to make claims about the current query result; run the current query to refresh the observation.")
            End If
        End If

        ' Empty for stages other than SQL builder, SQL repair and answer, or when there is no
        ' connection name, so the header is skipped.
        Dim providerScopeContext = BuildActiveProviderScopeContext(context, stageName)
        If Not String.IsNullOrWhiteSpace(providerScopeContext) Then
            lines.Add("Active database provider scope:")
            lines.Add(providerScopeContext)
        End If

        Dim conversationTaskFrame = InvokeBuildConversationTaskFramePrompt(context)
        If Not String.IsNullOrWhiteSpace(conversationTaskFrame) Then
            lines.Add(conversationTaskFrame)
        End If

        If includeSystemPrompt AndAlso Not String.IsNullOrWhiteSpace(context.SystemPrompt) Then
            lines.Add("Shared profile guidance and runtime context:")
            lines.Add(context.SystemPrompt.Trim())
        End If

        If includeKnowledge Then
            Dim targetedKnowledge = InvokeBuildTargetedKnowledgeContext(context, stageName)
            If Not String.IsNullOrWhiteSpace(targetedKnowledge) Then
                lines.Add("Most relevant saved knowledge for this request:")
                lines.Add(targetedKnowledge)
            End If
        End If

        ' Passes the instance profile loader so this path can fall back to the stored knowledge
        ' profile. The public overload passes no loader and relies only on cached knowledge. This
        ' step runs before the working-context prompt because it may install a new active saved
        ' example artifact.
        Dim localExpressionConversionContext = BuildLocalExpressionConversionContext(context, stageName, AddressOf LoadKnowledgeProfileForLocalExpressionContext)
        If Not String.IsNullOrWhiteSpace(localExpressionConversionContext) Then
            lines.Add(localExpressionConversionContext)
        End If

        Dim workingContextPrompt = BuildWorkingContextPrompt(context, stageName)
        If Not String.IsNullOrWhiteSpace(workingContextPrompt) Then
            lines.Add(workingContextPrompt)
        End If

        ' Both current-report blocks are controlled by the same flag. The evidence block adds a
        ' precedence note over older saved knowledge.
        If includeCurrentReport AndAlso Not String.IsNullOrWhiteSpace(context.CurrentReportContext) Then
            lines.Add("Current report context:")
            lines.Add(context.CurrentReportContext.Trim())
        End If
        If includeCurrentReport AndAlso Not String.IsNullOrWhiteSpace(context.SelectedOpenedReportEvidence) Then
            lines.Add("Model-requested exact opened-report evidence:")
            lines.Add(context.SelectedOpenedReportEvidence.Trim())
            lines.Add("This current-report evidence outranks conflicting older saved examples, successful queries, repair lessons, or memories.")
        End If

        If includeConversationBridge Then
            Dim conversationBridge = BuildConversationBridgeContext(context)
            If Not String.IsNullOrWhiteSpace(conversationBridge) Then
                lines.Add("Conversation bridge:")
                lines.Add(conversationBridge)
            End If
        End If

        Dim clarificationGuidance = InvokeBuildClarificationRecoveryGuidance(context)
        If Not String.IsNullOrWhiteSpace(clarificationGuidance) Then
            lines.Add("Clarification recovery guidance:")
            lines.Add(clarificationGuidance)
        End If

        lines.Add("Latest user request:")
        ' Falls back to the trimmed effective request when no callback is configured.
        lines.Add(InvokeBuildEffectiveTaskRequest(context))
        ReportBuilderContextSelectionContractService.RecordTrace(context, selectionContract)

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Builds a new store for each call. Any exception while loading is swallowed as Nothing, which
    ''' makes local expression hydration skip the profile rather than fail the prompt.
    ''' </summary>
    Private Function LoadKnowledgeProfileForLocalExpressionContext(connectionName As String) As ConnectionKnowledgeProfile
        If String.IsNullOrWhiteSpace(connectionName) Then Return Nothing
        Try
            Return New ConnectionKnowledgeStore(connectionName.Trim()).LoadProfile()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns dialect guidance only for the SQL builder, SQL repair and answer stages (stage names
    ''' compared ignoring case) and only when a connection name exists. Example of the name
    ''' fallback: a blank provider name with kind "abc" prints "Provider: abc". When both are blank
    ''' it prints "Generic SQL".
    ''' </summary>
    Friend Shared Function BuildActiveProviderScopeContext(context As ReportBuilderRequestContext, stageName As String) As String
        If context Is Nothing OrElse String.IsNullOrWhiteSpace(context.ConnectionName) Then Return ""
        If Not String.Equals(stageName, "SQL Builder Agent", StringComparison.OrdinalIgnoreCase) AndAlso _
           Not String.Equals(stageName, "SQL Repair Agent", StringComparison.OrdinalIgnoreCase) AndAlso _
           Not String.Equals(stageName, "Answer Agent", StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If

        Dim provider = ReportBuilderProviderMetadataService.ResolveProviderInfo(context.ConnectionName)
        Dim providerKind = (If(provider?.ProviderKind, "")).Trim()
        Dim providerName = (If(provider?.ProviderName, "")).Trim()
        If String.IsNullOrWhiteSpace(providerName) Then providerName = If(String.IsNullOrWhiteSpace(providerKind), "Generic SQL", providerKind)

        Dim lines As New List(Of String) From {
            $"- Provider: {providerName}",
            "- Keep agent-level dialect guidance schema-agnostic. Do not introduce specific table or field names unless they come from live schema, saved query patterns, or the current report context."
        }
        ' The capabilities are resolved from the kind and used twice: inside the kind-specific
        ' branch and in the general capability lines after it.
        Dim capabilities = ReportBuilderProviderMetadataService.ResolveCapabilities(providerKind)
        ' The lowercased kind is matched against fixed strings. Any unrecognized kind, including
        ' an empty one, falls to the generic branch, which prints the capability quote and
        ' concatenation settings.
        Select Case providerKind.ToLowerInvariant()
            Case "sqlserver"
                lines.Add("- Use SQL Server/T-SQL syntax. Square-bracket identifier quoting is valid when quoting is needed, and unquoted simple identifiers are valid when they are already executable.")
                lines.Add("- Use SQL Server-compatible aliases, string concatenation, date expressions, and row limiting.")
                ' Dynamic batch guidance is tied to this branch. For other kinds an enabled
                ' capability adds no positive line; only the disabled case below adds text.
                If capabilities.SupportsDynamicReadOnlyBatch Then
                    lines.Add("- Dynamic read-only SQL batches are supported only when the requested output shape requires provider-generated columns, such as a dynamic pivot. Use this path only for read-only report output, and prefer a plain SELECT/CTE when it can satisfy the request.")
                    lines.Add("- For SQL Server dynamic read-only batches, use DECLARE/SET/SELECT variable assignment and EXEC sp_executesql only to assemble and run a SELECT/CTE/PIVOT result. Use QUOTENAME for dynamic identifiers and keep all filters, joins, and source fields grounded in live schema or current SQL.")
                End If
            Case "intersystems"
                lines.Add("- Use InterSystems SQL syntax. Avoid SQL Server square-bracket identifier quoting unless a saved executable pattern proves it is valid for this connection.")
                lines.Add("- Use simple executable aliases without spaces, and preserve provider-valid aliases from saved executable SQL.")
                lines.Add("- Never use the ANSI-style date literal DATE 'yyyy-mm-dd'. InterSystems parses DATE as a function that requires parentheses.")
                lines.Add("- For fixed date comparisons in ODBC mode, use a single-quoted ISO value such as '2013-03-01'. If an explicitly typed date construct is required, use {d '2013-03-01'} or DATE('2013-03-01'). Prefer an executable current-report or saved-query pattern when one is supplied, and preserve the active connection's date mode.")
                lines.Add("- For row limits and sample previews, use InterSystems TOP syntax immediately after SELECT, such as SELECT TOP 7 ..., not FETCH FIRST or LIMIT.")
                lines.Add("- Do not generate CTEs for InterSystems connections unless this connection's runtime/provider metadata or saved executable knowledge explicitly proves CTE support. Prefer derived-table wrapping when an outer expression scope is needed.")
            Case "rocket-u2"
                lines.Add("- Use Rocket U2/UniVerse SQL syntax with SQL-89 implicit joins. Do not generate ANSI JOIN syntax.")
                lines.Add("- Do not create SELECT-list aliases or rename projected fields; use the physical field names returned by the database.")
                lines.Add("- Do not group by derived year or month values. Rocket U2 does not support those date-part grouping expressions; use a saved executable pattern only if this connection's knowledge explicitly provides one.")
                lines.Add("- For row limits and sample previews, use SAMPLE after the table expression, such as SELECT Account_ID FROM TRANS SAMPLE 10. Do not use TOP, FIRST, FETCH FIRST, or LIMIT for this provider.")
            Case "oracle"
                lines.Add("- Use Oracle SQL syntax. Use provider-valid identifier quoting only when needed and preserve Oracle-compatible aliases from saved executable SQL.")
                lines.Add("- Use Oracle-compatible concatenation, date expressions, and row limiting.")
            Case "postgresql"
                lines.Add("- Use PostgreSQL syntax. Use provider-valid identifier quoting only when needed and preserve PostgreSQL-compatible aliases from saved executable SQL.")
                lines.Add("- PostgreSQL folds unquoted mixed-case aliases to lowercase. If a requested output alias intentionally uses mixed case or spaces, quote that alias with double quotes, such as AS ""DOSYear"".")
                lines.Add("- Use PostgreSQL-compatible concatenation, date expressions, and row limiting.")
            Case Else
                lines.Add($"- Use the provider-compatible SQL dialect. Identifier quote start='{capabilities.IdentifierQuoteStart}', quote end='{capabilities.IdentifierQuoteEnd}', string concatenation operator='{capabilities.StringConcatenationOperator}', string concatenation function='{capabilities.StringConcatenationFunction}'.")
        End Select

        ' These capability lines are added for every provider after the dialect lines. A
        ' kind-specific rule and a general rule can therefore both appear, for example both
        ' forbidding CTEs.
        If capabilities.SupportsCommonTableExpressions Then
            lines.Add("- Common table expressions are supported for this provider when they are the cleanest way to preserve SQL scope.")
        Else
            lines.Add("- Common table expressions are not enabled for this provider scope. When a nested scope is required, prefer a derived table or existing provider-valid query shape.")
        End If
        If Not capabilities.SupportsWindowFunctions Then
            lines.Add("- Window functions are not enabled for this provider scope. Do not use ROW_NUMBER() OVER (...) or other window functions unless current-report or saved executable SQL for this active connection proves support. Use a provider-compatible correlated or derived-table pattern instead.")
        End If
        If Not capabilities.SupportsDynamicReadOnlyBatch Then
            lines.Add("- Dynamic SQL batches are not enabled for this provider. If provider-generated output columns would be required, ask a concise clarification question or return a normalized row-shaped result instead of inventing a static column list.")
        End If

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Public overload with no profile loader. Artifacts come only from the working context or the
    ''' cached knowledge selection, never from a freshly loaded profile.
    ''' </summary>
    Friend Shared Function BuildLocalExpressionConversionContext(context As ReportBuilderRequestContext,
                                                                 stageName As String) As String
        Return BuildLocalExpressionConversionContext(context, stageName, Nothing)
    End Function

    Private Shared Function BuildLocalExpressionConversionContext(context As ReportBuilderRequestContext,
                                                                 stageName As String,
                                                                 loadProfile As Func(Of String, ConnectionKnowledgeProfile)) As String
        ' Only the query planner, SQL builder and SQL repair stages receive this contract.
        If context Is Nothing OrElse Not IsLocalExpressionConversionStage(stageName) Then Return ""

        ' May build a new artifact from knowledge and store it on the working context as a side
        ' effect, even when this method returns an empty string afterwards.
        Dim artifact = ResolveLocalExpressionArtifact(context, loadProfile)
        Dim expressions = ConnectionKnowledgeStore.NormalizeEmbeddedExpressions(artifact?.EmbeddedExpressions)
        If expressions.Count = 0 Then Return ""

        Dim currentSql = ResolveCurrentSqlText(context, artifact)
        ' The request text joins the latest, effective and prior substantive messages plus repair
        ' feedback, skipping blanks. Any of them can therefore trigger conversion.
        Dim requestText = String.Join(" ", {
            context.LatestUserMessage,
            context.EffectiveUserRequest,
            context.PriorSubstantiveUserMessage,
            context.RepairFeedback
        }.Where(Function(value) Not String.IsNullOrWhiteSpace(value)))

        Dim requestedNames = ResolveRequestedExpressionNames(requestText, currentSql, expressions)
        Dim placeholders = ExtractLocalExpressionPlaceholders(currentSql)
        ' The contract is emitted only when something points at local expressions: a named
        ' expression, an @EX placeholder, conversion wording, or repair feedback that mentions a
        ' field an expression references.
        If requestedNames.Count = 0 AndAlso
           placeholders.Count = 0 AndAlso
           Not LooksLikeLocalExpressionConversionRequest(requestText) AndAlso
           Not LooksLikeLocalExpressionAliasFailure(context.RepairFeedback, expressions) Then
            Return ""
        End If

        ' Aliases come from AS clauses in the current SQL. They are later used to tell alias
        ' dependencies apart from schema fields.
        Dim availableSqlAliases = ExtractSelectAliases(currentSql)
        Dim lines As New List(Of String) From {
            "Local expression conversion contract:",
            "- The latest query work may require converting ReportBuilder/grid/local expressions into executable SQL.",
            "- This is a model-owned contextual SQL rewrite, not a hard-coded alias rewrite. Choose table aliases, derived-table aliases, CTE names, and nesting from the actual query shape.",
            "- Treat embedded expression metadata as binding formula evidence when the user asks to convert a named local expression, @EX placeholder, calculated field, or grid-level expression.",
            "- Grid-level expressions are post-query report expressions. Resolve bracketed field references against the report result set, selected output aliases, derived projections, subquery outputs, and embedded expression metadata before falling back to physical schema columns.",
            "- Build dependency lineage before writing SQL: local expression name -> referenced report-output fields/aliases -> selected SQL projection or derived expression -> source columns/functions.",
            "- For each requested expression, classify every bracketed dependency as current SELECT alias, another local expression, or base/schema field before writing SQL.",
            "- If a converted expression references a SELECT-list alias, another calculated expression, a subquery-derived output, or another field that is not scope-visible in the same SELECT body, preserve the current query as an inner derived query or provider-supported CTE and compute that expression in an outer query.",
            "- Prefer derived-table wrapping when the active provider scope does not explicitly support CTEs, including Cache or older InterSystems SQL connections.",
            "- Replace each requested @EXName placeholder projection with one converted SQL expression aliased as Name. Do not return an unaliased CASE, expression, or literal in that projection slot.",
            "- If the requested expression depends on another local expression or SELECT alias, materialize that dependency in the inner query first, then compute the requested expression exactly once in the outer SELECT. Do not also compute the requested expression in the inner SELECT beside its dependencies.",
            "- When an outer query computes the requested converted expression, remove the replaced @EX placeholder projection from the inner SELECT entirely. Do not leave an empty expression, parenthesized comment, NULL placeholder, or same-named inner alias for that converted expression.",
            "- Do not qualify calculated aliases or report-output aliases as physical table columns. For example, if WindowName is a SELECT alias, use the alias from the derived query scope, not BaseTable.WindowName.",
            "- If the existing query already has a valid CTE or derived-table shape for the active provider, extend that shape instead of forcing a specific alias name.",
            "- Keep placeholders and parameters from the original query unless the user explicitly supplied replacements.",
            "- Before returning SQL, verify no requested @EX placeholder or app-local syntax remains anywhere in the returned SQL, including inner derived queries, CTEs, literals, comments, and retained projections, unless the user explicitly asked to keep that same placeholder unchanged.",
            "- Before returning SQL, verify no converted expression references an alias defined in the same SELECT list, and verify every converted expression has the requested output alias."
        }

        If requestedNames.Count > 0 Then
            lines.Add($"- requested local expressions: {String.Join(", ", requestedNames)}")
        End If
        If placeholders.Count > 0 Then
            lines.Add($"- placeholders found in current SQL: {String.Join(", ", placeholders)}")
            ' Strips "@", keeps names that start with EX and have more characters, then drops the
            ' prefix. Example: "@EXMargin" gives the required alias "Margin".
            Dim requiredAliases = placeholders _
                .Select(Function(placeholder) placeholder.Trim().TrimStart("@"c)) _
                .Where(Function(placeholder) placeholder.StartsWith("EX", StringComparison.OrdinalIgnoreCase) AndAlso placeholder.Length > 2) _
                .Select(Function(placeholder) placeholder.Substring(2)) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()
            If requiredAliases.Count > 0 Then
                lines.Add($"- required output aliases for converted placeholders: {String.Join(", ", requiredAliases)}")
            End If
        End If
        If availableSqlAliases.Count > 0 Then
            lines.Add($"- current report/result projection aliases available as possible expression dependencies: {String.Join(", ", availableSqlAliases)}")
        End If

        lines.Add("Expression dependency summary:")
        ' A case-insensitive set of every named expression, used to classify a bracket reference
        ' as another local expression.
        Dim availableExpressionNames = New HashSet(Of String)(expressions _
                                                              .Select(Function(item) (If(item?.Name, "")).Trim()) _
                                                              .Where(Function(name) Not String.IsNullOrWhiteSpace(name)), _
                                                              StringComparer.OrdinalIgnoreCase)
        ' Collects the transitive local-expression dependencies of the directly requested
        ' expressions, so a dependency is described even when nothing names it directly.
        Dim dependencyNamesToRender = ResolveRequestedLocalExpressionDependencyNames(expressions, requestedNames, placeholders, requestText)
        For Each expression In expressions.Where(Function(item) ShouldRenderExpressionDependency(item, requestedNames, placeholders, requestText, dependencyNamesToRender))
            Dim dependencies = ExtractExpressionFieldReferences(expression.Expression)
            ' Alias dependencies are bracket references that match a SELECT alias in the current
            ' SQL.
            Dim aliasDependencies = dependencies _
                .Where(Function(item) availableSqlAliases.Contains(item)) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()
            ' Expression dependencies exclude the expression's own name, so a self-reference is
            ' not reported as needing an outer query.
            Dim expressionDependencies = dependencies _
                .Where(Function(item) availableExpressionNames.Contains(item) AndAlso
                                     Not String.Equals(item, (If(expression?.Name, "")).Trim(), StringComparison.OrdinalIgnoreCase)) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()
            Dim dataType = If(String.IsNullOrWhiteSpace(expression.DataType), "", $" ({expression.DataType.Trim()})")
            ' Per-dependency labels. A name that is both a SELECT alias and an expression is
            ' labelled as an alias, because the alias test runs first.
            Dim dependencyKindSummary = ClassifyExpressionDependencies(dependencies, availableSqlAliases, availableExpressionNames, (If(expression?.Name, "")).Trim())
            ' Any alias or expression dependency forces the outer-query shape. Example: Margin =
            ' [Revenue] - [Cost] with Revenue as an alias in the current SQL requires a derived
            ' query.
            Dim requiredSqlShape = If(aliasDependencies.Count > 0 OrElse expressionDependencies.Count > 0,
                                      "outer derived query or provider-supported CTE required; same SELECT conversion is invalid for these dependencies",
                                      "same SELECT conversion allowed only if remaining dependencies are base/schema fields visible in that SELECT")
            lines.Add($"- {expression.Name}{dataType}: dependencies={If(dependencies.Count = 0, "(none detected)", String.Join(", ", dependencies))}; dependencyKinds={dependencyKindSummary}; aliasDependencies={If(aliasDependencies.Count = 0, "(none detected)", String.Join(", ", aliasDependencies))}; localExpressionDependencies={If(expressionDependencies.Count = 0, "(none detected)", String.Join(", ", expressionDependencies))}; requiredSqlShape={requiredSqlShape}")
            If aliasDependencies.Count > 0 OrElse expressionDependencies.Count > 0 Then
                ' The inner fields that the outer query must read are the alias and expression
                ' dependencies combined and deduplicated. They are named in the rewrite plan so
                ' the expression is not computed beside them.
                Dim innerRetainedFields = aliasDependencies.Concat(expressionDependencies).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                lines.Add($"  rewritePlan={expression.Name}: keep the current SELECT as an inner derived query that exposes {String.Join(", ", innerRetainedFields)}; in the outer SELECT, project the inner query columns and compute {expression.Name} there. Do not define {expression.Name} beside {String.Join(", ", innerRetainedFields)} in the same SELECT list.")
            End If
        Next

        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Picks the artifact whose embedded expressions drive conversion. The active artifact wins
    ''' when it already has expressions. Otherwise a matching knowledge example is copied into a new
    ''' artifact and stored as the active one.
    ''' </summary>
    Private Shared Function ResolveLocalExpressionArtifact(context As ReportBuilderRequestContext,
                                                           loadProfile As Func(Of String, ConnectionKnowledgeProfile)) As ReportBuilderSavedExampleArtifact
        Dim activeArtifact = context?.WorkingContext?.ActiveSavedExampleArtifact
        If ConnectionKnowledgeStore.NormalizeEmbeddedExpressions(activeArtifact?.EmbeddedExpressions).Count > 0 Then
            Return activeArtifact
        End If

        Dim knowledgeExample = ResolveLocalExpressionKnowledgeExample(context, activeArtifact, loadProfile)
        If knowledgeExample Is Nothing OrElse _
           ConnectionKnowledgeStore.NormalizeEmbeddedExpressions(knowledgeExample.EmbeddedExpressions).Count = 0 Then
            ' With no usable knowledge example, the active artifact is returned as is. It may be
            ' Nothing or lack expressions, in which case the caller returns an empty string.
            Return activeArtifact
        End If

        ' SQL preference: the active artifact's own SQL, then the current SQL chain, then the
        ' example's template. This keeps the SQL the user is working on rather than the saved
        ' template.
        Dim sql = (If(activeArtifact?.Sql, "")).Trim()
        If String.IsNullOrWhiteSpace(sql) Then
            sql = ResolveCurrentSqlText(context, activeArtifact)
        End If
        If String.IsNullOrWhiteSpace(sql) Then
            sql = (If(knowledgeExample.SqlTemplate, "")).Trim()
        End If

        ' All copied text is trimmed. A blank source kind defaults to "example_report".
        ' Expressions are taken through the store's clone helper.
        Dim artifact As New ReportBuilderSavedExampleArtifact() With {
            .SourceKind = If(String.IsNullOrWhiteSpace(knowledgeExample.SourceKind), "example_report", knowledgeExample.SourceKind.Trim()),
            .SourceId = (If(knowledgeExample.Id, "")).Trim(),
            .SourceName = (If(knowledgeExample.Name, "")).Trim(),
            .SourceViewName = (If(knowledgeExample.SourceViewName, "")).Trim(),
            .SourceFilePath = (If(knowledgeExample.SourceFilePath, "")).Trim(),
            .Description = (If(knowledgeExample.Description, "")).Trim(),
            .UserRequest = (If(knowledgeExample.UserRequest, "")).Trim(),
            .Sql = sql,
            .FinishedReportDescription = (If(knowledgeExample.FinishedReportDescription, "")).Trim(),
            .FinishedReportXml = (If(knowledgeExample.FinishedReportXml, "")).Trim(),
            .VisualizeDescription = (If(knowledgeExample.VisualizeDescription, "")).Trim(),
            .VisualizeXml = (If(knowledgeExample.VisualizeXml, "")).Trim(),
            .EmbeddedExpressions = ConnectionKnowledgeStore.CloneEmbeddedExpressions(knowledgeExample.EmbeddedExpressions)
        }
        ' Parameter names are normalized by trimming "?" from each end, then blanks are dropped,
        ' duplicates removed ignoring case, and the rest sorted case-insensitively.
        artifact.StoredParameterNames = ConnectionKnowledgeStore.CloneKnowledgeParameters(knowledgeExample.Parameters) _
            .Select(Function(parameter) NormalizeParameterName(parameter?.Name)) _
            .Where(Function(name) Not String.IsNullOrWhiteSpace(name)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase) _
            .ToList()
        artifact.UpdatedAtUtc = DateTime.UtcNow
        ' Storing the artifact makes it the active saved example, which BuildWorkingContextPrompt
        ' then renders for this and later stages.
        If context IsNot Nothing AndAlso context.WorkingContext IsNot Nothing Then
            context.WorkingContext.ActiveSavedExampleArtifact = artifact
        End If
        Return artifact
    End Function

    ''' <summary>
    ''' Chooses a knowledge example that has embedded expressions. The candidate order of preference
    ''' is matching id or name, then matching SQL signature, then a name that appears in the request
    ''' text, then the first candidate.
    ''' </summary>
    Private Shared Function ResolveLocalExpressionKnowledgeExample(context As ReportBuilderRequestContext,
                                                                   activeArtifact As ReportBuilderSavedExampleArtifact,
                                                                   loadProfile As Func(Of String, ConnectionKnowledgeProfile)) As KnowledgeExampleReport
        Dim activeArtifactId = (If(activeArtifact?.SourceId, "")).Trim()
        Dim activeArtifactName = (If(activeArtifact?.SourceName, "")).Trim()
        Dim activeArtifactSql = ResolveCurrentSqlText(context, activeArtifact)
        ' Only cached candidates that carry at least one normalized embedded expression are
        ' considered.
        Dim candidates = If(context?.CachedKnowledgeSelection?.ExampleReports, New List(Of KnowledgeRetrievalRankedItem(Of KnowledgeExampleReport))()) _
            .Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing) _
            .Select(Function(item) item.Item) _
            .Where(Function(item) ConnectionKnowledgeStore.NormalizeEmbeddedExpressions(item.EmbeddedExpressions).Count > 0) _
            .ToList()

        ' The profile is loaded only when the cache offers nothing and the request or current SQL
        ' actually points at local expressions. This avoids loading for ordinary turns.
        If candidates.Count = 0 AndAlso ShouldHydrateLocalExpressionProfile(context, activeArtifact) Then
            Dim profile = LoadLocalExpressionProfile(If(context?.ConnectionName, ""), loadProfile)
            If profile?.ExampleReports IsNot Nothing Then
                candidates = profile.ExampleReports _
                    .Where(Function(item) item IsNot Nothing AndAlso ConnectionKnowledgeStore.NormalizeEmbeddedExpressions(item.EmbeddedExpressions).Count > 0) _
                    .ToList()
            End If
        End If

        If candidates.Count = 0 Then Return Nothing

        ' An id match or a name match counts, each ignored when the active artifact's value is
        ' blank, so blank ids never match blank ids.
        Dim matchByIdOrName = candidates.FirstOrDefault(Function(item)
                                                            Return (Not String.IsNullOrWhiteSpace(activeArtifactId) AndAlso
                                                                    String.Equals((If(item.Id, "")).Trim(), activeArtifactId, StringComparison.OrdinalIgnoreCase)) OrElse
                                                                   (Not String.IsNullOrWhiteSpace(activeArtifactName) AndAlso
                                                                    String.Equals((If(item.Name, "")).Trim(), activeArtifactName, StringComparison.OrdinalIgnoreCase))
                                                        End Function)
        If matchByIdOrName IsNot Nothing Then Return matchByIdOrName

        If Not String.IsNullOrWhiteSpace(activeArtifactSql) Then
            ' Compares the active SQL against each example's template using normalized signatures.
            Dim matchBySql = candidates.FirstOrDefault(Function(item) SqlSignaturesMatch(activeArtifactSql, If(item.SqlTemplate, "")))
            If matchBySql IsNot Nothing Then Return matchBySql
        End If

        Dim requestText = String.Join(" ", New String() {
            If(context?.LatestUserMessage, ""),
            If(context?.EffectiveUserRequest, ""),
            If(context?.PriorSubstantiveUserMessage, "")
        })
        ' A plain case-insensitive substring test. Example: a request mentioning "Monthly Margin
        ' Report" matches an example named "Margin Report".
        Dim matchByRequest = candidates.FirstOrDefault(Function(item)
                                                           Dim itemName = (If(item.Name, "")).Trim()
                                                           Return Not String.IsNullOrWhiteSpace(itemName) AndAlso
                                                                  requestText.IndexOf(itemName, StringComparison.OrdinalIgnoreCase) >= 0
                                                       End Function)
        If matchByRequest IsNot Nothing Then Return matchByRequest

        Return candidates.FirstOrDefault()
    End Function

    Private Shared Function ShouldHydrateLocalExpressionProfile(context As ReportBuilderRequestContext,
                                                                activeArtifact As ReportBuilderSavedExampleArtifact) As Boolean
        Dim requestText = String.Join(" ", New String() {
            If(context?.LatestUserMessage, ""),
            If(context?.EffectiveUserRequest, ""),
            If(context?.PriorSubstantiveUserMessage, ""),
            If(context?.RepairFeedback, "")
        })
        If LooksLikeLocalExpressionConversionRequest(requestText) OrElse
           requestText.IndexOf("@EX", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        Return ExtractLocalExpressionPlaceholders(ResolveCurrentSqlText(context, activeArtifact)).Count > 0
    End Function

    ''' <summary>
    ''' A missing loader or connection name, or any exception thrown by the loader, yields Nothing.
    ''' </summary>
    Private Shared Function LoadLocalExpressionProfile(connectionName As String,
                                                       loadProfile As Func(Of String, ConnectionKnowledgeProfile)) As ConnectionKnowledgeProfile
        If loadProfile Is Nothing OrElse String.IsNullOrWhiteSpace(connectionName) Then Return Nothing
        Try
            Return loadProfile(connectionName.Trim())
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Example: "?StartDate?" becomes "StartDate". Only question marks at either end are removed.
    ''' </summary>
    Private Shared Function NormalizeParameterName(value As String) As String
        Return (If(value, "")).Trim().Trim("?"c)
    End Function

    ''' <summary>
    ''' First compares the store's normalized signatures ignoring case. If they differ, it retries
    ''' after collapsing whitespace around "||". Example: "a || b" and "a||b" then match.
    ''' </summary>
    Private Shared Function SqlSignaturesMatch(leftSql As String, rightSql As String) As Boolean
        Dim leftSignature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(leftSql)
        Dim rightSignature = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(rightSql)
        If String.Equals(leftSignature, rightSignature, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return String.Equals(NormalizeSqlComparisonSignature(leftSignature), NormalizeSqlComparisonSignature(rightSignature), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function NormalizeSqlComparisonSignature(signature As String) As String
        Dim value = (If(signature, "")).Trim()
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Return Regex.Replace(value, "\s*\|\|\s*", "||")
    End Function

    Private Shared Function IsLocalExpressionConversionStage(stageName As String) As Boolean
        Return String.Equals(stageName, "Query Planner Agent", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(stageName, "SQL Builder Agent", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(stageName, "SQL Repair Agent", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the first non-blank SQL, trimmed. The order is opened report SQL, last generated,
    ''' last applied, the stored opened-report SQL, then the artifact's SQL. Returns "" when all are
    ''' blank.
    ''' </summary>
    Private Shared Function ResolveCurrentSqlText(context As ReportBuilderRequestContext, artifact As ReportBuilderSavedExampleArtifact) As String
        Return If((New String() {
            context?.CurrentOpenedReportSql,
            context?.WorkingContext?.CurrentSqlState?.LastGeneratedSql,
            context?.WorkingContext?.CurrentSqlState?.LastAppliedSql,
            context?.WorkingContext?.CurrentSqlState?.OpenedReportSql,
            artifact?.Sql
        }).FirstOrDefault(Function(value) Not String.IsNullOrWhiteSpace(value)), "").Trim()
    End Function

    Private Shared Function ResolveRequestedExpressionNames(requestText As String,
                                                            currentSql As String,
                                                            expressions As List(Of KnowledgeEmbeddedExpression)) As List(Of String)
        Dim combinedText = String.Join(" ", New String() {If(requestText, ""), If(currentSql, "")})
        Dim names As New List(Of String)
        For Each expression In expressions
            Dim name = (If(expression?.Name, "")).Trim()
            If String.IsNullOrWhiteSpace(name) Then Continue For
            If Regex.IsMatch(combinedText, "(?<![A-Za-z0-9_])@?EX" & Regex.Escape(name) & "(?![A-Za-z0-9_])", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(combinedText, "(?<![A-Za-z0-9_])" & Regex.Escape(name) & "(?![A-Za-z0-9_])", RegexOptions.IgnoreCase) Then
                If Not names.Contains(name, StringComparer.OrdinalIgnoreCase) Then names.Add(name)
            End If
        Next
        Return names
    End Function

    Private Shared Function ExtractLocalExpressionPlaceholders(sql As String) As List(Of String)
        Return Regex.Matches(If(sql, ""), "@EX[A-Za-z][A-Za-z0-9_]*", RegexOptions.IgnoreCase) _
            .Cast(Of Match)() _
            .Select(Function(match) match.Value.Trim()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Only bracketed names that start with a letter and contain word characters are captured.
    ''' "[Net Amount]" or "[1stQtr]" yield nothing.
    ''' </summary>
    Private Shared Function ExtractExpressionFieldReferences(expressionText As String) As List(Of String)
        Return Regex.Matches(If(expressionText, ""), "\[([A-Za-z][A-Za-z0-9_]*)\]", RegexOptions.IgnoreCase) _
            .Cast(Of Match)() _
            .Select(Function(match) match.Groups(1).Value.Trim()) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Collects names following AS, with an optional surrounding quote character. Matching is by
    ''' regex over the whole text, not by parsing SELECT lists.
    ''' </summary>
    Private Shared Function ExtractSelectAliases(sql As String) As HashSet(Of String)
        Dim aliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(sql) Then Return aliases
        For Each match As Match In Regex.Matches(sql, "\bAS\s+[""`']?(?<alias>[A-Za-z][A-Za-z0-9_]*)[""`']?", RegexOptions.IgnoreCase)
            If match.Success AndAlso match.Groups("alias").Success Then
                aliases.Add(match.Groups("alias").Value.Trim())
            End If
        Next
        Return aliases
    End Function

    ''' <summary>
    ''' Produces "name=kind" pairs in dependency order. The alias test runs first, then the
    ''' local-expression test (excluding the current expression), then the schema-or-unresolved
    ''' fallback.
    ''' </summary>
    Private Shared Function ClassifyExpressionDependencies(dependencies As List(Of String),
                                                           sqlAliases As HashSet(Of String),
                                                           expressionNames As HashSet(Of String),
                                                           currentExpressionName As String) As String
        If dependencies Is Nothing OrElse dependencies.Count = 0 Then Return "(none detected)"
        Dim classified = dependencies.Select(Function(dependency)
                                                  Dim kind As String
                                                  If sqlAliases IsNot Nothing AndAlso sqlAliases.Contains(dependency) Then
                                                      kind = "current SELECT alias"
                                                  ElseIf expressionNames IsNot Nothing AndAlso expressionNames.Contains(dependency) AndAlso
                                                         Not String.Equals(dependency, If(currentExpressionName, ""), StringComparison.OrdinalIgnoreCase) Then
                                                      kind = "local expression"
                                                  Else
                                                      kind = "base/schema field or unresolved report field"
                                                  End If
                                                  Return $"{dependency}={kind}"
                                              End Function).ToList()
        Return String.Join(", ", classified)
    End Function

    ''' <summary>
    ''' Singleline lets ".*" span line breaks. Example: "convert the Margin expression" and
    ''' "calculated expressions" both match; "expression" alone does not.
    ''' </summary>
    Private Shared Function LooksLikeLocalExpressionConversionRequest(requestText As String) As Boolean
        Return Regex.IsMatch(If(requestText, ""),
                             "\b(?:grid(?:-|\s+)level|local|embedded|calculated)\s+expressions?\b|\bconvert\s+.*\bexpressions?\b|\bexpressions?\s+.*\bSQL\s+logic\b",
                             RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    ''' <summary>
    ''' Repair feedback qualifies only when it contains "Field" and names, as a whole word, some
    ''' bracket reference used by any expression.
    ''' </summary>
    Private Shared Function LooksLikeLocalExpressionAliasFailure(repairFeedback As String, expressions As List(Of KnowledgeEmbeddedExpression)) As Boolean
        Dim text = If(repairFeedback, "")
        If String.IsNullOrWhiteSpace(text) OrElse text.IndexOf("Field", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return False
        End If

        Dim fieldNames = expressions _
            .SelectMany(Function(item) ExtractExpressionFieldReferences(item.Expression)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()

        Return fieldNames.Any(Function(fieldName)
                                  Return Regex.IsMatch(text,
                                                       "(?<![A-Za-z0-9_])" & Regex.Escape(fieldName) & "(?![A-Za-z0-9_])",
                                                       RegexOptions.IgnoreCase)
                              End Function)
    End Function

    ''' <summary>
    ''' Returns the transitive expression dependencies of directly requested expressions. It does
    ''' not include the requested names themselves unless another requested expression references
    ''' them.
    ''' </summary>
    Private Shared Function ResolveRequestedLocalExpressionDependencyNames(expressions As List(Of KnowledgeEmbeddedExpression),
                                                                           requestedNames As List(Of String),
                                                                           placeholders As List(Of String),
                                                                           requestText As String) As HashSet(Of String)
        Dim dependenciesToRender As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If expressions Is Nothing OrElse expressions.Count = 0 Then Return dependenciesToRender

        ' Duplicate names keep the first expression in list order, and lookups ignore case.
        Dim expressionsByName = expressions _
            .Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Name)) _
            .GroupBy(Function(item) item.Name.Trim(), StringComparer.OrdinalIgnoreCase) _
            .ToDictionary(Function(group) group.Key,
                           Function(group) group.First(),
                           StringComparer.OrdinalIgnoreCase)
        If expressionsByName.Count = 0 Then Return dependenciesToRender

        ' Uses the same predicate as rendering but with no dependency set, so only direct requests
        ' seed the walk.
        Dim directlyRequestedNames = expressions _
            .Where(Function(item) ShouldRenderExpressionDependency(item, requestedNames, placeholders, requestText, Nothing)) _
            .Select(Function(item) (If(item?.Name, "")).Trim()) _
            .Where(Function(name) Not String.IsNullOrWhiteSpace(name)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
        ' One visited set is shared across every root, so each expression is expanded once even
        ' when several roots reach it.
        Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each expressionName In directlyRequestedNames
            AddLocalExpressionDependencies(expressionName, expressionsByName, dependenciesToRender, visited)
        Next

        Return dependenciesToRender
    End Function

    ''' <summary>
    ''' Walks bracket references depth-first. Example: A references [B] and B references [A].
    ''' Starting at A adds B, expands B, adds A, and stops because A is already visited, which ends
    ''' the cycle.
    ''' </summary>
    Private Shared Sub AddLocalExpressionDependencies(expressionName As String,
                                                      expressionsByName As Dictionary(Of String, KnowledgeEmbeddedExpression),
                                                      dependenciesToRender As HashSet(Of String),
                                                      visited As HashSet(Of String))
        Dim normalizedName = (If(expressionName, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedName) OrElse visited.Contains(normalizedName) OrElse Not expressionsByName.ContainsKey(normalizedName) Then
            Return
        End If

        visited.Add(normalizedName)
        Dim expression = expressionsByName(normalizedName)
        For Each dependency In ExtractExpressionFieldReferences(expression.Expression)
            ' HashSet.Add returns False for a name already collected, so recursion happens only
            ' the first time a dependency is found.
            If expressionsByName.ContainsKey(dependency) AndAlso dependenciesToRender.Add(dependency) Then
                AddLocalExpressionDependencies(dependency, expressionsByName, dependenciesToRender, visited)
            End If
        Next
    End Sub

    Private Shared Function ShouldRenderExpressionDependency(expression As KnowledgeEmbeddedExpression,
                                                             requestedNames As List(Of String),
                                                             placeholders As List(Of String),
                                                             requestText As String,
                                                             dependencyNamesToRender As HashSet(Of String)) As Boolean
        Dim expressionName = (If(expression?.Name, "")).Trim()
        If String.IsNullOrWhiteSpace(expressionName) Then Return False
        If dependencyNamesToRender IsNot Nothing AndAlso dependencyNamesToRender.Contains(expressionName) Then Return True
        If requestedNames.Contains(expressionName, StringComparer.OrdinalIgnoreCase) Then Return True
        If placeholders.Any(Function(placeholder) String.Equals(placeholder.TrimStart("@"c), $"EX{expressionName}", StringComparison.OrdinalIgnoreCase)) Then Return True
        If requestedNames.Count = 0 AndAlso placeholders.Count = 0 AndAlso LooksLikeLocalExpressionConversionRequest(requestText) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' A mapping is shown when its table is in the current SQL, when its column or table.column
    ''' appears among the current projections, or when it did not come from a schema lookup.
    ''' Schema-lookup mappings otherwise need their label, column or table.column to be referenced
    ''' by the request.
    ''' </summary>
    Private Shared Function ShouldRenderWorkingSchemaMapping(mapping As ReportBuilderResolvedSchemaMapping,
                                                            schemaReferenceIdentifiers As HashSet(Of String),
                                                            currentSqlTableKeys As HashSet(Of String),
                                                            currentSqlProjectionIdentifiers As HashSet(Of String)) As Boolean
        If mapping Is Nothing Then Return False
        Dim tableKey = (If(mapping.TableKey, "")).Trim()
        Dim columnName = (If(mapping.ColumnName, "")).Trim()
        If String.IsNullOrWhiteSpace(tableKey) OrElse String.IsNullOrWhiteSpace(columnName) Then Return False
        If currentSqlTableKeys IsNot Nothing AndAlso currentSqlTableKeys.Contains(tableKey) Then Return True
        If currentSqlProjectionIdentifiers IsNot Nothing Then
            ' Both forms are normalized. Example: projection "dbo.ACCT.NO" is stored as
            ' "dboacctno", so table key "dbo.ACCT" plus column "NO" matches through the joined
            ' form.
            If currentSqlProjectionIdentifiers.Contains(NormalizeSchemaReference(columnName)) OrElse
               currentSqlProjectionIdentifiers.Contains(NormalizeSchemaReference($"{tableKey}.{columnName}")) Then
                Return True
            End If
        End If
        If Not IsSchemaLookupSourceStage(mapping.SourceStage) Then Return True
        If schemaReferenceIdentifiers Is Nothing OrElse schemaReferenceIdentifiers.Count = 0 Then Return False
        Dim userLabel = (If(mapping.UserLabel, "")).Trim()
        If Not String.IsNullOrWhiteSpace(userLabel) AndAlso schemaReferenceIdentifiers.Contains(NormalizeSchemaReference(userLabel)) Then Return True
        Return schemaReferenceIdentifiers.Contains(NormalizeSchemaReference(columnName)) OrElse
               schemaReferenceIdentifiers.Contains(NormalizeSchemaReference($"{tableKey}.{columnName}"))
    End Function

    ''' <summary>
    ''' Same rules as for mappings, applied to tables. A schema-lookup scope is shown when the
    ''' request references the full key or its last dotted segment. Example: "dbo.ACCOUNTS" matches
    ''' a request containing "accounts".
    ''' </summary>
    Private Shared Function ShouldRenderWorkingTableScope(scope As ReportBuilderResolvedTableScope,
                                                          schemaReferenceIdentifiers As HashSet(Of String),
                                                          currentSqlTableKeys As HashSet(Of String)) As Boolean
        If scope Is Nothing OrElse String.IsNullOrWhiteSpace(scope.TableKey) Then Return False
        Dim tableKey = scope.TableKey.Trim()
        If currentSqlTableKeys IsNot Nothing AndAlso currentSqlTableKeys.Contains(tableKey) Then Return True
        If Not IsSchemaLookupSourceStage(scope.SourceStage) Then Return True
        If schemaReferenceIdentifiers Is Nothing OrElse schemaReferenceIdentifiers.Count = 0 Then Return False
        If schemaReferenceIdentifiers.Contains(NormalizeSchemaReference(tableKey)) Then Return True
        Dim tableLeaf = tableKey.Split("."c).LastOrDefault()
        Return Not String.IsNullOrWhiteSpace(tableLeaf) AndAlso schemaReferenceIdentifiers.Contains(NormalizeSchemaReference(tableLeaf))
    End Function

    Private Shared Function ShouldRenderLastSchemaResultColumns(context As ReportBuilderRequestContext,
                                                                 resultSet As ReportBuilderSchemaResultSet,
                                                                 schemaReferenceIdentifiers As HashSet(Of String)) As Boolean
        If resultSet Is Nothing OrElse resultSet.Columns Is Nothing OrElse resultSet.Columns.Count = 0 Then Return False
        ' A routing pending-state target of "prior_schema_results" activates the columns
        ' regardless of wording.
        If String.Equals((If(context?.Trace?.Routing?.PendingStateTarget, "")).Trim(), "prior_schema_results", StringComparison.OrdinalIgnoreCase) Then Return True
        Dim requestText = String.Join(" ", {
            If(context?.LatestUserMessage, ""),
            If(context?.EffectiveUserRequest, ""),
            If(context?.PendingQueryClarificationEffectiveRequest, ""),
            If(context?.Trace?.Routing?.Summary, "")
        }).Trim()
        ' Broad reference words such as "that", "them" or "results" anywhere in the combined
        ' request text are enough to activate the prior columns.
        If Regex.IsMatch(requestText, "\b(?:those|that|these|them|prior|previous|last|listed|above|result|results)\b", RegexOptions.IgnoreCase) Then
            Return True
        End If
        If schemaReferenceIdentifiers Is Nothing OrElse schemaReferenceIdentifiers.Count = 0 Then Return False
        For Each column In resultSet.Columns
            If column Is Nothing Then Continue For
            If schemaReferenceIdentifiers.Contains(NormalizeSchemaReference(column.ColumnName)) OrElse
               schemaReferenceIdentifiers.Contains(NormalizeSchemaReference($"{column.TableKey}.{column.ColumnName}")) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Gathers identifiers from the latest message, effective request, pending clarification
    ''' request, routing summary, and every list in the declared evidence needs.
    ''' </summary>
    Private Shared Function BuildWorkingSchemaReferenceIdentifiers(context As ReportBuilderRequestContext) As HashSet(Of String)
        Dim identifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        AddSchemaReferenceIdentifiers(identifiers, context?.LatestUserMessage)
        AddSchemaReferenceIdentifiers(identifiers, context?.EffectiveUserRequest)
        AddSchemaReferenceIdentifiers(identifiers, context?.PendingQueryClarificationEffectiveRequest)
        AddSchemaReferenceIdentifiers(identifiers, context?.Trace?.Routing?.Summary)

        Dim needs = context?.DeclaredEvidenceNeeds
        If needs IsNot Nothing Then
            AddSchemaReferenceIdentifiers(identifiers, If(needs.Fields, New List(Of String)))
            AddSchemaReferenceIdentifiers(identifiers, If(needs.Tables, New List(Of String)))
            AddSchemaReferenceIdentifiers(identifiers, If(needs.Filters, New List(Of String)))
            AddSchemaReferenceIdentifiers(identifiers, If(needs.Outputs, New List(Of String)))
            AddSchemaReferenceIdentifiers(identifiers, If(needs.Joins, New List(Of String)))
            AddSchemaReferenceIdentifiers(identifiers, If(needs.CurrentSqlDependencies, New List(Of String)))
        End If

        Return identifiers
    End Function

    Private Shared Function BuildCurrentSqlTableKeySet(working As ReportBuilderWorkingContext) As HashSet(Of String)
        Dim tableKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If working?.CurrentSqlState?.CurrentQueryTables Is Nothing Then Return tableKeys

        For Each tableKey In working.CurrentSqlState.CurrentQueryTables
            If Not String.IsNullOrWhiteSpace(tableKey) Then
                tableKeys.Add(tableKey.Trim())
            End If
        Next
        Return tableKeys
    End Function

    Private Shared Function BuildCurrentSqlProjectionIdentifierSet(working As ReportBuilderWorkingContext) As HashSet(Of String)
        Dim identifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If working?.CurrentSqlState?.CurrentQueryProjections Is Nothing Then Return identifiers

        For Each projection In working.CurrentSqlState.CurrentQueryProjections
            AddSchemaReferenceIdentifiers(identifiers, projection)
        Next
        Return identifiers
    End Function

    Private Shared Sub AddSchemaReferenceIdentifiers(target As HashSet(Of String), values As IEnumerable(Of String))
        If target Is Nothing Then Return
        For Each value In If(values, Enumerable.Empty(Of String)())
            AddSchemaReferenceIdentifiers(target, value)
        Next
    End Sub

    ''' <summary>
    ''' Each value contributes its whole normalized text, each dot-separated part, and each word or
    ''' digit run. Example: "dbo.ACCT_NO = 5" adds "dboacct_no5", "dbo", "acct_no5", "acct_no" and
    ''' "5".
    ''' </summary>
    Private Shared Sub AddSchemaReferenceIdentifiers(target As HashSet(Of String), value As String)
        If target Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return
        Dim text = value.Trim()
        AddNormalizedSchemaReference(target, text)
        For Each part In text.Split("."c)
            AddNormalizedSchemaReference(target, part)
        Next
        For Each token As Match In Regex.Matches(text, "[A-Za-z][A-Za-z0-9_]*|\d+")
            AddNormalizedSchemaReference(target, token.Value)
        Next
    End Sub

    Private Shared Sub AddNormalizedSchemaReference(target As HashSet(Of String), value As String)
        Dim normalized = NormalizeSchemaReference(value)
        If Not String.IsNullOrWhiteSpace(normalized) Then
            target.Add(normalized)
        End If
    End Sub

    ''' <summary>
    ''' Removes every character except letters, digits and underscore, then lowercases invariantly.
    ''' Example: "Cust Name" becomes "custname", so spaced and joined spellings compare equal.
    ''' </summary>
    Private Shared Function NormalizeSchemaReference(value As String) As String
        Return Regex.Replace(If(value, ""), "[^A-Za-z0-9_]+", "").Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Any source stage that starts with "schema_lookup", ignoring case, counts as a schema lookup.
    ''' </summary>
    Private Shared Function IsSchemaLookupSourceStage(sourceStage As String) As Boolean
        Return (If(sourceStage, "")).Trim().StartsWith("schema_lookup", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The prior substantive request is included only when it differs from the latest message,
    ''' compared trimmed and ignoring case. The prior assistant message is included in full whenever
    ''' present.
    ''' </summary>
    Friend Shared Function BuildConversationBridgeContext(context As ReportBuilderRequestContext) As String
        If context Is Nothing Then Return ""

        Dim lines As New List(Of String)
        If Not String.IsNullOrWhiteSpace(context.PriorSubstantiveUserMessage) AndAlso
           Not String.Equals(context.PriorSubstantiveUserMessage.Trim(), If(context.LatestUserMessage, "").Trim(), StringComparison.OrdinalIgnoreCase) Then
            lines.Add($"Prior substantive user request: {context.PriorSubstantiveUserMessage.Trim()}")
        End If
        If Not String.IsNullOrWhiteSpace(context.PriorAssistantMessage) Then
            lines.Add($"Most recent assistant context: {context.PriorAssistantMessage.Trim()}")
        End If
        Return String.Join(vbCrLf, lines).Trim()
    End Function

    ''' <summary>
    ''' Each wrapper returns an empty string when its delegate is missing, so the matching section
    ''' in BuildRuntimeContext is skipped.
    ''' </summary>
    Private Function InvokeBuildConversationTaskFramePrompt(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildConversationTaskFramePrompt Is Nothing Then Return ""
        Return _callbacks.BuildConversationTaskFramePrompt.Invoke(context)
    End Function

    Private Function InvokeBuildTargetedKnowledgeContext(context As ReportBuilderRequestContext, stageName As String) As String
        If _callbacks.BuildTargetedKnowledgeContext Is Nothing Then Return ""
        Return _callbacks.BuildTargetedKnowledgeContext.Invoke(context, stageName)
    End Function

    Private Function InvokeBuildClarificationRecoveryGuidance(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildClarificationRecoveryGuidance Is Nothing Then Return ""
        Return _callbacks.BuildClarificationRecoveryGuidance.Invoke(context)
    End Function

    ''' <summary>
    ''' Unlike the other wrappers, this one falls back to the effective request, because the
    ''' latest-request section is always written.
    ''' </summary>
    Private Function InvokeBuildEffectiveTaskRequest(context As ReportBuilderRequestContext) As String
        If _callbacks.BuildEffectiveTaskRequest Is Nothing Then Return If(context?.EffectiveUserRequest, "").Trim()
        Return _callbacks.BuildEffectiveTaskRequest.Invoke(context)
    End Function

    Private Shared Function TrimForPrompt(text As String, maxLength As Integer) As String
        Return ReportBuilderKnowledgeContextRenderingService.TrimForPrompt(text, maxLength)
    End Function
End Class
