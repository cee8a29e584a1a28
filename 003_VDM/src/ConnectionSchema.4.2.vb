' Flattens nested row-group and column-group trees into DataTable rows, and picks the .NET type
' for result columns. Row building walks row groups first, then column groups. It writes each
' level's label into that level's column and takes numeric cells, in order, from a shared array
' through the GlobalVars.Cell cursor. Type lookup for ACE advanced queries parses the SELECT and
' FROM text and types each output column from its expression; if that fails it uses a cached
' PostgreSQL pg_typeof probe, and after that report field metadata via ReturnColumnDType. Option
' Compare Text makes the = and <> string tests below case-insensitive.
Option Compare Text
Imports DevExpress.CodeParser
Imports System.Data.OleDb
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json
Imports DevExpress.Data
Imports DevExpress.Office.Utils
Imports System.Reflection.Emit
Imports System.Text.RegularExpressions


Partial Public Class ConnectionSchema
    ''' <summary>
    ''' Walks one level of column groups beneath a fixed row path. A group with children appends its
    ''' label to Value and its column ordinal to ColLocation, then recurses into its children. A
    ''' leaf group emits one DataRow holding the row path (RowValue at RowColLocation), the column
    ''' path (Value at ColLocation), its own label and CellColCount cells. Value and ColLocation are
    ''' the caller's list objects, so entries appended here are still present when later siblings
    ''' are processed.
    ''' </summary>
    Private Function AddRowsForGroupsSubRows(ByVal Table As DataTable, ByVal ColGroups As List(Of ColGroup), ByVal RowGroups As List(Of RowGroup), ByVal Value As List(Of String), ByVal ColLocation As List(Of Integer), ByVal RowValue As List(Of String), ByVal RowColLocation As List(Of Integer), ByVal RowGroupCount As Integer, ByVal RowGroup As String, ByVal RowGroupCol As Integer, ByVal Values() As VDM.DeepSea.SeeQueryResults.CellData, ByVal CellColCount As Integer) As DataTable
        ' Captions already seen among these siblings; a repeated caption makes the group use its
        ' DisplayName instead, so two siblings with the same caption still get different labels.
        Dim Captions As New List(Of String)
        For G = 0 To ColGroups.Count - 1
            If ColGroups(G).ColValues.Count > 0 Then
                If Captions.Contains(ColGroups(G).Caption) Then
                    Value.Add(ColGroups(G).DisplayName)
                    Captions.Add(ColGroups(G).Caption)
                Else
                    Value.Add(ColGroups(G).Caption)
                    Captions.Add(ColGroups(G).Caption)
                End If
                ' Each group's Name must be a column of Table; the name indexer returns Nothing
                ' for an unknown column, and reading Ordinal then throws.
                ColLocation.Add(Table.Columns(ColGroups(G).Name).Ordinal)
                AddRowsForGroupsSubRows(Table, ColGroups(G).ColValues, RowGroups, Value, ColLocation, RowValue, RowColLocation, RowGroupCount, RowGroup, RowGroupCol, Values, CellColCount)
            Else
                Dim NewRow As DataRow = Table.NewRow
                Dim RowLoc = Table.Columns(ColGroups(G).Name).Ordinal
                For Q As Integer = 0 To RowColLocation.Count - 1
                    NewRow(RowColLocation(Q)) = RowValue(Q)
                Next

                For Q As Integer = 0 To ColLocation.Count - 1
                    NewRow(ColLocation(Q)) = Value(Q)
                Next
                If Captions.Contains(ColGroups(G).Caption) Then
                    NewRow(RowLoc) = ColGroups(G).DisplayName
                    Captions.Add(ColGroups(G).Caption)
                Else
                    NewRow(RowLoc) = ColGroups(G).Caption
                    Captions.Add(ColGroups(G).Caption)
                End If
                ' Cells fill the last CellColCount columns from left to right. With 10 columns and
                ' CellColCount 3, LastCol goes 3, 2, 1 and the writes hit ordinals 7, 8 and 9.
                Dim LastCol = CellColCount
                For T = 0 To CellColCount - 1
                    Dim d As Decimal = 0.0
                    ' GlobalVars.Cell is a cursor into Values that is shared by every call and
                    ' never reset here, so rows must be emitted in the order their cells appear in
                    ' Values. An empty ValueLogical becomes 0; other text that CDec cannot parse
                    ' throws.
                    If Values(GlobalVars.Cell).ValueLogical <> "" Then
                        d = CDec(Values(GlobalVars.Cell).ValueLogical)
                    End If
                    NewRow(Table.Columns.Count - LastCol) = d
                    LastCol -= 1
                    GlobalVars.Cell += 1
                Next
                Table.Rows.Add(NewRow)
            End If

        Next
        Return Table
    End Function

    ''' <summary>
    ''' Recurses through the row-group tree and, at each leaf row group, crosses it with every
    ''' top-level column group. UpperLevels and UpperLevelsCol carry the labels and ordinals of the
    ''' enclosing row groups. A leaf column group gets its row built here, while a column group with
    ''' children goes to AddRowsForGroupsSubRows along with the full row path. Cells come from the
    ''' same GlobalVars.Cell cursor, so the visiting order must match the order of Values.
    ''' </summary>
    Private Function AddRowsForGroupsSubRowsAndGroups(ByVal Table As DataTable, ByVal ColGroups As List(Of ColGroup), ByVal RowGroups As List(Of RowGroup), ByVal Value As List(Of String), ByVal ColLocation As List(Of Integer), ByVal Values() As VDM.DeepSea.SeeQueryResults.CellData, ByVal CellColCount As Integer, ByVal UpperLevels As List(Of String), ByVal UpperLevelsCol As List(Of Integer)) As DataTable
        Dim Captions As New List(Of String)
        For G = 0 To RowGroups.Count - 1
            ' Each row group works on its own copies of the path lists, so labels added for one
            ' branch do not leak into its siblings.
            Dim UpperLevels2 As New List(Of String)
            Dim UpperLevelsCol2 As New List(Of Integer)
            For UL = 0 To UpperLevels.Count - 1
                UpperLevels2.Add(UpperLevels(UL))
            Next
            For ULC = 0 To UpperLevelsCol.Count - 1
                UpperLevelsCol2.Add(UpperLevelsCol(ULC))
            Next
            If RowGroups(G).RowValues.Count > 0 Then
                If Captions.Contains(RowGroups(G).Caption) Then
                    UpperLevels2.Add(RowGroups(G).DisplayName)
                    Captions.Add(RowGroups(G).Caption)
                Else
                    UpperLevels2.Add(RowGroups(G).Caption)
                    Captions.Add(RowGroups(G).Caption)
                End If
                UpperLevelsCol2.Add(Table.Columns(RowGroups(G).Name).Ordinal)
                AddRowsForGroupsSubRowsAndGroups(Table, ColGroups, RowGroups(G).RowValues, Value, ColLocation, Values, CellColCount, UpperLevels2, UpperLevelsCol2)
            Else
                ' Column captions are tracked per leaf row, so the duplicate-caption rule for
                ' columns restarts for every leaf row group.
                Dim Captions2 As New List(Of String)
                Dim RowValue As String = RowGroups(G).Group
                If Captions.Contains(RowGroups(G).Caption) Then
                    UpperLevels2.Add(RowGroups(G).DisplayName)
                    Captions.Add(RowGroups(G).Caption)
                    ' RowValue is the label written to the leaf row's own column, chosen by the
                    ' same duplicate rule as its entry in UpperLevels2.
                    RowValue = RowGroups(G).DisplayName
                Else
                    UpperLevels2.Add(RowGroups(G).Caption)
                    Captions.Add(RowGroups(G).Caption)
                    RowValue = RowGroups(G).Caption
                End If
                UpperLevelsCol2.Add(Table.Columns(RowGroups(G).Name).Ordinal)
                For C = 0 To ColGroups.Count - 1
                    If ColGroups(C).ColValues.Count > 0 Then
                        ' Fresh Value and ColLocation lists start each column group that has
                        ' children, so its column path begins with only this group's label and
                        ' ordinal.
                        Value = New List(Of String)
                        ColLocation = New List(Of Integer)
                        If Captions2.Contains(ColGroups(C).Caption) Then
                            Value.Add(ColGroups(C).DisplayName)
                            Captions2.Add(ColGroups(C).Caption)
                        Else
                            Value.Add(ColGroups(C).Caption)
                            Captions2.Add(ColGroups(C).Caption)
                        End If
                        ColLocation.Add(Table.Columns(ColGroups(C).Name).Ordinal)
                        ' UpperLevels2 and UpperLevelsCol2 already end with this leaf row's label
                        ' and ordinal, so the rows built there carry the complete row path.
                        AddRowsForGroupsSubRows(Table, ColGroups(C).ColValues, RowGroups, Value, ColLocation, UpperLevels2, UpperLevelsCol2, UpperLevels.Count, RowValue, Table.Columns(RowGroups(G).Name).Ordinal, Values, CellColCount)
                    Else
                        Dim NewRow As DataRow = Table.NewRow
                        Dim RowLoc = Table.Columns(ColGroups(C).Name).Ordinal
                        ' The parent path without this leaf is written here, and the leaf row's
                        ' label is set on the next line, giving the same row columns as the nested
                        ' branch.
                        For Q As Integer = 0 To UpperLevelsCol.Count - 1
                            NewRow(UpperLevelsCol(Q)) = UpperLevels(Q)
                        Next
                        NewRow(Table.Columns(RowGroups(G).Name).Ordinal) = RowValue

                        If Captions2.Contains(ColGroups(C).Caption) Then
                            NewRow(RowLoc) = ColGroups(C).DisplayName
                            Captions2.Add(ColGroups(C).Caption)
                        Else
                            NewRow(RowLoc) = ColGroups(C).Caption
                            Captions2.Add(ColGroups(C).Caption)
                        End If
                        Dim LastCol = CellColCount
                        For T = 0 To CellColCount - 1
                            Dim d As Decimal = 0.0
                            If Values(GlobalVars.Cell).ValueLogical <> "" Then
                                d = CDec(Values(GlobalVars.Cell).ValueLogical)
                            End If
                            NewRow(Table.Columns.Count - LastCol) = d
                            LastCol -= 1
                            GlobalVars.Cell += 1
                        Next
                        Table.Rows.Add(NewRow)

                    End If

                Next

            End If

        Next
        Return Table
    End Function

    ''' <summary>
    ''' Percent-encodes a fixed set of punctuation plus the space through chained Replace calls; for
    ''' example "a b.c" becomes "a%20b%2Ec". The percent sign is not in the set, so a "%" already in
    ''' Value passes through unchanged.
    ''' </summary>
    Private Function EncodeString(ByVal Value As String) As String
        Return Value.Replace(".", "%2E").Replace(" ", "%20").Replace("'", "%27").Replace("(", "%28").Replace(")", "%29").Replace("*", "%2A").Replace("+", "%2B").Replace(",", "%2C").Replace("-", "%2D").Replace(".", "%2E").Replace(":", "%3A").Replace(";", "%3B").Replace("<", "%3C").Replace("=", "%3D").Replace(">", "%3E").Replace("@", "%40").Replace("[", "%5B").Replace("]", "%5D").Replace("{", "%7B").Replace("}", "%7D").Replace(Chr(34), "%22")
    End Function
    ''' <summary>
    ''' Maps a result column name to a .NET type using the view's report fields. The first pass
    ''' compares names case-insensitively. The second pass also strips underscores and spaces, but
    ''' from the field name only, so "ORDERDATE" matches the field "Order_Date". A matched field
    ''' whose VDMField lookup returns Nothing is skipped and the search goes on; with no usable
    ''' match the result is String.
    ''' </summary>
    Private Function ReturnColumnDType(ByVal Name As String) As Type
        Dim Report As ViewInfo = GlobalVars.RunInfo.View
        For Each Field In Report.ReportFields
            If Field.Field.ToUpper = Name.ToUpper Then
                Dim TargetVDMField As VDMField = GlobalVars.ReturnVDMField(GlobalVars.ReturnVDMTable(Field.DBTable, Report), Field.Field)
                If TargetVDMField IsNot Nothing Then
                    Select Case TargetVDMField.DataTypeIndex
                        Case 1
                            Return GetType(String)
                        Case 2
                            Return GetType(Date)
                        ' In this first pass DataTypeIndex 3 gives Integer; the second pass maps 3
                        ' to Decimal.
                        Case 3
                            Return GetType(Integer)
                        Case 5
                            Return GetType(String)
                        Case 6
                            Return GetType(Date)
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
        For Each Field In Report.ReportFields
            If Field.Field.Replace("_", "").Replace(" ", "").ToUpper = Name.ToUpper Then
                Dim TargetVDMField As VDMField = GlobalVars.ReturnVDMField(GlobalVars.ReturnVDMTable(Field.DBTable, Report), Field.Field)
                If TargetVDMField IsNot Nothing Then
                    Select Case TargetVDMField.DataTypeIndex
                        Case 1
                            Return GetType(String)
                        Case 2
                            Return GetType(Date)
                        Case 3
                            Return GetType(Decimal)
                        Case 5
                            Return GetType(String)
                        Case 6
                            Return GetType(Date)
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
    ''' Auto-detection runs only when the view exists, uses an advanced query and has
    ''' AutoDetectAceDataTypes set. A detected type is logged and returned. If detection returns
    ''' Nothing or throws, a warning is logged and the name-based lookup in ReturnColumnDType
    ''' decides.
    ''' </summary>
    Private Function ReturnAceColumnDType(ByVal Name As String, ByVal Query As String, ByVal ColumnIndex As Integer) As Type
        Try
            Dim Report As ViewInfo = GlobalVars.RunInfo.View
            If Report IsNot Nothing AndAlso Report.UseAdvancedQuery AndAlso Report.AutoDetectAceDataTypes Then
                Dim ResolutionDetail As String = ""
                Dim DetectedDType As Type = ReturnAdvancedAceColumnDType(Name, Query, ColumnIndex, Report, ResolutionDetail)
                If DetectedDType IsNot Nothing Then
                    WriteAceDataTypeLog("ACE datatype auto-detect resolved column '" & Name & "' at ordinal " & ColumnIndex & " as " & AceTypeLogName(DetectedDType) & ". " & ResolutionDetail, "Info", 64200)
                    Return DetectedDType
                Else
                    WriteAceDataTypeLog("ACE datatype auto-detect could not resolve column '" & Name & "' at ordinal " & ColumnIndex & ". Falling back to standard datatype lookup. " & ResolutionDetail, "Warning", 64201)
                End If
            End If
        Catch ex As Exception
            WriteAceDataTypeLog("ACE datatype auto-detect failed for column '" & Name & "' at ordinal " & ColumnIndex & ". Falling back to standard datatype lookup. " & ex.Message, "Warning", 64202)
        End Try

        Return ReturnColumnDType(Name)
    End Function

    ''' <summary>
    ''' Every exception from logging is swallowed, so a failed log write does not stop type
    ''' detection.
    ''' </summary>
    Private Sub WriteAceDataTypeLog(ByVal Message As String, ByVal Type As String, ByVal ID As Integer)
        Try
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, Message, False, "ACEDataTypeDetection", Type, ID, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gives a printable type name for log text, such as System.Decimal, or "Nothing" when
    ''' detection produced no type.
    ''' </summary>
    Private Function AceTypeLogName(ByVal DataType As Type) As String
        If DataType Is Nothing Then
            Return "Nothing"
        End If

        Return DataType.FullName
    End Function

    ''' <summary>
    ''' Looks up ColumnName in the probe's map of output columns. It tries the name as given, then
    ''' its CleanAceIdentifier form, then that form lowercased, and converts the first non-empty
    ''' type name with ReturnAceDataTypeNameDType. Appending "" turns a Nothing name into an empty
    ''' string, and empty candidates are skipped.
    ''' </summary>
    Private Function ResolveAceTypeProbeColumnDType(ByVal ColumnName As String, ByVal Query As String, ByVal SelectItems As List(Of AceAdvancedSelectColumn), ByRef ResolutionDetail As String) As Type
        Dim ProbeDetail As String = ""
        Dim ColumnTypes As Dictionary(Of String, String) = ReturnAceTypeProbeColumnTypes(Query, SelectItems, ProbeDetail)
        ' An empty map means the probe was skipped, failed or returned no values, and ProbeDetail
        ' already says which.
        If ColumnTypes Is Nothing OrElse ColumnTypes.Count = 0 Then
            ResolutionDetail = ProbeDetail
            Return Nothing
        End If

        Dim DatabaseTypeName As String = ""
        Dim Candidates As New List(Of String) From {ColumnName & "", CleanAceIdentifier(ColumnName), CleanAceIdentifier(ColumnName).ToLowerInvariant()}
        For Each Candidate In Candidates
            If Candidate <> "" AndAlso ColumnTypes.TryGetValue(Candidate, DatabaseTypeName) AndAlso DatabaseTypeName <> "" Then
                ResolutionDetail = ProbeDetail & " pg_typeof matched output column '" & Candidate & "' as '" & DatabaseTypeName & "'."
                Return ReturnAceDataTypeNameDType(DatabaseTypeName)
            End If
        Next

        ResolutionDetail = ProbeDetail & " pg_typeof probe did not return a datatype for output column '" & ColumnName & "'."
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a map from output column name to PostgreSQL type name, running the probe at most
    ''' once per cleaned query text. Empty maps from a skipped build or a failed probe are cached as
    ''' well, so the same text is not probed again while the cache lives. Only an empty query
    ''' bypasses the cache.
    ''' </summary>
    Private Function ReturnAceTypeProbeColumnTypes(ByVal Query As String, ByVal SelectItems As List(Of AceAdvancedSelectColumn), ByRef ResolutionDetail As String) As Dictionary(Of String, String)
        If m_AceTypeProbeCache Is Nothing Then
            ' Cache keys compare ordinally, so queries that differ only in letter case are probed
            ' separately; the inner maps ignore case.
            m_AceTypeProbeCache = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.Ordinal)
        End If

        Dim CleanQuery As String = CleanAceQueryForTypeProbe(Query)
        If CleanQuery = "" Then
            ResolutionDetail = "pg_typeof probe was skipped because the query text was empty."
            Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End If

        If m_AceTypeProbeCache.ContainsKey(CleanQuery) Then
            ResolutionDetail = "Used cached pg_typeof probe result."
            Return m_AceTypeProbeCache(CleanQuery)
        End If

        Dim TypeMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim ProbeQuery As String = BuildAceTypeProbeQuery(CleanQuery, SelectItems)
        If ProbeQuery = "" Then
            ResolutionDetail = "pg_typeof probe was skipped because no output columns could be identified."
            m_AceTypeProbeCache(CleanQuery) = TypeMap
            Return TypeMap
        End If

        Try
            WriteAceDataTypeLog("ACE datatype auto-detect running pg_typeof probe for advanced query output columns.", "Info", 64204)
            Dim ProbeTable As DataTable = ExecuteAceTypeProbeQuery(ProbeQuery)
            ' The probe query has no FROM, so it returns a single row of type names with one
            ' column per output identifier.
            If ProbeTable.Rows.Count > 0 Then
                Dim Row As DataRow = ProbeTable.Rows(0)
                For Each ProbeColumn As DataColumn In ProbeTable.Columns
                    Dim ProbeValue As String = ""
                    If Row(ProbeColumn) IsNot DBNull.Value Then
                        ProbeValue = Row(ProbeColumn).ToString()
                    End If
                    ' Null or empty values are left out, and under the case-insensitive comparer
                    ' the first column with a given name wins.
                    If ProbeValue <> "" AndAlso Not TypeMap.ContainsKey(ProbeColumn.ColumnName) Then
                        TypeMap.Add(ProbeColumn.ColumnName, ProbeValue)
                    End If
                Next
            End If

            ResolutionDetail = "Ran pg_typeof probe and received " & TypeMap.Count & " datatype value(s)."
        Catch ex As Exception
            ResolutionDetail = "pg_typeof probe failed. " & ex.Message
            WriteAceDataTypeLog("ACE datatype auto-detect pg_typeof probe failed. " & ex.Message, "Warning", 64205)
        End Try

        ' The map is cached after success and after failure; after a failure it holds whatever was
        ' added before the exception.
        m_AceTypeProbeCache(CleanQuery) = TypeMap
        Return TypeMap
    End Function

    Private Function ExecuteAceTypeProbeQuery(ByVal ProbeQuery As String) As DataTable
        ' QuaneVo connections go through WRServices. Any response other than "Success" throws
        ' here, and ReturnAceTypeProbeColumnTypes catches it and records it as a probe failure.
        If m_DConnection IsNot Nothing AndAlso String.Equals(m_DConnection.Type, "QuaneVo", StringComparison.OrdinalIgnoreCase) Then
            Dim QuaneVoResult As TableResult = WRServices.WRStandardQuery(m_DConnection, ProbeQuery, client)
            If QuaneVoResult Is Nothing Then
                Throw New InvalidOperationException("QuaneVo returned no response for the ACE datatype probe.")
            End If
            If Not String.Equals(QuaneVoResult.Message, "Success", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("QuaneVo ACE datatype probe failed. " & QuaneVoResult.Message)
            End If

            Dim QuaneVoTable As DataTable = QuaneVoTableReader.Read(QuaneVoResult)
            If QuaneVoTable Is Nothing Then
                Return New DataTable()
            End If

            Return QuaneVoTable
        End If

        ' Other connection types go through AceStandardQuery, and the "rows" element of its result
        ' becomes the table.
        Dim ProbeResults = GlobalVars.AceStandardQuery(m_DConnection, ProbeQuery)
        Return AceRowsToDataTable(ProbeResults("rows"))
    End Function

    ''' <summary>
    ''' Wraps the query in a CTE named vdm_dtype_probe. For each distinct output identifier it
    ''' selects pg_typeof of a one-row scalar subquery, cast to text and aliased back to the same
    ''' quoted name. For identifiers amount and Name this gives WITH vdm_dtype_probe AS (...) SELECT
    ''' pg_typeof((SELECT q."amount" FROM vdm_dtype_probe q LIMIT 1))::text AS "amount", and the
    ''' same for "Name". A scalar subquery keeps its column type even when it finds no row.
    ''' </summary>
    Private Function BuildAceTypeProbeQuery(ByVal CleanQuery As String, ByVal SelectItems As List(Of AceAdvancedSelectColumn)) As String
        If String.IsNullOrWhiteSpace(CleanQuery) OrElse SelectItems Is Nothing OrElse SelectItems.Count = 0 Then
            Return ""
        End If

        Dim Columns As New List(Of String)
        Dim UsedIdentifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each SelectItem In SelectItems
            Dim OutputIdentifier As String = (SelectItem.OutputIdentifier & "").Trim()
            ' Blank identifiers are dropped and repeats are skipped case-insensitively, so no two
            ' probe columns share an alias.
            If OutputIdentifier <> "" AndAlso Not UsedIdentifiers.Contains(OutputIdentifier) Then
                UsedIdentifiers.Add(OutputIdentifier)
                Dim QuotedIdentifier As String = AceQuotePostgresIdentifier(OutputIdentifier)
                Columns.Add("pg_typeof((SELECT q." & QuotedIdentifier & " FROM vdm_dtype_probe q LIMIT 1))::text AS " & QuotedIdentifier)
            End If
        Next

        If Columns.Count = 0 Then
            Return ""
        End If

        Return "WITH vdm_dtype_probe AS (" & CleanQuery & ") SELECT " & String.Join(", ", Columns)
    End Function

    Private Function CleanAceQueryForTypeProbe(ByVal Query As String) As String
        Dim CleanQuery As String = (Query & "").Trim()
        If CleanQuery = "" Then
            Return ""
        End If

        ' Removes a trailing MQN_As clause (whitespace, MQN_As, one token) and then any trailing
        ' semicolons, because the text ends up inside the CTE parentheses. "SELECT a FROM t;
        ' MQN_As x" becomes "SELECT a FROM t".
        CleanQuery = Regex.Replace(CleanQuery, "(?is)\s+MQN_As\s+\S+\s*$", "").Trim()
        Do While CleanQuery.EndsWith(";")
            CleanQuery = CleanQuery.Substring(0, CleanQuery.Length - 1).Trim()
        Loop

        Return CleanQuery
    End Function

    ''' <summary>
    ''' Double-quotes the identifier and doubles any quotes inside it, so a"b becomes "a""b". Quoted
    ''' names are case-sensitive in PostgreSQL, so the identifier must match the output column's
    ''' exact spelling.
    ''' </summary>
    Private Function AceQuotePostgresIdentifier(ByVal Identifier As String) As String
        Return """" & (Identifier & "").Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Finds the SELECT item for a result column and types it from its expression, using the
    ''' pg_typeof probe only when the expression gives no type. Matching by output name comes first,
    ''' and the first name match is final even if it yields Nothing. ColumnIndex is used only when
    ''' no name matches. ResolutionDetail records which path was taken, for the log.
    ''' </summary>
    Private Function ReturnAdvancedAceColumnDType(ByVal Name As String, ByVal Query As String, ByVal ColumnIndex As Integer, ByVal CurrentReport As ViewInfo, ByRef ResolutionDetail As String) As Type
        Dim SelectItems As List(Of AceAdvancedSelectColumn) = ParseAceAdvancedSelectColumns(Query)
        If SelectItems.Count = 0 Then
            ResolutionDetail = "The SELECT list could not be parsed from the advanced query."
            Return Nothing
        End If

        For Each SelectItem In SelectItems
            If AceIdentifierMatches(SelectItem.OutputName, Name) Then
                Dim MatchDetail As String = ""
                Dim NameMatchedDType As Type = ResolveAceAdvancedExpressionDType(SelectItem.Expression, CurrentReport, Query, MatchDetail)
                ResolutionDetail = "Matched result column to SELECT expression by output name. Output='" & SelectItem.OutputName & "', Expression='" & SelectItem.Expression & "'. " & MatchDetail
                If NameMatchedDType Is Nothing Then
                    Dim ProbeDetail As String = ""
                    ' The name path probes with the result column Name; the ordinal path below
                    ' probes with the item's OutputIdentifier.
                    NameMatchedDType = ResolveAceTypeProbeColumnDType(Name, Query, SelectItems, ProbeDetail)
                    If NameMatchedDType IsNot Nothing Then
                        ResolutionDetail = "Matched result column to SELECT expression by output name. Output='" & SelectItem.OutputName & "'. Resolved using pg_typeof probe. " & ProbeDetail
                    Else
                        ResolutionDetail &= " " & ProbeDetail
                    End If
                End If
                Return NameMatchedDType
            End If
        Next

        ' ColumnIndex is zero-based against the parsed items, so index 2 picks the third item; an
        ' index out of range falls through to the no-match result.
        If ColumnIndex >= 0 AndAlso ColumnIndex < SelectItems.Count Then
            Dim SelectItem As AceAdvancedSelectColumn = SelectItems(ColumnIndex)
            Dim OrdinalDetail As String = ""
            Dim OrdinalDType As Type = ResolveAceAdvancedExpressionDType(SelectItem.Expression, CurrentReport, Query, OrdinalDetail)
            ResolutionDetail = "Matched result column to SELECT expression by ordinal. Output='" & SelectItem.OutputName & "', Expression='" & SelectItem.Expression & "'. " & OrdinalDetail
            If OrdinalDType Is Nothing Then
                Dim ProbeDetail As String = ""
                OrdinalDType = ResolveAceTypeProbeColumnDType(SelectItem.OutputIdentifier, Query, SelectItems, ProbeDetail)
                If OrdinalDType IsNot Nothing Then
                    ResolutionDetail = "Matched result column to SELECT expression by ordinal. Output='" & SelectItem.OutputName & "'. Resolved using pg_typeof probe. " & ProbeDetail
                Else
                    ResolutionDetail &= " " & ProbeDetail
                End If
            End If
            Return OrdinalDType
        End If

        ResolutionDetail = "No SELECT expression matched the result column name or ordinal."
        Return Nothing
    End Function

    ''' <summary>
    ''' Items for which ParseAceAdvancedSelectColumn returns Nothing are dropped, so list positions
    ''' equal SELECT ordinals only when every item parses.
    ''' </summary>
    Private Function ParseAceAdvancedSelectColumns(ByVal Query As String) As List(Of AceAdvancedSelectColumn)
        Dim Results As New List(Of AceAdvancedSelectColumn)
        Dim SelectList As String = ExtractTopLevelSelectList(Query)
        If String.IsNullOrWhiteSpace(SelectList) Then
            Return Results
        End If

        ' A leading DISTINCT is stripped first, then a leading TOP n with optional PERCENT, so
        ' "DISTINCT TOP 10 a, b" becomes "a, b" before splitting.
        SelectList = Regex.Replace(SelectList.Trim(), "^(?i:DISTINCT)\s+", "")
        SelectList = Regex.Replace(SelectList.Trim(), "^(?i:TOP)\s+\d+(\s+(?i:PERCENT))?\s+", "")

        For Each SelectExpression In SplitTopLevelList(SelectList)
            Dim SelectItem As AceAdvancedSelectColumn = ParseAceAdvancedSelectColumn(SelectExpression)
            If SelectItem IsNot Nothing Then
                Results.Add(SelectItem)
            End If
        Next

        Return Results
    End Function

    ''' <summary>
    ''' Returns the raw text between the first top-level SELECT and the next top-level FROM, such as
    ''' " a, b " for "SELECT a, b FROM t". With no FROM, or nothing between the two, the result is
    ''' empty and no items are parsed.
    ''' </summary>
    Private Function ExtractTopLevelSelectList(ByVal Query As String) As String
        If String.IsNullOrWhiteSpace(Query) Then
            Return ""
        End If

        Dim SelectIndex As Integer = FindTopLevelKeyword(Query, "SELECT", 0)
        If SelectIndex < 0 Then
            Return ""
        End If

        Dim SelectStart As Integer = SelectIndex + "SELECT".Length
        Dim FromIndex As Integer = FindTopLevelKeyword(Query, "FROM", SelectStart)
        If FromIndex < 0 OrElse FromIndex <= SelectStart Then
            Return ""
        End If

        Return Query.Substring(SelectStart, FromIndex - SelectStart)
    End Function

    ''' <summary>
    ''' Builds alias-to-source pairs from the top-level FROM list. Each source has its join
    ''' condition removed and is split on top-level whitespace, and sources starting with "(" are
    ''' skipped. The alias defaults to LastAceIdentifierPart of the cleaned name. The token after AS
    ''' replaces it; without AS, the second token does unless IsAceJoinKeyword flags it. The first
    ''' source to claim an alias keeps it, compared case-insensitively.
    ''' </summary>
    Private Function ParseAceAdvancedTableAliases(ByVal Query As String) As Dictionary(Of String, String)
        Dim Results As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim FromList As String = ExtractTopLevelFromList(Query)
        If FromList = "" Then
            Return Results
        End If

        For Each FromSource In SplitTopLevelFromSources(FromList)
            Dim SourceWithoutJoinCondition As String = RemoveTopLevelJoinCondition(FromSource)
            Dim Tokens As List(Of String) = SplitTopLevelWhitespace(SourceWithoutJoinCondition)
            If Tokens.Count = 0 OrElse Tokens(0).StartsWith("(") Then
                Continue For
            End If

            Dim SourceName As String = CleanAceIdentifier(Tokens(0))
            Dim [Alias] As String = LastAceIdentifierPart(SourceName)

            ' Tokens ["orders", "AS", "o"] and ["orders", "o"] both take their alias from "o".
            If Tokens.Count >= 3 AndAlso String.Equals(Tokens(1), "AS", StringComparison.OrdinalIgnoreCase) Then
                [Alias] = CleanAceIdentifier(Tokens(2))
            ElseIf Tokens.Count >= 2 AndAlso Not IsAceJoinKeyword(Tokens(1)) Then
                [Alias] = CleanAceIdentifier(Tokens(1))
            End If

            If Not Results.ContainsKey([Alias]) Then
                Results.Add([Alias], SourceName)
            End If
        Next

        Return Results
    End Function

    ''' <summary>
    ''' Returns the trimmed text after the first top-level FROM, up to the earliest top-level WHERE,
    ''' GROUP, HAVING, ORDER or UNION, or to the end of the query. "SELECT a FROM t x WHERE a &gt; 1
    ''' ORDER BY a" gives "t x".
    ''' </summary>
    Private Function ExtractTopLevelFromList(ByVal Query As String) As String
        If String.IsNullOrWhiteSpace(Query) Then
            Return ""
        End If

        Dim FromIndex As Integer = FindTopLevelKeyword(Query, "FROM", 0)
        If FromIndex < 0 Then
            Return ""
        End If

        Dim FromStart As Integer = FromIndex + "FROM".Length
        Dim FromEnd As Integer = Query.Length
        Dim StopKeywords() As String = {"WHERE", "GROUP", "HAVING", "ORDER", "UNION"}
        For Each Keyword In StopKeywords
            Dim StopIndex As Integer = FindTopLevelKeyword(Query, Keyword, FromStart)
            ' Each keyword is searched on its own and the smallest index found is kept, so the
            ' order of clauses in the query does not matter.
            If StopIndex >= 0 AndAlso StopIndex < FromEnd Then
                FromEnd = StopIndex
            End If
        Next

        Return Query.Substring(FromStart, FromEnd - FromStart).Trim()
    End Function
End Class
