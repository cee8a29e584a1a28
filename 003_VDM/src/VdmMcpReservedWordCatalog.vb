' Builds a read-only description of the desktop product's reserved words for a requested context
' and returns it as an anonymous object. Build validates and normalizes the context, then fills a
' list of Word entries from three groups of pipe-delimited rows: single dates, date ranges and
' runtime text. It returns every context rule but only the words whose native contexts include the
' request. Nothing is executed or changed, and the example results are literal strings tied to the
' fixed example_reference_date, not to the clock. Under Option Compare Text, the = comparisons on
' strings here ignore case.
Option Compare Text

Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpReservedWordCatalog
    ''' <summary>
    ''' Valid context values are all plus the five ids used in the rules list below. Build rejects
    ''' anything else.
    ''' </summary>
    Friend Shared ReadOnly Contexts As String() = {"all", "export_date_value", "date_filter", "parameter_default", "scheduler_parameter", "query_execution"}

    ''' <summary>
    ''' One catalog row. NativeContexts drives the context filter in Build, and
    ''' McpDateParameterSupported is set only for single-date tokens.
    ''' </summary>
    Private NotInheritable Class Word
        Public Property TokenPattern As String
        Public Property ResultKind As String
        Public Property Meaning As String
        Public Property NativeContexts As String()
        Public Property ExampleToken As String
        Public Property ExampleResult As String
        Public Property McpDateParameterSupported As Boolean
    End Class

    Friend Shared Function Build(context As String) As Object
        ' Null becomes empty, and the value is then trimmed and lower-cased. So " Date_Filter "
        ' matches date_filter, while an empty or blank context fails the check below.
        context = If(context, "").Trim().ToLowerInvariant()
        ' The comparison is explicitly ordinal, which is why the lower-casing above is needed for
        ' case-insensitive acceptance.
        If Not Contexts.Contains(context, System.StringComparer.Ordinal) Then
            Throw New McpException("Use a context from get_reserved_words with context=all.")
        End If

        Dim words As New List(Of Word)()
        ' Single-date tokens are listed under these four date contexts. No word lists
        ' query_execution, so that context returns an empty words array.
        Dim dateParameterContexts As String() = {"export_date_value", "date_filter", "parameter_default", "scheduler_parameter"}
        ' Despite its name, this is used for all three groups. Each row must split into at least
        ' four pipe cells in the order pattern, example token, example result, meaning. Fewer
        ' cells throw IndexOutOfRangeException and extra cells are ignored, so meanings must not
        ' contain a pipe.
        Dim addSingleDate As Action(Of String, String, String()) =
            Sub(row As String, kind As String, supportedContexts As String())
                Dim cells = row.Split("|"c)
                ' For example, "@XDaysAgo|@5DaysAgo|...|Date X days before runtime." gives
                ' TokenPattern @XDaysAgo and ExampleToken @5DaysAgo. The kind string passed in
                ' decides McpDateParameterSupported.
                words.Add(New Word With {.TokenPattern = cells(0), .ExampleToken = cells(1), .ExampleResult = cells(2), .Meaning = cells(3), .ResultKind = kind, .NativeContexts = supportedContexts, .McpDateParameterSupported = kind = "single_date"})
            End Sub

        ' 28 single-date rows. All example results assume the one reference date returned as
        ' example_reference_date, and the week rows use Sunday-to-Saturday weeks.
        For Each row In {
            "@Date|@Date|2025-07-17|Current runtime date.",
            "@FirstDayThisMonth|@FirstDayThisMonth|2025-07-01|First day of the current month.",
            "@LastDayThisMonth|@LastDayThisMonth|2025-07-31|Last day of the current month.",
            "@LastDayofLastMonth|@LastDayofLastMonth|2025-06-30|Last day of the previous month.",
            "@LastDayXMonthsAgo|@LastDay1MonthsAgo|2025-06-30|Last day of the month X months before runtime.",
            "@LastDayXMonthsOut|@LastDay1MonthsOut|2025-08-31|Last day of the month X months after runtime.",
            "@XDayYMonthsAgo|@5Day1MonthsAgo|2025-06-05|Day X of the month Y months before runtime.",
            "@XDayYMonthsOut|@5Day1MonthsOut|2025-08-05|Day X of the month Y months after runtime.",
            "@XDaysAgo|@5DaysAgo|2025-07-12|Date X days before runtime.",
            "@XDaysOut|@5DaysOut|2025-07-22|Date X days after runtime.",
            "@TodayXYearsAgo|@Today1YearsAgo|2024-07-17|Same calendar date X years before runtime.",
            "@TodayXYearsOut|@Today1YearsOut|2026-07-17|Same calendar date X years after runtime.",
            "@XYearsAgoStartDate|@1YearsAgoStartDate|2024-01-01|First day of the year X years before runtime.",
            "@XYearsAgoEndDate|@1YearsAgoEndDate|2024-12-31|Last day of the year X years before runtime.",
            "@XYearsOutStartDate|@1YearsOutStartDate|2026-01-01|First day of the year X years after runtime.",
            "@XYearsOutEndDate|@1YearsOutEndDate|2026-12-31|Last day of the year X years after runtime.",
            "@XMonthsAgoStartDate|@1MonthsAgoStartDate|2025-06-01|First day of the month X months before runtime.",
            "@XMonthsAgoEndDate|@1MonthsAgoEndDate|2025-06-30|Last day of the month X months before runtime.",
            "@XMonthsOutStartDate|@1MonthsOutStartDate|2025-08-01|First day of the month X months after runtime.",
            "@XMonthsOutEndDate|@1MonthsOutEndDate|2025-08-31|Last day of the month X months after runtime.",
            "@XWeeksAgoStartDate|@1WeeksAgoStartDate|2025-07-06|Sunday starting the week X weeks before runtime.",
            "@XWeeksAgoEndDate|@1WeeksAgoEndDate|2025-07-12|Saturday ending the week X weeks before runtime.",
            "@XWeeksOutStartDate|@1WeeksOutStartDate|2025-07-20|Sunday starting the week X weeks after runtime.",
            "@XWeeksOutEndDate|@1WeeksOutEndDate|2025-07-26|Saturday ending the week X weeks after runtime.",
            "@XQuarterYYearsAgoStartDate|@1Quarter1YearsAgoStartDate|2024-01-01|Start of calendar quarter X in the year Y years before runtime.",
            "@XQuarterYYearsAgoEndDate|@1Quarter1YearsAgoEndDate|2024-03-31|End of calendar quarter X in the year Y years before runtime.",
            "@XQuarterYYearsOutStartDate|@1Quarter1YearsOutStartDate|2026-01-01|Start of calendar quarter X in the year Y years after runtime.",
            "@XQuarterYYearsOutEndDate|@1Quarter1YearsOutEndDate|2026-03-31|End of calendar quarter X in the year Y years after runtime."
        }
            addSingleDate(row, "single_date", dateParameterContexts)
        Next

        For Each row In {
            "@ThisMonth|@ThisMonth|2025-07-01 to 2025-07-31|Current calendar month.",
            "@LastMonth|@LastMonth|2025-06-01 to 2025-06-30|Previous calendar month.",
            "@ThisYear|@ThisYear|2025-01-01 to 2025-12-31|Current calendar year.",
            "@XWeeksAgo|@1WeeksAgo|2025-07-06 to 2025-07-12|Complete week (Sunday-Saturday) X weeks before runtime.",
            "@XWeeksOut|@1WeeksOut|2025-07-20 to 2025-07-26|Complete week (Sunday-Saturday) X weeks after runtime.",
            "@XMonthsAgo|@1MonthsAgo|2025-06-01 to 2025-06-30|Complete month X months before runtime.",
            "@XMonthsOut|@1MonthsOut|2025-08-01 to 2025-08-31|Complete month X months after runtime.",
            "@XYearsAgo|@1YearsAgo|2024-01-01 to 2024-12-31|Complete year X years before runtime.",
            "@XYearsOut|@1YearsOut|2026-01-01 to 2026-12-31|Complete year X years after runtime.",
            "@XQuarterYYearsAgo|@1Quarter1YearsAgo|2024-01-01 to 2024-03-31|Complete calendar quarter X in the year Y years before runtime.",
            "@XQuarterYYearsOut|@1Quarter1YearsOut|2026-01-01 to 2026-03-31|Complete calendar quarter X in the year Y years after runtime."
        }
            ' The 11 range tokens are listed only under date_filter, so they never appear for the
            ' parameter or scheduler contexts.
            addSingleDate(row, "date_range", {"date_filter"})
        Next

        ' 13 runtime text tokens whose value exists only at native run time. For these, the
        ' pattern and the example token are the same and the example result is a placeholder.
        For Each item In {"@UserName", "@Workstation", "@Domain", "@ConnectionUserName", "@DSN", "@ServerName", "@Database", "@WRUserName", "@WRRole", "@WREmail", "@WRHostName", "@WRConnectionProfile", "@WRReportName"}
            ' The row is assembled in the same four-cell layout so the shared splitter can read
            ' it. The meaning depends on an ordinal @WR prefix, so @WRRole gets the session text
            ' and @UserName gets the connection text. These tokens appear only for
            ' parameter_default and scheduler_parameter.
            addSingleDate(item & "|" & item & "|<runtime value; not read by discovery>|" & If(item.StartsWith("@WR", StringComparison.Ordinal), "Native QuaneVo session metadata; requires that runtime context.", "Native user, machine or connection metadata; requires the corresponding runtime context."), "runtime_text", {"parameter_default", "scheduler_parameter"})
        Next

        ' One rule per non-all context, giving its native support, MCP authoring status and
        ' related tool names. The whole array is returned whatever context was requested; only
        ' words are filtered.
        Dim rules =
            {
                New With {.id = "export_date_value", .native_support = "single_date", .mcp_authoring = "supported", .tools = {"get_scheduler_capabilities", "update_scheduler_job"}, .notes = "@Date is the default, not an allowlist. Set Details/Summary/Pivot/Chart/FinishedReport.DateValue, DateFormat and AddDateBefore/AddDateAfter. The unchanged scheduler resolves these at run time. CombinedExport has no DateValue setting."},
                New With {.id = "date_filter", .native_support = "single_date_and_date_range", .mcp_authoring = "documentation_only", .tools = Array.Empty(Of String)(), .notes = "Describes native VDM date-filter behavior, not a new MCP filter-authoring capability. Raw MCP SQL does not invoke the desktop reserved-word filter builder."},
                New With {.id = "parameter_default", .native_support = "single_date_or_contextual_text", .mcp_authoring = "single_date_supported", .tools = {"set_view_parameters", "get_library_parameter"}, .notes = "Scalar MCP date/datetime default_value accepts fixed ISO dates or one single-date token. default_value_mode=fixed/reserved is explicit; omitted mode is inferred from a supported date token. Tokens remain saved for native runtime use. Range/contextual words, expressions and SQL defaults are not enabled. Direct MCP execution still needs a concrete typed value."},
                New With {.id = "scheduler_parameter", .native_support = "single_date_or_contextual_text", .mcp_authoring = "single_date_supported", .tools = {"get_scheduler_job", "add_scheduler_job_execution", "update_scheduler_job"}, .notes = "parameter_values supports fixed typed scalars or {mode:reserved,value:@Date} on date/datetime parameters; an exact bare date token is also accepted. {mode:saved_default} uses the default stored in the execution definition. Single-date tokens stay unquoted/unresolved for each native run. Fixed dates stay frozen. Ranges/contextual tokens, SQL and composed expressions remain unsupported."},
                New With {.id = "query_execution", .native_support = "not_a_mcp_reserved_word_context", .mcp_authoring = "unsupported", .tools = {"execute_query"}, .notes = "MCP binds unquoted ?Name? placeholders to supplied typed values. It does not expand @Date or other VDM reserved words in raw SQL. SQL @variables belong to the actual database dialect."}
            }

        ' words keeps every entry for all; otherwise it keeps those whose NativeContexts contains
        ' the normalized context. That gives 52 for all, 39 for date_filter (28 single plus 11
        ' range), 41 for parameter_default or scheduler_parameter (28 plus 13 runtime), 28 for
        ' export_date_value and none for query_execution. The export examples and their file names
        ' are fixed text, not produced by applying the settings. The trailing flags are constants
        ' stating that no SQL, form, model API or setting change was involved.
        Return New With {
            .schema_version = 1,
            .requested_context = context,
            .metadata_only = True,
            .example_reference_date = "2025-07-17",
            .examples_are_runtime_evaluations = False,
            .argument_guidance = "Replace X/Y with numeric offsets where shown. Quarter X is 1-4; day X must exist in the selected month. Examples are illustrative, not execution inputs. Runtime dates use the native runner's clock and settings.",
            .context_index = rules,
            .words = words.Where(Function(item) context = "all" OrElse item.NativeContexts.Contains(context)).ToArray(),
            .export_examples = New Object() {
                New With {
                    .intent = "Previous month label",
                    .settings = New Dictionary(Of String, Object) From {
                        {"FinishedReport.DateValue", "@LastDayofLastMonth"},
                        {"FinishedReport.DateFormat", "_yyyy-MM"},
                        {"FinishedReport.AddDateAfter", True},
                        {"FinishedReport.AddDateBefore", False}
                    },
                    .example_file_name = "Report_2025-06.pdf"
                },
                New With {
                    .intent = "Previous month-end date",
                    .settings = New Dictionary(Of String, Object) From {
                        {"Details.DateValue", "@LastDayofLastMonth"},
                        {"Details.DateFormat", "_yyyy-MM-dd"},
                        {"Details.AddDateAfter", True},
                        {"Details.AddDateBefore", False}
                    },
                    .example_file_name = "Report_2025-06-30.xlsx"
                }
            },
            .guidance = "Choose the context first. Native support is not MCP permission or live readiness. Keep tokens saved for native runtime resolution; never interpolate them into SQL or invent a dialect. This catalog documents native syntax; the existing engine remains authoritative.",
            .reference_url = "https://support.example/hc/en-us/articles/200375239-Special-Date-Filtering-Reserved-Words-in-VDM",
            .sql_executed = False,
            .forms_opened = False,
            .uses_vdm_model_api = False,
            .settings_changed = False
        }
    End Function
End Class
