' Assembles the text that the report-builder chat sends to a language model: a tagged evidence
' block describing the report open in the designer or viewer, a system prompt that combines
' connection and provider details with saved or default pipeline guidance, and a chat session id
' for each connection. Evidence sections come from small formatters that return an empty string
' when they have nothing to say, and the section writer drops empty content, so missing data
' leaves a section out. Each prompt builder resolves a connection name first, using an override,
' then the selected connection, then "Not selected". The knowledge-store loaders treat "Not
' selected" as having no saved profile. Saved knowledge is read through ConnectionKnowledgeStore,
' and each loader catches exceptions and returns Nothing or a default text, so a failed read does
' not stop the prompt from being built.
Imports System.Drawing
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Mail
Imports DevExpress.Data
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports DevExpress.AIIntegration.WinForms.Chat
Imports Microsoft.Extensions.AI

Partial Public Class VDMMain
    Inherits RibbonForm

#Region "Members"

    ''' <summary>
    ''' Forms the first segment of each chat id built by BuildBuilderChatId, ahead of the sanitized
    ''' connection name and the owner id.
    ''' </summary>
    Private Const MainBuilderChatIdPrefix As String = "ReportBuilder"

#End Region

#Region "Store Opened Report into Report Builder Chat"

    ''' <summary>
    ''' Builds model-facing evidence from the report that is currently open in Designer/Viewer.
    ''' </summary>
    Private Function BuildReportBuilderOpenedReportEvidenceCatalog(currentView As ViewInfo,
                                                                   currentQuerySql As String,
                                                                    querySource As String,
                                                                    connectionName As String,
                                                                    usesAdvancedQuery As Boolean) As String
        ' Returns empty only when there is neither a view nor SQL. With SQL but no view, the
        ' metadata and current_sql sections are still produced, and the view line falls back to
        ' ResolveBuilderChatViewName.
        If currentView Is Nothing AndAlso String.IsNullOrWhiteSpace(currentQuerySql) Then
            Return ""
        End If

        Dim sections As New List(Of String)()
        ' Run mode depends only on usesAdvancedQuery: True gives normal-run and False gives
        ' manual-guidance. A null connection name or query source prints as an empty value rather
        ' than being dropped, so this section is present whenever the method gets past the first
        ' check.
        Dim reportMetadata = String.Join(vbCrLf,
                                            $"View: {If(currentView?.ViewName, ResolveBuilderChatViewName())}",
                                            $"Connection profile: {If(connectionName, "")}",
                                            $"Query source: {If(querySource, "")}",
                                            $"Uses Advanced Query: {usesAdvancedQuery}",
                                            $"Run mode: {If(usesAdvancedQuery, "normal-run", "manual-guidance")}")
        AddReportBuilderEvidenceSection(sections, "report_metadata", reportMetadata)
        ' A null query becomes an empty string, which AddReportBuilderEvidenceSection skips, so
        ' current_sql appears only when SQL text exists.
        AddReportBuilderEvidenceSection(sections, "current_sql", If(currentQuerySql, ""))
        If currentView IsNot Nothing Then
            AddReportBuilderEvidenceSection(sections, "parameters", BuildEnabledReportParameterDetails(currentView))
            ' Prefers the view's own ReportFields. If they yield no text (null, empty or all
            ' blank), the items shown in lstReportFields are used instead, so the model still sees
            ' the visible field list.
            Dim selectedFieldsText = BuildOpenedReportFieldsText(currentView.ReportFields)
            If String.IsNullOrWhiteSpace(selectedFieldsText) Then
                selectedFieldsText = BuildOpenedReportFieldsTextFromList()
            End If
            AddReportBuilderEvidenceSection(sections, "selected_fields", selectedFieldsText)
            ' Linked fields use the same numbered-row format as the selected fields.
            AddReportBuilderEvidenceSection(sections, "mds_linked_fields", BuildOpenedReportFieldsText(currentView.MDSLinkedFields))
            AddReportBuilderEvidenceSection(sections, "embedded_expressions", BuildOpenedReportEmbeddedExpressionsText(currentView))
        End If

        ' Each included section adds three entries (open marker, content, close marker), so the
        ' joined text has line-delimited blocks that can be found by their markers.
        Return String.Join(vbCrLf, sections)
    End Function

    ''' <summary>
    ''' Writes one tagged block. The section name is trimmed and lowercased inside the marker, so
    ''' "Current_SQL " becomes current_sql. A null list, blank name or blank content adds nothing,
    ''' which lets callers pass empty formatter output without checking it.
    ''' </summary>
    Private Shared Sub AddReportBuilderEvidenceSection(sections As List(Of String), sectionName As String, content As String)
        If sections Is Nothing OrElse String.IsNullOrWhiteSpace(sectionName) OrElse String.IsNullOrWhiteSpace(content) Then
            Return
        End If

        sections.Add($"[[BRIDGIT_OPENED_REPORT_EVIDENCE:{sectionName.Trim().ToLowerInvariant()}]]")
        sections.Add(content.Trim())
        sections.Add("[[/BRIDGIT_OPENED_REPORT_EVIDENCE]]")
    End Sub

    ''' <summary>
    ''' Null-tolerant count: returns 0 for Nothing instead of throwing.
    ''' </summary>
    Private Shared Function SafeListCount(Of T)(values As IList(Of T)) As Integer
        Return If(values Is Nothing, 0, values.Count)
    End Function

    ''' <summary>
    ''' Same as SafeListCount, for an untyped ArrayList.
    ''' </summary>
    Private Shared Function SafeArrayListCount(values As ArrayList) As Integer
        Return If(values Is Nothing, 0, values.Count)
    End Function

    ''' <summary>
    ''' Joins the trimmed string form of each element, one per line. Nothing elements and blank
    ''' strings are dropped, so a list of only blanks returns "".
    ''' </summary>
    Private Shared Function BuildArrayListText(values As ArrayList) As String
        If values Is Nothing OrElse values.Count = 0 Then Return ""

        Dim rows As New List(Of String)()
        For Each value In values
            Dim text = If(value?.ToString, "").Trim()
            If Not String.IsNullOrWhiteSpace(text) Then rows.Add(text)
        Next

        Return String.Join(vbCrLf, rows).Trim()
    End Function

    ''' <summary>
    ''' Numbers only the rows that produce text. The index advances after a row is added, so skipped
    ''' null or blank fields leave no gaps in the numbering.
    ''' </summary>
    Private Shared Function BuildOpenedReportFieldsText(fields As IEnumerable(Of ReportField)) As String
        If fields Is Nothing Then Return ""

        Dim rows As New List(Of String)()
        Dim index As Integer = 1
        For Each field In fields
            If field Is Nothing Then Continue For

            ' Concatenating with "" turns a Nothing result into an empty string before Trim, so
            ' Trim cannot throw here.
            Dim fieldText = (field.Value() & "").Trim()
            If String.IsNullOrWhiteSpace(fieldText) Then
                ' Fallback name is built from the non-blank parts only. For example, a blank
                ' schema with table Orders and field Id gives Orders.Id rather than .Orders.Id.
                fieldText = String.Join(".", {(field.Schema & "").Trim(), (field.Table & "").Trim(), (field.Field & "").Trim()}.Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
            End If
            If String.IsNullOrWhiteSpace(fieldText) Then Continue For

            ' Builds an optional parenthesized suffix, for example "2. Orders.Id (type: int;
            ' connection: Main; custom function present)". Only the presence of a custom function
            ' is reported, not its text.
            Dim metadata As New List(Of String)()
            If Not String.IsNullOrWhiteSpace(field.Type) Then metadata.Add($"type: {field.Type.Trim()}")
            If Not String.IsNullOrWhiteSpace(field.Connection) Then metadata.Add($"connection: {field.Connection.Trim()}")
            If Not String.IsNullOrWhiteSpace(field.CustomFunction) Then metadata.Add("custom function present")

            Dim suffix = If(metadata.Count = 0, "", $" ({String.Join("; ", metadata)})")
            rows.Add($"{index}. {fieldText}{suffix}")
            index += 1
        Next

        Return String.Join(vbCrLf, rows).Trim()
    End Function

    ''' <summary>
    ''' Reads the list control's items as text. Numbering uses rows.Count + 1, so blank items do not
    ''' consume numbers.
    ''' </summary>
    Private Function BuildOpenedReportFieldsTextFromList() As String
        If lstReportFields Is Nothing OrElse lstReportFields.Items Is Nothing OrElse lstReportFields.Items.Count = 0 Then Return ""

        Dim rows As New List(Of String)()
        For index = 0 To lstReportFields.Items.Count - 1
            Dim fieldText = (lstReportFields.Items(index)?.ToString() & "").Trim()
            If Not String.IsNullOrWhiteSpace(fieldText) Then rows.Add($"{rows.Count + 1}. {fieldText}")
        Next

        Return String.Join(vbCrLf, rows).Trim()
    End Function

    ''' <summary>
    ''' Uses the list count when it is positive. Otherwise it counts non-empty lines in the text,
    ''' splitting on CRLF or LF. For example, an empty list with the text "1. A" CRLF "2. B" returns
    ''' 2, and an empty list with blank text returns 0.
    ''' </summary>
    Private Shared Function ResolveOpenedReportFieldCount(fields As IList(Of ReportField), reportFieldsText As String) As Integer
        Dim count = SafeListCount(fields)
        If count > 0 OrElse String.IsNullOrWhiteSpace(reportFieldsText) Then Return count

        Return reportFieldsText.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length
    End Function

    ''' <summary>
    ''' Each VDMExpression becomes a block of name, data type, detail and summary expressions, an
    ''' "Expression:" line, the expression text and a blank separator line. The final Trim removes
    ''' the last separator. Elements of any other type contribute their ToString text as a single
    ''' line.
    ''' </summary>
    Private Shared Function BuildOpenedReportEmbeddedExpressionsText(currentView As ViewInfo) As String
        If currentView Is Nothing OrElse currentView.EmbededExpressions Is Nothing OrElse currentView.EmbededExpressions.Count = 0 Then Return ""

        Dim rows As New List(Of String)()
        For Each rawExpression In currentView.EmbededExpressions
            Dim expression = TryCast(rawExpression, VDMExpression)
            If expression Is Nothing Then
                Dim fallback = (rawExpression?.ToString() & "").Trim()
                If Not String.IsNullOrWhiteSpace(fallback) Then rows.Add(fallback)
                Continue For
            End If

            Dim name = (expression.Name & "").Trim()
            Dim text = (expression.Expression & "").Trim()
            ' Skips an expression only when both its name and its text are blank. A text-only
            ' expression is still listed, as "(unnamed)".
            If String.IsNullOrWhiteSpace(name) AndAlso String.IsNullOrWhiteSpace(text) Then Continue For

            rows.Add($"Name: {If(String.IsNullOrWhiteSpace(name), "(unnamed)", name)}")
            rows.Add($"Data type: {(expression.DataType & "").Trim()}")
            rows.Add($"Detail expression: {expression.DetailExpression}")
            rows.Add($"Summary expression: {expression.SummaryExpression}")
            rows.Add("Expression:")
            rows.Add(text)
            rows.Add("")
        Next

        Return String.Join(vbCrLf, rows).Trim()
    End Function

    ''' <summary>
    ''' Keeps the head and tail of over-long text and replaces the middle with an HTML-style comment
    ''' that gives the number of omitted characters. A maxCharacters of zero or less turns trimming
    ''' off.
    ''' </summary>
    Private Shared Function TrimReportBuilderPromptSection(value As String, maxCharacters As Integer, label As String) As String
        Dim text = (value & "").Trim()
        If maxCharacters <= 0 OrElse text.Length <= maxCharacters Then
            Return text
        End If

        ' Worked example: maxCharacters 9 and a 20-character text give head 4, tail 5 and omitted
        ' 11. The added marker line means the result is longer than maxCharacters.
        Dim headLength = Math.Max(0, maxCharacters \ 2)
        Dim tailLength = Math.Max(0, maxCharacters - headLength)
        Dim omitted = text.Length - headLength - tailLength
        Return text.Substring(0, headLength) & vbCrLf &
               $"<!-- {label} truncated for OpenAI prompt size; omitted {omitted} characters from the middle. -->" & vbCrLf &
               text.Substring(text.Length - tailLength)
    End Function

    ''' <summary>
    ''' Returns the source name for the Advanced Query currently being edited or view-edited.
    ''' </summary>
    Private Function ResolveBuilderChatViewName() As String
        Dim viewName As String = ""

        ' Tries the run view's name first, without folder or extension. Any exception during this
        ' lookup leaves the name empty, so the next fallback is used.
        Try
            viewName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.ReturnView()?.ViewName)
        Catch
            viewName = ""
        End Try

        ' Second choice is the CQV file name. The third is ParameterLibraryDefaultCategoryName, so
        ' the method never returns a blank name.
        If String.IsNullOrWhiteSpace(viewName) AndAlso
           Not String.IsNullOrWhiteSpace(GlobalVars.CQVFileName) Then
            viewName = Path.GetFileNameWithoutExtension(GlobalVars.CQVFileName)
        End If

        If String.IsNullOrWhiteSpace(viewName) Then
            viewName = ParameterLibraryDefaultCategoryName
        End If

        Return viewName
    End Function

    ''' <summary>
    ''' Creates one local chat bucket per application instance and connection profile.    
    ''' </summary>
    Private Function BuildBuilderChatId() As String
        ' Uses "NoConnection" when nothing is selected, so the id still has a connection segment.
        Dim connectionSegment = If(String.IsNullOrWhiteSpace(GlobalVars.AppConnections.SelectedConnection), "NoConnection", GlobalVars.AppConnections.SelectedConnection)

        ' For example, a connection named "Sales DB (prod)" gives ReportBuilder_Sales_DB_prod_
        ' followed by builderChatOwnerId.
        Return $"{MainBuilderChatIdPrefix}_{SanitizeBuilderChatSegment(connectionSegment)}_{builderChatOwnerId}"
    End Function

    ''' <summary>
    ''' Removes provider/user-facing characters that should not appear in the local chat session id.
    ''' </summary>
    Private Shared Function SanitizeBuilderChatSegment(value As String) As String
        ' Collapses each run of characters outside ASCII letters, digits and underscore into one
        ' underscore, then trims underscores from both ends: "Sales DB (prod)" becomes
        ' "Sales_DB_prod". A value with no usable characters falls back to
        ' ParameterLibraryDefaultCategoryName.
        Dim sanitized = Regex.Replace(If(value, ""), "[^A-Za-z0-9_]+", "_").Trim("_"c)
        Return If(String.IsNullOrWhiteSpace(sanitized), ParameterLibraryDefaultCategoryName, sanitized)
    End Function

    ''' <summary>
    ''' Builds the staged Ask Bridgit system instructions for the active schema/provider.
    ''' </summary>
    Private Function BuildReportBuilderSystemPrompt(Optional overrideConnectionName As String = Nothing) As String
        ' The connection name is resolved once and passed to every lookup below, so all parts of
        ' the prompt describe the same profile.
        Dim connectionName = ResolveReportBuilderPromptConnectionName(overrideConnectionName)
        Dim providerInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionName)
        Dim connectionType = ResolveReportBuilderConnectionType(connectionName)
        Dim dialectName = ResolveReportBuilderDialect(providerInfo, connectionType)
        Dim databaseIdentity = ResolveReportBuilderDatabaseIdentity(connectionName, providerInfo)
        Dim databaseVersion = ResolveReportBuilderDatabaseVersion(connectionName, providerInfo)
        Dim basePrompt = BuildReportBuilderBasePrompt(connectionName)
        Dim metadataSourceContext = BuildStoredReportBuilderSchemaMetadataSourceContext(connectionName)
        ' The role line, database context and shared instructions are the first three parts of the
        ' prompt. The shared instructions are the saved prompt when one exists, otherwise the
        ' generated defaults.
        Dim parts As New List(Of String) From {
            $"You are part of the Ask Bridgit staged SQL-assistant pipeline for a local {dialectName} application.",
            String.Join(vbCrLf, "Database context:", $"Connection profile: {connectionName}", $"Active provider: {databaseIdentity}", $"Database version: {databaseVersion}"),
            String.Join(vbCrLf, "Shared pipeline instructions:", basePrompt)
        }

        If Not String.IsNullOrWhiteSpace(metadataSourceContext) Then
            parts.Add(String.Join(vbCrLf, "Schema metadata source:", metadataSourceContext))
        End If

        ' Parts are separated by a blank line, and any blank part is filtered out.
        Return String.Join(vbCrLf & vbCrLf, parts.Where(Function(sectionText) Not String.IsNullOrWhiteSpace(sectionText)))
    End Function

    ''' <summary>
    ''' Resolves the shared pipeline guidance for the active schema profile.
    ''' </summary>
    Private Function BuildReportBuilderBasePrompt(Optional overrideConnectionName As String = Nothing) As String
        Dim connectionName = ResolveReportBuilderPromptConnectionName(overrideConnectionName)
        ' Saved profile instructions take priority over the generated defaults. A blank or
        ' unreadable saved prompt falls back to the defaults.
        Dim storedPrompt = LoadStoredReportBuilderPrompt(connectionName)
        If Not String.IsNullOrWhiteSpace(storedPrompt) Then
            Return storedPrompt.Trim()
        End If

        Return BuildDefaultReportBuilderPipelineInstructions(connectionName)
    End Function

    Private Function BuildDefaultReportBuilderPipelineInstructions(Optional overrideConnectionName As String = Nothing) As String
        Dim connectionName = ResolveReportBuilderPromptConnectionName(overrideConnectionName)
        ' Both values are computed before the segment list is built because they shape its
        ' contents. The mapped-schema check may run a query against the database.
        Dim databaseDescription = ResolveReportBuilderScopeDatabaseDescription(connectionName)
        Dim isFacsMappedConnection = IsFacsMappedSchemaConnection(connectionName)
        Dim segments As New List(Of String) From {
            "# Ask Bridgit Pipeline Instructions",
            "",
            "## Scope",
            $"- This connection profile targets {connectionName} using {databaseDescription}.",
            "- Treat these notes as shared operating guidance for the Ask Bridgit pipeline, not as a single monolithic system prompt.",
            "",
            "## Operating Guidance",
            "- Use this area for reusable business guidance, default handling, naming conventions, output expectations, and workflow rules that should influence many requests for this connection.",
            "- Prefer grounded reuse of current-report context, saved example reports, successful queries, join rules, and memories when they match the request.",
            "- Preserve proven joins, aliases, output conventions, and filtering behavior from saved knowledge when they apply.",
            "- VDM query parameters are stored as names surrounded by question marks, such as ?StartDate?, ?EndDate?, and ?ClientNumbers?. Preserve placeholders unless the latest request explicitly supplies literal values to substitute; do not ask for parameter values merely because placeholders remain, because VDM handles them in the normal Advanced Query runtime path.",
            "",
            "## Conflict Handling",
            "- If live schema context conflicts with a saved preference or example, follow the live schema and explain the adjustment.",
            "- Ask one concise clarification question when the request cannot be grounded safely from the available report context, saved knowledge, and live schema context.",
            "",
            "## Schema Grounding",
            "- Treat source-system field phrases as schema-description or legacy field-code context when the profile guidance says so, not as requested output fields by themselves.",
            "- Schema target discovery must not be capped before all tables containing requested target-field matches are included.",
            "- Prompt-budget limits may trim secondary relationship/context columns, but they must not exclude tables or columns that directly satisfy explicit requested output fields, field codes, aliases, or validated saved-query output mappings.",
            ""
        }

        ' The terminology section is added only for connections that pass
        ' IsFacsMappedSchemaConnection.
        If isFacsMappedConnection Then
            segments.AddRange(New String() {
                "## FACS Field Terminology",
                "- For FACS connections, the phrase ""FACS Fields"" means the schema descriptions on tables and fields.",
                "- Use table and field descriptions to resolve requested FACS field codes and aliases to physical schema columns.",
                "- Do not treat the word ""FACS"" itself as a requested output field, table owner, or broad column-selection token.",
                ""
            })
        End If

        segments.AddRange(New String() {
            "## Response Style",
            "- Keep responses concise, business-friendly, and aligned with the active connection profile."
        })

        Return String.Join(vbCrLf, segments)
    End Function

    ''' <summary>
    ''' True only when the connection's provider type matches and the table
    ''' SQLUser.Dbtr_Clnt_Generl_Inf exists. Any exception yields False, so building the prompt
    ''' continues.
    ''' </summary>
    Private Function IsFacsMappedSchemaConnection(connectionName As String) As Boolean
        If String.IsNullOrWhiteSpace(connectionName) OrElse String.Equals(connectionName, "Not selected", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Try
            Dim connection = GlobalVars.AppConnections.ReturnConnection(connectionName)
            Return IsInterSystemsReportBuilderConnection(connection) AndAlso
                   ReportBuilderTableExists(connection, "SQLUser", "Dbtr_Clnt_Generl_Inf")
        Catch
            Return False
        End Try
    End Function

    Private Function IsInterSystemsReportBuilderConnection(connection As ConnectionSchema) As Boolean
        If connection Is Nothing OrElse connection.DConnection Is Nothing Then
            Return False
        End If

        ' Combines the Type text with ReturnType() when it can be read. A failing ReturnType is
        ' ignored and Type alone decides.
        Dim values As New List(Of String) From {connection.DConnection.Type & ""}
        Try
            values.Add(CStr(connection.DConnection.ReturnType()))
        Catch
        End Try
        Dim text = String.Join(" ", values).ToUpperInvariant()
        ' Upper-casing makes the substring match case-insensitive. Matching "CACH" accepts any
        ' type text that contains that fragment.
        Return text.Contains("INTERSYSTEMS") OrElse text.Contains("CACH") OrElse text.Contains("IRIS")
    End Function

    ''' <summary>
    ''' Checks for the table by querying INFORMATION_SCHEMA.TABLES through the application's
    ''' connection object.
    ''' </summary>
    Private Function ReportBuilderTableExists(connection As ConnectionSchema,
                                              schemaName As String,
                                              tableName As String) As Boolean
        If connection Is Nothing OrElse connection.DConnection Is Nothing Then
            Return False
        End If

        Dim connectionName = (connection.ConnectionName & "").Trim()
        Try
            ' A closed connection is reopened and fetched again from AppConnections, so the probe
            ' runs on the instance returned after reopening.
            If Not String.IsNullOrWhiteSpace(connectionName) AndAlso GlobalVars.AppConnections.Closed(connectionName) Then
                GlobalVars.AppConnections.ReOpenConnection(connectionName)
                connection = GlobalVars.AppConnections.ReturnConnection(connectionName)
                If connection Is Nothing OrElse connection.DConnection Is Nothing Then
                    Return False
                End If
            End If

            ' Takes a snapshot of connection.Result so the Finally block can put it back after the
            ' probe runs through the same connection.
            Dim priorResult As DataTable = Nothing
            If connection.Result IsNot Nothing Then
                priorResult = connection.Result.Copy()
            End If

            Try
                Dim target As New DataTable()
                connection.FillDetail(target, "SELECT TABLE_SCHEMA, TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = '" &
                                      EscapeReportBuilderSqlLiteral(schemaName) & "' AND TABLE_NAME = '" & EscapeReportBuilderSqlLiteral(tableName) & "'")
                ' Rows in either the filled target or connection.Result count as proof that the
                ' table exists.
                Dim result = If(target IsNot Nothing AndAlso target.Rows.Count > 0, target, connection.Result)
                Return result IsNot Nothing AndAlso result.Rows.Count > 0
            Finally
                If priorResult IsNot Nothing Then
                    connection.Result = priorResult
                End If
            End Try
        Catch
            ' Any failure, including reopening or querying, reports the table as absent.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Doubles single quotes so a name can sit inside a quoted SQL literal: a'b becomes a''b.
    ''' </summary>
    Private Shared Function EscapeReportBuilderSqlLiteral(value As String) As String
        Return (value & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Produces the database phrase for the scope line of the default instructions.
    ''' </summary>
    Private Function ResolveReportBuilderScopeDatabaseDescription(connectionName As String) As String
        If String.IsNullOrWhiteSpace(connectionName) OrElse String.Equals(connectionName, "Not selected", StringComparison.OrdinalIgnoreCase) Then
            Return "the configured database"
        End If

        Try
            Dim connection = GlobalVars.AppConnections.ReturnConnection(connectionName)
            ' One specific driver type name maps directly to a fixed description. A lookup failure
            ' falls through to the generic path.
            If String.Equals((connection?.DConnection?.Type & "").Trim(), "InterProse ACE", StringComparison.OrdinalIgnoreCase) Then
                Return "a Postgres Database"
            End If
        Catch
        End Try

        Dim connectionType = ResolveReportBuilderConnectionType(connectionName)
        If String.IsNullOrWhiteSpace(connectionType) OrElse String.Equals(connectionType, "Unknown", StringComparison.OrdinalIgnoreCase) Then
            connectionType = "the configured database"
        End If

        Dim databaseVersion = ResolveReportBuilderDatabaseVersion(connectionName)
        ' A blank or "unspecified" version returns the connection type alone.
        If String.IsNullOrWhiteSpace(databaseVersion) OrElse String.Equals(databaseVersion, "unspecified", StringComparison.OrdinalIgnoreCase) Then
            Return connectionType
        End If

        ' Avoids repeating the version when the type already contains it. For example, type
        ' "Server 2019" with version "2019" is returned unchanged, while type "Server" gives
        ' "Server version 2019".
        If connectionType.IndexOf(databaseVersion, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return connectionType
        End If

        Return $"{connectionType} version {databaseVersion}"
    End Function

    ''' <summary>
    ''' Checks only whether a discovery query is saved. The SQL text itself is never put into the
    ''' prompt, only one of two fixed notes.
    ''' </summary>
    Private Function BuildStoredReportBuilderSchemaMetadataSourceContext(connectionName As String) As String
        Dim profile = LoadStoredReportBuilderKnowledgeProfile(connectionName)
        If profile Is Nothing OrElse String.IsNullOrWhiteSpace(profile.SchemaDiscoveryQuery) Then
            Return "No saved Discovery SQL is configured for this profile. Use the live schema context supplied by the application when available."
        End If

        Return "A saved Discovery SQL query is configured for this profile and is executed locally by the application to build or refresh live schema context. Do not reason from the SQL text itself; use the supplied schema context."
    End Function

    ''' <summary>
    ''' Order of precedence: a non-blank override, then the selected connection, then the "Not
    ''' selected" sentinel that the loaders recognize.
    ''' </summary>
    Private Function ResolveReportBuilderPromptConnectionName(overrideConnectionName As String) As String
        If Not String.IsNullOrWhiteSpace(overrideConnectionName) Then
            Return overrideConnectionName
        End If

        If Not String.IsNullOrWhiteSpace(GlobalVars.AppConnections.SelectedConnection) Then
            Return GlobalVars.AppConnections.SelectedConnection
        End If

        Return "Not selected"
    End Function

    ''' <summary>
    ''' Reads the shared Ask Bridgit system prompt saved for the connection profile.
    ''' </summary>
    Private Shared Function LoadStoredReportBuilderPrompt(connectionName As String) As String
        ' The sentinel and blank names short-circuit before any store access.
        If String.IsNullOrWhiteSpace(connectionName) OrElse
           String.Equals(connectionName, "Not selected", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Try
            Dim store As New ConnectionKnowledgeStore(connectionName)
            Dim profile = store.LoadProfile()
            If profile Is Nothing Then Return Nothing

            ' AgentInstructions takes priority over ReportBuilderPrompt. When both are blank the
            ' result is Nothing, so callers use the default guidance.
            Dim instructions = (profile.AgentInstructions & "").Trim()
            If String.IsNullOrWhiteSpace(instructions) Then
                instructions = (profile.ReportBuilderPrompt & "").Trim()
            End If

            Return If(String.IsNullOrWhiteSpace(instructions), Nothing, instructions)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads lightweight saved-knowledge counts for the active Advanced Query connection.
    ''' </summary>
    Private Shared Function BuildReportBuilderKnowledgeSummary(connectionName As String) As String
        ' Counts only usable entries: examples with a SqlTemplate, enabled join rules, queries
        ' with Sql and memories with Content. Null lists count as zero, and any failure returns
        ' the same text as having no connection.
        If String.IsNullOrWhiteSpace(connectionName) OrElse
           String.Equals(connectionName, "Not selected", StringComparison.OrdinalIgnoreCase) Then
            Return "No saved example reports."
        End If

        Try
            Dim store As New ConnectionKnowledgeStore(connectionName)
            Dim profile = store.LoadProfile()

            Dim exampleReports = If(profile?.ExampleReports, New List(Of KnowledgeExampleReport)())
            Dim joinRules = If(profile?.JoinRules, New List(Of KnowledgeJoinRule)())
            Dim successfulQueries = If(profile?.SuccessfulQueries, New List(Of KnowledgeSuccessfulQuery)())
            Dim userMemories = If(profile?.UserMemories, New List(Of KnowledgeUserMemory)())

            Dim exampleCount = exampleReports.AsEnumerable().Count(Function(exampleReport) exampleReport IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(exampleReport.SqlTemplate))
            Dim joinRuleCount = joinRules.AsEnumerable().Count(Function(rule) rule IsNot Nothing AndAlso rule.IsEnabled)
            Dim successfulQueryCount = successfulQueries.AsEnumerable().Count(Function(query) query IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(query.Sql))
            Dim userMemoryCount = userMemories.AsEnumerable().Count(Function(memory) memory IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(memory.Content))

            ' The N0 format adds group separators for the current culture, for example 1234
            ' becomes 1,234 in US English.
            Return $"Saved example reports: {exampleCount:N0}. Saved join rules: {joinRuleCount:N0}. Saved successful queries: {successfulQueryCount:N0}. Saved memories: {userMemoryCount:N0}."
        Catch
            Return "No saved example reports."
        End Try
    End Function

    ''' <summary>
    ''' Shared loader used by the discovery-context and example-report functions. It returns Nothing
    ''' for the sentinel, a blank name or any store failure.
    ''' </summary>
    Private Shared Function LoadStoredReportBuilderKnowledgeProfile(connectionName As String) As ConnectionKnowledgeProfile
        If String.IsNullOrWhiteSpace(connectionName) OrElse
           String.Equals(connectionName, "Not selected", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Try
            Dim store As New ConnectionKnowledgeStore(connectionName)
            Return store.LoadProfile()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps only examples that have a SqlTemplate and passes each one through
    ''' ConnectionKnowledgeStore.CloneExampleReport. Every path returns a list, empty when nothing
    ''' is saved or reading fails.
    ''' </summary>
    Private Shared Function LoadStoredReportBuilderExampleReports(connectionName As String) As List(Of KnowledgeExampleReport)
        Dim profile = LoadStoredReportBuilderKnowledgeProfile(connectionName)
        If profile Is Nothing OrElse profile.ExampleReports Is Nothing Then
            Return New List(Of KnowledgeExampleReport)()
        End If

        Try
            Return profile.ExampleReports.
                Where(Function(exampleReport) exampleReport IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(exampleReport.SqlTemplate)).
                Select(Function(exampleReport) ConnectionKnowledgeStore.CloneExampleReport(exampleReport)).
                ToList()
        Catch
            Return New List(Of KnowledgeExampleReport)()
        End Try
    End Function

#End Region

End Class
