Option Compare Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Linq.Dynamic.Core
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Module ClientSideGrouping

    ''' <summary>
    ''' Descriptors of every column in the working copy. PrepGroupTable appends to this list, and
    ''' ReturnColumn and FixGroupTableNames search it. GroupBy replaces the list before each run
    ''' because PrepGroupTable only adds to it.
    ''' </summary>
    Private GroupColumns As New List(Of GroupColumn)
    ''' <summary>
    ''' One entry per configured summary field. PrepSummaryColumns appends to this list, and
    ''' CreateSelect and FixGroupTableNames read it. GroupBy also replaces it at the start of each
    ''' run.
    ''' </summary>
    Private SummaryColumns As New List(Of SummaryColumn)

    'Converts an IEnumerable to a data table
    Public Function ToDataTable(items As IEnumerable) As DataTable
        ' Columns come from the public, non-indexed instance properties of an item, so in GroupBy
        ' they are the aliases written by CreateSelect. Each item becomes one row whose values are
        ' read in the same property order as the columns, so column and value positions line up.
        Dim dt As New DataTable()
        Dim props, Proper As PropertyInfo()

        Try
            props = Nothing
            Proper = Nothing

            For Each item In items
                ' The schema is built only once, from the first non-null item, and later items are
                ' read through the same PropertyInfo array, so they must be of that item's type.
                If props Is Nothing AndAlso item IsNot Nothing Then
                    props = item.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                    Proper = props.Where(Function(p) p.GetIndexParameters().Length = 0).ToArray()

                    For Each p In Proper
                        Dim columnType = p.PropertyType

                        ' DataColumn rejects Nullable(Of T) types, so a Nullable(Of Decimal)
                        ' property becomes a Decimal column.
                        If columnType.IsGenericType AndAlso columnType.GetGenericTypeDefinition() = GetType(Nullable(Of )) Then
                            columnType = Nullable.GetUnderlyingType(columnType)
                        End If
                        dt.Columns.Add(p.Name, columnType)
                    Next
                End If

                Dim values = New Object(Proper.Length - 1) {}

                ' A null item that arrives after the schema exists still adds a row, with every
                ' value left as Nothing.
                If item IsNot Nothing Then
                    For i As Integer = 0 To Proper.Length - 1
                        values(i) = Proper(i).GetValue(item)
                    Next
                End If

                dt.Rows.Add(values)
            Next

        Catch ex As Exception
            ' The message text is compared exactly, though case-insensitively under Option Compare
            ' Text, so only that wording is tagged "Null Values". Any other failure is logged with
            ' an empty category, and in both cases nothing is rethrown.
            If ex.Message = "Object cannot be cast from DBNull to other types." Then
                AddViewError(ex.Message, "Client Side Grouping - ToDataTable", "Null Values")
            Else
                AddViewError(ex.Message, "Client Side Grouping - ToDataTable", "")
            End If
        End Try

        ' After a failure the table is still returned, holding the columns and rows added before
        ' the exception.
        Return dt
    End Function

    Private Function PrepGroupTable(ByVal Table As DataTable) As DataTable
        Dim Copy As DataTable = Table.Copy
        For Each Column As DataColumn In Copy.Columns
            Dim Add = New GroupColumn
            Add.OriginalName = Column.ColumnName
            Add.CleanName = CleanColumnName(Column.ColumnName)
            Add.DataType = Column.DataType
            ' Stays empty unless the column matches one of the grouped fields, in which case it
            ' holds that field's ReturnedName.
            Add.ReturnedName = ReturnGroupReturnName(Column.ColumnName)
            Column.ColumnName = Add.CleanName
            GroupColumns.Add(Add)
        Next
        Return Copy
    End Function

    Private Function FixGroupTableNames(ByVal Table As DataTable, ByVal Groups As List(Of String)) As DataTable
        For i As Integer = 0 To GroupColumns.Count - 1
            For Each Column As DataColumn In Table.Columns
                If Column.ColumnName = GroupColumns(i).CleanName Then
                    ' VB's = treats Nothing as equal to "", so a ReturnedName that was never set
                    ' also takes the fallback.
                    If GroupColumns(i).ReturnedName = "" Then
                        Column.ColumnName = GroupColumns(i).OriginalName.Replace("@VDMEX.", "")
                    Else
                        Column.ColumnName = GroupColumns(i).ReturnedName
                    End If
                    Exit For
                End If
            Next
        Next
        For i As Integer = 0 To SummaryColumns.Count - 1
            For Each Column As DataColumn In Table.Columns
                If Column.ColumnName = SummaryColumns(i).Type & "_" & SummaryColumns(i).FieldName Then
                    If SummaryColumns(i).ReturnedName = "" Then
                        Column.ColumnName = SummaryColumns(i).OriginalName
                    Else
                        Column.ColumnName = SummaryColumns(i).ReturnedName
                    End If
                    Exit For
                End If
            Next
        Next
        Return Table
    End Function

    ''' <summary>
    ''' Builds one SummaryColumn per configured summary field. Example: Value "Sales.Amount" with
    ''' SelectedFunction "Sum" gives OriginalName "SUM(Sales.Amount)", CleanName "Sales_Amount",
    ''' FieldName "Amount" and Type "Sum", so CreateSelect aliases the aggregate as "Sum_Amount".
    ''' </summary>
    Private Sub PrepSummaryColumns()
        For i As Integer = 0 To VDMCSSummaryFieldsName.Count - 1
            Dim Add As New SummaryColumn
            Add.OriginalName = VDMCSSummaryFieldsName(i).SelectedFunction.ToUpper & "(" & VDMCSSummaryFieldsName(i).Value & ")"
            Add.CleanName = CleanSummaryName(VDMCSSummaryFieldsName(i).Value)
            Add.FieldName = CleanSummaryName(GetField(VDMCSSummaryFieldsName(i).Value))
            Add.Type = VDMCSSummaryFieldsName(i).SelectedFunction
            Add.ReturnedName = VDMCSSummaryFieldsName(i).ReturnedName
            SummaryColumns.Add(Add)
        Next
    End Sub

    ''' <summary>
    ''' Turns a field or column name into a plain identifier that Dynamic LINQ accepts as an alias
    ''' or indexer key.
    ''' </summary>
    Private Function NormalizeDynamicName(ByVal Name As String) As String
        ' Null, empty or whitespace-only names are returned unchanged.
        If String.IsNullOrWhiteSpace(Name) Then Return Name

        Name = Name.Replace("@", "")
        Name = Name.Replace("""", "")
        Name = Name.Replace("[", "")
        Name = Name.Replace("]", "")

        ' Common SQL / VDM formatting characters -> underscore
        Name = Name.Replace(".", "_")
        ' Example: "@Sales.Ship Date" is "Sales_Ship_Date" after this step. The regex steps below
        ' turn other symbols into "_" and collapse runs, so "Net % Margin" passes through
        ' "Net___Margin" and ends as "Net_Margin".
        Name = Name.Replace(" ", "_")

        ' Replace any char not allowed in normal identifiers
        Name = Regex.Replace(Name, "[^A-Za-z0-9_]", "_")

        ' Collapse multiple underscores for readability
        Name = Regex.Replace(Name, "_{2,}", "_")

        ' Do not start generated fields with underscore
        If Name.StartsWith("_") Then
            ' TrimStart removes every leading underscore, so a name made only of symbols ends up
            ' empty here and is returned as "_".
            Name = Name.TrimStart("_"c)
        End If

        If Name = "" Then Return "_"

        ' A leading digit gets one underscore back, so "9 Lives" becomes "_9_Lives".
        If Char.IsDigit(Name(0)) Then
            Name = "_" & Name
        End If

        Return Name
    End Function

    Private Function CleanColumnName(ByVal Name As String) As String
        Return NormalizeDynamicName(Name)
    End Function

    ''' <summary>
    ''' Strips the aggregate wrappers before normalizing, so "SUM(Amount)" becomes "Amount".
    ''' String.Replace is case-sensitive even under Option Compare Text, so only these upper-case
    ''' prefixes are removed; "sum(Amount)" normalizes to "sum_Amount".
    ''' </summary>
    Private Function CleanSummaryName(ByVal Name As String) As String
        Name = Name.Replace("SUM(", "")
        Name = Name.Replace("MAX(", "")
        Name = Name.Replace("MIN(", "")
        Name = Name.Replace("COUNT(", "")
        Name = Name.Replace("VALUE(", "")
        Name = Name.Replace("AVG(", "")
        Name = Name.Replace(")", "")
        Return NormalizeDynamicName(Name)
    End Function

    ''' <summary>
    ''' Returns the last segment of a name with up to three dot-separated parts, so
    ''' "db.Sales.Amount" gives "Amount"; a name with four or more parts is returned whole. Dots
    ''' inside quoted or bracketed parts also split.
    ''' </summary>
    Private Function GetField(ByVal Name As String) As String
        Dim Splited() As String = Split(Name, ".")
        Dim Count As Integer = Splited.Count
        If Count = 1 Then
            Return Splited(0)
        ElseIf Count = 2 Then
            Return Splited(1)
        ElseIf Count = 3 Then
            Return Splited(2)
        End If
        Return Name
    End Function

    Private Function CleanGroupNames(ByVal Groups As List(Of VDMGroup)) As List(Of String)
        Dim Return_Groups As New List(Of String)
        ' For connections whose ReturnType is this value, every underscore is also removed, so
        ' "VDMEX_Region" becomes "VDMEXRegion". ReturnColumn removes underscores on both sides for
        ' the same connections, so the two must change together.
        If AppConnections.ReturnConnection(AppConnections.SelectedConnection).DConnection.ReturnType = "InterProse Ace" Then
            For i As Integer = 0 To VDMCSGroupedFieldsName.Count - 1
                If VDMCSGroupedFieldsName(i).Value.StartsWith("@VDMEX.") Then
                    Return_Groups.Add(CleanColumnName(VDMCSGroupedFieldsName(i).Value).Replace("_", ""))
                Else
                    Return_Groups.Add(CleanColumnName(GetField(VDMCSGroupedFieldsName(i).Value)).Replace("_", ""))
                End If
            Next
        Else
            For i As Integer = 0 To VDMCSGroupedFieldsName.Count - 1
                If VDMCSGroupedFieldsName(i).Value.StartsWith("@VDMEX.") Then
                    Return_Groups.Add(CleanColumnName(VDMCSGroupedFieldsName(i).Value))
                Else
                    Return_Groups.Add(CleanColumnName(GetField(VDMCSGroupedFieldsName(i).Value)))
                End If
            Next
        End If

        Return Return_Groups
    End Function

    ''' <summary>
    ''' Builds the Dynamic LINQ key selector, with one typed member per group found in GroupColumns.
    ''' Example: groups Region (String) and OrderDate (DateTime with option "Year") give
    ''' new(Convert.ToString(it["Region"]) As Region, Convert.ToDateTime(...) As OrderDate). Groups
    ''' with no matching column are skipped, and when none match the result is "new()".
    ''' </summary>
    Private Function CreateGroupBy(ByVal Groups As List(Of String)) As String
        Dim Return_String As String = "new("
        For i As Integer = 0 To Groups.Count - 1
            Dim Column As GroupColumn = ReturnColumn(Groups(i).Replace("""", ""))
            If Column IsNot Nothing Then
                ' Here it is the DataRow, indexed by the sanitized name PrepGroupTable gave the
                ' column.
                Dim SubStatement = "it[""" & Column.CleanName & """]"
                If i = Groups.Count - 1 Then
                    Return_String &= ReturnStatement(SubStatement, Column)
                Else
                    Return_String &= ReturnStatement(SubStatement, Column) & ", "
                End If
            End If
        Next
        ' Removes the separator left when the last group had no matching column.
        If Return_String.EndsWith(", ") Then
            Return_String = Return_String.Substring(0, Return_String.Length - 2)
        End If
        Return_String &= ")"
        Return Return_String
    End Function

    Private Function ReturnGroupOption(ByVal GroupName As String) As String
        For i As Integer = 0 To VDMCSGroupedFieldsName.Count - 1
            If VDMCSGroupedFieldsName(i).Value.StartsWith("@VDMEX.") Then
                If GroupName = VDMCSGroupedFieldsName(i).Value Then
                    Return VDMCSGroupedFieldsName(i).SelectedOption
                End If
            Else
                If GroupName = GetField(VDMCSGroupedFieldsName(i).Value) Then
                    Return VDMCSGroupedFieldsName(i).SelectedOption
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Same lookup for the display name, with two extra matches for quoted and bracketed last
    ''' segments: both Sales."Region" and Sales.[Region] match column "Region". Returns "" for
    ''' columns that are not grouped fields, and FixGroupTableNames then keeps the original name.
    ''' </summary>
    Private Function ReturnGroupReturnName(ByVal GroupName As String) As String
        For i As Integer = 0 To VDMCSGroupedFieldsName.Count - 1
            If VDMCSGroupedFieldsName(i).Value.StartsWith("@VDMEX.") Then
                If GroupName = VDMCSGroupedFieldsName(i).Value Then
                    Return VDMCSGroupedFieldsName(i).ReturnedName
                End If
            Else
                If GroupName = GetField(VDMCSGroupedFieldsName(i).Value).Replace("""", "") Then
                    Return VDMCSGroupedFieldsName(i).ReturnedName
                End If
                If "[" & GroupName & "]" = GetField(VDMCSGroupedFieldsName(i).Value) Then
                    Return VDMCSGroupedFieldsName(i).ReturnedName
                End If
            End If
        Next
        Return ""
    End Function

    'Returns the selected statement based on the Data Type
    Private Function ReturnStatement(ByVal SubStatement As String, ByVal Column As GroupColumn) As String
        Dim DateGrouping = ReturnGroupOption(Column.OriginalName)
        Select Case Column.DataType
            Case GetType(DateTime)
                Select Case DateGrouping
                    Case "Quarter"
                        Return "Convert.ToString('Q') & Convert.ToString(Convert.ToInt32(((Convert.ToDateTime(" & SubStatement & ").Month - 1) / 3) + 1)) As " & Column.CleanName
                    Case "Year/Quarter"
                        Return "Convert.ToString(Convert.ToInt32((Convert.ToDateTime(" & SubStatement & ").Year))) & Convert.ToString('/') & Convert.ToString('Q') & Convert.ToString(Convert.ToInt32(((Convert.ToDateTime(" & SubStatement & ").Month - 1) / 3) + 1)) As " & Column.CleanName
                    Case "Month"
                        Return "Convert.ToDateTime(" & SubStatement & ").Month As " & Column.CleanName
                    Case "Month/Year"
                        ' The date is rebuilt from "month/1/year" text, which Convert.ToDateTime
                        ' parses with the current culture, so that culture must read the month
                        ' first.
                        Return "Convert.ToDateTime(Convert.ToString(Convert.ToDateTime(" & SubStatement & ").Month) & Convert.ToString('/') & Convert.ToString('1') & Convert.ToString('/') & Convert.ToString(Convert.ToDateTime(" & SubStatement & ").Year)) As " & Column.CleanName
                    Case "Year"
                        Return "Convert.ToDateTime(Convert.ToString('1') & Convert.ToString('/') & Convert.ToString('1') & Convert.ToString('/') & Convert.ToString(Convert.ToDateTime(" & SubStatement & ").Year)) As " & Column.CleanName
                    Case Else
                        Return "Convert.ToDateTime(" & SubStatement & ") As " & Column.CleanName
                End Select
            Case GetType(System.Decimal)
                Return "Convert.ToDecimal(" & SubStatement & ") As " & Column.CleanName
            Case GetType(System.Double)
                Return "Convert.ToDouble(" & SubStatement & ") As " & Column.CleanName
            Case GetType(System.Int32)
                Return "Convert.ToInt32(" & SubStatement & ") As " & Column.CleanName
            Case GetType(System.Int16)
                Return "Convert.ToInt16(" & SubStatement & ") As " & Column.CleanName
            Case GetType(System.String)
                Return "Convert.ToString(" & SubStatement & ") As " & Column.CleanName
            Case Else
                Return SubStatement & " As " & Column.CleanName
        End Select
    End Function

    'Returns the selected statement based on the Data Type
    Private Function ReturnConvertStatement(ByVal SubStatement As String, ByVal Column As GroupColumn) As String
        Select Case Column.DataType
            Case GetType(DateTime)
                Return "Convert.ToDateTime(" & SubStatement & ")"
            Case GetType(System.Decimal)
                Return "Convert.ToDecimal(" & SubStatement & ")"
            Case GetType(System.Double)
                Return "Convert.ToDouble(" & SubStatement & ")"
            Case GetType(System.Int32)
                Return "Convert.ToInt32(" & SubStatement & ")"
            Case GetType(System.Int64)
                Return "Convert.ToInt64(" & SubStatement & ")"
            Case GetType(System.Int16)
                Return "Convert.ToInt16(" & SubStatement & ")"
            Case GetType(System.String)
                Return "Convert.ToString(" & SubStatement & ")"
            Case Else
                Return SubStatement
        End Select
    End Function

    ''' <summary>
    ''' Maps a summary type, ignoring case, to a Dynamic LINQ aggregate over the group. "VALUE"
    ''' takes the Max, "COUNT" counts rows and ignores the field, and an unknown type returns the
    ''' expression unaggregated.
    ''' </summary>
    Private Function ReturnSummaryType(ByVal SubStatement As String, ByVal Type As String) As String
        Select Case Type.ToUpper
            Case "SUM"
                Return "Sum(" & SubStatement & ")"
            Case "MIN"
                Return "Min(" & SubStatement & ")"
            Case "MAX"
                Return "Max(" & SubStatement & ")"
            Case "COUNT"
                Return "Count()"
            Case "VALUE"
                Return "Max(" & SubStatement & ")"
            Case "AVG"
                Return "Average(" & SubStatement & ")"
            Case Else
                Return SubStatement
        End Select
    End Function

    ''' <summary>
    ''' Finds the GroupColumn whose sanitized name matches a group key, or returns Nothing, which
    ''' callers skip. Under Option Compare Text the = here is already case-insensitive, so ToLower
    ''' does not change the outcome. For the special ReturnType, "VDMEXRegion" matches
    ''' "VDMEX_Region".
    ''' </summary>
    Private Function ReturnColumn(ByVal GroupName As String) As GroupColumn
        If AppConnections.ReturnConnection(AppConnections.SelectedConnection).DConnection.ReturnType = "InterProse Ace" Then
            For i As Integer = 0 To GroupColumns.Count - 1
                If GroupName.Replace("_", "") = GroupColumns(i).CleanName.Replace("_", "").ToLower Then
                    Return GroupColumns(i)
                End If
            Next
        Else
            For i As Integer = 0 To GroupColumns.Count - 1
                If GroupName = GroupColumns(i).CleanName Then
                    Return GroupColumns(i)
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the projection over each group: each key member is copied out as "Key.Name As Name",
    ''' then each summary becomes an aggregate aliased "Type_FieldName". Example: group Region and a
    ''' Sum of Sales.Amount on a Decimal column give New(Key.Region As Region,
    ''' Sum(Convert.ToDecimal(it["Amount"])) As Sum_Amount).
    ''' </summary>
    Private Function CreateSelect(ByVal Groups As List(Of String)) As String
        Dim Return_String As String = "New("
        For i As Integer = 0 To Groups.Count - 1
            Dim Column As GroupColumn = ReturnColumn(Groups(i).Replace("""", ""))
            If Column IsNot Nothing Then
                If i = Groups.Count - 1 Then
                    Return_String &= "Key." & Column.CleanName & " As " & Column.CleanName
                Else
                    Return_String &= "Key." & Column.CleanName & " As " & Column.CleanName & ", "
                End If

            End If
        Next
        ' Trims the separator left when the last group had no matching column.
        If Return_String.EndsWith(", ") Then
            Return_String = Return_String.Substring(0, Return_String.Length - 2)
        End If
        For i As Integer = 0 To SummaryColumns.Count - 1
            ' OriginalName is the upper-cased function followed by "(", the value and ")". This
            ' prefix therefore appears only when the selected function is empty and the value
            ' begins with "@VDM.", and such entries produce no projection member.
            If Not SummaryColumns(i).OriginalName.StartsWith("(@VDM.") Then
                ' The summary's column is looked up first by its last segment, then by its whole
                ' sanitized name, for example "Amount" and then "Sales_Amount". A summary matching
                ' neither is dropped.
                Dim Column As GroupColumn = ReturnColumn(SummaryColumns(i).FieldName)
                If Column Is Nothing Then
                    Column = ReturnColumn(SummaryColumns(i).CleanName)
                End If
                If Column IsNot Nothing Then

                    Dim SubStatement = "it[""" & Column.CleanName & """]"
                    ' Only the first summary gets a leading ", " to follow the group keys; later
                    ' ones are joined by a trailing ", " (or given a leading one when the text does
                    ' not already end with one), and any ", " left at the end is trimmed below.
                    If i > 0 AndAlso Not Return_String.EndsWith(", ") Then
                        Return_String &= ", "
                    End If
                    ' Example with three summaries A, B and C: the first appends ", A, ", the
                    ' second finds the text already ending in ", " and appends "B, ", and the last
                    ' appends "C", giving "..., A, B, C)".
                    If i = SummaryColumns.Count - 1 And i = 0 Then
                        Return_String &= ", " & ReturnSummaryType(ReturnConvertStatement(SubStatement, Column), SummaryColumns(i).Type) & " As " & SummaryColumns(i).Type & "_" & SummaryColumns(i).FieldName
                    ElseIf i = SummaryColumns.Count - 1 Then
                        Return_String &= ReturnSummaryType(ReturnConvertStatement(SubStatement, Column), SummaryColumns(i).Type) & " As " & SummaryColumns(i).Type & "_" & SummaryColumns(i).FieldName
                    ElseIf i = 0 AndAlso i < SummaryColumns.Count - 1 Then
                        Return_String &= ", " & ReturnSummaryType(ReturnConvertStatement(SubStatement, Column), SummaryColumns(i).Type) & " As " & SummaryColumns(i).Type & "_" & SummaryColumns(i).FieldName & ", "
                    Else
                        Return_String &= ReturnSummaryType(ReturnConvertStatement(SubStatement, Column), SummaryColumns(i).Type) & " As " & SummaryColumns(i).Type & "_" & SummaryColumns(i).FieldName & ", "
                    End If
                End If
            End If
        Next
        ' Trims the separator left when later summaries were skipped.
        If Return_String.EndsWith(", ") Then
            Return_String = Return_String.Substring(0, Return_String.Length - 2)
        End If
        Return_String &= ")"
        Return Return_String
    End Function

    ''' <summary>
    ''' Entry point that returns the grouped table, or the filtered rows ungrouped when the view's
    ''' DateGroupingOptions is "Decile". An empty table comes back when no fields are grouped, when
    ''' both the filtered and full tables are empty, or when the filtered table is empty and an
    ''' advanced post filter is set. Errors are logged, not thrown.
    ''' </summary>
    Public Function GroupBy() As DataTable
        Dim OverCols As ArrayList = New ArrayList
        Dim DV As DataView = New DataView(AppConnections.BindingTableFiltered)
        Dim Results As New DataTable
        Try

            If RunInfo.View.DateGroupingOptions = "Decile" Then
                Results = DV.ToTable
            Else
                ' Fresh lists, because PrepGroupTable and PrepSummaryColumns only append.
                GroupColumns = New List(Of GroupColumn)
                SummaryColumns = New List(Of SummaryColumn)

                If VDMCSGroupedFieldsName.Count = 0 Then
                    Return New DataTable
                End If

                ' A filtered table with no rows but a non-empty source is treated as not yet
                ' filtered. Unless an advanced post filter is set, the shared BindingTableFiltered
                ' is replaced with a copy of BindingTable, a change that persists after this call.
                If AppConnections.BindingTableFiltered.Rows.Count = 0 Then
                    If AppConnections.BindingTable.Rows.Count <> 0 Then
                        If RunInfo.View.AdvancedFilteringOption Then
                            If RunInfo.View.AdvancedFilteringPost <> "" Then
                                Return New DataTable
                            End If
                        End If
                        AppConnections.BindingTableFiltered = AppConnections.BindingTable.Copy
                    Else
                        Return New DataTable
                    End If
                End If

                ' PrepGroupTable must run before the query strings are built, because ReturnColumn
                ' searches only the GroupColumns it fills.
                Dim TempTable As DataTable = PrepGroupTable(AppConnections.BindingTableFiltered)
                Dim Groups As List(Of String) = CleanGroupNames(VDMCSGroupedFieldsName)
                ' PrepSummaryColumns must precede CreateSelect and FixGroupTableNames. The query
                ' below groups the copy's DataRows by the CreateGroupBy key with each row as the
                ' element ("it"), then projects each group with CreateSelect. ToDataTable converts
                ' the projected objects, and FixGroupTableNames renames the columns.
                PrepSummaryColumns()
                ' Execute the dynamic LINQ query

                Results = FixGroupTableNames(ToDataTable(TempTable.AsEnumerable _
    .AsQueryable _
    .GroupBy(CreateGroupBy(Groups), "it") _
    .Select(CreateSelect(Groups))), Groups)


                ' Builds the DataView sort string in the order of the grouped fields. Each field
                ' is named by the column name FixGroupTableNames gave it: its ReturnedName, the
                ' value without "@VDMEX.", or the unquoted last segment. Underscores are removed
                ' on both sides of each match, so the test works whether or not CleanGroupNames
                ' stripped them. Example: "Sales.Region" returned as "Area", then "@VDMEX.Year",
                ' gives "Area ASC, Year ASC".
                Dim Order_By As String = ""
                For i As Integer = 0 To VDMCSGroupedFieldsName.Count - 1
                    For c As Integer = 0 To Groups.Count - 1
                        If VDMCSGroupedFieldsName(i).Value.StartsWith("@VDMEX.") Then
                            If CleanColumnName(VDMCSGroupedFieldsName(i).Value).Replace("_", "") = Groups(c).Replace("_", "") Then
                                If i = VDMCSGroupedFieldsName.Count - 1 Then
                                    If VDMCSGroupedFieldsName(i).ReturnedName <> "" Then
                                        Order_By &= VDMCSGroupedFieldsName(i).ReturnedName & " ASC"
                                    Else
                                        Order_By &= VDMCSGroupedFieldsName(i).Value.Replace("@VDMEX.", "") & " ASC"
                                    End If
                                Else
                                    If VDMCSGroupedFieldsName(i).ReturnedName <> "" Then
                                        Order_By &= VDMCSGroupedFieldsName(i).ReturnedName & " ASC, "
                                    Else
                                        Order_By &= VDMCSGroupedFieldsName(i).Value.Replace("@VDMEX.", "") & " ASC, "
                                    End If

                                End If
                                Exit For
                            End If
                        Else
                            If CleanColumnName(GetField(VDMCSGroupedFieldsName(i).Value)).Replace("_", "") = Groups(c).Replace("_", "") Then
                                If i = VDMCSGroupedFieldsName.Count - 1 Then
                                    If VDMCSGroupedFieldsName(i).ReturnedName <> "" Then
                                        Order_By &= VDMCSGroupedFieldsName(i).ReturnedName & " ASC"
                                    Else

                                        ' Quotes are removed so the sort names the column as it
                                        ' appears in the result.
                                        Dim UnquotedField As String = GetField(VDMCSGroupedFieldsName(i).Value)
                                        UnquotedField = UnquotedField.Replace("""", "")
                                        Order_By &= UnquotedField & " ASC"
                                    End If
                                Else
                                    If VDMCSGroupedFieldsName(i).ReturnedName <> "" Then
                                        Order_By &= VDMCSGroupedFieldsName(i).ReturnedName & " ASC, "
                                    Else

                                        Dim UnquotedField As String = GetField(VDMCSGroupedFieldsName(i).Value)
                                        UnquotedField = UnquotedField.Replace("""", "")
                                        Order_By &= UnquotedField & " ASC, "
                                    End If
                                End If
                                Exit For
                            End If
                        End If

                    Next

                Next

                ' A sort failure is logged under "Error Sorting", and Results keeps the unsorted
                ' table.
                Try
                    Dim sortedDV As DataView = New DataView(Results)
                    sortedDV.Sort = Order_By
                    Results = sortedDV.ToTable
                Catch ex As Exception
                    AddViewError(ex.Message, "GroupBy", "Error Sorting")
                End Try
            End If


        Catch ex As Exception
            ' Any other failure is logged both as a view error and through WriteLog. Results is
            ' returned as it stood when the failure happened.
            AddViewError(ex.Message, "GroupBy", "")
            Call WriteLog(ProcessID, RunInfo.View.ViewName, "Error with grouping. " & ex.Message, False, "", "Error", 3189, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try


        Return Results
    End Function


    ''' <summary>
    ''' Reflection-based variant of ToDataTable for a typed sequence. Columns come from every public
    ''' property of the first record's runtime type, Nullable(Of T) types are unwrapped to T, and
    ''' values are assigned by column name. A null sequence gives an empty table.
    ''' </summary>
    Private Function LINQToDataTable(Of T)(ByVal varlist As IEnumerable(Of T)) As DataTable
        Dim dtReturn As DataTable = New DataTable()

        ' column names 

        Dim oProps As PropertyInfo() = Nothing

        If varlist Is Nothing Then Return dtReturn

        For Each rec As T In varlist

            ' Use reflection to get property names, to create table, Only first time, others will follow 

            If oProps Is Nothing Then

                ' Properties are read only from the first record, so every later record must be of
                ' the same runtime type.
                oProps = rec.GetType().GetProperties()
                For Each pi As PropertyInfo In oProps

                    Dim colType As Type = pi.PropertyType


                    If (colType.IsGenericType) AndAlso (colType.GetGenericTypeDefinition() Is GetType(Nullable(Of ))) Then

                        colType = colType.GetGenericArguments()(0)

                    End If


                    dtReturn.Columns.Add(New DataColumn(pi.Name, colType))

                Next

            End If

            Dim dr As DataRow = dtReturn.NewRow()


            For Each pi As PropertyInfo In oProps

                ' Nothing values are stored as DBNull.Value, the DataRow marker for a missing
                ' value.
                dr(pi.Name) = If(pi.GetValue(rec, Nothing) Is Nothing, DBNull.Value, pi.GetValue(rec, Nothing))

            Next

            dtReturn.Rows.Add(dr)

        Next

        Return dtReturn

    End Function

    ''' <summary>
    ''' Describes one column of the working copy. It holds the column's name in the source table and
    ''' the sanitized name used as indexer key and alias in the query strings. It also holds the CLR
    ''' type that picks the conversion in ReturnStatement and ReturnConvertStatement, and the
    ''' display name for the result.
    ''' </summary>
    Private Class GroupColumn
        Private m_OriginalName As String
        Private m_CleanName As String
        Private m_SummaryDisplayName As String
        Private m_DataType As Type
        Private m_ReturnedName As String

        Public Property ReturnedName() As String
            Get
                Return Me.m_ReturnedName
            End Get
            Set(ByVal value As String)
                Me.m_ReturnedName = value
            End Set
        End Property

        Public Property DataType() As Type
            Get
                Return Me.m_DataType
            End Get
            Set(ByVal value As Type)
                Me.m_DataType = value
            End Set
        End Property


        Public Property SummaryDisplayName() As String
            Get
                Return Me.m_SummaryDisplayName
            End Get
            Set(ByVal value As String)
                Me.m_SummaryDisplayName = value
            End Set
        End Property

        Public Property CleanName() As String
            Get
                Return Me.m_CleanName
            End Get
            Set(ByVal value As String)
                Me.m_CleanName = value
            End Set
        End Property

        Public Property OriginalName() As String
            Get
                Return Me.m_OriginalName
            End Get
            Set(ByVal value As String)
                Me.m_OriginalName = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Describes one configured summary. Type holds the selected function text as entered, and Type
    ''' with FieldName forms the "Type_FieldName" alias that links CreateSelect to
    ''' FixGroupTableNames.
    ''' </summary>
    Private Class SummaryColumn
        Private m_OriginalName As String
        Private m_CleanName As String
        Private m_FieldName As String
        Private m_Type As String
        Private m_ReturnedName As String

        Public Property ReturnedName() As String
            Get
                Return Me.m_ReturnedName
            End Get
            Set(ByVal value As String)
                Me.m_ReturnedName = value
            End Set
        End Property

        Public Property Type() As String
            Get
                Return Me.m_Type
            End Get
            Set(ByVal value As String)
                Me.m_Type = value
            End Set
        End Property

        Public Property FieldName() As String
            Get
                Return Me.m_FieldName
            End Get
            Set(ByVal value As String)
                Me.m_FieldName = value
            End Set
        End Property

        Public Property CleanName() As String
            Get
                Return Me.m_CleanName
            End Get
            Set(ByVal value As String)
                Me.m_CleanName = value
            End Set
        End Property

        Public Property OriginalName() As String
            Get
                Return Me.m_OriginalName
            End Get
            Set(ByVal value As String)
                Me.m_OriginalName = value
            End Set
        End Property
    End Class
End Module
