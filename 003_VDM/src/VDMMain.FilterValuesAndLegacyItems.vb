' Turns the rows of the filter tree into SQL comparison fragments, and rebuilds the filter, sort,
' group and summary trees from older SQL-style text. ProcessValue checks whether a value is a
' field reference or a literal, then formats literals by datatype through StandardValue or by
' operator through StandardLike. ReturnOperator maps operator labels to SQL, and
' ReturnReverseOperator maps SQL operators back to labels. ProcessList and ProcessStandardList
' split long IN lists into chunks in GlobalVars.VDMLargeListArray, using the connection's
' VDMSearchString as a shared buffer. The button handler and the reset routines edit the trees,
' keep at least one blank filter row, and call SetAndCreateStatement after each change. Option
' Compare Text makes = and Select Case string tests case-insensitive, so an operator label such as
' "equals" still matches "Equals".
Option Compare Text

Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Holds the node that last had focus in TLFilter; TLFilter_SelectionChanged updates it each
    ''' time the focus moves.
    ''' </summary>
    Dim TLSelectedNode As TreeListNode

    ''' <summary>
    ''' Value must not be Nothing, because StartsWith is called on it first. A value beginning with
    ''' "@" is returned as is. A value that names a known field of the view is returned as a field
    ''' reference, either bare or with its table depending on UseTableName. Anything else is treated
    ''' as a literal and quoted for the datatype of Field (or of the expression) and for Op.
    ''' </summary>
    Private Function ProcessValue(Value As String, Op As String, Table As String, Field As String, UseTableName As Boolean) As String

        If Value.StartsWith("@") Then
            ProcessValue = Value
        Else

            Dim Exp As VDMExpression = Nothing

            ' For the "@VDMEX" table the expression itself is loaded, because its DataType is
            ' needed later to format the literal.
            If Table = "@VDMEX" Then
                If GlobalVars.RunInfo.View.EmbedExpressions = True Then
                    Exp = GlobalVars.ReadExpressionFromView(GlobalVars.RunInfo.View, Field)
                Else
                    ' The file path is built as the formulas directory, then the database name for
                    ' the expression's connection, then "\", then the field name plus ".vdmex";
                    ' for example a database "Sales" and a field "Margin" give
                    ' "<dir>Sales\Margin.vdmex".
                    Exp = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, Field)) & "\" & Field & ".vdmex", Field)
                End If
            Else
                If GlobalVars.ReturnVDMField(ReturnVDMTableByAlias(GlobalVars.RunInfo.View, Table), Field) Is Nothing Then  'this must be a fixed value
                    Return Value
                End If
            End If

            Dim FieldTable As String = ""
            Dim FieldName As String = ""
            ' The value is tested as a possible field reference: "Orders.Total" gives table
            ' "Orders" and field "Total", and "dbo.Orders.Total" skips the schema to give the same
            ' pair. Any other count of parts leaves both names empty.
            Dim Parts() As String = Split(Value, ".")

            Select Case Parts.Count
                Case 2
                    FieldTable = Parts(0)
                    FieldName = Parts(1)
                Case 3
                    FieldTable = Parts(1)
                    FieldName = Parts(2)
            End Select

            ' A value that resolves to a field of the view is compared as a column, not as a
            ' literal, so it gets no quoting.
            If GlobalVars.ReturnVDMField(ReturnVDMTableByAlias(GlobalVars.RunInfo.View, FieldTable), FieldName) IsNot Nothing Then
                If UseTableName = False Then
                    Return FieldName
                Else
                    Return Value
                End If

            Else

                Dim Datatype As Integer = 0

                If Table = "@VDMEX" Then
                    ' ReturnImageFromDatatype converts the expression's datatype into the same
                    ' integer scale that StandardValue switches on.
                    Datatype = SmartFilteringProcessing.ReturnImageFromDatatype(Exp.DataType)
                Else
                    Datatype = GlobalVars.ReturnVDMField(ReturnVDMTableByAlias(GlobalVars.RunInfo.View, Table), Field).DataTypeIndex
                End If


                ' Comparison operators get datatype-aware quoting. The LIKE family gets %
                ' wildcards; its negated forms share the same pattern, because ReturnOperator
                ' supplies the NOT. Null tests need no operand, so they return "". List and
                ' between operators, and unknown labels, pass the value through unchanged.
                Select Case Op
                    Case "Equals"
                        Return StandardValue(Value, Datatype)
                    Case "Does not equal"
                        Return StandardValue(Value, Datatype)
                    Case "Less than"
                        Return StandardValue(Value, Datatype)
                    Case "Less than or equal to"
                        Return StandardValue(Value, Datatype)
                    Case "Greater than"
                        Return StandardValue(Value, Datatype)
                    Case "Greater than or equal to"
                        Return StandardValue(Value, Datatype)
                    Case "Is any of"
                        Return Value
                    Case "Is none of"
                        Return Value
                    Case "Starts with"
                        Return StandardLike(Value, "Front")
                    Case "Ends with"
                        Return StandardLike(Value, "End")
                    Case "Contains"
                        Return StandardLike(Value, "Contains")
                    Case "Does not start with"
                        Return StandardLike(Value, "Front")
                    Case "Does not end with"
                        Return StandardLike(Value, "End")
                    Case "Does not contain"
                        Return StandardLike(Value, "Contains")
                    Case "Is null"
                        Return ""
                    Case "Is not null"
                        Return ""
                    Case "Is between"
                        Return Value
                    Case "Is not between"
                        Return Value
                    Case Else
                        Return Value

                End Select

            End If



        End If

    End Function


    ''' <summary>
    ''' Strips any % the user typed, removes the outer quotes, collapses doubled quotes and then
    ''' doubles every quote again, so text that was already escaped is not escaped twice. Then it
    ''' adds % at the requested end. For example, O'Brien with "Front" gives 'O''Brien%', and
    ''' '%ab''c%' with "Contains" comes back as '%ab''c%'. An unknown Location returns the input
    ''' untouched.
    ''' </summary>
    Private Function StandardLike(value As String, Location As String) As String

        Select Case Location

            Case "Front"
                value = value.Replace("%", "")
                Return "'" & value.Trim("'"c).Replace("''", "'").Replace("'", "''") & "%'"
            Case "End"
                value = value.Replace("%", "")
                Return "'%" & value.Trim("'"c).Replace("''", "'").Replace("'", "''") & "'"
            Case "Contains"
                value = value.Replace("%", "")
                Return "'%" & value.Trim("'"c).Replace("''", "'").Replace("'", "''") & "%'"
            Case Else
                Return value
        End Select


    End Function


    ''' <summary>
    ''' A datatype that matches none of the cases, such as boolean, falls through and the value is
    ''' returned unchanged.
    ''' </summary>
    Private Function StandardValue(Value As String, Datatype As Integer) As String

        Select Case Datatype

            Case VDMField.Datatypes.DBString
                ' Strings use the same unquote, collapse and re-escape sequence as StandardLike,
                ' so quoted and unquoted input give the same literal.
                Return "'" & Value.Trim("'"c).Replace("''", "'").Replace("'", "''") & "'"

            Case VDMField.Datatypes.DBDate

                ' Access takes dates between # marks; other connections take them as quoted
                ' strings.
                If GlobalVars.AppConnections.IsAccess Then
                    Dim newDate As Date
                    ' With NLSDates on, the text is parsed with the current culture and rewritten
                    ' as yyyy-MM-dd, so the database does not depend on the user's date order.
                    ' Text that IsDate rejects is returned as typed.
                    If GlobalVars.VDMSettings.NLSDates Then
                        Dim v As String = Replace(Value, "#", "")
                        ' VB's Replace returns Nothing for an empty input, so an empty date value
                        ' becomes an empty result here rather than failing in the conversion
                        ' below.
                        If v Is Nothing Then
                            Return ""
                        ElseIf Not IsDate(v) Then
                            Return Value
                        Else
                            newDate = v
                            Return "#" & newDate.Date.ToString("yyyy-MM-dd") & "#"
                        End If
                    Else
                        ' Without NLSDates the date text is kept as typed and only its # marks are
                        ' normalised.
                        Return "#" & Value.Replace("#", "") & "#"
                    End If
                Else
                    If GlobalVars.VDMSettings.NLSDates Then
                        Dim v As String = Replace(Value, "'", "")
                        If v Is Nothing Then
                            Return ""
                        ElseIf Not IsDate(v) Then
                            Return Value
                        Else
                            Dim newDate As Date = v
                            Return "'" & newDate.Date.ToString("yyyy-MM-dd") & "'"
                        End If
                    Else
                        ' Every single quote is removed before the value is wrapped again, so a
                        ' value that is already quoted is not quoted twice.
                        Return "'" & Value.Replace("'", "") & "'"
                    End If
                End If

            ' Date-times are not parsed or reformatted; only the delimiters are changed for the
            ' connection type.
            Case VDMField.Datatypes.DBDateTime
                If GlobalVars.AppConnections.IsAccess Then
                    Return "#" & Value.Replace("'", "") & "#"
                Else
                    Return "'" & Value.Replace("'", "") & "'"
                End If

            Case VDMField.Datatypes.DBNumber
                ' Numbers are emitted bare, so any quotes around them are removed.
                Return Value.Replace("'", "")

        End Select

        Return Value

    End Function



    ''' <summary>
    ''' Reads the list file, and for each non-blank line builds one query by putting that line in
    ''' place of the VDMMASTERDESK token in the selected connection's Query. Each query is added to
    ''' VDMMasterDeskSearchString. Replace is case-sensitive here. A missing file throws out of this
    ''' method, because there is no handler.
    ''' </summary>
    Private Sub ProcessMasterList(List As String)

        Dim Con As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)

        GlobalVars.VDMListArray = IO.File.ReadAllLines(List)

        For I As Integer = 0 To GlobalVars.VDMListArray.Count - 1
            If GlobalVars.VDMListArray(I) <> "" Then
                VDMMasterDeskSearchString.Add(Replace(Con.Query, "VDMMASTERDESK", GlobalVars.VDMListArray(I)))
            End If
        Next


    End Sub

    ''' <summary>
    ''' Each line of the file is escaped and quoted, and the lines are grouped into chunks of
    ''' MaxListSize items. Every chunk ends with ")" but has no opening paren; the returned
    ''' "(VDMLargeList" marker supplies it. For example, lines a, b, c with a size of 2 give
    ''' 'a','b') and 'c'). If MaxListSize is zero or negative, C never equals it, so every line goes
    ''' into one chunk. Blank lines are kept as ''.
    ''' </summary>
    Private Function ProcessList(List As String, Con As ConnectionSchema) As String

        GlobalVars.VDMListArray = IO.File.ReadAllLines(List)

        ' The shared chunk list is cleared, so that only this list's chunks are read when the
        ' marker is expanded.
        GlobalVars.VDMLargeListArray.Clear()

        Dim C As Integer

        For I As Integer = 0 To GlobalVars.VDMListArray.Count - 1
            ' New items are appended to whatever VDMSearchString already holds, so the buffer must
            ' be empty on entry; both list routines leave it empty when they finish.
            Con.VDMSearchString &= "'" & GlobalVars.VDMListArray(I).Replace("'", "''") & "',"
            C += 1
            If C = GlobalVars.VDMSettings.MaxListSize Then
                If Con.VDMSearchString.EndsWith(",") Then
                    Con.VDMSearchString = Con.VDMSearchString.Substring(0, Con.VDMSearchString.Length - 1) & ")"
                End If
                GlobalVars.VDMLargeListArray.Add(Con.VDMSearchString)
                C = 0
                Con.VDMSearchString = ""
            End If

        Next

        ' Closes the last, partly filled chunk. A chunk that was already closed inside the loop
        ' has left the buffer empty, so it is not added twice.
        If Con.VDMSearchString.EndsWith(",") Then
            Con.VDMSearchString = Con.VDMSearchString.Substring(0, Con.VDMSearchString.Length - 1) & ")"
        End If

        If Con.VDMSearchString <> "" Then
            GlobalVars.VDMLargeListArray.Add(Con.VDMSearchString)
        End If

        Con.VDMSearchString = "" 'reset searchstring againg to prevent duplicates

        Return "(VDMLargeList" 'when done we'll know what the search string needs to look like

    End Function

    ''' <summary>
    ''' Builds the same chunks as ProcessList, but from inline text such as ('x','y','z'). Every
    ''' paren is removed, the text is split on commas, and each item is kept exactly as written,
    ''' with no quoting or trimming. With a size of 2 this gives 'x','y') and 'z'). An empty input
    ''' splits into one empty item, so the result is a single chunk ")".
    ''' </summary>
    Private Function ProcessStandardList(List As String, con As ConnectionSchema) As String

        List = List.Replace("(", "")
        List = List.Replace(")", "")

        Dim Items() As String = Split(List, ",")

        GlobalVars.VDMLargeListArray.Clear()

        Dim C As Integer

        For I As Integer = 0 To Items.Count - 1
            con.VDMSearchString = con.VDMSearchString & Items(I) & ","
            C += 1
            If C = GlobalVars.VDMSettings.MaxListSize Then
                If con.VDMSearchString.EndsWith(",") Then
                    con.VDMSearchString = con.VDMSearchString.Substring(0, con.VDMSearchString.Length - 1) & ")"
                End If
                GlobalVars.VDMLargeListArray.Add(con.VDMSearchString)
                C = 0
                con.VDMSearchString = ""
            End If

        Next

        If con.VDMSearchString.EndsWith(",") Then
            con.VDMSearchString = con.VDMSearchString.Substring(0, con.VDMSearchString.Length - 1) & ")"
        End If

        If con.VDMSearchString <> "" Then
            GlobalVars.VDMLargeListArray.Add(con.VDMSearchString)
        End If

        con.VDMSearchString = "" 'reset searchstring againg to prevent duplicates

        Return "(VDMLargeList" 'when done we'll know what the search string needs to look like

    End Function


    ''' <summary>
    ''' Returns Level plus one closing parens: a Level of 0 gives ")" and a Level of 2 gives ")))".
    ''' A negative Level still gives one.
    ''' </summary>
    Private Function GetSubParens(Level As Integer) As String

        Dim Results As String = ")"
        For I As Integer = 0 To Level - 1
            Results &= ")"
        Next

        Return Results

    End Function

    ''' <summary>
    ''' The three positive LIKE labels all map to LIKE, and the negative ones to NOT LIKE; which one
    ''' it is lives only in the % placement that StandardLike produced. An unknown label returns "".
    ''' </summary>
    Private Function ReturnOperator(Op As String) As String

        Select Case Op
            Case "Equals"
                Return "="
            Case "Does not equal"
                Return "<>"
            Case "Less than"
                Return "<"
            Case "Less than or equal to"
                Return "<="
            Case "Greater than"
                Return ">"
            Case "Greater than or equal to"
                Return ">="
            Case "Is any of"
                Return "IN"
            Case "Is none of"
                Return "NOT IN"

            Case "Starts with"
                Return "LIKE"
            Case "Ends with"
                Return "LIKE"
            Case "Contains"
                Return "LIKE"

            Case "Does not start with"
                Return "NOT LIKE"
            Case "Does not end with"
                Return "NOT LIKE"
            Case "Does not contain"
                Return "NOT LIKE"
            Case "Is null"
                Return "IS NULL"
            Case "Is not null"
                Return "IS NOT NULL"
            Case "Is between"
                Return "BETWEEN"
            Case "Is not between"
                Return "NOT BETWEEN"

        End Select


        Return ""

    End Function
    ''' <summary>
    ''' The placeholder text is only drawn; the cell's value stays empty. Matching on column
    ''' captions means that renaming a column turns the placeholder off.
    ''' </summary>
    Private Sub TLFilter_CustomDrawNodeCell(sender As Object, e As CustomDrawNodeCellEventArgs) Handles TLFilter.CustomDrawNodeCell

        If e.Column.Caption = "Value" And e.CellText = "" Then
            e.CellText = "<enter value>"
        End If

        If e.Column.Caption = "Field" And e.CellText = "" Then
            e.CellText = "<select field>"
        End If

    End Sub


    ''' <summary>
    ''' Any exception is swallowed, so the cell keeps its default editor.
    ''' </summary>
    Private Sub TLFilter_GetCustomNodeCellEdit(sender As Object, e As GetCustomNodeCellEditEventArgs) Handles TLFilter.CustomNodeCellEdit

        Try

            If e.Column.FieldName = "FilterValue" Then   'need to figure out the datatype of the field that has been selected.

                Dim SelectedField As String = e.Node.GetValue(0)

                If SelectedField = "Select Field" Then
                    Exit Try
                End If

                ' The field cell holds table.field, or schema.table.field when PrefixSchema is on;
                ' in that case the first two parts together form the table key.
                Dim Parts() As String = Split(SelectedField, ".")

                Dim Sch As String = ""
                Dim F As String = ""

                If GlobalVars.AppConnections.PrefixSchema = True Then
                    Sch = Parts(0) & "." & Parts(1)
                    F = Parts(2)
                Else
                    Sch = Parts(0)
                    F = Parts(1)
                End If

                Dim Datatype As Integer = GlobalVars.ReturnVDMField(ReturnVDMTable(GlobalVars.RunInfo.View, Sch), F).DataTypeIndex

                Select Case Datatype

                    Case VDMField.Datatypes.DBBoolean


                    Case Else


                End Select


            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub TLFilter_SelectionChanged(sender As Object, e As EventArgs) Handles TLFilter.FocusedNodeChanged

        Try

            ' Errors are swallowed, so a failure here never interrupts the change of focus.
            TLSelectedNode = TLFilter.FocusedNode

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Parses one legacy condition such as "Orders.Total &gt;= 100" into a row: field
    ''' "Orders.Total", "Greater than or equal to", "100", "And", Nothing, True. The operators are
    ''' tried in list order, so the longer forms (&gt;=, &lt;=, &lt;&gt;, NOT LIKE, NOT IN, IS NOT
    ''' NULL) are found before the shorter ones they contain. Only the first operator found is used.
    ''' Word operators must have a space on each side. Only the text before and after the first
    ''' split point is kept.
    ''' </summary>
    Public Sub ReadLegacyFilterItem(FilterValue As String)

        Try

            'we will now need to process legacy filter items
            Dim OperatorList As ArrayList = New ArrayList From {">=", "<=", "<>", "=", ">", "<", " NOT LIKE ", " LIKE ", " NOT IN ", " IN ", " IS NOT NULL ", " IS NULL "}

            For Each o As String In OperatorList

                If FilterValue.Contains(o) Then

                    Dim Items() As String = Split(FilterValue, o)

                    If Items.Count > 1 Then

                        Dim RevOp As String = ReturnReverseOperator(o)
                        ' ReturnReverseOperator reads every LIKE as "starts with". A pattern that
                        ' opens with '% is therefore reclassified: "Name LIKE '%ab%'" becomes
                        ' Contains, and "Name LIKE '%ab'" becomes Ends with, with the same split
                        ' for the NOT forms.
                        If o.EndsWith("LIKE ") AndAlso Items(1).Trim.StartsWith("'%") Then
                            RevOp = If(Items(1).Trim.EndsWith("%'"), If(o = " LIKE ", "Contains", "Does not contain"), If(o = " LIKE ", "Ends with", "Does not end with"))
                        End If

                        TLFilter.AppendNode(New Object() {Items(0).Trim, RevOp, Items(1).Trim, "And", Nothing, True}, Nothing)

                    End If

                    Exit For

                End If

            Next

            ' The statement is rebuilt even when no operator matched and no row was added.
            SetAndCreateStatement()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Only the exact suffixes " ASC" and " DESC" are recognised, and the check is case-sensitive;
    ''' any other text adds no sort row. For example, "Orders.Date DESC" gives the row
    ''' "Orders.Date", "DESC".
    ''' </summary>
    Public Sub ReadLegacySortItem(SortValue As String)

        Try

            If SortValue.EndsWith(" ASC") Then

                SortValue = SortValue.Substring(0, SortValue.Length - 4)
                TLSorting.AppendNode(New Object() {SortValue.Trim, "ASC"}, Nothing)

            ElseIf SortValue.EndsWith(" DESC") Then

                SortValue = SortValue.Substring(0, SortValue.Length - 5)
                TLSorting.AppendNode(New Object() {SortValue.Trim, "DESC"}, Nothing)

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the first database function whose AlternateName matches Name, ignoring case under
    ''' Option Compare Text, or Nothing if no function matches.
    ''' </summary>
    Private Function ReturnDBFByGroup(Name As String) As GlobalVars.DBF

        For I As Integer = 0 To GlobalVars.ViewDBFunctions.Count - 1
            If Name = GlobalVars.ViewDBFunctions(I).AlternateName Then
                Return GlobalVars.ViewDBFunctions(I)
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' A group name that is a function's alternate name is replaced by the function's Name. The
    ''' date option column is "None" unless SetDateOption is set.
    ''' </summary>
    Public Sub ReadLegacyGroupItem(GroupValue As String, DateOption As String, SetDateOption As Boolean)

        Try
            Dim dbf As GlobalVars.DBF = ReturnDBFByGroup(GroupValue)

            If dbf IsNot Nothing Then
                GroupValue = dbf.Name
            End If

            If SetDateOption Then
                TLGrouping.AppendNode(New Object() {GroupValue.Trim, DateOption}, Nothing)
            Else
                TLGrouping.AppendNode(New Object() {GroupValue.Trim, "None"}, Nothing)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The aggregate prefix is checked case-sensitively. The prefix and every ")" are removed, so
    ''' "SUM(Orders.Total)" gives the row "Orders.Total", "Sum". Text with no recognised prefix has
    ''' all its parens stripped and gets an empty aggregate.
    ''' </summary>
    Public Sub ReadLegacySummaryItem(SummaryValue As String)

        Try

            If SummaryValue.StartsWith("AVG(") Then

                SummaryValue = SummaryValue.Replace("AVG(", "")
                SummaryValue = SummaryValue.Replace(")", "")
                TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Avg"}, Nothing)

            ElseIf SummaryValue.StartsWith("COUNT(") Then

                SummaryValue = SummaryValue.Replace("COUNT(", "")
                SummaryValue = SummaryValue.Replace(")", "")
                TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Count"}, Nothing)

            ElseIf SummaryValue.StartsWith("MIN(") Then

                SummaryValue = SummaryValue.Replace("MIN(", "")
                SummaryValue = SummaryValue.Replace(")", "")
                TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Min"}, Nothing)

            ElseIf SummaryValue.StartsWith("MAX(") Then

                SummaryValue = SummaryValue.Replace("MAX(", "")
                SummaryValue = SummaryValue.Replace(")", "")
                TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Max"}, Nothing)

            ElseIf SummaryValue.StartsWith("VALUE(") Then

                SummaryValue = SummaryValue.Replace("VALUE(", "")
                SummaryValue = SummaryValue.Replace(")", "")
                TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Value"}, Nothing)

            ElseIf SummaryValue.StartsWith("SUM(") Then

                SummaryValue = SummaryValue.Replace("SUM(", "")
                SummaryValue = SummaryValue.Replace(")", "")
                TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Sum"}, Nothing)

            Else
                SummaryValue = SummaryValue.Replace("(", "")
                SummaryValue = SummaryValue.Replace(")", "")
                TLSummary.AppendNode(New Object() {SummaryValue.Trim, ""}, Nothing)
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The keys are the exact tokens from ReadLegacyFilterItem's OperatorList, including the spaces
    ''' around word operators. LIKE always maps to "Starts with" and NOT LIKE to "Does not start
    ''' with", so the caller must refine them. Label keys return themselves, and anything unknown
    ''' returns "".
    ''' </summary>
    Private Function ReturnReverseOperator(Op As String) As String

        Select Case Op
            Case "="
                Return "Equals"
            Case "<>"
                Return "Does not equal"
            Case "<"
                Return "Less than"
            Case "<="
                Return "Less than or equal to"
            Case ">"
                Return "Greater than"
            Case ">="
                Return "Greater than or equal to"
            Case " IN "
                Return "Is any of"
            Case " NOT IN "
                Return "Is none of"
            Case " LIKE "
                Return "Starts with"
            Case "Ends with"
                Return "Ends with"
            Case "Contains"
                Return "Contains"
            Case " NOT LIKE "
                Return "Does not start with"
            Case "Does not end with"
                Return "Does not end with"
            Case "Does not contain"
                Return "Does not contain"
            Case " IS NULL "
                Return "Is null"
            Case " IS NOT NULL "
                Return "Is not null"
            Case "Is between"
                Return "Is between"
            Case "Is not between"
                Return "Is not between"
        End Select

        Return ""

    End Function

    ''' <summary>
    ''' Every branch works on TLFilter.FocusedNode. If no node has focus, the exception is swallowed
    ''' and nothing changes. BeginUpdate and EndUpdate batch the redraw, ExpandAll keeps nested
    ''' groups visible, and SetAndCreateStatement rebuilds the query from the edited tree.
    ''' </summary>
    Private Sub BtnAddFilter_Click(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles btnAddFilter.ButtonClick

        Try

            Select Case e.Button.Kind

                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Minus

                    With TLFilter
                        .BeginUpdate()
                        TLFilter.DeleteNode(TLFilter.FocusedNode)
                        .EndUpdate()

                        ' Removing the last row resets the tree to one blank row, so the editor is
                        ' never empty; that path does not call ChangesMade.
                        If TLFilter.Nodes.Count = 0 Then
                            ResetTLFilter(False)
                            SetAndCreateStatement()
                        Else
                            TLFilter.ExpandAll()
                            SetAndCreateStatement()
                            GlobalVars.ChangesMade()
                        End If

                    End With

                Case DevExpress.XtraEditors.Controls.ButtonPredefines.Plus

                    With TLFilter
                        .BeginUpdate()
                        Dim NewParent As TreeListNode = Nothing
                        ' The new row is a sibling of the focused row: it shares the same parent,
                        ' or sits at the top level when the focused row has no parent.
                        If TLFilter.FocusedNode.ParentNode IsNot Nothing Then
                            NewParent = TLFilter.FocusedNode.ParentNode

                        End If
                        Dim nnode As TreeListNode = TLFilter.AppendNode(New Object() {"", "Equals", "", "And", Nothing, True}, NewParent)

                        ' AppendNode adds the row at the end of its level, so it is then moved to
                        ' the slot just after the focused row.
                        TLFilter.SetNodeIndex(nnode, TLFilter.GetNodeIndex(TLFilter.FocusedNode) + 1)
                        .EndUpdate()
                    End With

                    TLFilter.ExpandAll()
                    SetAndCreateStatement()
                    GlobalVars.ChangesMade()


                Case DevExpress.XtraEditors.Controls.ButtonPredefines.OutdentIndent

                    With TLFilter
                        .BeginUpdate()

                        If TLFilter.FocusedNode.ParentNode IsNot Nothing Then

                            ' MoveNode takes the new parent as its second argument, so the row
                            ' moves up one level to its grandparent, or to the top level when its
                            ' parent is a top-level row.
                            TLFilter.MoveNode(TLFilter.FocusedNode, TLFilter.FocusedNode.ParentNode.ParentNode)

                        End If

                        .EndUpdate()
                    End With

                    TLFilter.ExpandAll()
                    SetAndCreateStatement()
                    GlobalVars.ChangesMade()

                Case DevExpress.XtraEditors.Controls.ButtonPredefines.MoveUp

                    With TLFilter
                        .BeginUpdate()

                        Dim previousNode As TreeListNode = TLFilter.FocusedNode.PrevNode

                        ' With the previous sibling as the destination parent, the focused row is
                        ' placed under that sibling, one level deeper. A first row, which has no
                        ' previous sibling, stays where it is.
                        If previousNode IsNot Nothing Then TLFilter.MoveNode(TLFilter.FocusedNode, previousNode)

                        .EndUpdate()
                    End With

                    TLFilter.ExpandAll()
                    SetAndCreateStatement()
                    GlobalVars.ChangesMade()

            End Select

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Leaves one blank filter row that uses the defaults "Equals" and "And", so the tree always
    ''' has a row to edit, and brings the filter tab to the front.
    ''' </summary>
    Public Sub ResetTLFilter(ClearFields As Boolean)

        TLFilter.Nodes.Clear()
        TLFilter.AppendNode(New Object() {"", "Equals", "", "And", Nothing, True}, Nothing)
        If ClearFields Then cmbFilterFields.Items.Clear()
        tbFSGS.SelectedTabPage = Me.tbPageFilter

    End Sub
    ''' <summary>
    ''' Leaves one blank group row with no date option.
    ''' </summary>
    Public Sub ResetTLGroup(ClearFields As Boolean)
        TLGrouping.Nodes.Clear()
        TLGrouping.AppendNode(New Object() {"", "None"}, Nothing)
        If ClearFields Then cmbGroup.Items.Clear()
    End Sub
    ''' <summary>
    ''' Leaves one blank summary row that defaults to Count.
    ''' </summary>
    Private Sub ResetTLSummary(ClearFields As Boolean)
        TLSummary.Nodes.Clear()
        TLSummary.AppendNode(New Object() {"", "Count"}, Nothing)
        If ClearFields Then CmbSummaryField.Items.Clear()
    End Sub
    ''' <summary>
    ''' Leaves one blank sort row that defaults to ascending.
    ''' </summary>
    Private Sub ResetTLSort(ClearFields As Boolean)
        TLSorting.Nodes.Clear()
        TLSorting.AppendNode(New Object() {"", "ASC"}, Nothing)
        If ClearFields Then cmbSortFields.Items.Clear()
    End Sub

    ''' <summary>
    ''' Leaving the field picker rebuilds the statement, so a newly chosen field is applied; errors
    ''' are swallowed.
    ''' </summary>
    Private Sub CmbFilterFields_Leave(sender As Object, e As EventArgs) Handles cmbFilterFields.Leave

        Try

            TLFilter.ExpandAll()
            SetAndCreateStatement()


        Catch ex As Exception

        End Try

    End Sub

End Class
