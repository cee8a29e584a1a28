' Turns nested row-group and column-group trees into flat pivot rows, and works out the .NET type
' of query result columns. The two row builders recurse through the groups, write the group
' captions into their columns, and fill the trailing measure columns from one cell array, read in
' order through the shared GlobalVars.Cell counter. Column types come from report field metadata.
' For advanced queries with auto-detect on, the SELECT list is parsed first and a PostgreSQL
' pg_typeof probe is tried next, with probe results cached per cleaned query text. Option Compare
' Text makes the string = and <> comparisons in this file case-insensitive.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Data.SqlClient
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraReports.Native
Imports Newtonsoft.Json
Partial Public Class ConnectionSchema

    ''' <summary>
    ''' Connection used by ExecuteAceTypeProbeQuery; its Type decides which query route the probe
    ''' takes.
    ''' </summary>
    Private m_DConnection As New DatabaseConnection

    ''' <summary>
    ''' Created on first use. Maps cleaned query text (exact, case-sensitive match) to a
    ''' column-name-to-database-type-name dictionary, so each distinct query is probed at most once
    ''' per instance.
    ''' </summary>
    Private m_AceTypeProbeCache As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Walks a column-group tree below one fixed row path and adds one DataRow per leaf column
    ''' group. RowValue and RowColLocation give the row-group values and their ordinals. Value and
    ''' ColLocation collect captions and ordinals of the enclosing column groups. Measure cells are
    ''' taken from Values starting at GlobalVars.Cell, so rows must be produced in the same order as
    ''' the cells.
    ''' </summary>
    Private Function AddRowsForGroupsSubRows(Table As DataTable, ColGroups As List(Of ColGroup), RowGroups As List(Of RowGroup), Value As List(Of String), ColLocation As List(Of Integer),
                                             RowValue As List(Of String), RowColLocation As List(Of Integer), RowGroupCount As Integer, RowGroup As String, RowGroupCol As Integer,
                                             Values As PELLANIA.DeepSea.SeeQueryResults.CellData(), CellColCount As Integer) As DataTable

        ' Tracks captions already seen at this level. The first group with a caption writes its
        ' Caption, and any later group with the same caption writes its DisplayName instead.
        Dim ColCaption As New List(Of String)

        '-------- Loop by ColGroup --------
        For cg = 0 To ColGroups.Count - 1

            ' A group with child values is an inner level. Its caption and ordinal are pushed, and
            ' the recursion handles its children. A group with no children is a leaf and yields a
            ' row.
            If ColGroups(cg).ColValues.Count > 0 Then

                If ColCaption.Contains(ColGroups(cg).Caption) = True
                    Value.Add(ColGroups(cg).DisplayName)
                    ColCaption.Add(ColGroups(cg).Caption)
                Else
                    Value.Add(ColGroups(cg).Caption)
                    ColCaption.Add(ColGroups(cg).Caption)
                End If
                ' Value and ColLocation stay aligned by index. Entry n is the text written at
                ' ordinal n when a leaf row is filled.
                ColLocation.Add(Table.Columns(ColGroups(cg).Name).Ordinal)

                AddRowsForGroupsSubRows(Table, ColGroups(cg).ColValues, RowGroups, Value, ColLocation, RowValue, RowColLocation, RowGroupCount, RowGroup, RowGroupCol, Values, CellColCount)

            Else

                ' A leaf row gets the row-group values, the enclosing column-group values, its own
                ' caption, and then CellColCount measures.
                Dim Row As DataRow = Table.NewRow
                Dim ColGroupOrdinal = Table.Columns(ColGroups(cg).Name).Ordinal

                '-------- RowGroup Col --------
                For rg = 0 To RowColLocation.Count - 1
                    Row(RowColLocation(rg)) = RowValue(rg)
                Next

                '-------- ColGroup Col --------
                For Col = 0 To ColLocation.Count - 1
                    Row(ColLocation(Col)) = Value(Col)
                Next

                If ColCaption.Contains(ColGroups(cg).Caption) = True
                    Row(ColGroupOrdinal) = ColGroups(cg).DisplayName
                    ColCaption.Add(ColGroups(cg).Caption)
                Else
                    Row(ColGroupOrdinal) = ColGroups(cg).Caption
                    ColCaption.Add(ColGroups(cg).Caption)
                End If

                ' Measures fill the last CellColCount columns. With 10 columns and CellColCount 3,
                ' CurrentColumn goes 3, 2, 1, writing ordinals 7, 8, 9 in turn.
                Dim CurrentColumn = CellColCount

                For Col As Integer = 0 To CellColCount - 1

                    Dim Value1 As Decimal = 0
                    ' An empty ValueLogical becomes 0. Non-empty text must convert to Decimal, or
                    ' CType throws.
                    If Values(GlobalVars.Cell).ValueLogical <> "" Then
                        Value1 = CType(Values(GlobalVars.Cell).ValueLogical, Decimal)
                    End If
                    Row(Table.Columns.Count - CurrentColumn) = Value1
                    CurrentColumn -= 1
                    ' GlobalVars.Cell is a global cursor into Values that persists across calls
                    ' and recursion. Every measure written advances it by one.
                    GlobalVars.Cell += 1

                Next

                Table.Rows.Add(Row)

            End If

        Next

        Return Table

    End Function

    ''' <summary>
    ''' Walks the row-group tree and produces rows for each leaf row group across the whole
    ''' column-group tree. UpperLevels and UpperLevelsCol hold the captions and ordinals of the
    ''' enclosing row groups. Measure cells are consumed through GlobalVars.Cell, in the same order
    ''' as AddRowsForGroupsSubRows.
    ''' </summary>
    Private Function AddRowsForGroupsSubRowsAndGroups(Table As DataTable, ColGroups As List(Of ColGroup), RowGroups As List(Of RowGroup), Value As List(Of String), ColLocation As List(Of Integer),
                                                      Values As PELLANIA.DeepSea.SeeQueryResults.CellData(), CellColCount As Integer, UpperLevels As List(Of String), UpperLevelsCol As List(Of Integer)) As DataTable

        Dim RowCaption As New List(Of String)

        '-------- Loop by Value --------
        For rg = 0 To RowGroups.Count - 1

            ' Each row group starts from fresh copies of the upper path, so values added for one
            ' sibling never leak into the next.
            Dim RowValue As New List(Of String)
            Dim RowColLocation As New List(Of Integer)

            For rgc = 0 To UpperLevels.Count - 1
                RowValue.Add(UpperLevels(rgc))
            Next

            For rgcl = 0 To UpperLevelsCol.Count - 1
                RowColLocation.Add(UpperLevelsCol(rgcl))
            Next

            ' An inner row group adds its caption and ordinal to the path, and the recursion
            ' passes that path down as the children's UpperLevels.
            If RowGroups(rg).RowValues.Count > 0 Then

                If RowCaption.Contains(RowGroups(rg).Caption) = True
                    RowValue.Add(RowGroups(rg).DisplayName)
                    RowCaption.Add(RowGroups(rg).Caption)
                Else
                    RowValue.Add(RowGroups(rg).Caption)
                    RowCaption.Add(RowGroups(rg).Caption)
                End If
                ' The call below descends into the child row groups with the extended path.
                RowColLocation.Add(Table.Columns(RowGroups(rg).Name).Ordinal)

                '-------- RowGroup Col --------
                AddRowsForGroupsSubRowsAndGroups(Table, ColGroups, RowGroups(rg).RowValues, Value, ColLocation, Values, CellColCount, RowValue, RowColLocation)

            Else
                ' Caption tracking for column groups restarts for each leaf row group. RowGroup
                ' holds the text written into this row group's column.
                Dim ColCaption2 As New List(Of String)
                Dim RowGroup As String
                If RowCaption.Contains(RowGroups(rg).Caption) = True
                    RowValue.Add(RowGroups(rg).DisplayName)
                    RowCaption.Add(RowGroups(rg).Caption)
                    RowGroup = RowGroups(rg).DisplayName
                Else
                    RowValue.Add(RowGroups(rg).Caption)
                    RowCaption.Add(RowGroups(rg).Caption)
                    RowGroup = RowGroups(rg).Caption
                End If
                RowColLocation.Add(Table.Columns(RowGroups(rg).Name).Ordinal)

                '-------- Loop by ColGroup --------
                For cg = 0 To ColGroups.Count - 1

                    If ColGroups(cg).ColValues.Count > 0 Then


                        ' Each nested column group starts its own Value/ColLocation path here.
                        ' AddRowsForGroupsSubRows then appends the deeper levels.
                        Value = New List(Of String)
                        ColLocation = New List(Of Integer)
                        If ColCaption2.Contains(ColGroups(cg).Caption) = True
                            Value.Add(ColGroups(cg).DisplayName)
                            ColCaption2.Add(ColGroups(cg).Caption)
                        Else
                            Value.Add(ColGroups(cg).Caption)
                            ColCaption2.Add(ColGroups(cg).Caption)
                        End If
                        ColLocation.Add(Table.Columns(ColGroups(cg).Name).Ordinal)

                        ' Passes the full row path, including this leaf row group, so every
                        ' generated row repeats all row-group captions.
                        AddRowsForGroupsSubRows(Table, ColGroups(cg).ColValues, RowGroups, Value, ColLocation, RowValue, RowColLocation, UpperLevels.Count, RowGroup, Table.Columns(RowGroups(rg).Name).Ordinal, Values, CellColCount)

                    Else

                        Dim Row As DataRow = Table.NewRow
                        Dim ColGroupOrdinal = Table.Columns(ColGroups(cg).Name).Ordinal

                        '-------- Upper RowGroup Col --------
                        For rgc = 0 To UpperLevelsCol.Count - 1
                            ' A column group with no children yields one row directly. Upper
                            ' row-group captions go in first, then this row group's caption.
                            Row(UpperLevelsCol(rgc)) = UpperLevels(rgc)
                        Next

                        '-------- RowGroup Col --------
                        Row(Table.Columns(RowGroups(rg).Name).Ordinal) = RowGroup

                        If ColCaption2.Contains(ColGroups(cg).Caption) = True
                            Row(ColGroupOrdinal) = ColGroups(cg).DisplayName
                            ColCaption2.Add(ColGroups(cg).Caption)
                        Else
                            Row(ColGroupOrdinal) = ColGroups(cg).Caption
                            ColCaption2.Add(ColGroups(cg).Caption)
                        End If

                        ' Same measure layout as in AddRowsForGroupsSubRows: the trailing
                        ' CellColCount columns, filled left to right from the shared cell cursor.
                        Dim CurrentColumn = CellColCount

                        '-------- Measures --------
                        For Col As Integer = 0 To CellColCount - 1

                            Dim Value1 As Decimal = 0
                            If Values(GlobalVars.Cell).ValueLogical <> "" Then
                                Value1 = CType(Values(GlobalVars.Cell).ValueLogical, Decimal)
                            End If
                            Row(Table.Columns.Count - CurrentColumn) = Value1
                            CurrentColumn -= 1
                            GlobalVars.Cell += 1

                        Next

                        Table.Rows.Add(Row)

                    End If

                Next

            End If

        Next

        Return Table

    End Function

    ''' <summary>
    ''' Percent-encodes a fixed set of punctuation characters as %XX hex codes and leaves every
    ''' other character unchanged. For example, "a b.c" becomes "a%20b%2Ec". None of the replaced
    ''' characters appears in a %XX output, so the order of replacements does not change the result.
    ''' </summary>
    Private Function EncodeString(Value As String) As String

        Value = Value.Replace(".", "%2E")
        Value = Value.Replace(" ", "%20")
        Value = Value.Replace("'", "%27")
        Value = Value.Replace("(", "%28")
        Value = Value.Replace(")", "%29")
        Value = Value.Replace("*", "%2A")
        Value = Value.Replace("+", "%2B")
        Value = Value.Replace(",", "%2C")
        Value = Value.Replace("-", "%2D")
        Value = Value.Replace(".", "%2E")
        Value = Value.Replace(":", "%3A")
        Value = Value.Replace(";", "%3B")
        Value = Value.Replace("<", "%3C")
        Value = Value.Replace("=", "%3D")
        Value = Value.Replace(">", "%3E")
        Value = Value.Replace("@", "%40")
        Value = Value.Replace("[", "%5B")
        Value = Value.Replace("]", "%5D")
        Value = Value.Replace("{", "%7B")
        Value = Value.Replace("}", "%7D")
        Value = Value.Replace(Chr(34), "%22")

        Return Value

    End Function

    ''' <summary>
    ''' Maps a result column name to a .NET type through the current view's report fields and their
    ''' DataTypeIndex. Unmatched names and unlisted indexes give String. A matched field with no
    ''' field data does not stop the search.
    ''' </summary>
    Private Function ReturnColumnDType(Name As String) As Type

        Dim CurrentReport = GlobalVars.RunInfo.View

        Dim i As Integer
        For i = 0 To CurrentReport.ReportFields.Count - 1
            If CurrentReport.ReportFields(i).Field.ToUpper = Name.ToUpper Then
                Dim PELLANIAFieldData = GlobalVars.ReturnPELLANIAField(GlobalVars.ReturnPELLANIATable(CurrentReport.ReportFields(i).DBTable, CurrentReport), CurrentReport.ReportFields(i).Field)
                If PELLANIAFieldData IsNot Nothing Then
                    Select Case PELLANIAFieldData.DataTypeIndex
                        Case 1 ' Normal & Encrypted Types
                            Return GetType(String)
                        Case 2 ' Date & Timestamp Types
                            Return GetType(Date)
                        Case 3
                            Return GetType(Int32)
                        Case 5
                            Return GetType(String) 'Money
                        Case 6
                            Return GetType(Date) 'Time
                        Case 7
                            Return GetType(Boolean)
                        Case 26
                            Return GetType(Decimal)
                        Case Else
                            Return GetType(String)
                    End Select
                End If
            End If
        Next

        ' Second pass for names that lost underscores and spaces. Field "Order Date" matches Name
        ' "ORDERDATE". Only the field name is stripped, not Name. In this pass index 3 maps to
        ' Decimal.
        For i = 0 To CurrentReport.ReportFields.Count - 1
            If CurrentReport.ReportFields(i).Field.Replace("_", "").Replace(" ", "").ToUpper = Name.ToUpper Then
                Dim PELLANIAFieldData = GlobalVars.ReturnPELLANIAField(GlobalVars.ReturnPELLANIATable(CurrentReport.ReportFields(i).DBTable, CurrentReport), CurrentReport.ReportFields(i).Field)
                If PELLANIAFieldData IsNot Nothing Then
                    Select Case PELLANIAFieldData.DataTypeIndex
                        Case 1 ' Normal & Encrypted Types
                            Return GetType(String)
                        Case 2 ' Date & Timestamp Types
                            Return GetType(Date)
                        Case 3
                            Return GetType(Decimal)
                        Case 5
                            Return GetType(String) 'Money
                        Case 6
                            Return GetType(Date) 'Time
                        Case 7
                            Return GetType(Boolean)
                        Case 26
                            Return GetType(Decimal)
                        Case Else
                            Return GetType(String)
                    End Select
                End If
            End If
        Next

        Return GetType(String)

    End Function

    ''' <summary>
    ''' Tries advanced-query auto-detection only when the view exists and has both UseAdvancedQuery
    ''' and AutoDetectAceDataTypes set. Logs the outcome with IDs 64200–64202. An unresolved type or
    ''' any exception falls through to the metadata lookup.
    ''' </summary>
    Private Function ReturnAceColumnDType(Name As String, Query As String, ColumnIndex As Integer) As Type

        Try
            Dim CurrentReport = GlobalVars.RunInfo.View
            If CurrentReport IsNot Nothing AndAlso CurrentReport.UseAdvancedQuery AndAlso CurrentReport.AutoDetectAceDataTypes Then

                Dim DetectionDetail = ""

                Dim DetectedType = ReturnAdvancedAceColumnDType(Name, Query, ColumnIndex, CurrentReport, DetectionDetail)
                If DetectedType IsNot Nothing Then

                    WriteAceDataTypeLog("ACE datatype auto-detect resolved column '" & Name & "' at ordinal " & ColumnIndex & " as " & AceTypeLogName(DetectedType) & ". " & DetectionDetail, "Info", 64200)

                    Return DetectedType
                Else
                    WriteAceDataTypeLog("ACE datatype auto-detect could not resolve column '" & Name & "' at ordinal " & ColumnIndex & ". Falling back to standard datatype lookup. " & DetectionDetail, "Warning", 64201)
                End If
            End If
        Catch ex As Exception
            WriteAceDataTypeLog("ACE datatype auto-detect failed for column '" & Name & "' at ordinal " & ColumnIndex & ". Falling back to standard datatype lookup. " & ex.Message, "Warning", 64202)
        End Try

        ' Reached when detection is off, returns Nothing, or throws.
        Return ReturnColumnDType(Name)

    End Function

    ''' <summary>
    ''' Errors while logging are swallowed, so a logging failure cannot interrupt type detection.
    ''' That includes a missing view when its name is read.
    ''' </summary>
    Private Sub WriteAceDataTypeLog(Message As String, Type As String, ID As Integer)

        Try
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, Message, False, "ACEDataTypeDetection", Type, ID, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Gives a printable name for log text, with "Nothing" for a null type.
    ''' </summary>
    Private Function AceTypeLogName(DataType As Type) As String

        If DataType Is Nothing Then Return "Nothing"

        Return DataType.FullName

    End Function

    ''' <summary>
    ''' Looks up the column in the cached or freshly run pg_typeof results and maps the database
    ''' type name through ReturnAceDataTypeNameDType. Returns Nothing when there are no results or
    ''' no name matches. ResolutionDetail always receives the probe's own detail text.
    ''' </summary>
    Private Function ResolveAceTypeProbeColumnDType(ColumnName As String, Query As String, SelectItems As List(Of AceAdvancedSelectColumn), ByRef ResolutionDetail As String) As Type

        Dim CacheDetail = ""
        Dim ProbeTypes = ReturnAceTypeProbeColumnTypes(Query, SelectItems, CacheDetail)
        If ProbeTypes Is Nothing OrElse ProbeTypes.Count = 0 Then
            ResolutionDetail = CacheDetail
            Return Nothing
        End If

        Dim DatabaseTypeName = ""
        ' Candidate keys are the raw name (with Nothing turned into "") and its cleaned identifier
        ' forms. The first non-empty match wins.
        Dim MatchNames As New List(Of String) From {
            ColumnName & "",
            CleanAceIdentifier(ColumnName),
            CleanAceIdentifier(ColumnName).ToLowerInvariant
        }

        For Each MatchName In MatchNames
            If MatchName <> "" AndAlso ProbeTypes.TryGetValue(MatchName, DatabaseTypeName) AndAlso DatabaseTypeName <> "" Then
                ResolutionDetail = CacheDetail & " pg_typeof matched output column '" & MatchName & "' as '" & DatabaseTypeName & "'."
                Return ReturnAceDataTypeNameDType(DatabaseTypeName)
            End If
        Next

        ResolutionDetail = CacheDetail & " pg_typeof probe did not return a datatype for output column '" & ColumnName & "'."

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns column-to-type-name results for a query and caches them under the cleaned query
    ''' text. The key ignores SelectItems, so later calls with the same text reuse the first result.
    ''' Empty query text is neither probed nor cached.
    ''' </summary>
    Private Function ReturnAceTypeProbeColumnTypes(Query As String, SelectItems As List(Of AceAdvancedSelectColumn), ByRef ResolutionDetail As String) As Dictionary(Of String, String)

        If m_AceTypeProbeCache Is Nothing Then
            m_AceTypeProbeCache = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.Ordinal)
        End If

        ' Cleaning first means text that differs only by a trailing MQN_As suffix or semicolons
        ' shares one cache entry.
        Dim ProbeKey = CleanAceQueryForTypeProbe(Query)
        If ProbeKey = "" Then
            ResolutionDetail = "pg_typeof probe was skipped because the query text was empty."
            Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End If

        If m_AceTypeProbeCache.ContainsKey(ProbeKey) Then
            ResolutionDetail = "Used cached pg_typeof probe result."
            Return m_AceTypeProbeCache(ProbeKey)
        End If

        Dim Result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim ProbeQuery = BuildAceTypeProbeQuery(ProbeKey, SelectItems)
        If ProbeQuery = "" Then
            ResolutionDetail = "pg_typeof probe was skipped because no output columns could be identified."
            ' An empty result is cached as well, so a query with no usable output columns is not
            ' rebuilt on later calls.
            m_AceTypeProbeCache(ProbeKey) = Result
            Return Result
        End If

        Try
            WriteAceDataTypeLog("ACE datatype auto-detect running pg_typeof probe for advanced query output columns.", "Info", 64204)

            Dim ProbeData = ExecuteAceTypeProbeQuery(ProbeQuery)
            ' Only the first row is read. Each result column is named after an output identifier
            ' and holds its type name. DBNull or empty values are skipped, and for duplicate
            ' column names the first one is kept.
            If ProbeData.Rows.Count > 0 Then
                For Each Column As DataColumn In ProbeData.Columns
                    Dim DType = ""
                    If ProbeData.Rows(0)(Column) IsNot DBNull.Value Then
                        DType = ProbeData.Rows(0)(Column).ToString
                    End If
                    If DType <> "" AndAlso Not Result.ContainsKey(Column.ColumnName) Then
                        Result.Add(Column.ColumnName, DType)
                    End If
                Next
            End If

            ResolutionDetail = "Ran pg_typeof probe and received " & Result.Count & " datatype value(s)."
        Catch ex As Exception
            ResolutionDetail = "pg_typeof probe failed. " & ex.Message
            WriteAceDataTypeLog("ACE datatype auto-detect pg_typeof probe failed. " & ex.Message, "Warning", 64205)
        End Try

        ' Failed probes also cache their empty result, so the same query text is not probed again
        ' by this instance.
        m_AceTypeProbeCache(ProbeKey) = Result

        Return Result

    End Function

    ''' <summary>
    ''' Runs the probe on m_DConnection and returns its rows as a DataTable. A missing or
    ''' non-"Success" response on the first route throws, and ReturnAceTypeProbeColumnTypes catches
    ''' it.
    ''' </summary>
    Private Function ExecuteAceTypeProbeQuery(ProbeQuery As String) As DataTable

        ' QuaneVo connections are probed through WRServices and must answer "Success". Every
        ' other connection goes through AceStandardQuery.
        If m_DConnection IsNot Nothing AndAlso String.Equals(m_DConnection.Type, "QuaneVo", StringComparison.OrdinalIgnoreCase) Then
            Dim ProbeResult = WRServices.WRStandardQuery(m_DConnection, ProbeQuery, client)
            If ProbeResult Is Nothing Then Throw New InvalidOperationException("QuaneVo returned no response for the ACE datatype probe.")
            If Not String.Equals(ProbeResult.Message, "Success", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("QuaneVo ACE datatype probe failed. " & ProbeResult.Message)

            Dim ProbeData = QuaneVoTableReader.Read(ProbeResult)
            If ProbeData Is Nothing Then Return New DataTable
            Return ProbeData
        End If

        ' The other route reads the "rows" member of the query result and converts it through
        ' AceRowsToDataTable.
        Dim AceResult = GlobalVars.AceStandardQuery(m_DConnection, ProbeQuery)

        Return AceRowsToDataTable(AceResult("rows"))

    End Function

    ''' <summary>
    ''' Builds a query that wraps the cleaned query in a CTE and selects one pg_typeof expression
    ''' per output column. Returns "" when there is no query text or no usable identifier, which
    ''' tells the caller to skip the probe.
    ''' </summary>
    Private Function BuildAceTypeProbeQuery(CleanQuery As String, SelectItems As List(Of AceAdvancedSelectColumn)) As String

        If String.IsNullOrWhiteSpace(CleanQuery) OrElse SelectItems Is Nothing OrElse SelectItems.Count = 0 Then Return ""

        Dim SelectParts As New List(Of String)
        Dim SeenOutputs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each SelectItem In SelectItems

            Dim OutputName = (SelectItem.OutputIdentifier & "").Trim()
            ' Blank identifiers are skipped. Repeats are compared case-insensitively and emitted
            ' once, so each alias appears only once in the probe.
            If OutputName = "" OrElse SeenOutputs.Contains(OutputName) Then Continue For
            SeenOutputs.Add(OutputName)

            Dim ProbeColumnName = AceQuotePostgresIdentifier(OutputName)

            ' Each output column becomes a one-row scalar subquery. pg_typeof reports the
            ' expression's type, so a type comes back even when the query returns no rows. For
            ' "amount" the part is pg_typeof((SELECT q."amount" FROM pellania_dtype_probe q LIMIT
            ' 1))::text AS "amount", so result columns are named by output identifier.
            SelectParts.Add("pg_typeof((SELECT q." & ProbeColumnName & " FROM pellania_dtype_probe q LIMIT 1))::text AS " & ProbeColumnName)

        Next

        If SelectParts.Count = 0 Then Return ""

        ' For "SELECT a AS x FROM t" the result is WITH pellania_dtype_probe AS (SELECT a AS x
        ' FROM t) SELECT pg_typeof(...)::text AS "x".
        Return "WITH pellania_dtype_probe AS (" & CleanQuery & ") SELECT " & String.Join(", ", SelectParts)

    End Function

    ''' <summary>
    ''' Prepares query text for embedding inside the CTE parentheses. Turns Nothing into "" and
    ''' trims.
    ''' </summary>
    Private Function CleanAceQueryForTypeProbe(Query As String) As String

        Dim Result = (Query & "").Trim
        If Result = "" Then Return ""

        ' Drops a trailing "MQN_As token" suffix, case-insensitively. In "SELECT a FROM t MQN_As
        ' r;" the token "r;" is removed along with it.
        Result = System.Text.RegularExpressions.Regex.Replace(Result, "(?is)\s+MQN_As\s+\S+\s*$", "").Trim
        ' Strips any trailing semicolons, which would otherwise end the statement inside the CTE.
        ' "SELECT 1 ;;" becomes "SELECT 1".
        While Result.EndsWith(";")
            Result = Result.Substring(0, Result.Length - 1).Trim
        End While

        Return Result

    End Function

    ''' <summary>
    ''' Wraps the identifier in double quotes and doubles embedded quotes, so my"col becomes
    ''' "my""col". Nothing becomes "".
    ''' </summary>
    Private Function AceQuotePostgresIdentifier(Identifier As String) As String

        Return """" & (Identifier & "").Replace("""", """""") & """"

    End Function

    ''' <summary>
    ''' Resolves a result column by matching it to a parsed SELECT item, first by output name and
    ''' then by position. It tries the expression-based resolver first and falls back to the
    ''' pg_typeof probe. ResolutionDetail describes which path was taken.
    ''' </summary>
    Private Function ReturnAdvancedAceColumnDType(Name As String, Query As String, ColumnIndex As Integer, CurrentReport As ViewInfo, ByRef ResolutionDetail As String) As Type

        Dim SelectItems = ParseAceAdvancedSelectColumns(Query)
        If SelectItems.Count = 0 Then
            ResolutionDetail = "The SELECT list could not be parsed from the advanced query."
            Return Nothing
        End If

        ' A name match returns straight away, even when neither resolver finds a type; the ordinal
        ' lookup is then not attempted.
        For Each SelectItem In SelectItems
            If AceIdentifierMatches(SelectItem.OutputName, Name) Then
                Dim ExpressionDetail = ""
                Dim ExpressionType = ResolveAceAdvancedExpressionDType(SelectItem.Expression, CurrentReport, Query, ExpressionDetail)
                ResolutionDetail = "Matched result column to SELECT expression by output name. Output='" & SelectItem.OutputName & "', Expression='" & SelectItem.Expression & "'. " & ExpressionDetail
                If ExpressionType Is Nothing Then
                    Dim PGTypeDetail = ""
                    ExpressionType = ResolveAceTypeProbeColumnDType(Name, Query, SelectItems, PGTypeDetail)
                    If ExpressionType IsNot Nothing Then
                        ResolutionDetail = "Matched result column to SELECT expression by output name. Output='" & SelectItem.OutputName & "'. Resolved using pg_typeof probe. " & PGTypeDetail
                    Else
                        ResolutionDetail &= " " & PGTypeDetail
                    End If
                End If
                Return ExpressionType
            End If
        Next

        ' The ordinal fallback probes by the item's OutputIdentifier, because the result column's
        ' own name matched nothing.
        If ColumnIndex >= 0 AndAlso ColumnIndex < SelectItems.Count Then
            Dim SelectItem = SelectItems(ColumnIndex)
            Dim ExpressionDetail = ""
            Dim ExpressionType = ResolveAceAdvancedExpressionDType(SelectItem.Expression, CurrentReport, Query, ExpressionDetail)
            ResolutionDetail = "Matched result column to SELECT expression by ordinal. Output='" & SelectItem.OutputName & "', Expression='" & SelectItem.Expression & "'. " & ExpressionDetail
            If ExpressionType Is Nothing Then
                Dim PGTypeDetail = ""
                ExpressionType = ResolveAceTypeProbeColumnDType(SelectItem.OutputIdentifier, Query, SelectItems, PGTypeDetail)
                If ExpressionType IsNot Nothing Then
                    ResolutionDetail = "Matched result column to SELECT expression by ordinal. Output='" & SelectItem.OutputName & "'. Resolved using pg_typeof probe. " & PGTypeDetail
                Else
                    ResolutionDetail &= " " & PGTypeDetail
                End If
            End If
            Return ExpressionType
        End If

        ResolutionDetail = "No SELECT expression matched the result column name or ordinal."

        Return Nothing

    End Function

    ''' <summary>
    ''' Splits the top-level SELECT list into parsed items. Items ParseAceAdvancedSelectColumn
    ''' rejects are dropped, which shifts the indexes of later items that the ordinal lookup uses.
    ''' </summary>
    Private Function ParseAceAdvancedSelectColumns(Query As String) As List(Of AceAdvancedSelectColumn)

        Dim SelectItems As New List(Of AceAdvancedSelectColumn)
        Dim SelectList = ExtractTopLevelSelectList(Query)
        If String.IsNullOrWhiteSpace(SelectList) Then Return SelectItems

        ' Removes leading DISTINCT and TOP n [PERCENT] so the first expression parses cleanly.
        ' "TOP 10 PERCENT a, b" becomes "a, b". The inline (?i:) makes these case-insensitive,
        ' since Option Compare Text does not affect Regex.
        SelectList = Regex.Replace(SelectList.Trim, "^(?i:DISTINCT)\s+", "")
        SelectList = Regex.Replace(SelectList.Trim, "^(?i:TOP)\s+\d+(\s+(?i:PERCENT))?\s+", "")

        ' Splitting uses SplitTopLevelList, so commas are treated as item separators according to
        ' that helper.
        For Each SelectExpression In SplitTopLevelList(SelectList)

            Dim SelectItem = ParseAceAdvancedSelectColumn(SelectExpression)
            If SelectItem IsNot Nothing Then SelectItems.Add(SelectItem)

        Next

        Return SelectItems

    End Function

    ''' <summary>
    ''' Returns the raw text between the first SELECT and the next FROM, as located by
    ''' FindTopLevelKeyword. "SELECT a, b FROM t" gives " a, b ".
    ''' </summary>
    Private Function ExtractTopLevelSelectList(Query As String) As String

        If String.IsNullOrWhiteSpace(Query) Then Return ""

        Dim SelectIndex = FindTopLevelKeyword(Query, "SELECT", 0)
        If SelectIndex < 0 Then Return ""

        Dim ListStart = SelectIndex + "SELECT".Length
        Dim FromIndex = FindTopLevelKeyword(Query, "FROM", ListStart)
        ' A query without a FROM after SELECT, such as "SELECT 1", yields "" and therefore no
        ' select items.
        If FromIndex < 0 OrElse FromIndex <= ListStart Then Return ""

        Return Query.Substring(ListStart, FromIndex - ListStart)

    End Function

    ''' <summary>
    ''' Builds a case-insensitive alias-to-source map from the FROM list. Join conditions are
    ''' removed before each source is split into whitespace-separated parts.
    ''' </summary>
    Private Function ParseAceAdvancedTableAliases(Query As String) As Dictionary(Of String, String)

        Dim Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim FromList = ExtractTopLevelFromList(Query)
        If FromList = "" Then Return Aliases

        For Each FromItem In SplitTopLevelFromSources(FromList)

            Dim SourceWithoutCondition = RemoveTopLevelJoinCondition(FromItem)
            Dim FromParts = SplitTopLevelWhitespace(SourceWithoutCondition)
            ' Parenthesized sources, such as derived tables, are skipped and get no alias entry.
            If FromParts.Count = 0 OrElse FromParts(0).StartsWith("(") Then Continue For

            Dim SourceName = CleanAceIdentifier(FromParts(0))
            Dim AliasName = LastAceIdentifierPart(SourceName)

            ' "t AS x" and "t x" both give alias x, unless the second part is a join keyword.
            ' Otherwise the alias is the source name's last part, as returned by
            ' LastAceIdentifierPart.
            If FromParts.Count >= 3 AndAlso String.Equals(FromParts(1), "AS", StringComparison.OrdinalIgnoreCase) Then
                AliasName = CleanAceIdentifier(FromParts(2))
            ElseIf FromParts.Count >= 2 AndAlso Not IsAceJoinKeyword(FromParts(1)) Then
                AliasName = CleanAceIdentifier(FromParts(1))
            End If

            ' When an alias repeats, the first source keeps it.
            If Not Aliases.ContainsKey(AliasName) Then
                Aliases.Add(AliasName, SourceName)
            End If

        Next

        Return Aliases

    End Function

    ''' <summary>
    ''' Returns the trimmed text after the first FROM, up to the earliest later clause keyword.
    ''' "SELECT a FROM t x WHERE b = 1 ORDER BY a" gives "t x".
    ''' </summary>
    Private Function ExtractTopLevelFromList(Query As String) As String

        If String.IsNullOrWhiteSpace(Query) Then Return ""

        Dim FromIndex = FindTopLevelKeyword(Query, "FROM", 0)
        If FromIndex < 0 Then Return ""

        Dim ListStart = FromIndex + "FROM".Length
        Dim ListEnd = Query.Length
        Dim ClauseKeywords = {"WHERE", "GROUP", "HAVING", "ORDER", "UNION"}

        ' Each keyword is searched from the list start, and the smallest index found becomes the
        ' end. Without any of these keywords the list runs to the end of the query.
        For Each Keyword In ClauseKeywords
            Dim KeywordIndex = FindTopLevelKeyword(Query, Keyword, ListStart)
            If KeywordIndex >= 0 AndAlso KeywordIndex < ListEnd Then ListEnd = KeywordIndex
        Next

        Return Query.Substring(ListStart, ListEnd - ListStart).Trim()

    End Function

End Class
