' Flattens a hierarchical MDX query result into a DataTable. AddColumnGroups and AddRowGroups
' first add one String column for each distinct non-empty group Name found anywhere in the
' ColGroup and RowGroup trees. AddRowsForGroups then walks those trees depth first and writes one
' DataRow per leaf, copying ancestor labels into their columns and measure values into the last
' CellColCount columns. Measure values come from a flat CellData array read through the shared
' counter GlobalVars.Cell, which each row writer here advances, so the traversal order must match
' the cell order and the counter must be positioned before the first call. Lookup helpers find
' groups by normalized member ID, by caption or by depth, and small helpers parse query text,
' guess column types and build a diagnostic string when cell counts don't fit the shape. Option
' Compare Text makes every = and <> string comparison and Select Case here case-insensitive, while
' List.Contains and String.Replace stay case-sensitive.
Option Compare Text

Imports PELLANIA.DeepSea.SeeQueryResults

Partial Public Class ConnectionSchema

    ''' <summary>
    ''' Builds a single-line diagnostic text that sets the expected cell count beside the number of
    ''' CellData entries actually returned, plus one tuple count per axis. A missing QueryResult,
    ''' Result or CellData reports 0 cells, and missing Axes adds no axis text. Axes are numbered
    ''' from 1, so two axes with 3 and 4 tuples append " Axis 1 tuples=3; Axis 2 tuples=4;".
    ''' </summary>
    Private Function GetDeepSeeShapeDetails(QueryResult As MDXQueryResult, ColGroups As List(Of ColGroup), RowGroups As List(Of RowGroup), MeasureCount As Integer) As String
        Dim CellDataCount As Integer = 0
        If QueryResult IsNot Nothing AndAlso
           QueryResult.Result IsNot Nothing AndAlso
           QueryResult.Result.CellData IsNot Nothing Then
            CellDataCount = QueryResult.Result.CellData.Length
        End If

        Dim AxisDetails As String = ""
        If QueryResult IsNot Nothing AndAlso
           QueryResult.Result IsNot Nothing AndAlso
           QueryResult.Result.Axes IsNot Nothing Then
            For i As Integer = 0 To QueryResult.Result.Axes.Length - 1
                Dim TupleCount As Integer = 0
                If QueryResult.Result.Axes(i).Tuples IsNot Nothing Then
                    TupleCount = QueryResult.Result.Axes(i).Tuples.Length
                End If
                AxisDetails &= " Axis " & (i + 1) & " tuples=" & TupleCount & ";"
            Next
        End If

        Return "DeepSee shape details: " &
               "Row leaf groups=" & GetDeepSeeLeafRowCount(RowGroups) & "; " &
               "Column leaf groups=" & GetDeepSeeLeafColCount(ColGroups) & "; " &
               "Measure columns=" & MeasureCount & "; " &
               "Expected cells=" & GetExpectedDeepSeeCellCount(ColGroups, RowGroups, MeasureCount) & "; " &
               "Actual CellData=" & CellDataCount & ";" &
               AxisDetails

    End Function

    ''' <summary>
    ''' True only when the query has no .MEMBERS reference (checked upper-cased) and has at least
    ''' one comma, which is the same test GetRowGroups uses to choose splitting on commas. A Nothing
    ''' Query throws on ToUpper.
    ''' </summary>
    Private Function CheckRowGroups(ByVal Query As String) As Boolean

        Dim temp As List(Of String) = New List(Of String)

        If Not Query.ToUpper.Contains(".MEMBERS") AndAlso Query.Contains(",") = True Then
            Return True
        End If

        Return False


    End Function

    ''' <summary>
    ''' Extracts level names from the query text. The text is upper-cased and split on commas, or
    ''' else on .MEMBERS, and from each piece containing a dot the text after the last dot is kept
    ''' with its brackets removed. For example, [Status].[Status].MEMBERS splits into
    ''' [STATUS].[STATUS] and an empty piece; the first yields STATUS, and the empty one has no dot
    ''' and is skipped. Results are always upper case.
    ''' </summary>
    Private Function GetRowGroups(ByVal Query As String) As List(Of String)

        Dim temp As List(Of String) = New List(Of String)

        Dim SplitArray As String()

        If Not Query.ToUpper.Contains(".MEMBERS") AndAlso Query.Contains(",") = True Then
            SplitArray = Split(Query.ToUpper, ",")
        Else
            SplitArray = Split(Query.ToUpper, ".MEMBERS")
        End If

        For i As Integer = 0 To SplitArray.Count - 1
            Dim SplitString As String = SplitArray(i) ' split Status

            Dim SplitArrary2 As String() = Split(SplitString, ".")
            If SplitArrary2.Count > 1 Then
                Dim TempString As String = SplitArrary2(SplitArrary2.Count - 1) ' split [Status

                TempString = TempString.Replace("[", "")
                temp.Add(TempString.Replace("]", "")) ' Status
            End If

        Next

        Return temp


    End Function

    ''' <summary>
    ''' Appends the Group value of each top-level entry, in list order, to RowValue and returns that
    ''' same list, so items already in the caller's list stay in front. Nested RowValues are not
    ''' visited, and both branches add the same value.
    ''' </summary>
    Private Function GetRowGroups(ByVal Table As DataTable, ByVal RowGroups As List(Of RowGroup), ByVal RowValue As List(Of String)) As List(Of String)

        For i As Integer = 0 To RowGroups.Count - 1

            If RowGroups(i).RowValues.Count > 0 Then

                RowValue.Add(RowGroups(i).Group)

            Else

                RowValue.Add(RowGroups(i).Group)

            End If

        Next

        Return RowValue


    End Function

    ''' <summary>
    ''' Appends, in order, the ordinal of the table column named by each top-level group's Name to
    ''' the caller's list and returns it. Every Name must already be a column (AddRowGroups adds
    ''' them), because a missing name makes the column lookup return Nothing and Ordinal then
    ''' throws.
    ''' </summary>
    Private Function GetRowGroupsCol(ByVal Table As DataTable, ByVal RowGroups As List(Of RowGroup), ByVal RowColLocation As List(Of Integer)) As List(Of Integer)

        For i As Integer = 0 To RowGroups.Count - 1

            If RowGroups(i).RowValues.Count > 0 Then

                RowColLocation.Add(Table.Columns(RowGroups(i).Name).Ordinal)

            Else

                RowColLocation.Add(Table.Columns(RowGroups(i).Name).Ordinal)

            End If

        Next

        Return RowColLocation


    End Function

    ''' <summary>
    ''' Returns RowGroups.Count when the list has any entries and the incoming Count when it is
    ''' empty. For example, three children give 3, and an empty list with Count 1 gives 1.
    ''' </summary>
    Private Function GetGroupCount(ByVal Table As DataTable, ByVal RowGroups As List(Of RowGroup), ByVal Count As Integer) As Integer
        For i As Integer = 0 To RowGroups.Count - 1

            If RowGroups(i).RowValues.Count > 0 Then

                Count = RowGroups.Count

            Else

                Count = RowGroups.Count

            End If
        Next
        Return Count

    End Function

    ''' <summary>
    ''' Writes one DataRow per leaf of the group trees and returns the same table. Three layouts are
    ''' handled: both row and column groups, rows only, and columns only. With neither, the
    ''' columns-only loop has nothing to visit and the table comes back unchanged. Each leaf row
    ''' takes CellColCount values from Values starting at GlobalVars.Cell, so Values must hold
    ''' enough entries past the counter for every row written, or indexing throws.
    ''' </summary>
    Private Function AddRowsForGroups(ByVal Table As DataTable, ByVal ColGroups As List(Of ColGroup), ByVal RowGroups As List(Of RowGroup), ByVal Values() As CellData, ByVal CellColCount As Integer) As DataTable

        If RowGroups.Count > 0 AndAlso ColGroups.Count > 0 Then
            ' Holds captions already used by earlier top-level row groups. A repeated Caption is
            ' shown as that group's DisplayName instead, so two siblings both captioned Other give
            ' Other and then the second one's DisplayName.
            Dim RowCaption As List(Of String) = New List(Of String)

            For i As Integer = 0 To RowGroups.Count - 1

                If RowGroups(i).RowValues.Count > 0 Then
                    Dim RowCaptions As List(Of String) = New List(Of String)
                    Dim RowColLocations As List(Of Integer) = New List(Of Integer)
                    Dim tempRowCount As Integer = GetGroupCount(Table, RowGroups(i).RowValues, 1)
                    If RowCaption.Contains(RowGroups(i).Caption) Then
                        RowCaptions.Add(RowGroups(i).DisplayName)
                        RowCaption.Add(RowGroups(i).Caption)
                    Else
                        RowCaptions.Add(RowGroups(i).Caption)
                        RowCaption.Add(RowGroups(i).Caption)
                    End If
                    ' Seeds the label and column-ordinal lists with this row group; the nested
                    ' writer extends them for its descendants.
                    RowColLocations.Add(Table.Columns(RowGroups(i).Name).Ordinal)
                    AddRowsForGroupsSubRowsAndGroups(Table, ColGroups, RowGroups(i).RowValues, New List(Of String), New List(Of Integer), Values, CellColCount, RowCaptions, RowColLocations)
                Else
                    ' ColCaptions is created per leaf row group, so DisplayName substitution for
                    ' repeated column captions only looks at columns written under this row.
                    Dim ColCaptions As List(Of String) = New List(Of String)
                    Dim RowCaptions As List(Of String) = New List(Of String)
                    Dim RowColLocations As List(Of Integer) = New List(Of Integer)
                    Dim tempCaption As String
                    If RowCaption.Contains(RowGroups(i).Caption) Then
                        RowCaptions.Add(RowGroups(i).DisplayName)
                        tempCaption = RowGroups(i).DisplayName
                        RowCaption.Add(RowGroups(i).Caption)
                    Else
                        RowCaptions.Add(RowGroups(i).Caption)
                        tempCaption = RowGroups(i).Caption
                        RowCaption.Add(RowGroups(i).Caption)
                    End If
                    RowColLocations.Add(Table.Columns(RowGroups(i).Name).Ordinal)
                    ' Every leaf row group is crossed with every column group, giving one row per
                    ' pair of row leaf and column leaf.
                    For j As Integer = 0 To ColGroups.Count - 1
                        Dim tempColCount As Integer = 1
                        ' A column group with children is handed to AddRowsForGroupsSub with this
                        ' row's caption and ordinal, and tempColCount of 1 makes that writer emit
                        ' one row per column leaf. The parent column cell shows the column group's
                        ' Group value, not its Caption.
                        If ColGroups(j).ColValues.Count > 0 Then
                            Dim ColCaptionsSub As List(Of String) = New List(Of String)
                            Dim ColCaptionLocationsSub As List(Of Integer) = New List(Of Integer)
                            ColCaptionsSub.Add(ColGroups(j).Group)
                            ColCaptionLocationsSub.Add(Table.Columns(ColGroups(j).Name).Ordinal)
                            AddRowsForGroupsSub(Table, ColGroups(j).ColValues, RowGroups, ColCaptionsSub, ColCaptionLocationsSub, RowCaptions, RowColLocations, tempColCount, tempCaption, Table.Columns(RowGroups(i).Name).Ordinal, Values, CellColCount)
                        Else
                            For d As Integer = 0 To tempColCount - 1

                                Dim nRow As DataRow = Table.NewRow()
                                Dim tempName As String = ColGroups(j).Name
                                ' A column group with an empty Name is written to a column
                                ' literally named null. That column must exist in the table,
                                ' because AddColumnGroups skips empty names and a missing column
                                ' makes Ordinal throw.
                                If tempName = "" Then
                                    tempName = "null"
                                End If
                                Dim ColLoc As Integer = Table.Columns(tempName).Ordinal
                                If ColCaptions.Contains(ColGroups(j).Caption) Then
                                    nRow.Item(ColLoc) = ColGroups(j).DisplayName
                                    ColCaptions.Add(ColGroups(j).Caption)
                                Else
                                    nRow.Item(ColLoc) = ColGroups(j).Caption
                                    ColCaptions.Add(ColGroups(j).Caption)
                                End If
                                ' d is always 0 here, so the single row label goes to the single
                                ' seeded ordinal.
                                nRow.Item(RowColLocations(d)) = RowCaptions(d)


                                ' Measures fill the last CellColCount columns from left to right.
                                ' With 10 columns and CellColCount 3, ColCountTemp runs 3, 2, 1
                                ' and writes indexes 7, 8 and 9.
                                Dim ColCountTemp As Integer = CellColCount

                                For k As Integer = 0 To CellColCount - 1

                                    Dim tempDecimal As Decimal = 0

                                    ' An empty ValueLogical becomes 0; any other text goes through
                                    ' CDec, which throws if it is not a number. Each measure
                                    ' consumes one cell, so the shared counter must advance in
                                    ' exactly the order the cells were returned.
                                    If Values(GlobalVars.Cell).ValueLogical <> "" Then
                                        tempDecimal = CDec(Values(GlobalVars.Cell).ValueLogical)
                                    End If

                                    nRow.Item(Table.Columns.Count - ColCountTemp) = tempDecimal

                                    ColCountTemp = ColCountTemp - 1

                                    GlobalVars.Cell += 1

                                Next

                                Table.Rows.Add(nRow)

                            Next

                        End If

                    Next
                End If
            Next
        Else
            ' In the rows-only layout, branch row groups go to the recursive rows-only writer, and
            ' each leaf row group becomes one row holding only its own label and measures.
            If RowGroups.Count > 0 Then
                Dim RowCaption As List(Of String) = New List(Of String)
                For i As Integer = 0 To RowGroups.Count - 1
                    If RowGroups(i).RowValues.Count > 0 Then
                        Dim RowCaptions As List(Of String) = New List(Of String)
                        Dim RowColLocations As List(Of Integer) = New List(Of Integer)
                        If RowCaption.Contains(RowGroups(i).Caption) Then
                            RowCaptions.Add(RowGroups(i).DisplayName)
                            RowCaption.Add(RowGroups(i).Caption)
                        Else
                            RowCaptions.Add(RowGroups(i).Caption)
                            RowCaption.Add(RowGroups(i).Caption)
                        End If
                        RowColLocations.Add(Table.Columns(RowGroups(i).Name).Ordinal)
                        AddRowsForGroupsSubRowsOnly(Table, ColGroups, RowGroups(i).RowValues, RowCaptions, RowColLocations, Values, CellColCount)
                    Else
                        Dim nRow As DataRow = Table.NewRow()
                        Dim ColLocI As Integer = Table.Columns(RowGroups(i).Name).Ordinal
                        If RowCaption.Contains(RowGroups(i).Caption) Then
                            nRow.Item(ColLocI) = RowGroups(i).DisplayName
                            RowCaption.Add(RowGroups(i).Caption)
                        Else
                            nRow.Item(ColLocI) = RowGroups(i).Caption
                            RowCaption.Add(RowGroups(i).Caption)
                        End If
                        Dim ColCountTemp As Integer = CellColCount
                        For k As Integer = 0 To CellColCount - 1
                            Dim tempDecimal As Decimal = 0
                            If Values(GlobalVars.Cell).ValueLogical <> "" Then
                                tempDecimal = CDec(Values(GlobalVars.Cell).ValueLogical)
                            End If
                            nRow.Item(Table.Columns.Count - ColCountTemp) = tempDecimal
                            ColCountTemp = ColCountTemp - 1
                            GlobalVars.Cell += 1
                        Next
                        Table.Rows.Add(nRow)
                    End If
                Next
            Else
                ' The columns-only layout mirrors the rows-only one over the column tree. The
                ' empty-Name fallback to the null column applies here only to leaf column groups.
                Dim ColCaption As List(Of String) = New List(Of String)
                For j As Integer = 0 To ColGroups.Count - 1
                    If ColGroups(j).ColValues.Count > 0 Then
                        Dim ColCaptions As List(Of String) = New List(Of String)
                        Dim ColLocatins As List(Of Integer) = New List(Of Integer)
                        If ColCaption.Contains(ColGroups(j).Caption) Then
                            ColCaptions.Add(ColGroups(j).DisplayName)
                            ColCaption.Add(ColGroups(j).Caption)
                        Else
                            ColCaptions.Add(ColGroups(j).Caption)
                            ColCaption.Add(ColGroups(j).Caption)
                        End If
                        ColLocatins.Add(Table.Columns(ColGroups(j).Name).Ordinal)
                        AddRowsForGroupsSubColumnsOnly(Table, ColGroups(j).ColValues, RowGroups, ColCaptions, ColLocatins, Values, CellColCount)
                    Else
                        Dim nRow As DataRow = Table.NewRow()

                        Dim tempName As String = ColGroups(j).Name
                        If tempName = "" Then
                            tempName = "null"
                        End If
                        Dim ColLoc As Integer = Table.Columns(tempName).Ordinal
                        If ColCaption.Contains(ColGroups(j).Caption) Then
                            nRow.Item(ColLoc) = ColGroups(j).DisplayName
                            ColCaption.Add(ColGroups(j).Caption)
                        Else
                            nRow.Item(ColLoc) = ColGroups(j).Caption
                            ColCaption.Add(ColGroups(j).Caption)
                        End If


                        Dim ColCountTemp As Integer = CellColCount


                        For k As Integer = 0 To CellColCount - 1

                            Dim tempDecimal As Decimal = 0

                            If Values(GlobalVars.Cell).ValueLogical <> "" Then
                                tempDecimal = CDec(Values(GlobalVars.Cell).ValueLogical)
                            End If

                            nRow.Item(Table.Columns.Count - ColCountTemp) = tempDecimal

                            ColCountTemp = ColCountTemp - 1

                            GlobalVars.Cell += 1

                        Next


                        Table.Rows.Add(nRow)
                    End If
                Next
                Return Table
            End If
        End If

        Return Table

    End Function

    ''' <summary>
    ''' Recursive writer for the columns-only layout. Value and ColLocation are parallel lists of
    ''' labels and column ordinals. A branch appends its label (DisplayName when its Caption already
    ''' appeared among earlier branches at this level) and its ordinal before recursing. A leaf row
    ''' copies every pair from the lists before writing its own Caption and measures. If two pairs
    ''' share an ordinal, the later label overwrites the earlier one in the row.
    ''' </summary>
    Private Function AddRowsForGroupsSubColumnsOnly(ByVal Table As DataTable, ByVal ColGroups As List(Of ColGroup), ByVal RowGroups As List(Of RowGroup), ByVal Value As List(Of String), ByVal ColLocation As List(Of Integer), ByVal Values() As CellData, ByVal CellColCount As Integer) As DataTable

        Dim ColCaptions As List(Of String) = New List(Of String)
        For i As Integer = 0 To ColGroups.Count - 1
            If ColGroups(i).ColValues.Count > 0 Then
                If ColCaptions.Contains(ColGroups(i).Caption) Then
                    Value.Add(ColGroups(i).DisplayName)
                    ColCaptions.Add(ColGroups(i).Caption)
                Else
                    Value.Add(ColGroups(i).Caption)
                    ColCaptions.Add(ColGroups(i).Caption)
                End If
                ColLocation.Add(Table.Columns(ColGroups(i).Name).Ordinal)
                AddRowsForGroupsSubColumnsOnly(Table, ColGroups(i).ColValues, RowGroups, Value, ColLocation, Values, CellColCount)
            Else

                Dim nRow As DataRow = Table.NewRow()
                Dim ColLoc As Integer = Table.Columns(ColGroups(i).Name).Ordinal
                Dim ColCountTemp As Integer
                For j As Integer = 0 To ColLocation.Count - 1
                    nRow.Item(ColLocation(j)) = Value(j)
                Next

                ' Leaf cells always use Caption here; only branch labels get the DisplayName
                ' substitution.
                nRow.Item(ColLoc) = ColGroups(i).Caption

                ColCountTemp = CellColCount


                For k As Integer = 0 To CellColCount - 1

                    Dim tempDecimal As Decimal = 0

                    If Values(GlobalVars.Cell).ValueLogical <> "" Then
                        tempDecimal = CDec(Values(GlobalVars.Cell).ValueLogical)
                    End If

                    nRow.Item(Table.Columns.Count - ColCountTemp) = tempDecimal

                    ColCountTemp = ColCountTemp - 1

                    GlobalVars.Cell += 1

                Next

                Table.Rows.Add(nRow)

            End If
        Next
        Return Table

    End Function

    ''' <summary>
    ''' Recursive, depth-first writer for the rows-only layout. Value and ColLocation act as a stack
    ''' of ancestor labels and their column ordinals: each branch pushes its label and ordinal,
    ''' recurses, then pops both, so siblings start from the same ancestor path. A leaf row copies
    ''' the whole path, then its own label, then CellColCount measures.
    ''' </summary>
    Private Function AddRowsForGroupsSubRowsOnly(ByVal Table As DataTable, ByVal ColGroups As List(Of ColGroup), ByVal RowGroups As List(Of RowGroup), ByVal Value As List(Of String), ByVal ColLocation As List(Of Integer), ByVal Values() As CellData, ByVal CellColCount As Integer) As DataTable


        ' Holds leaf captions seen at this level of this call. A repeated leaf Caption is written
        ' as DisplayName, so leaves A and A under one parent give A and then the second one's
        ' DisplayName.
        Dim RowCaption As List(Of String) = New List(Of String)

        For i As Integer = 0 To RowGroups.Count - 1

            If RowGroups(i).RowValues.Count > 0 Then
                ' Value.Contains checks the current ancestor path, not earlier siblings, so a
                ' branch whose Caption equals an ancestor's label is pushed under its DisplayName
                ' instead.
                If Value.Contains(RowGroups(i).Caption) Then
                    Value.Add(RowGroups(i).DisplayName)
                Else
                    Value.Add(RowGroups(i).Caption)
                End If
                ColLocation.Add(Table.Columns(RowGroups(i).Name).Ordinal)
                AddRowsForGroupsSubRowsOnly(Table, ColGroups, RowGroups(i).RowValues, Value, ColLocation, Values, CellColCount)
                ' Popping after the recursive call keeps the two lists the same length and back at
                ' this level's depth. Without it, later siblings would inherit labels from the
                ' branch just finished.
                Value.RemoveAt(Value.Count - 1)
                ColLocation.RemoveAt(ColLocation.Count - 1)
            Else
                Dim nRow As DataRow = Table.NewRow()
                Dim ColLoc As Integer = Table.Columns(RowGroups(i).Name).Ordinal
                Dim ColCountTemp As Integer
                For j As Integer = 0 To ColLocation.Count - 1
                    nRow.Item(ColLocation(j)) = Value(j)
                Next

                If RowCaption.Contains(RowGroups(i).Caption) Then
                    nRow.Item(ColLoc) = RowGroups(i).DisplayName
                    RowCaption.Add(RowGroups(i).Caption)
                Else
                    nRow.Item(ColLoc) = RowGroups(i).Caption
                    RowCaption.Add(RowGroups(i).Caption)
                End If

                ColCountTemp = CellColCount


                ' With CellColCount 2 and GlobalVars.Cell at 0, three leaves visited in order
                ' receive cells 0 and 1, then 2 and 3, then 4 and 5.
                For k As Integer = 0 To CellColCount - 1

                    Dim tempDecimal As Decimal = 0

                    If Values(GlobalVars.Cell).ValueLogical <> "" Then
                        tempDecimal = CDec(Values(GlobalVars.Cell).ValueLogical)
                    End If

                    nRow.Item(Table.Columns.Count - ColCountTemp) = tempDecimal

                    ColCountTemp = ColCountTemp - 1

                    GlobalVars.Cell += 1

                Next

                Table.Rows.Add(nRow)

            End If
        Next
        Return Table

    End Function

    ''' <summary>
    ''' Returns the levelName of the first MemberInfo whose normalized _ID matches the value, or an
    ''' empty string if none does. Both sides are upper-cased and stripped of their prefix, so _ID
    ''' memberinfo_12 and value Member_12 both reduce to 12 and match. Replace removes every
    ''' occurrence of the prefix, not only a leading one.
    ''' </summary>
    Private Function GetGroupName(ByVal MemberInf() As MemberInfo, ByVal Value As String) As String


        For i As Integer = 0 To MemberInf.Count - 1

            If (MemberInf(i)._ID.ToUpper.Replace("MEMBERINFO_", "") = Value.ToUpper.Replace("MEMBER_", "")) Then


                Return MemberInf(i).levelName

            End If

        Next

        Return ""

    End Function

    ''' <summary>
    ''' Finds a column group by member ID at an exact depth, descending through ColValues: level 0
    ''' searches Groups itself, and level 2 searches grandchildren. Each list is scanned from last
    ''' to first and the first hit is returned, so with repeated IDs the latest-added group wins.
    ''' IDs are compared after stripping MEMBERINFO_ and MEMBER_, as in GetGroupName. A negative
    ''' CurrentOuterLevel, passed down unchanged, makes the target-depth search return Nothing, and
    ''' a negative level behaves like 0.
    ''' </summary>
    Private Function ReturnGroup(ByVal Groups As List(Of ColGroup), ByVal GroupID As String, ByVal level As Integer, Optional ByVal CurrentOuterLevel As Integer = 0) As ColGroup

        Dim TempGroup As ColGroup = Nothing

        If level > 0 Then

            For k As Integer = Groups.Count - 1 To 0 Step -1

                TempGroup = ReturnGroup(Groups(k).ColValues, GroupID, level - 1, CurrentOuterLevel)
                If TempGroup IsNot Nothing Then
                    Return TempGroup
                End If

            Next
        Else

            If CurrentOuterLevel < 0 Then
                Return Nothing
            End If

            For k As Integer = Groups.Count - 1 To 0 Step -1
                If Groups(k)._ID.ToUpper.Replace("MEMBERINFO_", "") = GroupID.ToUpper.Replace("MEMBER_", "") Then
                    Return Groups(k)
                End If

            Next

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' True only when a group in this flat list has the same normalized ID and the same Index;
    ''' nested RowValues are not searched.
    ''' </summary>
    Private Function RowGroupExists(ByVal Groups As List(Of RowGroup), ByVal Group As String, ByVal Index As Integer) As Boolean

        For i As Integer = 0 To Groups.Count - 1
            If Groups(i)._ID.ToUpper.Replace("MEMBERINFO_", "") = Group.ToUpper.Replace("MEMBER_", "") Then
                If Groups(i).Index = Index Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Matches on _ID alone, compared as-is without prefix stripping and case-insensitively under
    ''' Option Compare Text. Only the flat list is scanned; nested ColValues are not searched.
    ''' </summary>
    Private Function GroupExists(ByVal Groups As List(Of ColGroup), ByVal Group As String, ByVal Index As Integer) As Boolean

        For i As Integer = 0 To Groups.Count - 1
            If Groups(i)._ID = Group Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Row-tree counterpart of ReturnGroup. It descends level steps through RowValues, scans each
    ''' list from last to first and compares normalized IDs. It returns Nothing when a negative
    ''' CurrentOuterLevel reaches the target depth or when nothing matches.
    ''' </summary>
    Private Function ReturnRowGroup(ByVal Groups As List(Of RowGroup), ByVal GroupID As String, ByVal level As Integer, Optional ByVal CurrentOuterLevel As Integer = 0) As RowGroup

        Dim TempGroup As RowGroup = Nothing

        If level > 0 Then

            For k As Integer = Groups.Count - 1 To 0 Step -1

                TempGroup = ReturnRowGroup(Groups(k).RowValues, GroupID, level - 1, CurrentOuterLevel)
                If TempGroup IsNot Nothing Then
                    Return TempGroup
                End If

            Next
        Else

            If CurrentOuterLevel < 0 Then
                Return Nothing
            End If

            For k As Integer = Groups.Count - 1 To 0 Step -1
                If Groups(k)._ID.ToUpper.Replace("MEMBERINFO_", "") = GroupID.ToUpper.Replace("MEMBER_", "") Then
                    Return Groups(k)
                End If

            Next

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Flat lookup by exact _ID, case-insensitive under Option Compare Text and without prefix
    ''' stripping. It scans from the end, so the last matching group is returned.
    ''' </summary>
    Private Function ReturnRowGroupByID(ByVal Groups As List(Of RowGroup), ByVal Group As String) As RowGroup


        For k As Integer = Groups.Count - 1 To 0 Step -1
            If Groups(k)._ID = Group Then
                Return Groups(k)
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Finds a row group by Caption at exactly level steps below Groups, scanning each list from
    ''' last to first. A caption that exists only at another depth is not found.
    ''' </summary>
    Private Function ReturnRowGroupByCaption(ByVal Groups As List(Of RowGroup), ByVal Group As String, ByVal level As Integer, Optional ByVal CurrentOuterLevel As Integer = 0) As RowGroup

        Dim TempGroup As RowGroup = Nothing

        If level > 0 Then

            For k As Integer = Groups.Count - 1 To 0 Step -1

                TempGroup = ReturnRowGroupByCaption(Groups(k).RowValues, Group, level - 1)
                If TempGroup IsNot Nothing Then
                    Return TempGroup
                End If

            Next
        Else

            For k As Integer = Groups.Count - 1 To 0 Step -1
                If Groups(k).Caption = Group Then
                    Return Groups(k)
                End If

            Next

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Adds a String column for every distinct non-empty Name in the column tree, visiting parents
    ''' before their children, so column order follows first appearance in a depth-first walk. Names
    ''' already present as columns are left alone whatever their type, and the same table is
    ''' returned.
    ''' </summary>
    Private Function AddColumnGroups(ByVal Table As DataTable, ByVal Groups As List(Of ColGroup)) As DataTable

        For i As Integer = 0 To Groups.Count - 1

            If Table.Columns(Groups(i).Name) Is Nothing AndAlso Groups(i).Name <> "" Then
                Table.Columns.Add(Groups(i).Name, GetType(String))
            End If
            If Groups(i).ColValues.Count > 0 Then
                Table = AddColumnGroups(Table, Groups(i).ColValues)
            End If

        Next

        Return Table

    End Function

    ''' <summary>
    ''' Works like AddColumnGroups over the row tree; a name shared by a row group and a column
    ''' group maps to one column.
    ''' </summary>
    Private Function AddRowGroups(ByVal Table As DataTable, ByVal Groups As List(Of RowGroup)) As DataTable

        For i As Integer = 0 To Groups.Count - 1

            If Table.Columns(Groups(i).Name) Is Nothing AndAlso Groups(i).Name <> "" Then
                Table.Columns.Add(Groups(i).Name, GetType(String))
            End If
            If Groups(i).RowValues.Count > 0 Then
                Table = AddRowGroups(Table, Groups(i).RowValues)
            End If

        Next

        Return Table

    End Function

    ''' <summary>
    ''' Maps a type label from ReturnMDXDatatype to a column type. Option Compare Text lets DATE or
    ''' decimal match as well, and any other label, including Nothing, falls through to String.
    ''' </summary>
    Private Function ReturnColumnType(ByVal Value As String) As System.Type
        Try


            Select Case Value
                Case "Date"

                    Return GetType(DateTime)

                Case "Decimal"

                    Return GetType(Decimal)

                Case Else

                    Return GetType(String)

            End Select
        Catch ex As Exception

        End Try

        Return GetType(String)


    End Function

    ''' <summary>
    ''' Guesses a data type label from a text value. Date is tried first, but only for text longer
    ''' than five characters without a dot, so 12.5 skips the date test and is reported as Decimal.
    ''' 12345 is too short for the date test and is also Decimal, and Status is String. Parsing uses
    ''' the current culture. A Nothing value throws on Length, is caught, and gives String.
    ''' </summary>
    Private Function ReturnMDXDatatype(ByVal Value As String) As String

        Try

            Dim tempDecimal As Decimal

            Dim tempDateTime As DateTime

            If Value.Length > 5 AndAlso Not Value.Contains(".") AndAlso DateTime.TryParse(Value, tempDateTime) Then
                Return "Date"
            End If

            If Decimal.TryParse(Value, tempDecimal) Then
                Return "Decimal"
            End If
        Catch ex As Exception

        End Try

        Return "String"


    End Function

    ''' <summary>
    ''' Looser variant in which any text DateTime.TryParse accepts is Date, with no length or dot
    ''' guard, and Decimal is tried only after that. A Nothing value fails both TryParse calls and
    ''' gives String.
    ''' </summary>
    Private Function ReturnMDXDatatype(ByVal Value As String, ByVal Groups As List(Of ColGroup)) As String

        Try

            Dim tempDateTime As DateTime
            If DateTime.TryParse(Value, tempDateTime) Then
                Return "Date"
            End If

            Dim tempDecimal As Decimal
            If Decimal.TryParse(Value, tempDecimal) Then
                Return "Decimal"
            End If

        Catch ex As Exception

        End Try

        Return "String"

    End Function

    ''' <summary>
    ''' Recursive writer for the column groups under one leaf row group. A branch column pushes its
    ''' Group value and column ordinal onto Value and ColLocation before recursing. A leaf writes
    ''' RowGroupCount rows, each holding all pushed column labels, the k-th RowValue at
    ''' RowColLocation(k), RowGroup at RowGroupCol, the leaf column label and CellColCount measures.
    ''' RowValue and RowColLocation need at least RowGroupCount entries.
    ''' </summary>
    Private Function AddRowsForGroupsSub(ByVal Table As DataTable, ByVal ColGroups As List(Of ColGroup), ByVal RowGroups As List(Of RowGroup), ByVal Value As List(Of String), ByVal ColLocation As List(Of Integer), ByVal RowValue As List(Of String), ByVal RowColLocation As List(Of Integer), ByVal RowGroupCount As Integer, ByVal RowGroup As String, ByVal RowGroupCol As Integer, ByVal Values() As CellData, ByVal CellColCount As Integer) As DataTable
        Dim RowTypes As List(Of String) = New List(Of String)

        For i As Integer = 0 To ColGroups.Count - 1
            If ColGroups(i).ColValues.Count > 0 Then
                Value.Add(ColGroups(i).Group)
                ColLocation.Add(Table.Columns(ColGroups(i).Name).Ordinal)
                AddRowsForGroupsSub(Table, ColGroups(i).ColValues, RowGroups, Value, ColLocation, RowValue, RowColLocation, RowGroupCount, RowGroup, RowGroupCol, Values, CellColCount)
            Else
                For k As Integer = 0 To RowGroupCount - 1

                    Dim nRow As DataRow = Table.NewRow()
                    Dim ColLoc As Integer = Table.Columns(ColGroups(i).Name).Ordinal
                    For j As Integer = 0 To ColLocation.Count - 1
                        nRow.Item(ColLocation(j)) = Value(j)
                    Next


                    nRow.Item(RowColLocation(k)) = RowValue(k)
                    nRow.Item(RowGroupCol) = RowGroup


                    ' RowTypes spans the whole call, including the k loop. With RowGroupCount
                    ' above 1, the same leaf is written under its Caption in the first row and its
                    ' DisplayName in the rest; AddRowsForGroups passes 1, giving one row per leaf.
                    If RowTypes.Contains(ColGroups(i).Caption) Then
                        nRow.Item(ColLoc) = ColGroups(i).DisplayName
                        RowTypes.Add(ColGroups(i).Caption)
                    Else
                        nRow.Item(ColLoc) = ColGroups(i).Caption
                        RowTypes.Add(ColGroups(i).Caption)
                    End If


                    Dim ColCountTemp As Integer = CellColCount


                    For m As Integer = 0 To CellColCount - 1

                        Dim tempDecimal As Decimal = 0

                        If Values(GlobalVars.Cell).ValueLogical <> "" Then
                            tempDecimal = CDec(Values(GlobalVars.Cell).ValueLogical)
                        End If

                        ' Uses the same measure layout as AddRowsForGroups: the last CellColCount
                        ' columns, each fed the next cell from GlobalVars.Cell.
                        nRow.Item(Table.Columns.Count - ColCountTemp) = tempDecimal

                        ColCountTemp = ColCountTemp - 1

                        GlobalVars.Cell += 1

                    Next


                    Table.Rows.Add(nRow)

                Next
            End If
        Next
        Return Table

    End Function

End Class
