' Works out how the selected database connection should be described, as a connection type, a
' product identity and a version. It tries caller-supplied provider details first, then live
' connection metadata, then the text shown in the status bar or the stored connection caption. It
' also builds per-provider SQL rule text and scans SQL for placeholder and date tokens. Finally,
' it moves chat-supplied SQL into the current view's advanced query editor and runs it. The apply
' paths share GlobalVars.RunInfo, GlobalVars.SetTabToDetails and the main navigation controls.
' They record that state, follow a fixed enable, switch, wait, fill order, and pass the recorded
' state to a restore routine when a step fails.
Option Compare Text

Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports VDMStructure
Imports VDM_Report_Designer.Expression
Imports VDM_Report_Designer.VDMConstraint

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Returns a trimmed connection type name for the named connection. It returns the literal
    ''' "Unknown" when the name is blank, the connection cannot be found, no type can be read, or
    ''' any step throws. The value from ReturnType() wins, and the Type property is only consulted
    ''' when that call fails or gives a blank value.
    ''' </summary>
    Private Function ResolveReportBuilderConnectionType(connectionName As String) As String
        If String.IsNullOrWhiteSpace(connectionName) Then
            Return "Unknown"
        End If

        Try
            Dim connection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(connectionName)
            If connection Is Nothing OrElse connection.DConnection Is Nothing Then
                Return "Unknown"
            End If

            Dim connectionType As String = ""
            ' ReturnType() has its own guard so that an exception there falls back to the Type
            ' property instead of reaching the outer handler and returning "Unknown" at once.
            Try
                connectionType = CStr(connection.DConnection.ReturnType())
            Catch
                connectionType = ""
            End Try

            If String.IsNullOrWhiteSpace(connectionType) Then
                connectionType = If(connection.DConnection.Type, "")
            End If

            If String.IsNullOrWhiteSpace(connectionType) Then
                connectionType = "Unknown"
            End If

            Return connectionType.Trim()
        Catch
            Return "Unknown"
        End Try
    End Function

    Private Function ResolveReportBuilderDatabaseVersion(connectionName As String) As String
        Return ResolveReportBuilderDatabaseVersion(connectionName, Nothing)
    End Function

    ''' <summary>
    ''' Resolves a version string by checking sources in order. A blank or "Not selected" name
    ''' yields "unspecified". Otherwise it tries a non-blank provider version, then live metadata
    ''' for the connection, then the text shown in the UI. Any exception while reading metadata is
    ''' swallowed and the displayed-text fallback is used, so every path returns a string.
    ''' </summary>
    Private Function ResolveReportBuilderDatabaseVersion(connectionName As String, providerInfo As ReportBuilderProviderInfo) As String
        If String.IsNullOrWhiteSpace(connectionName) OrElse
           String.Equals(connectionName, "Not selected", StringComparison.OrdinalIgnoreCase) Then
            Return "unspecified"
        End If

        ' A version supplied by the caller short-circuits every lookup, so no connection is looked
        ' up or queried in that case.
        If providerInfo IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(providerInfo.ProviderVersion) Then
            Return providerInfo.ProviderVersion.Trim()
        End If

        Try
            Dim connection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(connectionName)
            If connection Is Nothing OrElse connection.DConnection Is Nothing Then
                Return ResolveReportBuilderDisplayedDatabaseVersion(connectionName)
            End If

            Dim connectionType As String = If(connection.DConnection.Type, String.Empty)
            ' Connection types in this list, and the connection named "Database Files", skip live
            ' metadata and report only what the UI shows; all comparisons ignore case.
            If String.Equals(connectionType, "Microsoft OLE DB for ODBC", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionType, "RevQ SaaS", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionType, "InterSystems DeepSee", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionType, "InterSystems IRIS BI", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionType, "InterProse ACE", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionType, "Datasent", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionName, "Database Files", StringComparison.OrdinalIgnoreCase) Then
                Return ResolveReportBuilderDisplayedDatabaseVersion(connectionName)
            End If

            ' The three metadata sources are exclusive: the data service connector, the web
            ' service used by one connection type, and the ADO.NET connection's schema. When the
            ' chosen source gives a blank version, the method falls through to the UI text rather
            ' than trying another source.
            If connection.DConnection.UseDataServiceConnector Then
                ' The data service call returns a task whose Result is read synchronously. Its
                ' JSON payload is deserialized with Json.NET into a DataTable that the reader
                ' expects in the DataSourceInformation shape.
                Dim dataSourceInfo As DataTable = JsonConvert.DeserializeObject(Of DataTable)(GlobalVars.DataServiceDataSourceInformation(connection).Result)
                Dim dataServiceVersion As String = ReadReportBuilderVersionFromDataSourceInformation(dataSourceInfo)
                If Not String.IsNullOrWhiteSpace(dataServiceVersion) Then
                    Return dataServiceVersion
                End If
            ElseIf String.Equals(connectionType, "QuaneVo", StringComparison.OrdinalIgnoreCase) Then
                Dim webResult As TableResult = WRServices.WRGetDatabaseInformation(connection)
                ' A result whose message is "Permission Denied" is treated as having no data, so
                ' the UI text is used instead.
                If webResult IsNot Nothing AndAlso
                   Not String.Equals(webResult.Message, "Permission Denied", StringComparison.OrdinalIgnoreCase) Then
                    Dim dataSourceInfo As DataTable = JsonConvert.DeserializeObject(Of DataTable)(webResult.Result)
                    Dim webVersion As String = ReadReportBuilderVersionFromDataSourceInformation(dataSourceInfo)
                    If Not String.IsNullOrWhiteSpace(webVersion) Then
                        Return webVersion
                    End If
                End If
            ElseIf connection.DConnection.Connection IsNot Nothing Then
                ' GetSchema("DataSourceInformation") is the standard ADO.NET metadata collection,
                ' and its first row carries the product name and version read by the helpers
                ' below.
                Dim dataSourceInfo As DataTable = connection.DConnection.Connection.GetSchema("DataSourceInformation")
                Dim connectionVersion As String = ReadReportBuilderVersionFromDataSourceInformation(dataSourceInfo)
                If Not String.IsNullOrWhiteSpace(connectionVersion) Then
                    Return connectionVersion
                End If
            End If
        Catch
        End Try

        Return ResolveReportBuilderDisplayedDatabaseVersion(connectionName)
    End Function

    Private Function ResolveReportBuilderDatabaseIdentity(connectionName As String) As String
        Return ResolveReportBuilderDatabaseIdentity(connectionName, Nothing)
    End Function

    ''' <summary>
    ''' Uses the same source order as the version resolver but returns name and version together.
    ''' With provider info, ProviderName "Engine" and ProviderVersion "15.0" give "Engine - 15.0".
    ''' ProviderName "Engine 15.0" with the same version stays "Engine 15.0", because the version
    ''' already appears inside the name (case-insensitive search). A blank provider version returns
    ''' the name alone.
    ''' </summary>
    Private Function ResolveReportBuilderDatabaseIdentity(connectionName As String, providerInfo As ReportBuilderProviderInfo) As String
        If String.IsNullOrWhiteSpace(connectionName) OrElse
           String.Equals(connectionName, "Not selected", StringComparison.OrdinalIgnoreCase) Then
            Return "unspecified"
        End If

        If providerInfo IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(providerInfo.ProviderName) Then
            Dim providerName As String = providerInfo.ProviderName.Trim()
            Dim providerVersion As String = If(providerInfo.ProviderVersion, "").Trim()
            If Not String.IsNullOrWhiteSpace(providerVersion) AndAlso
               providerName.IndexOf(providerVersion, StringComparison.OrdinalIgnoreCase) < 0 Then
                Return $"{providerName} - {providerVersion}"
            End If

            Return providerName
        End If

        Try
            Dim connection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(connectionName)
            If connection Is Nothing OrElse connection.DConnection Is Nothing Then
                Return ResolveReportBuilderDisplayedDatabaseIdentity(connectionName)
            End If

            Dim connectionType As String = If(connection.DConnection.Type, String.Empty)
            If String.Equals(connectionType, "Microsoft OLE DB for ODBC", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionType, "RevQ SaaS", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionType, "InterSystems DeepSee", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionType, "InterSystems IRIS BI", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionType, "InterProse ACE", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionType, "Datasent", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(connectionName, "Database Files", StringComparison.OrdinalIgnoreCase) Then
                Return ResolveReportBuilderDisplayedDatabaseIdentity(connectionName)
            End If

            ' Mirrors the version lookup branch by branch; only the helper applied to the metadata
            ' table differs.
            If connection.DConnection.UseDataServiceConnector Then
                Dim dataSourceInfo As DataTable = JsonConvert.DeserializeObject(Of DataTable)(GlobalVars.DataServiceDataSourceInformation(connection).Result)
                Dim dataServiceIdentity As String = ReadReportBuilderDatabaseIdentityFromDataSourceInformation(dataSourceInfo)
                If Not String.IsNullOrWhiteSpace(dataServiceIdentity) Then
                    Return dataServiceIdentity
                End If
            ElseIf String.Equals(connectionType, "QuaneVo", StringComparison.OrdinalIgnoreCase) Then
                Dim webResult As TableResult = WRServices.WRGetDatabaseInformation(connection)
                If webResult IsNot Nothing AndAlso
                   Not String.Equals(webResult.Message, "Permission Denied", StringComparison.OrdinalIgnoreCase) Then
                    Dim dataSourceInfo As DataTable = JsonConvert.DeserializeObject(Of DataTable)(webResult.Result)
                    Dim webIdentity As String = ReadReportBuilderDatabaseIdentityFromDataSourceInformation(dataSourceInfo)
                    If Not String.IsNullOrWhiteSpace(webIdentity) Then
                        Return webIdentity
                    End If
                End If
            ElseIf connection.DConnection.Connection IsNot Nothing Then
                Dim dataSourceInfo As DataTable = connection.DConnection.Connection.GetSchema("DataSourceInformation")
                Dim connectionIdentity As String = ReadReportBuilderDatabaseIdentityFromDataSourceInformation(dataSourceInfo)
                If Not String.IsNullOrWhiteSpace(connectionIdentity) Then
                    Return connectionIdentity
                End If
            End If
        Catch
        End Try

        Return ResolveReportBuilderDisplayedDatabaseIdentity(connectionName)
    End Function

    ''' <summary>
    ''' Falls back from the status bar caption to GlobalVars.ConnectionVersion. The status reader
    ''' returns either non-blank text or Nothing, and the caption parser returns "unspecified"
    ''' rather than Nothing, so the result is never blank.
    ''' </summary>
    Private Function ResolveReportBuilderDisplayedDatabaseVersion(connectionName As String) As String
        Dim statusBarVersion As String = TryReadDatabaseVersionFromStatusBar(connectionName)
        If Not String.IsNullOrWhiteSpace(statusBarVersion) Then
            Return statusBarVersion
        End If

        Return ParseDatabaseVersionFromConnectionCaption(connectionName)
    End Function

    ''' <summary>
    ''' Uses the same two-step fallback for identity. A status bar that names a different connection
    ''' is ignored, and the stored caption is checked instead.
    ''' </summary>
    Private Function ResolveReportBuilderDisplayedDatabaseIdentity(connectionName As String) As String
        Dim statusBarIdentity As String = TryReadDatabaseIdentityFromStatusBar(connectionName)
        If Not String.IsNullOrWhiteSpace(statusBarIdentity) Then
            Return statusBarIdentity
        End If

        Return ParseDatabaseIdentityFromConnectionCaption(connectionName)
    End Function

    ''' <summary>
    ''' Reads the first row by position: index 1 is the product name and index 2 the product
    ''' version, as in the standard DataSourceInformation layout, so tables with fewer than three
    ''' columns are rejected. Name "Engine" and version "15.0" give "Engine - 15.0". A blank name
    ''' gives "15.0", a blank version gives "Engine", and both blank give Nothing. A DBNull cell
    ''' converts to an empty string.
    ''' </summary>
    Private Shared Function ReadReportBuilderDatabaseIdentityFromDataSourceInformation(dataSourceInformation As DataTable) As String
        If dataSourceInformation Is Nothing OrElse
           dataSourceInformation.Rows.Count = 0 OrElse
           dataSourceInformation.Columns.Count < 3 Then
            Return Nothing
        End If

        Dim dataSourceProductName As String = Convert.ToString(dataSourceInformation.Rows(0)(1)).Trim()
        Dim dataSourceProductVersion As String = Convert.ToString(dataSourceInformation.Rows(0)(2)).Trim()
        If String.IsNullOrWhiteSpace(dataSourceProductName) AndAlso String.IsNullOrWhiteSpace(dataSourceProductVersion) Then
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(dataSourceProductName) Then
            Return dataSourceProductVersion
        End If

        If String.IsNullOrWhiteSpace(dataSourceProductVersion) Then
            Return dataSourceProductName
        End If

        Return $"{dataSourceProductName} - {dataSourceProductVersion}"
    End Function

    ''' <summary>
    ''' Returns the text inside the second pair of parentheses of a caption shaped like "Connection:
    ''' name (type): (identity)", or Nothing. For "Connection: Sales (Net): (Engine - 15.0)" the
    ''' result is "Engine - 15.0".
    ''' </summary>
    Private Function TryReadDatabaseIdentityFromStatusBar(Optional connectionName As String = Nothing) As String
        Dim caption As String = GetActiveConnectionStatusCaption()
        If String.IsNullOrWhiteSpace(caption) Then
            Return Nothing
        End If

        Dim expectedConnection As String = If(connectionName, "").Trim()
        ' When a connection name is given, the caption must contain it as a case-insensitive
        ' substring, so a caption left over from another connection is not reported. A blank name
        ' skips this check.
        If Not String.IsNullOrWhiteSpace(expectedConnection) AndAlso
           caption.IndexOf(expectedConnection, StringComparison.OrdinalIgnoreCase) < 0 Then
            Return Nothing
        End If

        ' The lazy .*? lets the name run up to the first parenthesised type. The type group stops
        ' at its first closing parenthesis, and the identity must then follow after a colon and
        ' optional spaces.
        Dim match As Match = Regex.Match(caption, "Connection:\s*.*?\([^)]*\):\s*\((?<identity>[^)]+)\)")
        If match.Success Then
            Dim identityValue As String = match.Groups("identity").Value.Trim()
            If Not String.IsNullOrWhiteSpace(identityValue) Then
                Return identityValue
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Takes the status bar identity and keeps what follows the first " - ", or the whole identity
    ''' when there is none. "Engine - 15.0" gives "15.0" and "15.0" stays "15.0". "A - B - C" gives
    ''' "B - C", because the lazy prefix stops at the first separator.
    ''' </summary>
    Private Function TryReadDatabaseVersionFromStatusBar(Optional connectionName As String = Nothing) As String
        Dim identity As String = TryReadDatabaseIdentityFromStatusBar(connectionName)
        If String.IsNullOrWhiteSpace(identity) Then
            Return Nothing
        End If

        Dim match As Match = Regex.Match(identity, "(?:.*?\s-\s)?(?<version>.+)$")
        If match.Success Then
            Dim versionValue As String = match.Groups("version").Value.Trim()
            If Not String.IsNullOrWhiteSpace(versionValue) Then
                Return versionValue
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the connected, connecting and disconnected labels in that order and returns the first
    ''' trimmed caption containing "Connection:" anywhere, ignoring case. Labels that are Nothing
    ''' are skipped, and Nothing is returned when no label qualifies.
    ''' </summary>
    Private Function GetActiveConnectionStatusCaption() As String
        For Each label As BarStaticItem In {lblConnected, lblConnecting, lblDisconnected}
            If label Is Nothing Then
                Continue For
            End If

            Dim caption As String = Convert.ToString(label.Caption).Trim()
            If caption.IndexOf("Connection:", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return caption
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads only the product version at index 2 of the first row, trimmed, with the same shape
    ''' checks as the identity reader. A blank value becomes Nothing so callers move on to their
    ''' next source.
    ''' </summary>
    Private Shared Function ReadReportBuilderVersionFromDataSourceInformation(dataSourceInformation As DataTable) As String
        If dataSourceInformation Is Nothing OrElse
           dataSourceInformation.Rows.Count = 0 OrElse
           dataSourceInformation.Columns.Count < 3 Then
            Return Nothing
        End If

        Dim dataSourceProductVersion As String = Convert.ToString(dataSourceInformation.Rows(0)(2)).Trim()
        If String.IsNullOrWhiteSpace(dataSourceProductVersion) Then
            Return Nothing
        End If

        Return dataSourceProductVersion
    End Function

    ''' <summary>
    ''' Parses GlobalVars.ConnectionVersion rather than a status label and returns the text in its
    ''' first parenthesised group; for "Sales (Engine - 15.0)" that is "Engine - 15.0". It returns
    ''' "unspecified" when the stored text is blank, does not contain the requested connection name,
    ''' or has no non-blank parenthesised text.
    ''' </summary>
    Private Shared Function ParseDatabaseIdentityFromConnectionCaption(Optional connectionName As String = Nothing) As String
        If String.IsNullOrWhiteSpace(GlobalVars.ConnectionVersion) Then
            Return "unspecified"
        End If

        Dim expectedConnection As String = If(connectionName, "").Trim()
        If Not String.IsNullOrWhiteSpace(expectedConnection) AndAlso
           GlobalVars.ConnectionVersion.IndexOf(expectedConnection, StringComparison.OrdinalIgnoreCase) < 0 Then
            Return "unspecified"
        End If

        Dim match As Match = Regex.Match(GlobalVars.ConnectionVersion, "\((?<identity>[^)]+)\)")
        If match.Success Then
            Dim identityValue As String = match.Groups("identity").Value.Trim()
            If Not String.IsNullOrWhiteSpace(identityValue) Then
                Return identityValue
            End If
        End If

        Return "unspecified"
    End Function

    ''' <summary>
    ''' Applies the same checks as the identity parser but drops everything up to the first " - "
    ''' inside the parentheses. "Sales (Engine - 15.0)" gives "15.0". "Sales (15.0)" also gives
    ''' "15.0", because the prefix group is optional.
    ''' </summary>
    Private Shared Function ParseDatabaseVersionFromConnectionCaption(Optional connectionName As String = Nothing) As String
        If String.IsNullOrWhiteSpace(GlobalVars.ConnectionVersion) Then
            Return "unspecified"
        End If

        Dim expectedConnection As String = If(connectionName, "").Trim()
        If Not String.IsNullOrWhiteSpace(expectedConnection) AndAlso
           GlobalVars.ConnectionVersion.IndexOf(expectedConnection, StringComparison.OrdinalIgnoreCase) < 0 Then
            Return "unspecified"
        End If

        Dim match As Match = Regex.Match(GlobalVars.ConnectionVersion, "\((?:.*?\s-\s)?(?<version>[^)]+)\)")
        If match.Success Then
            Dim versionValue As String = match.Groups("version").Value.Trim()
            If Not String.IsNullOrWhiteSpace(versionValue) Then
                Return versionValue
            End If
        End If

        Return "unspecified"
    End Function

    ''' <summary>
    ''' Returns a block of rule lines joined with CRLF, matching the trimmed, upper-cased type
    ''' against provider families in a fixed order. The first family whose keyword appears wins, so
    ''' a type containing both "IRIS" and "SQL SERVER" gets the first block. "SQL" alone must match
    ''' exactly: " sql " normalises to "SQL" and gets the second block, while "MYSQL" skips it and
    ''' reaches its own block. Blank or unmatched types get the conservative default.
    ''' </summary>
    Private Shared Function BuildReportBuilderProviderRules(connectionType As String) As String
        Dim normalizedType As String = If(connectionType, "").Trim().ToUpperInvariant()

        If normalizedType.Contains("CACHE") OrElse
           normalizedType.Contains("IRIS") OrElse
           normalizedType.Contains("DEEPSEE") Then
            Return String.Join(vbCrLf, {
                "Provider-specific rules:",
                "- do not use SQL Server-only objects such as sys.tables, sys.columns, sys.schemas, or bracketed identifiers unless the selected connection explicitly supports them",
                "- prefer INFORMATION_SCHEMA metadata access when you need to reason about tables or columns",
                "- use conservative SQL syntax that is likely to work across InterSystems-style engines"
            })
        End If

        If normalizedType.Contains("SQL SERVER") OrElse
           normalizedType.Contains("MSSQL") OrElse
           normalizedType = "SQL" Then
            Return String.Join(vbCrLf, {
                "Provider-specific rules:",
                "- SQL Server metadata queries may use INFORMATION_SCHEMA views or sys catalog views when helpful",
                "- SQL Server syntax such as TOP and bracketed identifiers is allowed when appropriate"
            })
        End If

        If normalizedType.Contains("ORACLE") Then
            Return String.Join(vbCrLf, {
                "Provider-specific rules:",
                "- use Oracle-compatible SQL syntax",
                "- do not use SQL Server catalog views or TOP"
            })
        End If

        If normalizedType.Contains("POSTGRE") Then
            Return String.Join(vbCrLf, {
                "Provider-specific rules:",
                "- use PostgreSQL-compatible SQL syntax",
                "- prefer LIMIT instead of TOP"
            })
        End If

        If normalizedType.Contains("MYSQL") Then
            Return String.Join(vbCrLf, {
                "Provider-specific rules:",
                "- use MySQL-compatible SQL syntax",
                "- prefer LIMIT instead of TOP"
            })
        End If

        Return String.Join(vbCrLf, {
            "Provider-specific rules:",
            "- use the most conservative read-only SQL syntax likely to work for the selected connection type",
            "- avoid provider-specific catalog objects unless the linked knowledge clearly indicates they are supported"
        })
    End Function

    ''' <summary>
    ''' Always returns text: either the trimmed editor SQL, or a fixed sentence when the editor is
    ''' empty or reading it throws. The caller therefore never receives a blank value.
    ''' </summary>
    Private Function BuildReportBuilderCurrentSqlContext() As String
        Try
            Dim currentSql As String = ResolveCurrentAdvancedQueryEditorSql()
            If String.IsNullOrWhiteSpace(currentSql) Then
                Return "No SQL is currently loaded in Advanced Query."
            End If

            Return currentSql.Trim()
        Catch
        End Try

        Return "No SQL is currently loaded in Advanced Query."
    End Function

    ''' <summary>
    ''' Wraps the editor read so any exception becomes an empty string, which callers treat as no
    ''' SQL loaded.
    ''' </summary>
    Private Function ResolveCurrentAdvancedQueryEditorSql() As String
        Try
            Return ReadAdvancedQueryEditorSqlText()
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns True when the view itself has advanced query turned on, or failing that when the
    ''' form checkbox is ticked. A failure while reading the checkbox counts as not enabled.
    ''' </summary>
    Private Function IsCurrentAdvancedQueryEnabled(currentView As ViewInfo, currentSql As String) As Boolean
        If currentView IsNot Nothing AndAlso currentView.UseAdvancedQuery Then
            Return True
        End If

        Try
            If chkUseAdvancedQuery IsNot Nothing AndAlso chkUseAdvancedQuery.Checked Then
                Return True
            End If
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Only checks the first keyword after leading whitespace, ignoring case; \b keeps "SELECTED"
    ''' from matching. Text that begins with a comment or any other statement returns False, and
    ''' anything starting with WITH is accepted whatever follows.
    ''' </summary>
    Private Shared Function IsLikelyReadOnlySql(sql As String) As Boolean
        Return Regex.IsMatch(If(sql, ""), "^\s*(?:SELECT|WITH)\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Matches a question-mark delimited token whose name starts with a letter and continues with
    ''' letters, digits or underscores, such as "?Region?". "?1abc?" and "??" do not match.
    ''' </summary>
    Private Shared Function ContainsVdmParameterPlaceholder(sql As String) As Boolean
        Return Regex.IsMatch(If(sql, ""), "\?[A-Za-z][A-Za-z0-9_]*\?")
    End Function

    ''' <summary>
    ''' Collects distinct parameter tokens in order of first appearance, comparing
    ''' case-insensitively and keeping the first spelling. "?Region? ... ?region? ... ?Year?" gives
    ''' "?Region?" and "?Year?". Blank input gives an empty list, not Nothing.
    ''' </summary>
    Private Shared Function ExtractVdmParameterPlaceholders(sql As String) As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrWhiteSpace(sql) Then
            Return result
        End If

        For Each match As Match In Regex.Matches(sql, "\?[A-Za-z][A-Za-z0-9_]*\?")
            Dim token As String = match.Value.Trim()
            If token.Length > 0 AndAlso
               Not result.Any(Function(existing) String.Equals(existing, token, StringComparison.OrdinalIgnoreCase)) Then
                result.Add(token)
            End If
        Next

        Return result
    End Function

    Private Shared Function ExtractAdvancedQueryExpressionPlaceholders(sql As String) As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrWhiteSpace(sql) Then
            Return result
        End If

        For Each match As Match In Regex.Matches(sql, "(?<![A-Za-z0-9_])@EX[A-Za-z0-9_]*(?![A-Za-z0-9_])", RegexOptions.IgnoreCase)
            Dim token As String = match.Value.Trim()
            If token.Length > 0 AndAlso
               Not result.Any(Function(existing) String.Equals(existing, token, StringComparison.OrdinalIgnoreCase)) Then
                result.Add(token)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Scans each standalone @ token and returns True at the first one the date test accepts; blank
    ''' input returns False.
    ''' </summary>
    Private Shared Function ContainsVdmAdvancedQueryDateToken(sql As String) As Boolean
        If String.IsNullOrWhiteSpace(sql) Then
            Return False
        End If

        For Each match As Match In Regex.Matches(sql, "(?<![A-Za-z0-9_])@[A-Za-z0-9_]+(?![A-Za-z0-9_])")
            If IsVdmAdvancedQueryDateToken(match.Value) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Shared Function IsVdmAdvancedQueryDateToken(token As String) As Boolean
        Dim normalized As String = (If(token, "")).Trim().ToUpperInvariant()
        If Not normalized.StartsWith("@", StringComparison.Ordinal) Then
            Return False
        End If

        Return Regex.IsMatch(normalized, "^(?:@DATE|@.*(?:DAY|DAYS|WEEK|WEEKS|MONTH|MONTHS|QUARTER|QUARTERS|YEAR|YEARS|TODAY).*)$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Puts the given SQL into the current view's advanced query and editor without running it. It
    ''' throws InvalidOperationException when there is no current view or the SQL is blank. On any
    ''' later failure it logs, passes the recorded form state to the restore routine and rethrows
    ''' the original exception to the caller.
    ''' </summary>
    Private Async Function ApplyReportBuilderSqlToAdvancedQueryAsync(sql As String) As Task
        Const logFunctionName As String = "ApplyReportBuilderSqlToAdvancedQueryAsync"

        If Not TypeOf Me Is VDMMain Then
            Exit Function
        End If

        Dim currentMainForm As VDMMain = Me
        Dim currentView As ViewInfo = GlobalVars.RunInfo.ReturnView()
        If currentView Is Nothing Then
            Throw New InvalidOperationException("No current view is available.")
        End If

        Dim normalizedSql As String = If(sql, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedSql) Then
            Throw New InvalidOperationException("Ask Bridgit did not return a SQL query.")
        End If

        ' These hold the state to restore and are declared before the Try so the Catch can read
        ' them. Any value not yet captured when a failure occurs reaches the restore as -1,
        ' Nothing, False or 0.
        Dim originalSelectedPageIndex As Integer = -1
        Dim originalNavigationBarItem As NavigationBarItem = Nothing
        Dim originalSetTabToDetails As Boolean = GlobalVars.SetTabToDetails
        Dim originalUseAdvancedQuery As Boolean
        Dim originalParameterCount As Integer

        Try
            originalUseAdvancedQuery = currentView.UseAdvancedQuery
            originalParameterCount = currentView.Parameters.Count
            originalSelectedPageIndex = currentMainForm.NavigationFrameMain.SelectedPageIndex
            originalNavigationBarItem = currentMainForm.NavBarMain.SelectedItem
            LogAdvancedQueryEnableRequested(logFunctionName)

            ' SetTabToDetails is cleared while pages are switched programmatically, and its
            ' earlier value is handed to the restore on failure. On success it stays False until
            ' something else, such as FocusDetailGridAfterReportBuilderRun, sets it.
            GlobalVars.SetTabToDetails = False

            If Not currentView.UseAdvancedQuery Then
                currentView.UseAdvancedQuery = True
            End If
            ' Setting Checked to a value it already holds raises no change event, so the handler
            ' is invoked directly below whether or not the value changed.
            currentMainForm.chkUseAdvancedQuery.Checked = True

            currentMainForm.NavBarMain.SelectedItem = currentMainForm.NavPageDetails
            currentMainForm.NavigationFrameMain.SelectedPageIndex = 1

            ChkUseAdvancedQuery_CheckedChanged(currentMainForm.chkUseAdvancedQuery, New EventArgs())
            ' Awaiting the 500 ms delay hands control back to the message loop after the page
            ' switch and handler, before the SQL is written into the view and editor.
            Await Task.Delay(500)

            ' The view's AdvancedDetails is set before the editor is updated, and the run button
            ' is updated only after both hold the new SQL.
            currentView.AdvancedDetails = normalizedSql
            Await UpdateAdvancedQueryEditorWithRetryAsync(currentView, normalizedSql)
            Await UpdateAdvancedQueryRunButtonAsync(currentView)

            ' Clearing the grid's data source removes results from an earlier query so they are
            ' not shown beside the new SQL.
            currentMainForm.dvgReportResults.DataSource = Nothing
            LogReportBuilderSqlPrepared(sql)
        Catch
            LogReportBuilderSqlApplyFailed(normalizedSql)
            RestoreAdvancedQueryAfterReportBuilderApplyFailure(originalUseAdvancedQuery, originalParameterCount, originalSelectedPageIndex, originalNavigationBarItem, originalSetTabToDetails)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Variant of the apply routine that never throws. It exits quietly when the form is disposed
    ''' or disposing, there is no view, or the SQL is blank. The outer Catch swallows every
    ''' exception, including one from the restore, so nothing escapes the Async Sub. Failures inside
    ''' the inner Try are still logged and passed to the restore.
    ''' </summary>
    Private Async Sub PreviewReportBuilderSqlInAdvancedQuery(sql As String)
        Const logFunctionName As String = "PreviewReportBuilderSqlInAdvancedQuery"

        If Not TypeOf Me Is VDMMain OrElse Me.IsDisposed OrElse Me.Disposing Then
            Exit Sub
        End If

        Dim currentMainForm As VDMMain = Me
        Dim currentView As ViewInfo = GlobalVars.RunInfo.ReturnView()
        If currentView Is Nothing Then
            Exit Sub
        End If

        Dim normalizedSql As String = If(sql, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedSql) Then
            Exit Sub
        End If

        Try
            ' The original state is captured inside the outer Try, so a failure while reading it
            ' ends the method without any restore.
            Dim originalUseAdvancedQuery As Boolean = currentView.UseAdvancedQuery
            Dim originalParameterCount As Integer = currentView.Parameters.Count
            Dim originalSelectedPageIndex As Integer = currentMainForm.NavigationFrameMain.SelectedPageIndex
            Dim originalNavigationBarItem As NavigationBarItem = currentMainForm.NavBarMain.SelectedItem
            Dim originalSetTabToDetails As Boolean = GlobalVars.SetTabToDetails

            Try
                LogAdvancedQueryEnableRequested(logFunctionName)

                GlobalVars.SetTabToDetails = False

                If Not currentView.UseAdvancedQuery Then
                    currentView.UseAdvancedQuery = True
                End If
                currentMainForm.chkUseAdvancedQuery.Checked = True

                currentMainForm.NavBarMain.SelectedItem = currentMainForm.NavPageDetails
                currentMainForm.NavigationFrameMain.SelectedPageIndex = 1

                ChkUseAdvancedQuery_CheckedChanged(currentMainForm.chkUseAdvancedQuery, New EventArgs())
                Await Task.Delay(500)

                currentView.AdvancedDetails = sql
                Await UpdateAdvancedQueryEditorWithRetryAsync(currentView, sql)
                Await UpdateAdvancedQueryRunButtonAsync(currentView)

                currentMainForm.dvgReportResults.DataSource = Nothing
                LogReportBuilderSqlPrepared(normalizedSql)
            Catch
                LogReportBuilderSqlApplyFailed(normalizedSql)
                RestoreAdvancedQueryAfterReportBuilderApplyFailure(originalUseAdvancedQuery, originalParameterCount, originalSelectedPageIndex, originalNavigationBarItem, originalSetTabToDetails)
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' When the window handle exists, schedules the run on the UI thread with BeginInvoke, so
    ''' callers on other threads can trigger it. Without a handle, it runs synchronously on the
    ''' calling thread. Nothing is passed on as an empty string, meaning no SQL to apply. Scheduling
    ''' errors are logged with event number 11789 and the selected connection.
    ''' </summary>
    Private Sub RunOpenedReportFromBuilderChat(sqlToApplyBeforeRun As String)
        If Me.IsDisposed OrElse Me.Disposing Then
            Return
        End If

        Try
            Dim sqlToRun As String = If(sqlToApplyBeforeRun, "")

            If Me.IsHandleCreated Then
                Me.BeginInvoke(New Action(Of String)(AddressOf ExecuteOpenedReportRunFromBuilderChat), New Object() {sqlToRun})
            Else
                ExecuteOpenedReportRunFromBuilderChat(sqlToRun)
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(
                GlobalVars.ProcessID,
                If(GlobalVars.RunInfo?.View?.ViewName, ""),
                "Error scheduling opened report run from Ask Bridgit. " + ex.Message,
                False,
                "RunOpenedReportFromBuilderChat",
                "Error",
                11789,
                GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection),
                Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses how to run. With advanced query already enabled and no new SQL, it reruns the
    ''' editor's current SQL. With new SQL, it applies it first using the same steps as the apply
    ''' routine, and stops without running if that fails. With neither, it runs the report as it
    ''' stands. Each running path focuses the detail grid, prepares the run context, clicks the
    ''' search button and focuses again.
    ''' </summary>
    Private Async Sub ExecuteOpenedReportRunFromBuilderChat(sqlToApplyBeforeRun As String)
        Const logFunctionName As String = "ExecuteOpenedReportRunFromBuilderChat"

        Dim currentSql As String = ResolveCurrentAdvancedQueryEditorSql()
        Dim currentView As ViewInfo = GlobalVars.RunInfo?.ReturnView()
        Dim normalizedSql As String = If(sqlToApplyBeforeRun, "").Trim()
        Dim currentAdvancedQuery As Boolean

        If GlobalVars.RunInfo Is Nothing OrElse currentView Is Nothing Then
            Exit Sub
        End If

        ' The editor text is read before the guards above and is handed on unchanged when the
        ' current advanced query is reused.
        currentAdvancedQuery = IsCurrentAdvancedQueryEnabled(currentView, currentSql)
        If currentAdvancedQuery AndAlso String.IsNullOrWhiteSpace(normalizedSql) Then
            RunCurrentAdvancedQueryFromBuilderChat(currentSql)
            Exit Sub
        End If

        If Not String.IsNullOrWhiteSpace(normalizedSql) Then
            Dim currentSelectedPageIndex As Integer = -1
            Dim currentNavigationBarItem As NavigationBarItem = Nothing
            Dim currentSetTabToDetails As Boolean = GlobalVars.SetTabToDetails
            Dim currentUseAdvancedQuery As Boolean
            Dim currentParameterCount As Integer

            Try
                currentUseAdvancedQuery = currentView.UseAdvancedQuery
                currentParameterCount = currentView.Parameters.Count
                currentSelectedPageIndex = Me.NavigationFrameMain.SelectedPageIndex
                currentNavigationBarItem = Me.NavBarMain.SelectedItem
                LogAdvancedQueryEnableRequested(logFunctionName)

                GlobalVars.SetTabToDetails = False

                If Not currentUseAdvancedQuery Then
                    currentView.UseAdvancedQuery = True
                End If

                Me.NavBarMain.SelectedItem = Me.NavPageDetails
                Me.NavigationFrameMain.SelectedPageIndex = 1

                ChkUseAdvancedQuery_CheckedChanged(Me.chkUseAdvancedQuery, New EventArgs())
                Await Task.Delay(500)

                currentView.AdvancedDetails = normalizedSql
                Await UpdateAdvancedQueryEditorWithRetryAsync(currentView, normalizedSql)
                Await UpdateAdvancedQueryRunButtonAsync(currentView)

                Me.dvgReportResults.DataSource = Nothing
                LogReportBuilderSqlPrepared(normalizedSql)
            Catch
                LogReportBuilderSqlApplyFailed(normalizedSql)
                RestoreAdvancedQueryAfterReportBuilderApplyFailure(currentUseAdvancedQuery, currentParameterCount, currentSelectedPageIndex, currentNavigationBarItem, currentSetTabToDetails)
                ' Exiting after the restore means a failed apply never reaches the search click,
                ' so the previous query is not run in place of the requested one.
                Exit Sub
            End Try
        End If

        FocusDetailGridAfterReportBuilderRun()
        ' The chat control's Tag is read with TryCast, giving Nothing when it is not a string. It
        ' is passed both directly and through ResolveReportBuilderValidationConnectionName. The
        ' untrimmed argument is passed as the SQL, with 0 as the last argument.
        PrepareReportBuilderProgrammaticRunContext(TryCast(builderAiChat?.Tag, String), ResolveReportBuilderValidationConnectionName(TryCast(builderAiChat?.Tag, String)), sqlToApplyBeforeRun, 0)
        ' The run itself is started through the search button's click handling. The detail grid is
        ' focused again once PerformClick returns.
        btnSearch.PerformClick()
        FocusDetailGridAfterReportBuilderRun()
    End Sub

    ''' <summary>
    ''' Reruns what the editor already holds. It turns the view's advanced query flag on if needed,
    ''' logs the reuse, then follows the same focus, prepare, click, focus sequence with the current
    ''' editor SQL. It reads GlobalVars.RunInfo.View directly and returns quietly when either is
    ''' Nothing.
    ''' </summary>
    Private Sub RunCurrentAdvancedQueryFromBuilderChat(currentSql As String)
        If GlobalVars.RunInfo Is Nothing OrElse GlobalVars.RunInfo.View Is Nothing Then
            Return
        End If

        If Not GlobalVars.RunInfo.View.UseAdvancedQuery Then
            GlobalVars.RunInfo.View.UseAdvancedQuery = True
        End If

        LogOpenedReportRunReusedCurrentAdvancedQuery()
        FocusDetailGridAfterReportBuilderRun()
        PrepareReportBuilderProgrammaticRunContext(TryCast(builderAiChat?.Tag, String), ResolveReportBuilderValidationConnectionName(TryCast(builderAiChat?.Tag, String)), currentSql, 0)
        btnSearch.PerformClick()
        FocusDetailGridAfterReportBuilderRun()
    End Sub

    ''' <summary>
    ''' Records one event describing SQL preparation before a run, with lengths and elapsed time.
    ''' Nothing is logged unless the chat Tag is a non-blank string, and a Nothing decision or view
    ''' name is logged as an empty string. Any logging failure is swallowed, so it cannot stop the
    ''' run.
    ''' </summary>
    Private Sub LogOpenedReportRunSqlPreparation(decision As String, inputLength As Integer, outputLength As Integer, elapsedMilliseconds As Long)
        Try
            Dim chatTag As String = TryCast(builderAiChat?.Tag, String)
            If String.IsNullOrWhiteSpace(chatTag) Then
                Return
            End If

            BridgitChatLogger.LogEvent(chatTag, "reportbuilder.opened_report_run_sql_preparation", New With {
                .decision = If(decision, ""),
                .inputLength = inputLength,
                .outputLength = outputLength,
                .elapsedMs = elapsedMilliseconds,
                .viewName = If(GlobalVars.RunInfo?.View?.ViewName, "")
            }, ResolveReportBuilderValidationConnectionName(chatTag), BridgitChatType.ReportBuilder.ToString())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Logs that a run reused the editor SQL, under the same chat Tag rule and with errors
    ''' swallowed.
    ''' </summary>
    Private Sub LogOpenedReportRunReusedCurrentAdvancedQuery()
        Try
            Dim chatTag As String = TryCast(builderAiChat?.Tag, String)
            If String.IsNullOrWhiteSpace(chatTag) Then
                Return
            End If

            BridgitChatLogger.LogEvent(chatTag, "reportbuilder.opened_report_run_reused_current_advanced_query", New With {
                .viewName = If(GlobalVars.RunInfo?.View?.ViewName, "")
            }, ResolveReportBuilderValidationConnectionName(chatTag), BridgitChatType.ReportBuilder.ToString())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Marks the details tab as the target again, sets the page label, shows the details page and
    ''' selects the view item in the navigation bar, then focuses the result grid when present. All
    ''' steps share one Try, so a failure part way skips the remaining steps without raising.
    ''' </summary>
    Private Sub FocusDetailGridAfterReportBuilderRun()
        Try
            GlobalVars.SetTabToDetails = True
            lblSelectedPage.Text = "Detail Data"
            Me.NavigationFrameMain.SelectedPage = Me.NavPageDetails
            Me.NavBarMain.SelectedItem = Me.NavBarItemView
            If Me.dvgReportResults IsNot Nothing Then
                Me.dvgReportResults.Focus()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the current view's parameters as produced by
    ''' ConnectionKnowledgeStore.CloneKnowledgeParameters. With no run info, no view or no parameter
    ''' list, it returns a new empty list. An exception is logged with event number 11791 and also
    ''' yields an empty list.
    ''' </summary>
    Private Function CaptureCurrentReportBuilderKnowledgeParameters() As List(Of ViewParameter)
        Try
            If GlobalVars.RunInfo Is Nothing Then
                Return New List(Of ViewParameter)()
            End If

            Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView()
            If view Is Nothing OrElse view.Parameters Is Nothing Then
                Return New List(Of ViewParameter)()
            End If

            Return ConnectionKnowledgeStore.CloneKnowledgeParameters(view.Parameters)
        Catch ex As Exception
            GlobalVars.WriteLog(
                GlobalVars.ProcessID,
                If(GlobalVars.RunInfo?.View?.ViewName, ""),
                "Error capturing ReportBuilder parameters for knowledge. " + ex.Message,
                False,
                "CaptureCurrentReportBuilderKnowledgeParameters",
                "Error",
                11791,
                GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection),
                Nothing)
            Return New List(Of ViewParameter)()
        End Try
    End Function

End Class
