' Rewrites Crystal Reports filter syntax into SQL Server predicates through separate regex passes:
' boolean parameter comparisons, NOT and bare boolean fields, if-then-else, LIKE wildcards and IN
' parameters. It also derives table prefixes and bracket-quoted identifiers for imported tables.
' When the selected connection is an open SQL Server connection, it prepends the imported views'
' definitions to an advanced query as SQL comment lines. It appends a per-process migration file
' to the current view's finished report. The ribbon handlers export the details grid to PDF, HTML
' or CSV through the shared save dialog.
Option Compare Text
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Handles a ?name? parameter compared with 0 or 1, first with the parameter on the left and
    ''' then with it on the right. The word boundary next to the digit keeps values such as 10 from
    ''' matching. For example, "?Active? = 1" becomes "CAST(?Active? AS varchar(10)) IN
    ''' ('1','True','true','TRUE')".
    ''' </summary>
    Private Function NormalizeCrystalBooleanParameterComparisons(filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then Return filter

        filter = Regex.Replace(filter, "(?<param>\?[^?]+\?)\s*(?<op>=|<>|!=)\s*(?<value>0|1)\b",
            Function(match)
                Return BuildCrystalBooleanParameterComparison(match.Groups("param").Value,
                                                              match.Groups("op").Value,
                                                              match.Groups("value").Value)
            End Function, RegexOptions.IgnoreCase)

        ' The rewritten text from the first pass has no operator followed by a ?name? parameter,
        ' so this pass only picks up forms like "0 <> ?Flag?".
        Return Regex.Replace(filter, "\b(?<value>0|1)\s*(?<op>=|<>|!=)\s*(?<param>\?[^?]+\?)",
            Function(match)
                Return BuildCrystalBooleanParameterComparison(match.Groups("param").Value,
                                                              match.Groups("op").Value,
                                                              match.Groups("value").Value)
            End Function, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Casts the parameter to varchar so that numeric and text boolean values both compare. A value
    ''' of "1" selects the truthy list and anything else selects the falsy list, while &lt;&gt; or
    ''' != switches IN to NOT IN. For example, "?Flag? != 0" gives "CAST(?Flag? AS varchar(10)) NOT
    ''' IN ('0','False','false','FALSE')".
    ''' </summary>
    Private Function BuildCrystalBooleanParameterComparison(parameterName As String,
                                                           comparisonOperator As String,
                                                           comparisonValue As String) As String
        Dim truthySql As String = "'1','True','true','TRUE'"
        Dim falsySql As String = "'0','False','false','FALSE'"
        Dim sqlExpression As String = If(String.Equals(comparisonValue, "1", StringComparison.OrdinalIgnoreCase), truthySql, falsySql)
        Dim isNegated As Boolean = comparisonOperator = "<>" OrElse comparisonOperator = "!="
        Return $"CAST({parameterName} AS varchar(10)) {If(isNegated, "NOT IN", "IN")} ({sqlExpression})"
    End Function

    ''' <summary>
    ''' Matches NOT followed by a two-part table.column reference, either plain or bracketed, and
    ''' treats it as a false-or-null test. "not Orders.Shipped" becomes "(Orders.Shipped = 0 OR
    ''' Orders.Shipped IS NULL)". The lookaheads stop the match inside a longer identifier and skip
    ''' references followed by a comparison operator, IN, LIKE, IS or BETWEEN, so "not T.A = 5"
    ''' stays as written.
    ''' </summary>
    Private Function NormalizeCrystalNotFieldReferences(filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then Return filter

        Return Regex.Replace(filter,
            "\bnot\s+(?<field>(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)\.(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*))(?!\w)(?!\s*(?:=|<>|!=|<|>|<=|>=|\bIN\b|\bLIKE\b|\bIS\b|\bBETWEEN\b))",
            Function(match)
                Dim fieldReference As String = match.Groups("field").Value
                Return $"({fieldReference} = 0 OR {fieldReference} IS NULL)"
            End Function, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Each part is captured lazily, and the else part runs up to the next semicolon, closing
    ''' parenthesis or end of text. The parts never span line breaks, because Singleline is not set.
    ''' Each part passes through NormalizeCrystalPredicateExpression before the expression is built.
    ''' For example, "if T.A = 1 then True else T.B = 2" becomes "(((T.A = 1) AND (1 = 1)) OR ((NOT
    ''' (T.A = 1)) AND (T.B = 2)))".
    ''' </summary>
    Private Function NormalizeCrystalIfThenElseFilters(filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then Return filter

        Return Regex.Replace(filter,
            "\bif\s+(?<condition>.+?)\s+\bthen\s+(?<thenExpr>.+?)\s+\belse\s+(?<elseExpr>.+?)(?=\s*(?:;|\)|$))",
            Function(match)
                Dim condition As String = NormalizeCrystalPredicateExpression(match.Groups("condition").Value)
                Dim thenExpr As String = NormalizeCrystalPredicateExpression(match.Groups("thenExpr").Value)
                Dim elseExpr As String = NormalizeCrystalPredicateExpression(match.Groups("elseExpr").Value)
                Return $"((({condition}) AND ({thenExpr})) OR ((NOT ({condition})) AND ({elseExpr})))"
            End Function, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string. Surrounding spaces and trailing semicolons are removed, and
    ''' the literals True/1 and False/0 (in any case) become the tautologies "1 = 1" and "1 = 0", so
    ''' they can sit inside AND/OR. Any other text is returned trimmed.
    ''' </summary>
    Private Function NormalizeCrystalPredicateExpression(expression As String) As String
        Dim normalized As String = If(expression, "").Trim().TrimEnd(";"c)
        If String.Equals(normalized, "True", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(normalized, "1", StringComparison.OrdinalIgnoreCase) Then
            Return "1 = 1"
        End If

        If String.Equals(normalized, "False", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(normalized, "0", StringComparison.OrdinalIgnoreCase) Then
            Return "1 = 0"
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' A table.column reference that stands alone between the start, "(", AND or OR and a following
    ''' ")", AND, OR or end is treated as a true test. The trailing keyword is only looked ahead at,
    ''' so it can serve as the prefix of the next match. "T.A AND T.B = 2" becomes " (T.A = 1) AND
    ''' T.B = 2", with a leading space, because the start-of-text prefix is empty. T.B is left alone
    ''' because "=" follows it.
    ''' </summary>
    Private Function NormalizeCrystalBareBooleanFieldReferences(filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then Return filter

        Return Regex.Replace(filter,
            "(?<prefix>^|\(|\bAND\b|\bOR\b)\s*(?<field>(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)\.(?:\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*))(?=\s*(?:\)|\bAND\b|\bOR\b|$))",
            Function(match)
                Return $"{match.Groups("prefix").Value} ({match.Groups("field").Value} = 1)"
            End Function, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Converts Crystal wildcards only inside the single-quoted literal after LIKE, turning * into
    ''' % and ? into _. For example, LIKE 'AB*C?' becomes LIKE 'AB%C_'. Unlike the other
    ''' normalizers, this one has no blank-input guard.
    ''' </summary>
    Private Function NormalizeCrystalLikeWildcards(filter As String) As String
        Return Regex.Replace(filter,
            "\bLIKE\s+'(?<pattern>[^']*)'",
            Function(match)
                Dim pattern As String = match.Groups("pattern").Value.
                    Replace("*", "%").
                    Replace("?", "_")
                Return $"LIKE '{pattern}'"
            End Function, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Wraps a bare parameter after IN in parentheses, so "IN ?Regions?" becomes "IN (?Regions?)".
    ''' The lookahead leaves "IN (" forms untouched.
    ''' </summary>
    Private Function NormalizeCrystalInParameterReferences(filter As String) As String
        If String.IsNullOrWhiteSpace(filter) Then Return filter

        Return Regex.Replace(filter,
            "\bIN\s+(?!\()(?<param>\?[^?]+\?)",
            Function(match)
                Return $"IN ({match.Groups("param").Value})"
            End Function, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Collects the alias, qualified name and table name in that order, skipping blanks and
    ''' stripping outer brackets and quotes. For each candidate it also adds the last two
    ''' dot-separated parts. Duplicates are dropped without regard to case. For example, a table
    ''' with no alias whose qualified name is "Sales.dbo.Orders" and whose table name is "Orders"
    ''' yields "Sales.dbo.Orders", "dbo.Orders" and "Orders".
    ''' </summary>
    Private Function GetCrystalFilterTablePrefixes(importedTable As CrystalTableInfo) As IEnumerable(Of String)
        Dim prefixes As New List(Of String)

        For Each candidate In {importedTable.TableAlias, importedTable.QualifiedName, importedTable.TableName}
            If String.IsNullOrWhiteSpace(candidate) Then Continue For

            Dim normalized As String = candidate.Trim("["c, "]"c, """"c)
            If Not prefixes.Any(Function(existing) String.Equals(existing, normalized, StringComparison.OrdinalIgnoreCase)) Then
                prefixes.Add(normalized)
            End If

            Dim parts As String() = normalized.Split("."c)
            Dim trailingParts As String() = parts.
                Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
                ToArray()
            If trailingParts.Length >= 2 Then
                Dim schemaQualified As String = $"{trailingParts(trailingParts.Length - 2)}.{trailingParts(trailingParts.Length - 1)}"
                If Not prefixes.Any(Function(existing) String.Equals(existing, schemaQualified, StringComparison.OrdinalIgnoreCase)) Then
                    prefixes.Add(schemaQualified)
                End If
            End If
        Next

        Return prefixes
    End Function

    ''' <summary>
    ''' A blank identifier gives "[]", and text that already starts and ends with brackets is
    ''' returned trimmed. Otherwise any "]" is doubled before the text is wrapped, so "Order]Lines"
    ''' becomes "[Order]]Lines]".
    ''' </summary>
    Private Function QuoteCrystalSqlIdentifier(identifier As String) As String
        If String.IsNullOrWhiteSpace(identifier) Then Return "[]"

        Dim trimmed As String = identifier.Trim()
        If trimmed.StartsWith("[", StringComparison.Ordinal) AndAlso trimmed.EndsWith("]", StringComparison.Ordinal) Then
            Return trimmed
        End If

        Return $"[{trimmed.Replace("]", "]]")}]"
    End Function

    ''' <summary>
    ''' Leaves the query unchanged unless it is non-blank, tables were imported, the selected
    ''' connection resolves to the "sqlserver" provider, and its DbConnection is already open; this
    ''' method never opens it. Each schema.object pair is looked up once, compared without regard to
    ''' case. Every definition line is prefixed with "-- " after CRLF and CR are normalized to LF.
    ''' The original query is appended unchanged after the comment block.
    ''' </summary>
    Private Function EnrichCrystalAdvancedQueryWithSelectedConnectionViewDefinitions(sql As String, importResult As CrystalImportResult) As String
        If String.IsNullOrWhiteSpace(sql) OrElse importResult?.Tables Is Nothing OrElse importResult.Tables.Count = 0 Then Return sql

        Dim connection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
        If connection Is Nothing OrElse connection.DConnection Is Nothing OrElse connection.DConnection.Connection Is Nothing Then Return sql

        Dim adapter As IReportBuilderTypeProviderAdapter = ReportBuilderTypeProviderAdapterRegistry.Resolve(connection)
        If adapter Is Nothing OrElse Not String.Equals(adapter.ProviderKind, "sqlserver", StringComparison.OrdinalIgnoreCase) Then Return sql

        Dim dbConnection As Data.Common.DbConnection = TryCast(connection.DConnection.Connection, Data.Common.DbConnection)
        If dbConnection Is Nothing OrElse dbConnection.State <> Data.ConnectionState.Open Then Return sql

        Dim definitions As New List(Of String)
        Dim emittedObjects As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each importedTable As CrystalTableInfo In importResult.Tables
            Dim schemaName As String = Nothing
            Dim objectName As String = Nothing
            If Not TryGetSelectedConnectionObjectParts(importedTable, schemaName, objectName) Then Continue For

            Dim objectKey As String = $"{schemaName}.{objectName}"
            If Not emittedObjects.Add(objectKey) Then Continue For

            Dim definitionSql As String = TryGetSqlServerViewDefinition(dbConnection, schemaName, objectName)
            If String.IsNullOrWhiteSpace(definitionSql) Then Continue For

            definitions.Add($"-- View definition for {QuoteSqlCommentObjectName(schemaName, objectName)} from the selected connection:")
            For Each line As String In definitionSql.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
                definitions.Add($"-- {line}")
            Next
            definitions.Add("")
        Next

        If definitions.Count = 0 Then Return sql

        Return String.Join(Environment.NewLine, definitions) & Environment.NewLine & sql
    End Function

    ''' <summary>
    ''' Uses QualifiedName and falls back to TableName only when QualifiedName is Nothing. The name
    ''' is split on dots, blank parts are dropped, brackets and quotes are trimmed, and the last two
    ''' parts are kept. "Sales.dbo.Orders" gives schema "dbo" and object "Orders", while a single
    ''' part such as "Orders" returns False.
    ''' </summary>
    Private Function TryGetSelectedConnectionObjectParts(importedTable As CrystalTableInfo, ByRef schemaName As String, ByRef objectName As String) As Boolean
        Dim qualifiedName As String = If(importedTable?.QualifiedName, importedTable?.TableName)
        If String.IsNullOrWhiteSpace(qualifiedName) Then Return False

        Dim parts As List(Of String) = qualifiedName.
            Split("."c).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            Select(Function(part) part.Trim("["c, "]"c, """"c)).
            ToList()

        If parts.Count < 2 Then Return False

        schemaName = parts(parts.Count - 2)
        objectName = parts(parts.Count - 1)
        Return Not String.IsNullOrWhiteSpace(schemaName) AndAlso Not String.IsNullOrWhiteSpace(objectName)
    End Function

    ''' <summary>
    ''' QUOTENAME builds the name on the server from parameters, and the 'V' type limits OBJECT_ID
    ''' to views. For tables or missing objects the query yields NULL, which Convert.ToString turns
    ''' into "". Any error, including the 5-second timeout, also returns "", so the caller just
    ''' skips that object.
    ''' </summary>
    Private Function TryGetSqlServerViewDefinition(dbConnection As Data.Common.DbConnection, schemaName As String, objectName As String) As String
        Try
            Using command As Data.Common.DbCommand = dbConnection.CreateCommand()
                command.CommandText = "SELECT OBJECT_DEFINITION(OBJECT_ID(QUOTENAME(@schemaName) + N'.' + QUOTENAME(@objectName), N'V'))"
                command.CommandTimeout = 5

                Dim schemaParameter As Data.Common.DbParameter = command.CreateParameter()
                schemaParameter.ParameterName = "@schemaName"
                schemaParameter.Value = schemaName
                command.Parameters.Add(schemaParameter)

                Dim objectParameter As Data.Common.DbParameter = command.CreateParameter()
                objectParameter.ParameterName = "@objectName"
                objectParameter.Value = objectName
                command.Parameters.Add(objectParameter)

                Return Convert.ToString(command.ExecuteScalar())
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a bracketed schema.object label for the comment header, doubling any "]" and treating
    ''' Nothing as empty.
    ''' </summary>
    Private Function QuoteSqlCommentObjectName(schemaName As String, objectName As String) As String
        Return $"[{If(schemaName, "").Replace("]", "]]")}].[{If(objectName, "").Replace("]", "]]")}]"
    End Function

    ''' <summary>
    ''' True only when an import result exists and carries non-blank SQL query text.
    ''' </summary>
    Private Function ShouldUseCrystalSqlAsAdvancedQuery(importResult As CrystalImportResult) As Boolean
        Return importResult IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(importResult.SqlQueryString)
    End Function

    ''' <summary>
    ''' Counts the non-blank dot-separated parts, so "db.dbo.T" is true while "dbo.T" and "a..b"
    ''' (two parts) are false.
    ''' </summary>
    Private Function CrystalTableNameLooksFullyQualified(tableName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then Return False
        Return tableName.Split("."c).Count(Function(part) Not String.IsNullOrWhiteSpace(part)) >= 3
    End Function

    ''' <summary>
    ''' Matches parameter names without regard to case, and returns False when there is no report or
    ''' parameter list.
    ''' </summary>
    Private Function CrystalImportParameterExists(report As ViewInfo, parameterName As String) As Boolean
        If report Is Nothing OrElse report.Parameters Is Nothing Then Return False

        For Each param As ViewParameter In report.Parameters
            If String.Equals(param.Name, parameterName, StringComparison.OrdinalIgnoreCase) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Uses the default per-process migration file.
    ''' </summary>
    Private Sub UpdateFRArray()
        UpdateFRArray(Nothing)
    End Sub

    ''' <summary>
    ''' A blank path defaults to AppData\MigrationFiles\TMP&lt;ProcessID&gt;.Txt. Lines are appended
    ''' to the view's FinishedReport in file order. An append failure is logged with code 3103, and
    ''' any lines added before it stay in place. A missing or unreadable file is ignored by the
    ''' outer handler without logging.
    ''' </summary>
    Private Sub UpdateFRArray(migrationFilePath As String)
        Dim I As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(migrationFilePath) Then
                migrationFilePath = GlobalVars.VDMSettings.AppData & "\MigrationFiles\TMP" & GlobalVars.ProcessID & ".Txt"
            End If
            Dim RecordArray() As String = File.ReadAllLines(migrationFilePath) 'Read in the existing FinishedReportArray file
            Dim RecordArrayList As New ArrayList 'Declare and define an array-list to work with
            Dim LineCount As Integer = RecordArray.Length 'Get the current count of lines read from the file 
            For Each R As String In RecordArray 'Add each of the records to the arraylist that was found in the text file 
                RecordArrayList.Add(R)
            Next
            Try
                While I < LineCount 'Loop while I<the initial LineCount is reached
                    GlobalVars.RunInfo.View.FinishedReport.Add(RecordArrayList(I)) 'Add each line to the Finished Report Array
                    I = I + 1
                End While
            Catch ex As Exception
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error updating Finished Report Array. " & ex.Message, False, "UpdateFinishedReportArray", "Error", 3103, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End Try
        Catch ex As Exception
        End Try
    End Sub

    'Start Details Grid Export Menu Item Clicks
    Private Sub BtnExportDetailsPDF_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsPDF.ItemClick
        ' Each export handler stores the grid's main view in GlobalVars before use. FileName is
        ' cleared before the dialog is shown, so a cancelled dialog leaves it empty and the export
        ' is skipped. Failures are logged with code 3104.
        Try
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            Dim fileName As String = ""
            SaveFileDialog1.Filter = "PDF Files (*.pdf)|*.pdf"
            SaveFileDialog1.FileName = fileName
            SaveFileDialog1.ShowDialog()
            fileName = SaveFileDialog1.FileName
            If fileName <> "" Then
                GlobalVars.DvgReportResultsColumnView.ExportToPdf(fileName)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to PDF (quick export). " & ex.Message, False, "ExportDetailsPDF", "Error", 3104, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    Private Sub BtnExportDetailsHTML_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsHTML.ItemClick
        ' Same flow as the PDF export, writing HTML and logging failures with code 3105.
        Try
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            Dim fileName As String = ""
            SaveFileDialog1.Filter = "HTML Files (*.html)|*.html"
            SaveFileDialog1.FileName = fileName
            SaveFileDialog1.ShowDialog()
            fileName = SaveFileDialog1.FileName
            If fileName <> "" Then
                GlobalVars.DvgReportResultsColumnView.ExportToHtml(fileName)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to HTML (quick export). " & ex.Message, False, "ExportDetailsHTML", "Error", 3105, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    Private Sub BtnExportDetailsCSV_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsCSV.ItemClick
        ' Same flow again, writing CSV and logging failures with code 3106.
        Try
            GlobalVars.DvgReportResultsColumnView = dvgReportResults.MainView
            Dim fileName As String = ""
            SaveFileDialog1.Filter = "CSV Files (*.csv)|*.csv"
            SaveFileDialog1.FileName = fileName
            SaveFileDialog1.ShowDialog()
            fileName = SaveFileDialog1.FileName
            If fileName <> "" Then
                GlobalVars.DvgReportResultsColumnView.ExportToCsv(fileName)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error exporting to CSV (quick export). " & ex.Message, False, "ExportDetailsCSV", "Error", 3106, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
End Class
