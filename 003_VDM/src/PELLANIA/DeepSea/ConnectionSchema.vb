' Flattens DeepSee (MDX) query results into a DataTable: nested ColGroup and RowGroup trees give
' the String grouping columns, and each leaf group becomes one row holding the captions of its
' ancestors and the leaf in their columns, followed by its measure values. Rows are filled by
' recursive walkers that all read measures from Values through the shared cursor GlobalVars.Cell,
' so rows must be emitted in the same order as the cells appear in Values. The grouping columns
' must already exist (AddColumnGroups and AddRowGroups), because every writer finds columns by
' Name and reads Ordinal. Measures always go into the last CellColCount columns of the table.
' Other helpers find groups by ID after dropping prefixes, guess data types from text, and build a
' diagnostic shape string. Option Compare Text makes string =, <> and Select Case ignore case, but
' List.Contains still compares exactly.
Option Compare Text

Imports System
Imports System.Data
Imports PELLANIA.Exports
Imports PELLANIA.DeepSea.SeeQueryResults
Namespace PELLANIA.DeepSea
Partial Public Class ConnectionSchema

#Region " Information Retrieval "

    ''' <summary>
    ''' Builds a one-line diagnostic text comparing the group trees with the returned cells, so a
    ''' mismatch between expected and actual cell counts can be seen in a log or message. The leaf
    ''' counts and the expected cell count come from GetDeepSeeLeafRowCount, GetDeepSeeLeafColCount
    ''' and GetExpectedDeepSeeCellCount; this method only joins them into one string.
    ''' </summary>
    Private Function GetDeepSeeShapeDetails(QueryResult As MDXQueryResult, ColGroups As List(Of ColGroup), RowGroups As List(Of RowGroup), MeasureCount As Integer) As String
        Dim ActualCells As Integer = 0

        ' Each level of the result is checked for Nothing first, so a partial or missing result
        ' reports 0 cells and no axis details instead of throwing.
        If (Not QueryResult Is Nothing) AndAlso (Not QueryResult.Result Is Nothing) AndAlso (Not QueryResult.Result.CellData Is Nothing) Then
            ActualCells = QueryResult.Result.CellData.Length
        End If

        Dim AxisDetails As String = ""

        If (Not QueryResult Is Nothing) AndAlso (Not QueryResult.Result Is Nothing) AndAlso (Not QueryResult.Result.Axes Is Nothing) Then
            For AxisIndex As Integer = 0 To QueryResult.Result.Axes.Length - 1
                Dim TupleCount As Integer = 0

                If (Not QueryResult.Result.Axes(AxisIndex).Tuples Is Nothing) Then
                    TupleCount = QueryResult.Result.Axes(AxisIndex).Tuples.Length
                End If

                ' Axes are numbered from 1 in the text; for example, two axes with 4 and 6 tuples
                ' give " Axis 1 tuples=4; Axis 2 tuples=6;". An axis whose Tuples is Nothing is
                ' reported as tuples=0.
                AxisDetails &= " Axis " & (AxisIndex + 1) & " tuples=" & TupleCount & ";"
            Next
        End If

        Return "DeepSee shape details: Row leaf groups=" & GetDeepSeeLeafRowCount(RowGroups) & "; Column leaf groups=" & GetDeepSeeLeafColCount(ColGroups) & "; Measure columns=" & MeasureCount & "; Expected cells=" & GetExpectedDeepSeeCellCount(ColGroups, RowGroups, MeasureCount) & _
          "; Actual CellData=" & ActualCells & ";" & AxisDetails
    End Function

    ''' <summary>
    ''' True when the query text has commas but no ".MEMBERS" (case ignored by ToUpper), which is
    ''' the same test GetRowGroups uses to choose splitting on commas.
    ''' </summary>
    Private Function CheckRowGroups(Query As String) As Boolean
        Dim Groups As New List(Of String)

        If (Not Query.ToUpper.Contains(".MEMBERS")) AndAlso (Query.Contains(",")) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Pulls level names out of an MDX set text. Each piece is split on "." and its last part is
    ''' kept with its brackets removed. Results are upper case because the query is upper-cased
    ''' before splitting.
    ''' </summary>
    Private Function GetRowGroups(Query As String) As List(Of String)
        Dim Groups As New List(Of String)

        Dim NewGroupsQ() As String

        ' Example with a comma list: "[A].[B],[C].[D]" splits into "[A].[B]" and "[C].[D]", giving
        ' "B" and "D". Example with .MEMBERS: "[A].[B].MEMBERS" gives "[A].[B]" and an empty tail,
        ' which yields only "B".
        If (Not Query.ToUpper.Contains(".MEMBERS")) AndAlso (Query.Contains(",")) Then
            NewGroupsQ = Split(Query.ToUpper, ",", -1, CompareMethod.Text)
        Else
            NewGroupsQ = Split(Query.ToUpper, ".MEMBERS", -1, CompareMethod.Text)
        End If

        For I As Integer = 0 To NewGroupsQ.Count - 1
            Dim DimGroups() As String = Split(NewGroupsQ(I), ".", -1, CompareMethod.Text)
            ' Pieces without a dot (such as the empty tail after a final ".MEMBERS") have one part
            ' and add nothing.
            If DimGroups.Count > 1 Then
                Dim Group As String = DimGroups(DimGroups.Count - 1).Replace("[", "")
                Groups.Add(Group.Replace("]", ""))
            End If
        Next

        Return Groups
    End Function

    ''' <summary>
    ''' Both branches append the same Group text, so the result is the caller's RowValue list with
    ''' the Group of each top-level row group added in order. Nested RowValues are not visited.
    ''' </summary>
    Private Function GetRowGroups(Table As DataTable, RowGroups As List(Of RowGroup), RowValue As List(Of String)) As List(Of String)
        For I As Integer = 0 To RowGroups.Count - 1
            If RowGroups(I).RowValues.Count > 0 Then
                RowValue.Add(RowGroups(I).Group)

            Else
                RowValue.Add(RowGroups(I).Group)
            End If
        Next

        Return RowValue
    End Function

    ''' <summary>
    ''' Appends the column ordinal of each top-level row group's Name to the caller's list and
    ''' returns that list. If a Name has no matching column, Columns returns Nothing and reading
    ''' Ordinal throws.
    ''' </summary>
    Private Function GetRowGroupsCol(Table As DataTable, RowGroups As List(Of RowGroup), RowColLocation As List(Of Integer)) As List(Of Integer)
        For I As Integer = 0 To RowGroups.Count - 1
            If RowGroups(I).RowValues.Count > 0 Then
                RowColLocation.Add(Table.Columns(RowGroups(I).Name).Ordinal)
            Else
                RowColLocation.Add(Table.Columns(RowGroups(I).Name).Ordinal)
            End If
        Next

        Return RowColLocation
    End Function

    ''' <summary>
    ''' Returns RowGroups.Count when the list has entries. For an empty list the loop does not run
    ''' and the Count argument comes back unchanged, so (empty, 1) returns 1.
    ''' </summary>
    Private Function GetGroupCount(Table As DataTable, RowGroups As List(Of RowGroup), Count As Integer) As Integer
        For I As Integer = 0 To RowGroups.Count - 1
            If RowGroups(I).RowValues.Count > 0 Then
                Count = RowGroups.Count
            Else
                Count = RowGroups.Count
            End If
        Next

        Return Count
    End Function

    ''' <summary>
    ''' Writes one row for each leaf group and returns the same Table. It has three modes: row and
    ''' column groups, row groups only, or column groups only when RowGroups is empty.
    ''' GlobalVars.Cell must point at the first unused entry of Values on entry. Each leaf row moves
    ''' it forward by CellColCount, and reading past the end of Values throws.
    ''' </summary>
    Private Function AddRowsForGroups(Table As DataTable, ColGroups As List(Of ColGroup), RowGroups As List(Of RowGroup), Values() As CellData, CellColCount As Integer) As DataTable
        If RowGroups.Count > 0 Then
            If ColGroups.Count > 0 Then
                Dim RowGroupText As New List(Of String)

                For I As Integer = 0 To RowGroups.Count - 1
                    If RowGroups(I).RowValues.Count > 0 Then
                        Dim RowGroup As New List(Of String)
                        Dim RowColLocation As New List(Of Integer)

                        GetGroupCount(Table, RowGroups(I).RowValues, 1)

                        ' RowGroupText records captions already used at this top level. The first
                        ' occurrence writes Caption and later ones write DisplayName; for example,
                        ' two groups captioned "Total" give "Total" and then the second group's
                        ' DisplayName.
                        If RowGroupText.Contains(RowGroups(I).Caption) Then
                            RowGroup.Add(RowGroups(I).DisplayName)
                            RowGroupText.Add(RowGroups(I).Caption)
                        Else
                            RowGroup.Add(RowGroups(I).Caption)
                            RowGroupText.Add(RowGroups(I).Caption)
                        End If

                        RowColLocation.Add(Table.Columns(RowGroups(I).Name).Ordinal)

                        ' Nested row values are passed on with this group's caption and column as
                        ' the start of the path, together with fresh empty lists for the column
                        ' path.
                        AddRowsForGroupsSubRowsAndGroups(Table, ColGroups, RowGroups(I).RowValues, New List(Of String), New List(Of Integer), Values, CellColCount, RowGroup, RowColLocation)
                    Else
                        ' ColH tracks repeated column captions for this row group only, because it
                        ' is recreated for each leaf row group.
                        Dim ColH As New List(Of String)
                        Dim RowValue As New List(Of String)
                        Dim RowColLocation As New List(Of Integer)
                        Dim GroupInRow As String = RowGroups(I).Caption

                        If RowGroupText.Contains(RowGroups(I).Caption) Then
                            RowValue.Add(RowGroups(I).DisplayName)
                            GroupInRow = RowGroups(I).DisplayName
                            RowGroupText.Add(RowGroups(I).Caption)
                        Else
                            RowValue.Add(RowGroups(I).Caption)
                            GroupInRow = RowGroups(I).Caption
                            RowGroupText.Add(RowGroups(I).Caption)
                        End If

                        RowColLocation.Add(Table.Columns(RowGroups(I).Name).Ordinal)

                        For Index As Integer = 0 To ColGroups.Count - 1
                            ' RowGroupCount is fixed at 1, so the inner loop runs once and reads
                            ' only RowValue(0) and RowColLocation(0), the single entry added
                            ' above.
                            Dim RowGroupCount As Integer = 1

                            If ColGroups(Index).ColValues.Count > 0 Then
                                Dim ColVal As New List(Of String)
                                Dim ColLocation As New List(Of Integer)

                                ColVal.Add(ColGroups(Index).Group)
                                ColLocation.Add(Table.Columns(ColGroups(Index).Name).Ordinal)

                                ' A column group with children starts its column path with its
                                ' Group text (not its Caption) and its own column.
                                ' AddRowsForGroupsSub then writes a row for each leaf column under
                                ' it.
                                AddRowsForGroupsSub(Table, ColGroups(Index).ColValues, RowGroups, ColVal, ColLocation, RowValue, RowColLocation, RowGroupCount, GroupInRow, Table.Columns(RowGroups(I).Name).Ordinal, Values, CellColCount)
                            Else
                                For N As Integer = 0 To RowGroupCount - 1
                                    Dim Row As DataRow = Table.NewRow
                                    Dim ColName As String = ColGroups(Index).Name

                                    ' A column group with an empty Name is written to a column
                                    ' named "null". That column must exist, or reading Ordinal
                                    ' throws.
                                    If ColName = "" Then
                                        ColName = "null"
                                    End If

                                    Dim Col As Integer = Table.Columns(ColName).Ordinal

                                    If ColH.Contains(ColGroups(Index).Caption) Then
                                        Row(Col) = ColGroups(Index).DisplayName
                                        ColH.Add(ColGroups(Index).Caption)
                                    Else
                                        Row(Col) = ColGroups(Index).Caption
                                        ColH.Add(ColGroups(Index).Caption)
                                    End If

                                    ' The row group's text goes into its own column after the
                                    ' column caption, so if both map to the same column the row
                                    ' group text wins.
                                    Row(RowColLocation(N)) = RowValue(N)
                                    ' Cell counts down from CellColCount to 1, so
                                    ' Table.Columns.Count - Cell covers the last CellColCount
                                    ' columns from left to right. With 10 columns and 3 measures,
                                    ' values go to columns 7, 8 and 9.
                                    Dim Cell As Integer = CellColCount

                                    For C = 0 To CellColCount - 1
                                        Dim CellData As Decimal = 0

                                        ' An empty ValueLogical becomes 0. Any other text is
                                        ' converted to Decimal implicitly, and text that is not
                                        ' numeric throws an InvalidCastException.
                                        If Values(GlobalVars.Cell).ValueLogical <> "" Then
                                            CellData = Values(GlobalVars.Cell).ValueLogical
                                        End If

                                        Row(Table.Columns.Count - Cell) = CellData
                                        Cell -= 1
                                        ' The shared cursor moves forward one cell per measure, so
                                        ' the next row, whichever method writes it, continues from
                                        ' the following cell.
                                        GlobalVars.Cell += 1
                                    Next

                                    Table.Rows.Add(Row)
                                Next
                            End If
                        Next
                    End If
                Next
            Else
                ' Row groups with no column groups: nested row values are walked by
                ' AddRowsForGroupsSubRowsOnly, and a leaf row group becomes a row directly.
                Dim RowGroupText As New List(Of String)

                For I As Integer = 0 To RowGroups.Count - 1
                    If RowGroups(I).RowValues.Count > 0 Then
                        Dim RowGroup As New List(Of String)
                        Dim RowColLocation As New List(Of Integer)

                        If RowGroupText.Contains(RowGroups(I).Caption) Then
                            RowGroup.Add(RowGroups(I).DisplayName)
                            RowGroupText.Add(RowGroups(I).Caption)
                        Else
                            RowGroup.Add(RowGroups(I).Caption)
                            RowGroupText.Add(RowGroups(I).Caption)
                        End If

                        RowColLocation.Add(Table.Columns(RowGroups(I).Name).Ordinal)

                        ' The path starts with this group's caption (or DisplayName if repeated)
                        ' and its column. The recursive walker adds deeper levels to the same
                        ' lists.
                        AddRowsForGroupsSubRowsOnly(Table, ColGroups, RowGroups(I).RowValues, RowGroup, RowColLocation, Values, CellColCount)
                    Else
                        Dim Row As DataRow = Table.NewRow
                        Dim Col As Integer = Table.Columns(RowGroups(I).Name).Ordinal

                        If RowGroupText.Contains(RowGroups(I).Caption) Then
                            Row(Col) = RowGroups(I).DisplayName
                            RowGroupText.Add(RowGroups(I).Caption)
                        Else
                            Row(Col) = RowGroups(I).Caption
                            RowGroupText.Add(RowGroups(I).Caption)
                        End If

                        Dim Cell As Integer = CellColCount

                        For C = 0 To CellColCount - 1
                            Dim CellData As Decimal = 0

                            If Values(GlobalVars.Cell).ValueLogical <> "" Then
                                CellData = Values(GlobalVars.Cell).ValueLogical
                            End If

                            Row(Table.Columns.Count - Cell) = CellData
                            Cell -= 1
                            GlobalVars.Cell += 1
                        Next

                        Table.Rows.Add(Row)
                    End If
                Next
            End If
        Else
            ' With no row groups, only the column tree is walked. Each leaf column group becomes
            ' one row with its measures.
            Dim ColGroupText As New List(Of String)

            For I As Integer = 0 To ColGroups.Count - 1
                If ColGroups(I).ColValues.Count > 0 Then
                    Dim ColGroup As New List(Of String)
                    Dim ColColLocation As New List(Of Integer)

                    If ColGroupText.Contains(ColGroups(I).Caption) Then
                        ColGroup.Add(ColGroups(I).DisplayName)
                        ColGroupText.Add(ColGroups(I).Caption)
                    Else
                        ColGroup.Add(ColGroups(I).Caption)
                        ColGroupText.Add(ColGroups(I).Caption)
                    End If

                    ColColLocation.Add(Table.Columns(ColGroups(I).Name).Ordinal)

                    ' Nested column values are passed on with this group's caption and column as
                    ' the first entries of the ancestor path.
                    AddRowsForGroupsSubColumnsOnly(Table, ColGroups(I).ColValues, RowGroups, ColGroup, ColColLocation, Values, CellColCount)
                Else
                    Dim Row As DataRow = Table.NewRow
                    Dim Col As Integer = Table.Columns(ColGroups(I).Name).Ordinal

                    If ColGroupText.Contains(ColGroups(I).Caption) Then
                        Row(Col) = ColGroups(I).DisplayName
                        ColGroupText.Add(ColGroups(I).Caption)
                    Else
                        Row(Col) = ColGroups(I).Caption
                        ColGroupText.Add(ColGroups(I).Caption)
                    End If

                    Dim Cell As Integer = CellColCount

                    For C = 0 To CellColCount - 1
                        Dim CellData As Decimal = 0

                        If Values(GlobalVars.Cell).ValueLogical <> "" Then
                            CellData = Values(GlobalVars.Cell).ValueLogical
                        End If

                        Row(Table.Columns.Count - Cell) = CellData
                        Cell -= 1
                        GlobalVars.Cell += 1
                    Next

                    Table.Rows.Add(Row)
                End If
            Next

            Return Table
        End If

        Return Table
    End Function

    ''' <summary>
    ''' Walks a column subtree depth-first and writes one row per leaf. Entries added to Value and
    ''' ColLocation here are not removed after the recursive call, so they remain in the lists the
    ''' caller passed.
    ''' </summary>
    Private Function AddRowsForGroupsSubColumnsOnly(Table As DataTable, ColGroups As List(Of ColGroup), RowGroups As List(Of RowGroup), Value As List(Of String), ColLocation As List(Of Integer), Values() As CellData, CellColCount As Integer) As DataTable
        Dim ColGroupText As New List(Of String)

        For I As Integer = 0 To ColGroups.Count - 1
            If ColGroups(I).ColValues.Count > 0 Then
                ' Repeated captions are checked only among the inner groups of this one call,
                ' because ColGroupText is new on each call.
                If ColGroupText.Contains(ColGroups(I).Caption) Then
                    Value.Add(ColGroups(I).DisplayName)
                    ColGroupText.Add(ColGroups(I).Caption)
                Else
                    Value.Add(ColGroups(I).Caption)
                    ColGroupText.Add(ColGroups(I).Caption)
                End If

                ColLocation.Add(Table.Columns(ColGroups(I).Name).Ordinal)

                AddRowsForGroupsSubColumnsOnly(Table, ColGroups(I).ColValues, RowGroups, Value, ColLocation, Values, CellColCount)
            Else
                Dim Row As DataRow = Table.NewRow
                Dim Col As Integer = Table.Columns(ColGroups(I).Name).Ordinal

                ' Every entry in the path is written to its matching column in path order. If two
                ' entries share a column, the later one wins.
                For C = 0 To ColLocation.Count - 1
                    Row(ColLocation(C)) = Value(C)
                Next

                ' Leaf column groups always write Caption here, with no DisplayName substitution
                ' for repeats.
                Row(Col) = ColGroups(I).Caption

                Dim Cell As Integer = CellColCount

                For C = 0 To CellColCount - 1
                    Dim CellData As Decimal = 0

                    If Values(GlobalVars.Cell).ValueLogical <> "" Then
                        CellData = Values(GlobalVars.Cell).ValueLogical
                    End If

                    Row(Table.Columns.Count - Cell) = CellData
                    Cell -= 1
                    GlobalVars.Cell += 1
                Next

                Table.Rows.Add(Row)
            End If
        Next

        Return Table
    End Function

    ''' <summary>
    ''' Value and ColLocation hold the path of ancestors: an inner level adds its entry and removes it
    ''' after its children. Inner levels check repeated captions against the path in Value, while
    ''' leaf rows check against RowGroupText.
    ''' </summary>
    Private Function AddRowsForGroupsSubRowsOnly(Table As DataTable, ColGroups As List(Of ColGroup), RowGroups As List(Of RowGroup), Value As List(Of String), ColLocation As List(Of Integer), Values() As CellData, CellColCount As Integer) As DataTable
        ' RowGroupText is new on each call, so repeated leaf captions are detected only among
        ' siblings under the same parent.
        Dim RowGroupText As New List(Of String)

        For I As Integer = 0 To RowGroups.Count - 1
            If RowGroups(I).RowValues.Count > 0 Then
                ' An inner group whose caption already appears in the ancestor path writes
                ' DisplayName instead. For example, a child captioned "North" under a parent also
                ' captioned "North" gets the child's DisplayName.
                If Value.Contains(RowGroups(I).Caption) Then
                    Value.Add(RowGroups(I).DisplayName)
                Else
                    Value.Add(RowGroups(I).Caption)
                End If

                ColLocation.Add(Table.Columns(RowGroups(I).Name).Ordinal)

                AddRowsForGroupsSubRowsOnly(Table, ColGroups, RowGroups(I).RowValues, Value, ColLocation, Values, CellColCount)
                ' Removing the last entry after the recursive call restores the path, so the next
                ' sibling's rows do not inherit this group's caption or column.
                Value.RemoveAt(Value.Count - 1)
                ColLocation.RemoveAt(ColLocation.Count - 1)
            Else
                Dim Row As DataRow = Table.NewRow
                Dim Col As Integer = Table.Columns(RowGroups(I).Name).Ordinal

                For C = 0 To ColLocation.Count - 1
                    Row(ColLocation(C)) = Value(C)
                Next

                If RowGroupText.Contains(RowGroups(I).Caption) Then
                    Row(Col) = RowGroups(I).DisplayName
                    RowGroupText.Add(RowGroups(I).Caption)
                Else
                    Row(Col) = RowGroups(I).Caption
                    RowGroupText.Add(RowGroups(I).Caption)
                End If

                Dim Cell As Integer = CellColCount

                For C = 0 To CellColCount - 1
                    Dim CellData As Decimal = 0

                    If Values(GlobalVars.Cell).ValueLogical <> "" Then
                        CellData = Values(GlobalVars.Cell).ValueLogical
                    End If

                    Row(Table.Columns.Count - Cell) = CellData
                    Cell -= 1
                    GlobalVars.Cell += 1
                Next

                Table.Rows.Add(Row)
            End If
        Next

        Return Table
    End Function

    ''' <summary>
    ''' Returns the levelName of the first MemberInfo whose ID matches Value, or "" when none
    ''' matches. Both sides are upper-cased, and "MEMBERINFO_" is stripped from the ID and "MEMBER_"
    ''' from Value, so "MemberInfo_12" matches "member_12" because both become "12".
    ''' </summary>
    Private Function GetGroupName(MemberInf As MemberInfo(), Value As String) As String
        For I As Integer = 0 To MemberInf.Count - 1
            ' Replace removes the text wherever it appears, not only at the start.
            If MemberInf(I)._ID.ToUpper.Replace("MEMBERINFO_", "") = Value.ToUpper.Replace("MEMBER_", "") Then
                Return MemberInf(I).levelName
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Finds a column group by ID at a set depth: level 0 searches Groups itself, and level n goes
    ''' down n levels through ColValues. The ID match strips prefixes the same way as GetGroupName.
    ''' Nothing is returned when no group at that depth matches.
    ''' </summary>
    Private Function ReturnGroup(Groups As List(Of ColGroup), GroupID As String, level As Integer, Optional ByVal CurrentOuterLevel As Integer = 0) As ColGroup
        If level > 0 Then
            ' The search runs from the last group to the first at every depth, so the most
            ' recently added match is returned first.
            For I As Integer = Groups.Count - 1 To 0 Step -1
                Dim Group As ColGroup = ReturnGroup(Groups(I).ColValues, GroupID, level - 1, CurrentOuterLevel)
                If Not Group Is Nothing Then
                    Return Group
                End If
            Next
        Else
            ' CurrentOuterLevel is passed down unchanged and checked only at the target depth. Any
            ' negative value makes the search return Nothing.
            If CurrentOuterLevel < 0 Then Return Nothing

            For I As Integer = Groups.Count - 1 To 0 Step -1
                If Groups(I)._ID.ToUpper.Replace("MEMBERINFO_", "") = GroupID.ToUpper.Replace("MEMBER_", "") Then
                    Return Groups(I)
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' True only when a group matches by the prefix-stripped ID and also has the given Index.
    ''' Groups are searched in list order and only at this one level.
    ''' </summary>
    Private Function RowGroupExists(Groups As List(Of RowGroup), Group As String, Index As Integer) As Boolean
        For I As Integer = 0 To Groups.Count - 1
            If Groups(I)._ID.ToUpper.Replace("MEMBERINFO_", "") = Group.ToUpper.Replace("MEMBER_", "") Then
                If Groups(I).Index = Index Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Matches on _ID alone with case ignored under Option Compare Text, with no prefix stripping.
    ''' Index does not change the result.
    ''' </summary>
    Private Function GroupExists(Groups As List(Of ColGroup), Group As String, Index As Integer) As Boolean
        For I As Integer = 0 To Groups.Count - 1
            If Groups(I)._ID = Group Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Does the same as ReturnGroup, but for row groups, and goes down through RowValues.
    ''' </summary>
    Private Function ReturnRowGroup(Groups As List(Of RowGroup), GroupID As String, level As Integer, Optional ByVal CurrentOuterLevel As Integer = 0) As RowGroup
        If level > 0 Then
            For I As Integer = Groups.Count - 1 To 0 Step -1
                Dim Group As RowGroup = ReturnRowGroup(Groups(I).RowValues, GroupID, level - 1, CurrentOuterLevel)
                If Not Group Is Nothing Then
                    Return Group
                End If
            Next
        Else
            If CurrentOuterLevel < 0 Then Return Nothing

            For I As Integer = Groups.Count - 1 To 0 Step -1
                If Groups(I)._ID.ToUpper.Replace("MEMBERINFO_", "") = GroupID.ToUpper.Replace("MEMBER_", "") Then
                    Return Groups(I)
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the last top-level group whose _ID equals Group with case ignored, or Nothing.
    ''' Neither side has a prefix stripped.
    ''' </summary>
    Private Function ReturnRowGroupByID(Groups As List(Of RowGroup), Group As String) As RowGroup
        For I As Integer = Groups.Count - 1 To 0 Step -1
            If Groups(I)._ID = Group Then
                Return Groups(I)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' At level 0 this matches Caption with case ignored; deeper levels recurse the same way.
    ''' </summary>
    Private Function ReturnRowGroupByCaption(Groups As List(Of RowGroup), Group As String, level As Integer, Optional ByVal CurrentOuterLevel As Integer = 0) As RowGroup
        If level > 0 Then
            For I As Integer = Groups.Count - 1 To 0 Step -1
                ' Each recursive call passes 0 as CurrentOuterLevel, so the value given by the
                ' caller does not affect the search.
                Dim Group1 As RowGroup = ReturnRowGroupByCaption(Groups(I).RowValues, Group, level - 1, 0)
                If Not Group1 Is Nothing Then
                    Return Group1
                End If
            Next
        Else
            ' The search runs from last to first, so among groups with the same caption the one
            ' added latest is returned.
            For I As Integer = Groups.Count - 1 To 0 Step -1
                If Groups(I).Caption = Group Then
                    Return Groups(I)
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a String column for each Name in the column tree, depth-first, skipping names that
    ''' already exist so that shared level names get one column. Groups with an empty Name get no
    ''' column.
    ''' </summary>
    Private Function AddColumnGroups(Table As DataTable, Groups As List(Of ColGroup)) As DataTable
        For I As Integer = 0 To Groups.Count - 1
            If Table.Columns(Groups(I).Name) Is Nothing Then
                If Groups(I).Name <> "" Then
                    Table.Columns.Add(Groups(I).Name, GetType(String))
                End If
            End If

            If Groups(I).ColValues.Count > 0 Then
                Table = AddColumnGroups(Table, Groups(I).ColValues)
            End If
        Next

        Return Table
    End Function

    ''' <summary>
    ''' Does the same as AddColumnGroups, but for the row tree through RowValues. Row and column
    ''' groups with the same Name share one column.
    ''' </summary>
    Private Function AddRowGroups(Table As DataTable, Groups As List(Of RowGroup)) As DataTable
        For I As Integer = 0 To Groups.Count - 1
            If Table.Columns(Groups(I).Name) Is Nothing Then
                If Groups(I).Name <> "" Then
                    Table.Columns.Add(Groups(I).Name, GetType(String))
                End If
            End If

            If Groups(I).RowValues.Count > 0 Then
                Table = AddRowGroups(Table, Groups(I).RowValues)
            End If
        Next

        Return Table
    End Function

    ''' <summary>
    ''' Maps a type name from ReturnMDXDatatype to a .NET type. Under Option Compare Text the Select
    ''' Case ignores case, so "date" also gives DateTime. Any other text gives String.
    ''' </summary>
    Private Function ReturnColumnType(Value As String) As Type
        Try
            Select Case Value
                Case "Date"
                    Return GetType(DateTime)
                Case "Decimal"
                    Return GetType(Decimal)
                Case Else
                    Return GetType(String)
            End Select
        Catch Ex As Exception

        End Try

        Return GetType(String)
    End Function

    ''' <summary>
    ''' Guesses a value's type from its text, trying Date before Decimal. A Nothing value throws at
    ''' Value.Length, and that exception is caught, so the result is "String".
    ''' </summary>
    Private Function ReturnMDXDatatype(Value As String) As String
        Try
            Dim decValue As Decimal
            Dim dteValue As DateTime


            ' The date test needs more than 5 characters and no period. So "2021" (4 characters)
            ' and "12.50" (has a period) skip the date test and are classed as Decimal.
            If (Value.Length > 5) AndAlso (Not Value.Contains(".")) AndAlso (DateTime.TryParse(Value, dteValue) = True) Then
                Return "Date"
            End If

            If Decimal.TryParse(Value, decValue) = True Then
                Return "Decimal"
            End If
        Catch ex As Exception

        End Try

        Return "String"
    End Function

    ''' <summary>
    ''' Like the other overload, but with no length or period guard before the date test, so more
    ''' short or dotted texts can be classed as Date. Groups is not read, so it does not change the
    ''' result.
    ''' </summary>
    Private Function ReturnMDXDatatype(Value As String, Groups As List(Of ColGroup)) As String
        Try
            Dim decValue As Decimal
            Dim dteValue As DateTime

            If DateTime.TryParse(Value, dteValue) = True Then
                Return "Date"
            End If

            If Decimal.TryParse(Value, decValue) = True Then
                Return "Decimal"
            End If
        Catch ex As Exception

        End Try

        Return "String"
    End Function

    ''' <summary>
    ''' Walks a column subtree for one leaf row group and writes RowGroupCount rows for each leaf
    ''' column group. Each row gets the column path, the row value, and the row group text in
    ''' RowGroupCol, and then its measures. RowValue and RowColLocation need at least RowGroupCount
    ''' entries.
    ''' </summary>
    Private Function AddRowsForGroupsSub(Table As DataTable, ColGroups As List(Of ColGroup), RowGroups As List(Of RowGroup), Value As List(Of String), ColLocation As List(Of Integer), RowValue As List(Of String), RowColLocation As List(Of Integer), RowGroupCount As Integer, RowGroup As String, RowGroupCol As Integer, Values() As CellData, CellColCount As Integer) As DataTable
        Dim ColGroupText As New List(Of String)

        For I As Integer = 0 To ColGroups.Count - 1
            If ColGroups(I).ColValues.Count > 0 Then
                ' Inner levels add their Group text (not Caption) to the path, and these entries
                ' stay in Value after the recursive call returns.
                Value.Add(ColGroups(I).Group)
                ColLocation.Add(Table.Columns(ColGroups(I).Name).Ordinal)

                AddRowsForGroupsSub(Table, ColGroups(I).ColValues, RowGroups, Value, ColLocation, RowValue, RowColLocation, RowGroupCount, RowGroup, RowGroupCol, Values, CellColCount)
            Else
                For N As Integer = 0 To RowGroupCount - 1
                    Dim Row As DataRow = Table.NewRow
                    Dim Col As Integer = Table.Columns(ColGroups(I).Name).Ordinal

                    For C = 0 To ColLocation.Count - 1
                        Row(ColLocation(C)) = Value(C)
                    Next

                    ' The row value and then RowGroup are written after the column path, so they
                    ' overwrite any path entry in the same column. RowGroup is written last of the
                    ' two.
                    Row(RowColLocation(N)) = RowValue(N)
                    Row(RowGroupCol) = RowGroup

                    ' Repeated leaf captions are checked only among the groups of this one call,
                    ' because ColGroupText is new on each call.
                    If ColGroupText.Contains(ColGroups(I).Caption) Then
                        Row(Col) = ColGroups(I).DisplayName
                        ColGroupText.Add(ColGroups(I).Caption)
                    Else
                        Row(Col) = ColGroups(I).Caption
                        ColGroupText.Add(ColGroups(I).Caption)
                    End If

                    Dim Cell As Integer = CellColCount

                    ' Measures fill the last CellColCount columns and move GlobalVars.Cell
                    ' forward, the same way as in AddRowsForGroups.
                    For C = 0 To CellColCount - 1
                        Dim CellData As Decimal = 0

                        If Values(GlobalVars.Cell).ValueLogical <> "" Then
                            CellData = Values(GlobalVars.Cell).ValueLogical
                        End If

                        Row(Table.Columns.Count - Cell) = CellData
                        Cell -= 1
                        GlobalVars.Cell += 1
                    Next

                    Table.Rows.Add(Row)
                Next
            End If
        Next

        Return Table
    End Function

#End Region
End Class
End Namespace
