''' <summary>
''' Holds the report-builder agent instruction text passed at each model invocation boundary.
''' The public access points remain stable while finish-report guidance lives in VDM.Prompts
''' and the remaining text loads from VDM.Prompts.ReportBuilder catalog files.
''' </summary>
Friend NotInheritable Class ReportBuilderPromptCatalog
    ''' <summary>
    ''' The private constructor leaves the class with shared members only, so it is never
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Prompts read with GetEmbeddedPrompt are not cached and get no appended naming section, so
    ''' each call reads the manifest resource again.
    ''' </summary>
    Friend Shared Function FinishedReportDesignerAgent() As String
        Return ReportBuilderPromptResources.GetEmbeddedPrompt("VDM.Prompts.FinishedReportDesigner.design-agent.md")
    End Function

    Friend Shared Function FinishedReportDesignerRenderReviewAgent() As String
        Return ReportBuilderPromptResources.GetEmbeddedPrompt("VDM.Prompts.FinishedReportDesigner.render-review-agent.md")
    End Function

    Friend Shared Function FinishedReportDesignerEvidenceRecoveryAgent() As String
        Return ReportBuilderPromptResources.GetEmbeddedPrompt("VDM.Prompts.FinishedReportDesigner.evidence-recovery-agent.md")
    End Function

    Friend Shared Function VisualizeDesignerRenderReviewAgent() As String
        Return ReportBuilderPromptResources.GetEmbeddedPrompt("VDM.Prompts.VisualizeDesigner.render-review-agent.md")
    End Function

    Friend Shared Function McpSchedulerAgent() As String
        Return ReportBuilderPromptResources.GetEmbeddedPrompt("VDM.Prompts.MCP.scheduler-agent.md")
    End Function

    ''' <summary>
    ''' Catalog prompts go through GetCatalogPrompt. They are prefixed with
    ''' "VDM.Prompts.ReportBuilder.", get normalized line endings and the assistant-name section,
    ''' and are cached after the first load.
    ''' </summary>
    Friend Shared Function QuerySummaryAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("query-summary-agent.md")
    End Function

    Friend Shared Function SuccessfulQuerySummaryAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("successful-query-summary-agent.md")
    End Function

    Friend Shared Function ReportKnowledgeAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("report-knowledge-agent.md")
    End Function

    Friend Shared Function ReportKnowledgeRetrievalAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("report-knowledge-retrieval-agent.md")
    End Function

    Friend Shared Function CurrentOutputContinuityAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("current-output-continuity-agent.md")
    End Function

    Friend Shared Function ReportDiscoveryAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("report-discovery-agent.md")
    End Function

    Friend Shared Function ReportDiscoveryVoiceAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("report-discovery-voice-agent.md")
    End Function

    Friend Shared Function RefusalReviewAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("refusal-review-agent.md")
    End Function

    Friend Shared Function IntentAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("intent-agent.md")
    End Function

    Friend Shared Function PendingUnboundedIntentRepairAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("pending-unbounded-intent-repair-agent.md")
    End Function

    Friend Shared Function IntentRecoveryAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("intent-recovery-agent.md")
    End Function

    ''' <summary>
    ''' The flag only picks between two catalog files: True loads schema-answer-agent.md, and False
    ''' loads answer-agent.md.
    ''' </summary>
    Friend Shared Function AnswerAgent(ByVal usesSchema As Boolean) As String
        Return ReportBuilderPromptResources.GetCatalogPrompt(If(usesSchema, "schema-answer-agent.md", "answer-agent.md"))
    End Function

    ''' <summary>
    ''' This returns the same cached text as AnswerAgent(True).
    ''' </summary>
    Friend Shared Function SchemaAnswerAgent() As String
        Return AnswerAgent(True)
    End Function

    ''' <summary>
    ''' With useKnowledgeOverride set to True this loads query-planner-knowledge-agent.md, and
    ''' otherwise query-planner-agent.md. SqlBuilderAgent below makes the same choice between its
    ''' two files.
    ''' </summary>
    Friend Shared Function QueryPlannerAgent(ByVal useKnowledgeOverride As Boolean) As String
        Return ReportBuilderPromptResources.GetCatalogPrompt(If(useKnowledgeOverride, "query-planner-knowledge-agent.md", "query-planner-agent.md"))
    End Function

    Friend Shared Function SqlBuilderAgent(ByVal useKnowledgeOverride As Boolean) As String
        Return ReportBuilderPromptResources.GetCatalogPrompt(If(useKnowledgeOverride, "sql-builder-knowledge-agent.md", "sql-builder-agent.md"))
    End Function

    Friend Shared Function SqlRepairAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("sql-repair-agent.md")
    End Function
    Friend Shared Function EvidenceToolsAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("evidence-tools-agent.md")
    End Function

    Friend Shared Function WorkContextIntentAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("work-context-intent-agent.md")
    End Function
    Friend Shared Function WorkContextVoiceAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("work-context-voice-agent.md")
    End Function

    Friend Shared Function ViewParameterAgent() As String
        Return ReportBuilderPromptResources.GetCatalogPrompt("view-parameter-agent.md")
    End Function

    ''' <summary>
    ''' Building the dictionary loads all 18 listed catalog files, so any missing resource makes
    ''' this throw InvalidOperationException. A repeated key in the initializer would throw
    ''' ArgumentException. The keys are the catalog file names, and the FinishedReportDesigner,
    ''' VisualizeDesigner and MCP embedded prompts are not in it.
    ''' </summary>
    Friend Shared Function SnapshotPrompts() As System.Collections.Generic.Dictionary(Of String, String)
        Return New System.Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"query-summary-agent.md", QuerySummaryAgent()},
            {"successful-query-summary-agent.md", SuccessfulQuerySummaryAgent()},
            {"report-knowledge-agent.md", ReportKnowledgeAgent()},
            {"report-knowledge-retrieval-agent.md", ReportKnowledgeRetrievalAgent()},
            {"current-output-continuity-agent.md", CurrentOutputContinuityAgent()},
            {"report-discovery-agent.md", ReportDiscoveryAgent()},
            {"report-discovery-voice-agent.md", ReportDiscoveryVoiceAgent()},
            {"refusal-review-agent.md", RefusalReviewAgent()},
            {"intent-agent.md", IntentAgent()},
            {"pending-unbounded-intent-repair-agent.md", PendingUnboundedIntentRepairAgent()},
            {"intent-recovery-agent.md", IntentRecoveryAgent()},
            {"answer-agent.md", AnswerAgent(False)},
            {"schema-answer-agent.md", SchemaAnswerAgent()},
            {"query-planner-agent.md", QueryPlannerAgent(False)},
            {"query-planner-knowledge-agent.md", QueryPlannerAgent(True)},
            {"sql-builder-agent.md", SqlBuilderAgent(False)},
            {"sql-builder-knowledge-agent.md", SqlBuilderAgent(True)},
            {"sql-repair-agent.md", SqlRepairAgent()}
        }
    End Function
