' Supports an ACE-type connection: it parses and compares dotted column identifiers, maps ACE data
' type indexes to .NET types, rebuilds query results into typed tables, runs drillthrough requests
' over a JSON web API and fills summary results. SplitTopLevelIdentifierParts feeds
' SplitAceQualifiedIdentifier, which in turn feeds IsAceDirectColumnReference and
' LastAceIdentifierPart. Name comparison goes through CleanAceIdentifier and
' AceIdentifierCompareName. ConvertQuaneVoAceResultTable checks IsEffectiveAceConnection first,
' then types each column and passes every cell through CleanValue. Option Compare Text makes the
' plain "=" and Select Case string comparisons below ignore case.
Option Compare Text

Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports VDM

Partial Public Class ConnectionSchema

    ''' <summary>
    ''' Counts the schema rows whose column name matches FieldName under AceIdentifierMatches, so a
    ''' result above one means several columns match loosely. A null or empty table gives 0.
    ''' </summary>
    Private Function CountAceSchemaColumnMatches(ByVal Columns As DataTable, ByVal FieldName As String) As Integer
        If Columns Is Nothing OrElse Columns.Rows.Count = 0 Then Return 0

        Dim matches As Integer = 0
        For Each row As DataRow In Columns.Rows
            ' The three spellings let the name column be found whichever header the schema table
            ' uses.
            Dim candidate = AceRowValue(row, "COLUMN_NAME", "ColumnName", "column_name")

            If AceIdentifierMatches(candidate, FieldName) Then
                matches += 1
            End If
        Next

        Return matches
    End Function

    ''' <summary>
    ''' Exact column names are tried first, in argument order. If none of them holds a non-null
    ''' value, a second pass uses AceIdentifierMatches. In that pass the table's column order
    ''' decides, not the argument order. A detached row, or no match at all, gives "".
    ''' </summary>
    Private Function AceRowValue(ByVal Row As DataRow, ParamArray ColumnNames() As String) As String
        If Row Is Nothing OrElse Row.Table Is Nothing Then Return ""

        For Each Candidate In ColumnNames
            If Row.Table.Columns.Contains(Candidate) AndAlso Row(Candidate) IsNot DBNull.Value Then
                Return Row(Candidate).ToString
            End If
        Next

        For Each TableColumn As DataColumn In Row.Table.Columns
            For Each Candidate In ColumnNames
                If AceIdentifierMatches(TableColumn.ColumnName, Candidate) Then
                    If Row(TableColumn) IsNot DBNull.Value Then
                        Return Row(TableColumn).ToString
                    End If
                End If
            Next
        Next

        Return ""
    End Function

    ''' <summary>
    ''' The throwaway VDMField only carries the index, so the mapping stays in one place in
    ''' ReturnAceFieldDType.
    ''' </summary>
    Private Function ReturnAceDataTypeNameDType(ByVal DataTypeName As String) As Type
        Dim FakeField As New VDMField
        FakeField.DataTypeIndex = SmartFilteringProcessing.ACEDatatype(DataTypeName)
        Return ReturnAceFieldDType(FakeField)
    End Function

    ''' <summary>
    ''' Indexes 1 and 5 give String, 2 and 6 give Date, 3 and 26 give Decimal, and 7 gives Boolean.
    ''' Any other index, such as 0 or 4, falls back to String.
    ''' </summary>
    Private Function ReturnAceFieldDType(ByVal Field As VDMField) As Type
        Select Case Field.DataTypeIndex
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
    End Function

    ''' <summary>
    ''' Returns the trimmed text only if it is a plain reference of one to three dotted parts;
    ''' otherwise it returns "". The bare "*" check is needed because IsAceSimpleIdentifier accepts
    ''' "*". For example, " t.[Amount] " gives "t.[Amount]", while "SUM(x)" gives "" because "(" is
    ''' not an identifier character.
    ''' </summary>
    Private Function TryGetAceDirectColumnReference(ByVal Expression As String) As String
        Dim CleanExpression As String = (Expression & "").Trim
        If CleanExpression = "*" Then Return ""
        If IsAceDirectColumnReference(CleanExpression) Then
            Return CleanExpression
        End If

        Return ""
    End Function

    Private Function IsAceDirectColumnReference(ByVal Expression As String) As Boolean
        Dim Parts As List(Of String) = SplitAceQualifiedIdentifier(Expression)
        ' Zero parts comes from blank input or an empty segment. Four or more parts, such as
        ' a.b.c.d, are not accepted as a column.
        If Parts.Count = 0 OrElse Parts.Count > 3 Then Return False

        For Each Part In Parts
            ' A part equal to "*" after cleaning, as in t.*, is refused, so wildcards never count
            ' as a single column.
            If Not IsAceSimpleIdentifier(Part) OrElse CleanAceIdentifier(Part) = "*" Then Return False
        Next

        Return True
    End Function

    Private Function SplitAceQualifiedIdentifier(ByVal Identifier As String) As List(Of String)
        Dim Parts As New List(Of String)
        If String.IsNullOrWhiteSpace(Identifier) Then Return Parts

        For Each Part As String In SplitTopLevelIdentifierParts(Identifier.Trim)
            ' One empty segment, as in "a..b" or "a.", discards the whole split. Callers read the
            ' empty list as not a reference.
            If String.IsNullOrWhiteSpace(Part) Then Return New List(Of String)
            Parts.Add(Part.Trim)
        Next

        Return Parts
    End Function

    ''' <summary>
    ''' Splits on dots that sit outside [..] and "..." sections, so "[my.table].col" gives
    ''' "[my.table]" and "col". A section ends at its first closing character; there is no escape
    ''' handling. An unclosed bracket or quote absorbs the rest of the text. At least one part is
    ''' always returned, even for "".
    ''' </summary>
    Private Function SplitTopLevelIdentifierParts(ByVal Identifier As String) As List(Of String)
        Dim Parts As New List(Of String)
        Dim PartStart As Integer = 0
        Dim InBrackets As Boolean = False
        Dim InQuotes As Boolean = False

        For Index As Integer = 0 To Identifier.Length - 1
            Dim Ch As Char = Identifier(Index)

            If InQuotes Then
                If Ch = """"c Then InQuotes = False
                Continue For
            End If

            If InBrackets Then
                If Ch = "]"c Then InBrackets = False
                Continue For
            End If

            Select Case Ch
                Case """"c
                    InQuotes = True
                Case "["c
                    InBrackets = True
                Case "."c
                    Parts.Add(Identifier.Substring(PartStart, Index - PartStart))
                    PartStart = Index + 1
            End Select
        Next

        ' The text after the last dot is always added, so a trailing dot leaves an empty final
        ' part.
        Parts.Add(Identifier.Substring(PartStart))
        Return Parts
    End Function

    Private Function LastAceIdentifierPart(ByVal Identifier As String) As String
        Dim Parts As List(Of String) = SplitAceQualifiedIdentifier(Identifier)
        ' If the split fails, because of blank input or an empty segment, the whole input is
        ' cleaned instead.
        If Parts.Count = 0 Then Return CleanAceIdentifier(Identifier)
        Return CleanAceIdentifier(Parts(Parts.Count - 1))
    End Function

    Private Function CleanAceIdentifier(ByVal Identifier As String) As String
        Return GlobalVars.IdentifierLookupName((Identifier & "").Trim)
    End Function

    ''' <summary>
    ''' Matching has two stages. The first compares the cleaned names, ignoring case. The second
    ''' also drops underscores and spaces, so cleaned names such as Order_Date and ORDER DATE are
    ''' equal.
    ''' </summary>
    Private Function AceIdentifierMatches(ByVal LeftIdentifier As String, ByVal RightIdentifier As String) As Boolean
        Dim LeftName As String = CleanAceIdentifier(LeftIdentifier)
        Dim RightName As String = CleanAceIdentifier(RightIdentifier)
        If String.Equals(LeftName, RightName, StringComparison.OrdinalIgnoreCase) Then Return True

        Return String.Equals(AceIdentifierCompareName(LeftName), AceIdentifierCompareName(RightName), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function AceIdentifierCompareName(ByVal Identifier As String) As String
        Return (Identifier & "").Replace("_", "").Replace(" ", "")
    End Function

    ''' <summary>
    ''' A bracketed or quoted form passes if it has at least one character inside, so "[]" fails and
    ''' "[a b]" passes. Unquoted text may hold only letters, digits and _ $ # @. "*" passes here, so
    ''' callers must reject it themselves.
    ''' </summary>
    Private Function IsAceSimpleIdentifier(ByVal Identifier As String) As Boolean
        Dim Clean As String = (Identifier & "").Trim
        If Clean = "*" Then Return True
        If Clean.StartsWith("[") AndAlso Clean.EndsWith("]") Then Return Clean.Length > 2
        If Clean.StartsWith("""") AndAlso Clean.EndsWith("""") Then Return Clean.Length > 2

        For Each Ch As Char In Clean
            If Not IsAceIdentifierChar(Ch) Then Return False
        Next
        Return Clean <> ""
    End Function

    Private Function IsAceIdentifierChar(ByVal Ch As Char) As Boolean
        Return Char.IsLetterOrDigit(Ch) OrElse Ch = "_"c OrElse Ch = "$"c OrElse Ch = "#"c OrElse Ch = "@"c
    End Function

    ''' <summary>
    ''' Takes the text between the first "(" and the last ")". It is returned only when
    ''' SplitTopLevelList finds exactly one item in it, so "SUM(a.b)" gives "a.b". Missing or
    ''' reversed parentheses give "".
    ''' </summary>
    Private Function ExtractSingleFunctionArgument(ByVal Expression As String) As String
        Dim OpenIndex As Integer = Expression.IndexOf("("c)
        Dim CloseIndex As Integer = Expression.LastIndexOf(")"c)
        If OpenIndex < 0 OrElse CloseIndex <= OpenIndex Then Return ""

        Dim Inner As String = Expression.Substring(OpenIndex + 1, CloseIndex - OpenIndex - 1).Trim
        If SplitTopLevelList(Inner).Count = 1 Then Return Inner
        Return ""
    End Function

    ''' <summary>
    ''' DType is a .NET type name. For Date, Decimal and Int32, a blank becomes DBNull so the typed
    ''' column can accept it. Decimal strips "$" and "%", while Int32 strips only "$". Any other
    ''' string is returned as is and converted when the row item is set. Boolean is True only for
    ''' "T" in either case; "TRUE", "1" and "" all give False.
    ''' </summary>
    Private Function CleanValue(ByVal Value As String, ByVal DType As String) As Object
        Select Case DType
            Case "System.String"
                Return Value
            Case "System.DateTime"
                If Value = "" Then Return DBNull.Value
                Return Value
            Case "System.Decimal"
                Value = Value.Replace("$", "")
                Value = Value.Replace("%", "")
                If Value = "" Then Return DBNull.Value
                Return Value
            Case "System.Int32"
                Value = Value.Replace("$", "")
                If Value = "" Then Return DBNull.Value
                Return Value
            Case "System.Boolean"
                If Value.ToUpper = "T" Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                Return Value
        End Select

    End Function

    ''' <summary>
    ''' ReturnType is tried first. Type is used if ReturnType throws or is blank. Any failure in the
    ''' outer block yields False.
    ''' </summary>
    Private Function IsEffectiveAceConnection() As Boolean
        Try
            Dim ConnectionType As String = ""
            Try
                ConnectionType = m_DConnection.ReturnType
            Catch
                ConnectionType = ""
            End Try
            If String.IsNullOrWhiteSpace(ConnectionType) Then
                ConnectionType = m_DConnection.Type & ""
            End If
            Return String.Equals(ConnectionType, "InterProse ACE", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Non-ACE connections get an unchanged copy. For ACE connections, the new table keeps the
    ''' source column names, but each column's type comes from ReturnAceColumnDType.
    ''' </summary>
    Private Function ConvertQuaneVoAceResultTable(ByVal SourceTable As DataTable, ByVal Query As String) As DataTable
        If SourceTable Is Nothing Then Return New DataTable
        If Not IsEffectiveAceConnection() Then
            Return SourceTable.Copy
        End If

        Dim CorrectedTable As New DataTable(SourceTable.TableName)
        For Each col As DataColumn In SourceTable.Columns
            ' Columns.Count is read before Add, so it equals the zero-based position of col in the
            ' source.
            CorrectedTable.Columns.Add(col.ColumnName, ReturnAceColumnDType(col.ColumnName, Query, CorrectedTable.Columns.Count))
        Next

        For Each row As DataRow In SourceTable.Rows
            Dim newrow As DataRow = CorrectedTable.NewRow
            For i As Integer = 0 To row.ItemArray.Count - 1
                Try
                    ' A DBNull source cell turns into "" through ToString. It then becomes DBNull
                    ' for Date and numeric columns and False for Boolean. A cell that fails
                    ' conversion is logged and left at its default, and the rest of the row is
                    ' still copied.
                    newrow.Item(i) = CleanValue(row.Item(i).ToString, CorrectedTable.Columns(i).DataType.ToString)
                Catch ex As Exception
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, $"Error parsing QuaneVo ACE data, result was in an incorrect format: {ex.Message}", False, "FillDetail", "Warning", 21587, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                End Try
            Next


            CorrectedTable.Rows.Add(newrow)
        Next


        Return CorrectedTable
    End Function

    ''' <summary>
    ''' Logs only when DescribeNonbreakingSpaces returns some text. The SQL itself is not changed.
    ''' </summary>
    Private Sub LogNonbreakingQueryCharacters(sql As String, location As String)
        Dim description = AdvancedQuerySqlNormalizer.DescribeNonbreakingSpaces(sql)
        If description <> "" Then
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Outgoing SQL contains nonbreaking space characters (" & description & "); characters are preserved.", False, location, "Info", 18473, Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The body sent is JSON carrying MDX, an optional LISTING and a TIMEOUT of 900000. Result
    ''' columns are named after the properties of the first child. Any exception is logged and an
    ''' empty table is returned.
    ''' </summary>
    Public Function DrillDown(ByVal Stmt As String) As DataTable
        Dim importtext As String = ""
        Try

            Dim ListingPattern As String = "\{StartListing\}(.*?)\{EndListing\}"
            Dim LT As String = ""

            ' Only the first listing block is captured, but Regex.Replace removes every block.
            ' Without Singleline, a block that spans lines does not match.
            If Regex.IsMatch(Stmt, ListingPattern) Then
                Dim match As Match = Regex.Match(Stmt, ListingPattern)
                LT = $", ""LISTING"" : ""{match.Groups(1).Value.Trim}"""

                Stmt = Regex.Replace(Stmt, ListingPattern, "")
            End If

            Dim QueryText As String = "{""MDX"": """ & Stmt & """" & LT & ", ""TIMEOUT"":900000}"
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, $"Drillthrough API data sent: {QueryText}", False, "Drilldown", "Info", 11457, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)

            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(QueryText)
            ' Server is joined to the path directly, so it must already end with a separator.
            Dim FullResponse As Object = m_DConnection.Connection.UploadData($"{m_DConnection.Server}Data/MDXDrillthrough", byteArray)
            Dim ReturnToString As String = m_DConnection.Connection.Encoding.GetString(FullResponse)
            Dim responseobj As Object = JsonConvert.DeserializeObject(ReturnToString)

            Dim TransInfo As Object = responseobj("Info")

            ' Exit For limits the check to the first child of Info. Its text is kept only when
            ' that child is named Error, and then appears in the error log.
            For Each info In TransInfo.Children
                If info.Name = "Error" Then
                    importtext = info.Value.ToString
                End If
                Exit For
            Next

            Dim childlist As Object = responseobj("Result")("children")

            Dim gridData As New DataTable

            For Each parent In childlist.Children
                For Each column In parent.Children

                    gridData.Columns.Add(column.Name)

                Next
                Exit For
            Next
            ' Cells are filled by position from the first token of each property. A child with
            ' more properties than the first one overruns the columns and ends in the catch.
            For Each parent In childlist.Children
                Dim row As DataRow = gridData.NewRow
                Dim i As Integer = 0
                For Each column In parent.Children
                    row.Item(i) = column.First.Value
                    i += 1
                Next
                gridData.Rows.Add(row)
            Next
            Return gridData
        Catch ex As Exception
            If importtext <> "" Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", $"Error during drilldown.  Error from API: {importtext}Local error: {ex.Message}", False, "", "Error", 19742, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            Else
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", $"Error during drilldown.  Local error: {ex.Message}", False, "", "Error", 19742, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End If

        End Try
        Return New DataTable
    End Function

    ''' <summary>
    ''' For the ODBC type, the command is executed into m_RecordSet and the adapter fills from that.
    ''' Otherwise the adapter runs its own select command.
    ''' </summary>
    Public Sub FillSummary(ByVal Table As DataTable)
        LogNonbreakingQueryCharacters(CStr(m_CmdFillSummary.CommandText), "FillSummary")

        If m_DConnection.Type = "Microsoft OLE DB for ODBC" Then
            m_RecordSet = m_CmdFillSummary.execute

            m_DAFillSummary.Fill(Table, m_RecordSet)
        Else
            m_DAFillSummary.Fill(Table)
        End If
    End Sub

    Public Sub FillSummary(ByVal Table As DataSet)
        LogNonbreakingQueryCharacters(CStr(m_CmdFillSummary.CommandText), "FillSummary")

        If m_DConnection.Type = "Microsoft OLE DB for ODBC" Then
            m_RecordSet = m_CmdFillSummary.execute
            m_DAFillSummary.Fill(Table, m_RecordSet)
        Else
            m_DAFillSummary.Fill(Table)
        End If
    End Sub

    ''' <summary>
    ''' Redacted is checked last, so it overrides the view-only wording. Con is used only for
    ''' logging; the query runs on this instance's command. Results always land in
    ''' GlobalVars.AppConnections.Results.
    ''' </summary>
    Public Sub FillSummary(ByVal Query As String, ByVal Con As ConnectionSchema, Optional ByVal Redacted As Boolean = False)

        LogNonbreakingQueryCharacters(Query, "FillSummary")

        Dim MessageCache As String = "Sending query (Summary):" & Query
        If GlobalVars.ViewOnly Or GlobalVars.EncryptedView Then MessageCache = "Sending Query (Summary)."
        If Redacted Then MessageCache = "Query Redacted."
        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, MessageCache, False, "FillSummaryTable", "Info", 82, Con, Nothing)

        If m_DConnection.Type = "Microsoft OLE DB for ODBC" Then
            m_CmdFillSummary.CommandText = Query

            m_RecordSet = m_CmdFillSummary.execute
            m_DAFillSummary.Fill(GlobalVars.AppConnections.Results, m_RecordSet)
        Else
            m_CmdFillSummary.CommandText = Query

            m_DAFillSummary.Fill(GlobalVars.AppConnections.Results)
        End If

    End Sub
End Class
