' Turns a chat message into a ReportBuilderSlashCommandDirective. TryParse first needs the message
' itself to start with a slash command, and only if that fails looks for an embedded /run followed
' by a run-target marker. Either match goes to BuildDirective, which lowercases the name, maps it
' to an action string and fills in per-command details. Unknown names produce an invalid directive
' with a message, and a non-matching message produces a default directive whose IsSlashCommand is
' False.
Option Compare Text

Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSlashCommandParser

    ''' <summary>
    ''' Matches only when the message opens with the command: optional whitespace, a slash, a name
    ''' starting with a letter, then optional arguments after whitespace that may span lines.
    ''' "/sample 25" gives command "sample" and args "25"; "/sample25" gives command "sample25";
    ''' "see /run" does not match.
    ''' </summary>
    Private Shared ReadOnly CommandPattern As New Regex("^\s*/(?<command>[A-Za-z][A-Za-z0-9_-]*)(?:\s+(?<args>[\s\S]*))?$", RegexOptions.Compiled)
    ''' <summary>
    ''' Fallback that finds /run anywhere, ignoring case, if the slash is not preceded by a letter,
    ''' digit or underscore and the arguments start with one of the two run-target markers; the
    ''' marker and all text after it become the arguments.
    ''' </summary>
    Private Shared ReadOnly EmbeddedRunTargetMarkerPattern As New Regex("(?<![A-Za-z0-9_])/(?<command>run)\s+(?<args>\[\[REPORTBUILDER_RUN_TARGET:(?:latest_visible_sql|current_opened_report)\]\][\s\S]*)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Sub New()
    End Sub

    Public Shared Function TryParse(messageText As String) As ReportBuilderSlashCommandDirective
        Dim safeText As String = If(messageText, "")
        Dim match = CommandPattern.Match(safeText)

        If Not match.Success Then
            match = EmbeddedRunTargetMarkerPattern.Match(safeText)
        End If

        If match.Success Then
            Return BuildDirective(match.Groups("command").Value, If(match.Groups("args").Value, ""))
        End If

        ' No match: every flag is False and every string empty, so callers get a directive rather
        ' than Nothing.
        Return New ReportBuilderSlashCommandDirective()
    End Function

    Private Shared Function BuildDirective(commandText As String, argumentText As String) As ReportBuilderSlashCommandDirective
        Dim normalizedCommand As String = If(commandText, "").Trim().ToLowerInvariant()
        Dim normalizedArgumentText As String = If(argumentText, "").Trim()
        ' "/no filter" and "/no filters" become nofilter with no arguments; "/no" with anything
        ' else stays "no" and ends up unknown.
        If String.Equals(normalizedCommand, "no", StringComparison.OrdinalIgnoreCase) AndAlso
           Regex.IsMatch(normalizedArgumentText, "^filters?$", RegexOptions.IgnoreCase) Then
            normalizedCommand = "nofilter"
            normalizedArgumentText = ""
        End If

        ' Starts known and valid with zero preview rows; only Case Else clears the flags, and only
        ' the sample case sets a row count.
        Dim directive As New ReportBuilderSlashCommandDirective With {
            .IsSlashCommand = True,
            .CommandName = normalizedCommand,
            .ArgumentText = normalizedArgumentText,
            .PreviewRowCount = 0,
            .IsKnownCommand = True,
            .IsValid = True
        }

        Select Case normalizedCommand
            Case "schema"
                directive.NormalizedAction = "schema"
            Case "query"
                directive.NormalizedAction = "build_new"
            Case "modify"
                directive.NormalizedAction = "modify_current"
            Case "run"
                directive.NormalizedAction = "run_opened_report"
            Case "sample"
                directive.NormalizedAction = "preview_sample"
                directive.PreviewRowCount = ParsePreviewRowCount(normalizedArgumentText)
            Case "nofilter"
                directive.NormalizedAction = "run_full"
            Case "filter"
                directive.NormalizedAction = "add_filters"
            Case "examples", "example"
                directive.NormalizedAction = "retrieve_saved_example"
            Case "memory"
                directive.NormalizedAction = ResolveMemoryAction(normalizedArgumentText)
            Case "explain"
                directive.NormalizedAction = "explain_current"
            Case "help"
                directive.NormalizedAction = "help"
            Case Else
                directive.IsKnownCommand = False
                directive.IsValid = False
                directive.NormalizedAction = "unknown"
                ' "/schem" gets "Did you mean `/schema`?", while "/foo" gets the shorter message
                ' because the lookup returns an empty string.
                Dim suggestion As String = ResolveUnknownCommandSuggestion(normalizedCommand)
                If String.IsNullOrWhiteSpace(suggestion) Then
                    directive.ValidationMessage = $"Unknown slash command `/{normalizedCommand}`. Use `/help` to see available commands."
                Else
                    directive.ValidationMessage = $"Unknown slash command `/{normalizedCommand}`. Did you mean `/{suggestion}`? Use `/help` to see available commands."
                End If
        End Select

        Return directive
    End Function

    Private Shared Function ResolveUnknownCommandSuggestion(command As String) As String
        Select Case If(command, "").Trim().ToLowerInvariant()
            Case "exm", "ex", "examples", "example"
                Return "examples"
            Case "schem", "schemas"
                Return "schema"
            Case "mod", "edit"
                Return "modify"
            Case "runview"
                Return "run"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Fixed help text, one markdown bullet per command joined by CRLF; it is kept separately from
    ''' the Select Case in BuildDirective and reads no directive.
    ''' </summary>
    Public Shared Function BuildHelpMarkdown() As String
        Return String.Join(vbCrLf, {
            "Available ReportBuilder slash commands:",
            "",
            "- `/schema [thing]` - inspect schema metadata. With a target, asks about matching tables, fields, joins, or descriptions; by itself, shows the current schema context or available tables.",
            "- `/query <request>` - build a new SQL query.",
            "- `/modify <request>` - revise the current/opened SQL.",
            "- `/run [SQL]` - run supplied read-only SQL, or the currently opened Advanced Query report, through VDM.",
            "- `/sample [n]` - preview a limited sample; defaults to 10 rows.",
            "- `/nofilter` - approve the full unfiltered result set.",
            "- `/filter <criteria>` - add filters or answer a pending filter prompt.",
            "- `/examples [name]` - list or retrieve saved example/report SQL from Example Reports and Successful Queries.",
            "- `/explain [focus]` - explain what the current opened report or working SQL query is doing.",
            "- `/memory <request>` - ask about, list, save, update, or forget saved ReportBuilder memory.",
            "- `/help` - show this list of available slash commands."
        })
    End Function

    ''' <summary>
    ''' Uses only the leading digits and clamps to 1..1000: "25 rows" gives 25, "0" gives 1, "5000"
    ''' gives 1000. Empty text, text not starting with a digit, or digits too large for Integer such
    ''' as "99999999999" give 10.
    ''' </summary>
    Private Shared Function ParsePreviewRowCount(args As String) As Integer
        Dim source As String = If(args, "").Trim()
        If String.IsNullOrWhiteSpace(source) Then Return 10

        Dim numericMatch = Regex.Match(source, "^\d+")
        If Not numericMatch.Success Then Return 10

        Dim parsed As Integer
        If Not Integer.TryParse(numericMatch.Value, parsed) Then Return 10

        Return Math.Min(1000, Math.Max(1, parsed))
    End Function

    ''' <summary>
    ''' Bare "/memory" yields "recall"; every result is one of save, list, delete, update, recall or
    ''' none.
    ''' </summary>
    Private Shared Function ResolveMemoryAction(args As String) As String
        Dim source As String = If(args, "").Trim()
        If String.IsNullOrWhiteSpace(source) Then Return "recall"

        ' The first word, separated by a space, tab or line break, decides the action. "save my prefs" gives "save",
        ' and an unrecognised first word gives "none".
        Select Case If(source.Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(), "").Trim().ToLowerInvariant()
            Case "save", "remember"
                Return "save"
            Case "list", "show"
                Return "list"
            Case "forget", "delete", "remove"
                Return "delete"
            Case "update", "replace"
                Return "update"
            Case "recall"
                Return "recall"
            Case Else
                Return "none"
        End Select
    End Function

End Class

''' <summary>
''' Three delegates, each taking a ReportBuilderRequestContext, two returning SQL text and one a
''' Boolean; nothing in the parser reads them.
''' </summary>
Friend NotInheritable Class ReportBuilderSlashCommandRoutingCallbacks

    Friend Property ResolveCurrentSqlForModification As Func(Of ReportBuilderRequestContext, String)
    Friend Property ResolvePendingUnboundedRunSql As Func(Of ReportBuilderRequestContext, String)
    Friend Property ShouldRunCurrentSqlForSlashRun As Func(Of ReportBuilderRequestContext, Boolean)

End Class