End Class

Friend NotInheritable Class ReportBuilderPromptResources
    ''' <summary>
    ''' The cache maps trimmed catalog file names to finished prompt text. Keys compare
    ''' case-insensitively, and entries are never removed. Access is serialized by the SyncLock in
    ''' GetCatalogPrompt.
    ''' </summary>
    Private Shared ReadOnly PromptCache As New System.Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    Friend Shared Function GetEmbeddedPrompt(ByVal resourceName As String) As String
        ' Resources are looked up in the assembly that defines ReportBuilderPromptCatalog.
        ' GetManifestResourceStream matches names exactly, including case, and returns Nothing
        ' when none matches, which is turned into an exception here.
        Using stream = GetType(ReportBuilderPromptCatalog).Assembly.GetManifestResourceStream(resourceName)
            If stream Is Nothing Then Throw New System.InvalidOperationException("The compiled agent guidance is missing: " & resourceName)
            ' Passing True lets a byte order mark in the resource override the UTF-8 default.
            Using reader As New System.IO.StreamReader(stream, System.Text.Encoding.UTF8, True)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    Friend Shared Function GetCatalogPrompt(ByVal fileName As String) As String
        ' A Nothing name becomes empty, and surrounding spaces are trimmed, so " intent-agent.md "
        ' and "intent-agent.md" share one cache entry.
        Dim safeName = If(fileName, "").Trim()
        If String.IsNullOrWhiteSpace(safeName) Then Throw New System.ArgumentException("A compiled prompt name is required.", NameOf(fileName))
        ' The lock covers both the lookup and the load, so two threads asking for the same file
        ' never both read it. It also means every first-time load waits on any other one in
        ' progress.
        SyncLock PromptCache
            Dim cached As String = Nothing
            ' Because the cache compares keys case-insensitively, a name that differs only in case
            ' from a cached one is served from the cache. An uncached name must match the resource
            ' name exactly.
            If PromptCache.TryGetValue(safeName, cached) Then Return cached
            ' CRLF is replaced before lone CR. For example, "a\r\nb\rc" becomes "a\nb\nc", whereas
            ' doing CR first would turn each CRLF into two LFs. TrimEnd drops trailing blanks so
            ' the appended section follows after exactly one empty line.
            Dim prompt = GetEmbeddedPrompt("VDM.Prompts.ReportBuilder." & safeName).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).TrimEnd()
            prompt &= vbLf & vbLf & "## Assistant name" & vbLf & vbLf &
                "- Spell the assistant's own name Bridgit in user-facing text and written notes; preserve exact source identifiers and quoted source content."
            ' The suffix is added before caching, so it is appended once per name and every later
            ' call returns the same text.
            PromptCache(safeName) = prompt
            Return prompt
        End SyncLock
    End Function

    ''' <summary>
    ''' This looks on disk instead of in the embedded resources. It returns the first candidate file
    ''' that exists, and "" when the name is blank or no candidate exists.
    ''' </summary>
    Friend Shared Function ResolvePromptPath(ByVal fileName As String) As String
        Dim safeName = If(fileName, "").Trim()
        If String.IsNullOrWhiteSpace(safeName) Then Return ""
        For Each candidate In BuildPromptPathCandidates(safeName)
            If System.IO.File.Exists(candidate) Then Return candidate
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Candidates are yielded lazily, so ResolvePromptPath stops probing at the first hit. For each
    ''' root the order is Prompts\ReportBuilder, then Models\AI\Prompts\ReportBuilder, then
    ''' VDM\Models\AI\Prompts\ReportBuilder, and the base directory comes before the current
    ''' directory.
    ''' </summary>
    Private Shared Iterator Function BuildPromptPathCandidates(ByVal fileName As String) As System.Collections.Generic.IEnumerable(Of String)
        Dim roots As New System.Collections.Generic.List(Of String)() From {
            System.AppContext.BaseDirectory,
            System.IO.Directory.GetCurrentDirectory()
        }
        ' Blank roots are dropped and the rest expanded to full paths. Duplicates are removed
        ' case-insensitively, keeping the first one, so when the base and current directories are
        ' the same each of the three paths is checked once rather than twice.
        For Each root In System.Linq.Enumerable.Distinct(System.Linq.Enumerable.Select(System.Linq.Enumerable.Where(roots, Function(item) Not String.IsNullOrWhiteSpace(item)), Function(item) System.IO.Path.GetFullPath(item)), StringComparer.OrdinalIgnoreCase)
            Yield System.IO.Path.Combine(root, "Prompts", "ReportBuilder", fileName)
            Yield System.IO.Path.Combine(root, "Models", "AI", "Prompts", "ReportBuilder", fileName)
            Yield System.IO.Path.Combine(root, "VDM", "Models", "AI", "Prompts", "ReportBuilder", fileName)
        Next
    End Function
End Class

''' <summary>
''' Each property is a delegate that the creator assigns. Nothing in this class sets them, so any
''' one left unassigned is Nothing.
''' </summary>
Friend NotInheritable Class ReportBuilderProtectedSchemaFieldResolutionCallbacks
    Public Property ExtractSchemaObjectLookupHints As System.Func(Of String, System.Collections.Generic.HashSet(Of String))
    Public Property ExtractSqlProjections As System.Func(Of String, System.Collections.Generic.List(Of SqlProjectionInfo))
    Public Property ResolveCurrentSqlForModification As System.Func(Of ReportBuilderRequestContext, String)
    Public Property TrimForPrompt As System.Func(Of String, Integer, String)
End Class
