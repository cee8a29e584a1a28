Option Compare Text

Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Microsoft.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class ConnectionSchema

    ''' <summary>
    ''' Late-bound summary command; FillSummary reads and sets its CommandText and runs execute on
    ''' it when the connection type is the OLE DB for ODBC string.
    ''' </summary>
    Private m_CmdFillSummary As Object

    ''' <summary>
    ''' Late-bound adapter used by every FillSummary overload, either alone or fed from m_RecordSet.
    ''' </summary>
    Private m_DAFillSummary As Object

    ''' <summary>
    ''' Holds the last recordset from m_CmdFillSummary.execute so the adapter can fill from it; it
    ''' is overwritten on each ODBC-path fill.
    ''' </summary>
    Private m_RecordSet As Object
    ''' <summary>
    ''' Counts schema rows whose column name matches FieldName under AceIdentifierMatches, so a
    ''' count above 1 shows the name is ambiguous under loose matching.
    ''' </summary>
    Private Function CountAceSchemaColumnMatches(ByVal Columns As DataTable, ByVal FieldName As String) As Integer
        If Columns Is Nothing OrElse Columns.Rows.Count = 0 Then Return 0

        Dim Count As Integer = 0
        For Each Row As DataRow In Columns.Rows
            Dim ColumnName As String = AceRowValue(Row, "COLUMN_NAME", "ColumnName", "column_name")
            If AceIdentifierMatches(ColumnName, FieldName) Then Count += 1
        Next

        Return Count
    End Function
    ''' <summary>
    ''' Exact column names are tried first, in the order given. Only if none holds a non-null value
    ''' does the second pass match table columns loosely, e.g. a column "Column Name" would answer
    ''' the candidate "ColumnName". Returns "" when nothing is found.
    ''' </summary>
    Private Function AceRowValue(ByVal Row As DataRow, ByVal ParamArray ColumnNames() As String) As String
        If Row Is Nothing OrElse Row.Table Is Nothing Then Return ""

        For Each CandidateColumn As String In ColumnNames
            If Row.Table.Columns.Contains(CandidateColumn) AndAlso Row(CandidateColumn) IsNot DBNull.Value Then
                Return Row(CandidateColumn).ToString()
            End If
        Next

        For Each TableColumn As DataColumn In Row.Table.Columns
            For Each CandidateColumn As String In ColumnNames
                If AceIdentifierMatches(TableColumn.ColumnName, CandidateColumn) AndAlso Row(TableColumn) IsNot DBNull.Value Then
                    Return Row(TableColumn).ToString()
                End If
            Next
        Next

        Return ""
    End Function
    ''' <summary>
    ''' Converts a type name to its index through SmartFilteringProcessing.ACEDatatype, then reuses
    ''' the index mapping below through a throwaway field.
    ''' </summary>
    Private Function ReturnAceDataTypeNameDType(ByVal DataTypeName As String) As Type
        Dim Field As New VDMField With {.DataTypeIndex = SmartFilteringProcessing.ACEDatatype(DataTypeName)}
        Return ReturnAceFieldDType(Field)
    End Function
    ''' <summary>
    ''' Only indexes 1, 2, 3, 5, 6, 7 and 26 have a mapping; any other index, including 0 or 4,
    ''' falls back to String.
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
        End Select

        Return GetType(String)
    End Function
    ''' <summary>
    ''' Returns the trimmed text when it is a plain column reference of at most three parts and ""
    ''' otherwise; a bare "*" is rejected up front.
    ''' </summary>
    Private Function TryGetAceDirectColumnReference(ByVal Expression As String) As String
        Dim Candidate As String = If(Expression, "").Trim()
        If Candidate = "*" Then Return ""

        Return If(IsAceDirectColumnReference(Candidate), Candidate, "")
    End Function
    Private Function IsAceDirectColumnReference(ByVal Expression As String) As Boolean
        Dim Parts As List(Of String) = SplitAceQualifiedIdentifier(Expression)
        ' An empty list also covers inputs with an empty part, such as "a..b", and more than three
        ' parts, e.g. "s.t.c.x", is not a column reference.
        If Parts.Count = 0 OrElse Parts.Count > 3 Then Return False

        For Each Part As String In Parts
            If Not IsAceSimpleIdentifier(Part) OrElse CleanAceIdentifier(Part) = "*" Then Return False
        Next

        Return True
    End Function
    ''' <summary>
    ''' Returns an empty list, not a partial one, as soon as any part is blank, so "a." and ".a"
    ''' both give no parts.
    ''' </summary>
    Private Function SplitAceQualifiedIdentifier(ByVal Identifier As String) As List(Of String)
        Dim Parts As New List(Of String)
        If String.IsNullOrWhiteSpace(Identifier) Then Return Parts

        For Each Part As String In SplitTopLevelIdentifierParts(Identifier.Trim())
            If String.IsNullOrWhiteSpace(Part) Then Return New List(Of String)
            Parts.Add(Part.Trim())
        Next

        Return Parts
    End Function
    ''' <summary>
    ''' Splits on dots outside [...] and "..." so "dbo.[My.Table].Col" gives "dbo", "[My.Table]" and
    ''' "Col". Delimiters are kept in the parts, and an unclosed delimiter keeps the rest of the
    ''' text in the last part.
    ''' </summary>
    Private Function SplitTopLevelIdentifierParts(ByVal Identifier As String) As List(Of String)
        Dim Parts As New List(Of String)
        Dim StartIndex As Integer = 0
        Dim InBracket As Boolean = False
        Dim InDoubleQuote As Boolean = False

        For Index As Integer = 0 To Identifier.Length - 1
            Dim CurrentChar As Char = Identifier(Index)

            If InDoubleQuote Then
                If CurrentChar = """"c Then InDoubleQuote = False
                Continue For
            End If

            If InBracket Then
                If CurrentChar = "]"c Then InBracket = False
                Continue For
            End If

            If CurrentChar = """"c Then
                InDoubleQuote = True
                Continue For
            End If

            If CurrentChar = "["c Then
                InBracket = True
                Continue For
            End If

            If CurrentChar = "."c Then
                Parts.Add(Identifier.Substring(StartIndex, Index - StartIndex))
                StartIndex = Index + 1
            End If
        Next

        Parts.Add(Identifier.Substring(StartIndex))
        Return Parts
    End Function
    ''' <summary>
    ''' Falls back to cleaning the whole input when it does not split, e.g. for blank text or one
    ''' with an empty part.
    ''' </summary>
    Private Function LastAceIdentifierPart(ByVal Identifier As String) As String
        Dim Parts As List(Of String) = SplitAceQualifiedIdentifier(Identifier)
        If Parts.Count = 0 Then Return CleanAceIdentifier(Identifier)

        Return CleanAceIdentifier(Parts(Parts.Count - 1))
    End Function
    Private Function CleanAceIdentifier(ByVal Identifier As String) As String
        Return IdentifierLookupName(If(Identifier, "").Trim())
    End Function
    ''' <summary>
    ''' A first exact test ignoring case, then a looser one with underscores and spaces removed, so
    ''' cleaned names "Order_Date" and "order date" both reduce to "OrderDate" ignoring case and
    ''' match.
    ''' </summary>
    Private Function AceIdentifierMatches(ByVal LeftIdentifier As String, ByVal RightIdentifier As String) As Boolean
        Dim Left As String = CleanAceIdentifier(LeftIdentifier)
        Dim Right As String = CleanAceIdentifier(RightIdentifier)
        If String.Equals(Left, Right, StringComparison.OrdinalIgnoreCase) Then Return True

        Return String.Equals(AceIdentifierCompareName(Left), AceIdentifierCompareName(Right), StringComparison.OrdinalIgnoreCase)
    End Function
    Private Function AceIdentifierCompareName(ByVal Identifier As String) As String
        Return If(Identifier, "").Replace("_", "").Replace(" ", "")
    End Function
    ''' <summary>
    ''' A delimited name must have at least one character inside, so "[]" and a bare pair of quotes
    ''' fail while "[x]" passes, whatever the inner text. Undelimited names may use only letters,
    ''' digits, _, $, # and @.
    ''' </summary>
    Private Function IsAceSimpleIdentifier(ByVal Identifier As String) As Boolean
        Dim Candidate As String = If(Identifier, "").Trim()
        If Candidate = "*" Then Return True

        If (Candidate.StartsWith("[") AndAlso Candidate.EndsWith("]")) OrElse
           (Candidate.StartsWith("""") AndAlso Candidate.EndsWith("""")) Then
            Return Candidate.Length > 2
        End If

        For Each Ch As Char In Candidate
            If Not IsAceIdentifierChar(Ch) Then Return False
        Next

        Return Candidate <> ""
    End Function
    Private Function IsAceIdentifierChar(ByVal Ch As Char) As Boolean
        Return Char.IsLetterOrDigit(Ch) OrElse Ch = "_"c OrElse Ch = "$"c OrElse Ch = "#"c OrElse Ch = "@"c
    End Function
    ''' <summary>
    ''' Uses the first "(" and the last ")", so "SUM(Amount)" gives "Amount". The text between them
    ''' is returned only when SplitTopLevelList counts exactly one item; otherwise the result is "".
    ''' </summary>
    Private Function ExtractSingleFunctionArgument(ByVal Expression As String) As String
        Dim OpenIndex As Integer = Expression.IndexOf("("c)
        Dim CloseIndex As Integer = Expression.LastIndexOf(")"c)
        If OpenIndex < 0 OrElse CloseIndex <= OpenIndex Then Return ""

        Dim Args As String = Expression.Substring(OpenIndex + 1, CloseIndex - OpenIndex - 1).Trim()
        Return If(SplitTopLevelList(Args).Count = 1, Args, "")
    End Function
    ''' <summary>
    ''' Option Compare Text makes the type-name cases and the empty tests ignore case. Cleaned
    ''' values stay strings for the typed column to convert, with blank dates, decimals and integers
    ''' becoming DBNull.
    ''' </summary>
    Private Function CleanValue(ByVal Value As String, ByVal DType As String) As Object
        Select Case DType
            Case "System.String"
                Return Value
            Case "System.DateTime"
                If Value = "" Then Return DBNull.Value
                Return Value
            Case "System.Decimal"
                ' "$12.5%" becomes "12.5" before conversion; a value of only symbols becomes
                ' DBNull.
                Value = Value.Replace("$", "")
                Value = Value.Replace("%", "")
                If Value = "" Then Return DBNull.Value
                Return Value
            Case "System.Int32"
                Value = Value.Replace("$", "")
                If Value = "" Then Return DBNull.Value
                Return Value
            Case "System.Boolean"
                ' Only "t" or "T" is true; every other text, including "", "True" and "1", gives
                ' False.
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
    ''' The type reported by ReturnType is preferred, with the stored Type used when it is blank or
    ''' throws; any other failure counts as not this connection kind.
    ''' </summary>
    Private Function IsEffectiveAceConnection() As Boolean
        Try
            Dim ResolvedType As String = ""
            Try
                ResolvedType = CStr(m_DConnection.ReturnType())
            Catch
                ResolvedType = ""
            End Try

            If String.IsNullOrWhiteSpace(ResolvedType) Then ResolvedType = If(m_DConnection.Type, "")
            Return String.Equals(ResolvedType, "InterProse ACE", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Non-matching connections get an untyped copy of the source. Otherwise each column's type is
    ''' chosen by ReturnAceColumnDType from its name, the query and its position.
    ''' </summary>
    Private Function ConvertQuaneVoAceResultTable(ByVal SourceTable As DataTable, ByVal Query As String) As DataTable
        If SourceTable Is Nothing Then Return New DataTable()
        If Not IsEffectiveAceConnection() Then Return SourceTable.Copy()

        Dim EditedTable As New DataTable(SourceTable.TableName)
        For Each Column As DataColumn In SourceTable.Columns
            EditedTable.Columns.Add(Column.ColumnName, ReturnAceColumnDType(Column.ColumnName, Query, EditedTable.Columns.Count))
        Next

        For Each Row As DataRow In SourceTable.Rows
            Dim EditedRow As DataRow = EditedTable.NewRow
            For RowValues As Integer = 0 To Row.ItemArray.Count - 1
                Try
                    ' A cell that fails to convert is logged and left as DBNull, and the row is
                    ' still added, so one bad value does not drop the row.
                    EditedRow(RowValues) = CleanValue(Row(RowValues).ToString, EditedTable.Columns(RowValues).DataType.ToString)
                Catch ex As Exception
                    WriteLog(ProcessID, CQVFileName, "Error parsing QuaneVo ACE data, result was in an incorrect format: " & ex.Message, False, "FillDetail", "Warning", 21587, AppConnections.ReturnConnection(m_ConnectionName))
                End Try
            Next
            EditedTable.Rows.Add(EditedRow)
        Next

        Return EditedTable
    End Function
    ''' <summary>
    ''' Only reports nonbreaking spaces; the SQL itself is not changed.
    ''' </summary>
    Private Sub LogNonbreakingQueryCharacters(ByVal sql As String, ByVal location As String)
        Dim Description As String = AdvancedQuerySqlNormalizer.DescribeNonbreakingSpaces(sql)
        If Description = "" Then Return

        WriteLog(ProcessID, CQVFileName, "Outgoing SQL contains nonbreaking space characters (" & Description & "); characters are preserved.",
            False, location, "Info", 18473, Me)
    End Sub
    ''' <summary>
    ''' Text between {StartListing} and {EndListing} is taken out of the statement and sent as a
    ''' separate LISTING field, e.g. "X{StartListing}a,b{EndListing}" sends MDX "X" and LISTING
    ''' "a,b". Any failure is logged and an empty table returned.
    ''' </summary>
    Public Function DrillDown(ByVal Stmt As String) As DataTable
        Dim APIError As String = ""
        Try
            Dim Pattern As String = "\{StartListing\}(.*?)\{EndListing\}"
            Dim sList As String = ""
            If Regex.IsMatch(Stmt, Pattern) Then
                Dim Match As Match = Regex.Match(Stmt, Pattern)
                sList = String.Format(", ""LISTING"" : ""{0}""", Match.Groups(1).Value.Trim)
                ' Removes every marker pair, though LISTING carries only the first one's text.
                Stmt = Regex.Replace(Stmt, Pattern, "")
            End If

            Dim SData As String = "{""MDX"": """ & Stmt & """" & sList & ", ""TIMEOUT"":900000}"
            WriteLog(ProcessID, CQVFileName, String.Format("Drillthrough API data sent: {0}", SData), False, "Drilldown", "Info", 11457, AppConnections.ReturnConnection(m_ConnectionName))

            Dim data As Byte() = Text.Encoding.UTF8.GetBytes(SData)
            ' The request uses the connection's own web client and its encoding decodes the reply.
            Dim utf8Response = m_DConnection.Connection.UploadData(m_DConnection.Server & "Data/MDXDrillthrough", data)
            Dim DataResult = m_DConnection.Connection.Encoding.GetString(utf8Response)
            Dim SDataDeserilized = JsonConvert.DeserializeObject(DataResult)
            Dim Info = SDataDeserilized("Info")

            ' Only the first child of Info is examined; its value is kept only when it is named
            ' Error, for use in the failure log.
            For Each HierarchyChild In Info.Children
                If Not HierarchyChild.Name = "Error" Then Exit For
                APIError = HierarchyChild.Value.ToString
                Exit For
            Next

            Dim ResultArray = SDataDeserilized("Result")("children")
            Dim EditedTable As New DataTable

            ' Column names come from the first result record only; every later record is filled by
            ' position, so records must keep the same field order.
            For Each Child In ResultArray.Children
                For Each GChild In Child.Children
                    EditedTable.Columns.Add(GChild.Name)
                Next
                Exit For
            Next

            For Each Child In ResultArray.Children
                Dim EditedRow As DataRow = EditedTable.NewRow, RowValues As Integer = 0
                For Each GChild In Child.Children
                    ' Each field contributes the value of its first token.
                    EditedRow(RowValues) = GChild.First.Value
                    RowValues += 1
                Next
                EditedTable.Rows.Add(EditedRow)
            Next
            Return EditedTable
        Catch ex As Exception
            If APIError <> "" Then WriteLog(ProcessID, "", "Error during drilldown.  Error from API: " & APIError & "Local error: " & ex.Message, False, "", "Error", 19742, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            If APIError = "" Then WriteLog(ProcessID, "", "Error during drilldown.  Local error: " & ex.Message, False, "", "Error", 19742, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try

        Return New DataTable

    End Function
    ''' <summary>
    ''' On the ODBC path the command is executed and the adapter fills from the resulting recordset;
    ''' other types let the adapter run its own select. The command text must already be set.
    ''' </summary>
    Public Sub FillSummary(ByVal Table As DataTable)
        LogNonbreakingQueryCharacters(m_CmdFillSummary.CommandText, "FillSummary")

        If m_DConnection.Type = "Microsoft OLE DB for ODBC" Then
            m_RecordSet = m_CmdFillSummary.execute
            m_DAFillSummary.Fill(Table, m_RecordSet)
        Else
            m_DAFillSummary.Fill(Table)
        End If

    End Sub
    ''' <summary>
    ''' Same steps as the DataTable overload, filling a DataSet instead.
    ''' </summary>
    Public Sub FillSummary(ByVal Table As DataSet)
        LogNonbreakingQueryCharacters(m_CmdFillSummary.CommandText, "FillSummary")

        If m_DConnection.Type = "Microsoft OLE DB for ODBC" Then
            m_RecordSet = m_CmdFillSummary.execute
            m_DAFillSummary.Fill(Table, m_RecordSet)
        Else
            m_DAFillSummary.Fill(Table)
        End If

    End Sub
    ''' <summary>
    ''' Sets the query on the shared command before filling AppConnections.Results(), so a later
    ''' parameterless fill reuses this query.
    ''' </summary>
    Public Sub FillSummary(ByVal Query As String, ByVal Con As ConnectionSchema, Optional ByVal Redacted As Boolean = False)
        LogNonbreakingQueryCharacters(Query, "FillSummary")
        Dim SQueryLog As String = "Sending query (Summary):" & Query
        ' View-only and encrypted views log that a query was sent without its text, and Redacted
        ' overrides both messages.
        If ViewOnly Or EncryptedView Then SQueryLog = "Sending Query (Summary)."
        If Redacted Then SQueryLog = "Query Redacted."
        WriteLog(ProcessID, RunInfo.View.ViewName, SQueryLog, False, "FillSummaryTable", "Info", 82, Con)

        If m_DConnection.Type = "Microsoft OLE DB for ODBC" Then
            m_CmdFillSummary.CommandText = Query
            m_RecordSet = m_CmdFillSummary.execute
            m_DAFillSummary.Fill(AppConnections.Results(), m_RecordSet)
        Else
            m_CmdFillSummary.CommandText = Query
            m_DAFillSummary.Fill(AppConnections.Results())
        End If
    End Sub

End Class
