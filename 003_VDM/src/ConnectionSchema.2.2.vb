' Turns a multidimensional query result, made of axes of tuples whose members are described by
' per-tuple member info, into a DataTable. PopulateDeepSeeTable reads the first axis into a tree
' of column groups plus a list of measure names, and every later axis into one shared tree of row
' groups. It then builds the table schema from those trees, checks that the number of returned
' cells equals leaf rows × leaf columns × measures, fills and retypes the table, and stores both
' group trees on the named connection. With Option Compare Text, every = and <> on strings in this
' file ignores case, so "measures" matches "Measures"; List.Contains is not affected.
Option Compare Text

Imports VDM.DeepSea.SeeQueryResults
Imports VDM.DeepSea

Partial Public Class ConnectionSchema

#Region "API Connection"

    ''' <summary>
    ''' The result needs at least three AxesInfo entries, because indexes 1 and 2 are read. If
    ''' AxesInfo is Nothing, the method logs and returns an empty table without touching the
    ''' connection's group lists. Any exception is logged and rethrown. The column groups, row
    ''' groups and measures built here must agree with what AddRowsForGroups consumes, because the
    ''' cell count check below is the only guard that the flat CellData array lines up with the
    ''' table layout.
    ''' </summary>
    Private Function PopulateDeepSeeTable(QueryResult As SeeQueryResults.MDXQueryResult, RawData As String) As DataTable
        Try
            ' Shared global state, reset to 0 at the start of every call.
            GlobalVars.Cell = 0
            Dim MyTable As DataTable = New DataTable
            ' The connection registered under m_ConnectionName is used as the log target and, once
            ' the table is built, receives the row and column group trees.
            Dim MyConnection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(m_ConnectionName)
            Dim MyParameters As List(Of SeeDataItem) = New List(Of SeeDataItem)
            Dim ColGroups As New List(Of ColGroup)
            Dim RowGroups As New List(Of RowGroup)
            Dim Measures As New List(Of String)


            'Check if Row Groups are in tuples or in the rows and measures in columns
            Dim CheckMemberInfo As Boolean
            'Get the names of the row fields returned and their index 

            If QueryResult.AxesInfo Is Nothing Then
                ' The raw response is logged as a second entry, so the malformed payload can be
                ' inspected next to the error.
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "API returned nothing for Axis", False, "", "Error", 33353, MyConnection, Nothing)
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, RawData, False, "", "Error", 33354, MyConnection, Nothing)
                ' The table is empty here, with no columns.
                Return MyTable
            End If

            'Check if there are no columns and no measures in the result set:
            CheckMemberInfo = CheckRowGroups(QueryResult.AxesInfo(2).Text)

            ' The row level names come from axis 1 in tuple mode and from axis 2 otherwise. They
            ' are only used to name row groups whose member has no member info: Groupings(0) names
            ' a top group and Groupings(LevelNo) names a sub group, so the list must have an entry
            ' for every such level.
            Dim Groupings As List(Of String)
            If CheckMemberInfo Then
                Groupings = GetRowGroups(QueryResult.AxesInfo(1).Text)
            Else
                Groupings = GetRowGroups(QueryResult.AxesInfo(2).Text)
            End If


            ' The first axis in Result.Axes is read as the column axis. strAxe is set to "Row"
            ' after each pass, so every later axis is read as rows and adds to the same RowGroups
            ' list.
            Dim strAxe As String = "Column"
            For Each MyAxis In QueryResult.Result.Axes

                'First go through the column headers for a Column Dimension 
                'Results from tuples: This assumes that a column dimension hierarchy will not be split between tuples on the x axis 
                'In other words if there are two measures and 10 rows per tuple and 10 tuples there will be 20 Columns and 100 Rows 
                If strAxe = "Column" Then
                    ' The column loop never advances Index, so every column group is created and
                    ' looked up with Index 0.
                    Dim Index As Integer = 0
                    For Each Tuple In MyAxis.Tuples
                        'For each Tuple 

                        For j As Integer = Tuple.Members.Count - 1 To 0 Step -1
                            ' Members are walked from last to first, and the last member is the
                            ' top of the hierarchy. For a tuple of 3 members, j = 2 is the top
                            ' group, j = 1 gets LevelNo 1 with its parent Members(2) sought at
                            ' level 0, and j = 0 gets LevelNo 2 with its parent Members(1) sought
                            ' at level 1. Because j descends, a parent is always handled before
                            ' its child.
                            If j = Tuple.Members.Count - 1 Then
                                ' The lookup matches on the member's _ID within this tuple's own
                                ' member info list, and it can return Nothing.
                                Dim MemberInfo As SeeQueryResults.MemberInfo = GetMemberInfoByID(Tuple.MemberInfo, Tuple.Members(j)._ID)

                                ' A column member without a MemberInfo entry is still added as a
                                ' column group, keyed the same way but without an MKey.
                                If MemberInfo Is Nothing OrElse MemberInfo.levelName <> "" Then
                                    Dim Member As Member = Tuple.Members(j)

                                    ' A column key joins the display name and the id with no
                                    ' separator, so Name "North" with _ID "12" gives "North12".
                                    ' The same key is rebuilt from the parent member when children
                                    ' are attached below.
                                    Dim ID As String = Member.Name & Member._ID
                                    ' Tuples that share a top member would otherwise create that
                                    ' column group again. Only the first tuple creates it.
                                    If Not GroupExists(ColGroups, ID, Index) Then
                                        Dim NewColGroup As New ColGroup
                                        NewColGroup._ID = Member.Name & Member._ID
                                        NewColGroup.Index = Index
                                        NewColGroup.DisplayName = Member.Name
                                        NewColGroup.Caption = Member.Name
                                        NewColGroup.Group = ID
                                        NewColGroup.ColValues = New List(Of ColGroup)

                                        ' MKey stays unset when there is no member info, which is
                                        ' the only difference from the dimension branch below.
                                        If MemberInfo IsNot Nothing Then NewColGroup.MKey = MemberInfo.memberKey
                                        'Name = HieararchyCaption
                                        NewColGroup.Name = GetGroupName(Tuple.MemberInfo, Member._ID)
                                        ColGroups.Add(NewColGroup)
                                    End If
                                Else 'Measure


                                    ' Measures keep the order in which they are first seen, and
                                    ' that order becomes the order of the measure columns added to
                                    ' the table.
                                    If MemberInfo.dimName = "Measures" OrElse MemberInfo.dimName = "" Then 'Added check for dimName = "" because some cubes return measures without treating them as measures 
                                        'Measure
                                        If Not Measures.Contains(MemberInfo.text) Then
                                            Measures.Add(MemberInfo.text)
                                        End If
                                    Else ' Column Dimension As a Tuple 
                                        ' This is a dimension member with no level name. It
                                        ' becomes a top column group exactly like a level member,
                                        ' and MKey is always set here because member info exists.
                                        Dim Member As Member = Tuple.Members(j)

                                        Dim ID As String = Member.Name & Member._ID
                                        If Not GroupExists(ColGroups, ID, Index) Then
                                            Dim NewColGroup As New ColGroup
                                            NewColGroup._ID = Member.Name & Member._ID
                                            NewColGroup.Index = Index
                                            NewColGroup.DisplayName = Member.Name
                                            NewColGroup.Caption = Member.Name
                                            NewColGroup.Group = ID
                                            NewColGroup.ColValues = New List(Of ColGroup)

                                            NewColGroup.MKey = MemberInfo.memberKey
                                            NewColGroup.Name = GetGroupName(Tuple.MemberInfo, Member._ID)
                                            ColGroups.Add(NewColGroup)
                                        End If
                                    End If


                                End If

                            Else 'build sub levelgroups/measures for the columns

                                ' On the column axis, a lower member with no member info is
                                ' skipped outright, whereas the row axis below still creates a
                                ' group for it.
                                Dim MemberInfo As SeeQueryResults.MemberInfo = GetMemberInfoByID(Tuple.MemberInfo, Tuple.Members(j)._ID)
                                If MemberInfo Is Nothing Then Continue For
                                If MemberInfo.levelName <> "" Then
                                    ' LevelNo is the member's depth below the top member of the
                                    ' tuple: 0 is the top member and each step toward index 0 adds
                                    ' 1.
                                    Dim LevelNo As Integer = Tuple.Members.Count - 1 - j
                                    'Are we looking for a group by name or caption???
                                    'If we cant find member info by name we will need to use name but it wont use the dimension in its id.
                                    Dim RawMember As Member = Tuple.Members(j)
                                    ' The parent is the member next in the array. It was handled
                                    ' earlier in this same descending loop, so it is already in
                                    ' the tree.
                                    Dim HigherMember As Member = Tuple.Members(j + 1)
                                    Dim HierarchInfo As MemberInfo = GetMemberInfoByID(Tuple.MemberInfo, HigherMember._ID)

                                    'code added 20/02/24.(for probelm when column field is using Hierarchy Level).
                                    Dim IDPGroup As String = HigherMember.Name & HigherMember._ID

                                    ' The parent is looked up by the same Name & _ID key used when
                                    ' it was added, at level LevelNo - 1. When no parent comes
                                    ' back, this member is dropped from the column tree.
                                    Dim GroupForAdding As ColGroup = ReturnGroup(ColGroups, IDPGroup, LevelNo - 1, ColGroups.Count - 1)

                                    If GroupForAdding IsNot Nothing Then
                                        Dim ID As String = RawMember.Name & RawMember._ID

                                        ' The duplicate check is limited to the parent's own
                                        ' children, so one member can appear under several
                                        ' parents.
                                        If ReturnGroup(GroupForAdding.ColValues, ID, 0, GroupForAdding.ColValues.Count - 1) Is Nothing Then
                                            'Add it: Pass members member info?
                                            Dim NewColGroup As New ColGroup
                                            NewColGroup._ID = RawMember.Name & RawMember._ID
                                            NewColGroup.Index = Index
                                            NewColGroup.DisplayName = RawMember.Name
                                            NewColGroup.Caption = RawMember.Name
                                            NewColGroup.Group = ID
                                            NewColGroup.ColValues = New List(Of ColGroup)
                                            NewColGroup.Name = GetGroupName(Tuple.MemberInfo, RawMember._ID)
                                            NewColGroup.MKey = MemberInfo.memberKey
                                            GroupForAdding.ColValues.Add(NewColGroup)
                                        End If
                                    End If
                                ElseIf MemberInfo.dimName <> "Measures" AndAlso MemberInfo.dimName <> "" Then

                                    'Column Dimension As a Tuple 

                                    Dim LevelNo As Integer = Tuple.Members.Count - 1 - j
                                    'Are we looking for a group by name or caption???
                                    'If we cant find member info by name we will need to use name but it wont use the dimension in its id.
                                    Dim RawMember As Member = Tuple.Members(j)
                                    Dim HigherMember As Member = Tuple.Members(j + 1)
                                    Dim HierarchInfo As MemberInfo = GetMemberInfoByID(Tuple.MemberInfo, HigherMember._ID)

                                    'code added 20/02/24.(for probelm when column field is using Hierarchy Level).
                                    Dim IDPGroup As String = HigherMember.Name & HigherMember._ID

                                    ' This lookup works the same way as the one in the level
                                    ' branch: a parent key of name plus id at level LevelNo - 1.
                                    Dim GroupForAdding As ColGroup = ReturnGroup(ColGroups, IDPGroup, LevelNo - 1, ColGroups.Count - 1)

                                    If GroupForAdding IsNot Nothing Then
                                        Dim ID As String = RawMember.Name & RawMember._ID

                                        If ReturnGroup(GroupForAdding.ColValues, ID, 0, GroupForAdding.ColValues.Count - 1) Is Nothing Then
                                            'Add it: Pass members member info?
                                            Dim NewColGroup As New ColGroup
                                            NewColGroup._ID = RawMember.Name & RawMember._ID
                                            NewColGroup.Index = Index
                                            NewColGroup.DisplayName = RawMember.Name
                                            NewColGroup.Caption = RawMember.Name
                                            NewColGroup.Group = ID
                                            NewColGroup.ColValues = New List(Of ColGroup)
                                            NewColGroup.Name = GetGroupName(Tuple.MemberInfo, RawMember._ID)
                                            NewColGroup.MKey = MemberInfo.memberKey
                                            GroupForAdding.ColValues.Add(NewColGroup)
                                        End If
                                    End If
                                ElseIf Not Measures.Contains(MemberInfo.text) Then
                                    ' Measures met below the top member are collected too, so a
                                    ' tuple such as (member, measure) still contributes its
                                    ' measure name.
                                    Measures.Add(MemberInfo.text)
                                End If
                            End If
                        Next

                    Next

                    'Then Rows
                Else
                    ' On row axes Index is advanced once per tuple, so each row group records
                    ' which tuple created it. A group first seen in the third tuple gets Index 2.
                    Dim Index As Integer = 0
                    For Each Tuple In MyAxis.Tuples
                        'For each Tuple 

                        For j As Integer = Tuple.Members.Count - 1 To 0 Step -1

                            If j = Tuple.Members.Count - 1 Then
                                ' Unlike column keys, row groups are keyed by the bare _ID, with
                                ' no name in front.
                                Dim MemberInfo As SeeQueryResults.MemberInfo = GetMemberInfoByID(Tuple.MemberInfo, Tuple.Members(j)._ID)

                                ' In tuple mode every tuple adds a new top-level row group without
                                ' a duplicate check. A missing MemberInfo entry goes to the
                                ' fallback below.
                                If CheckMemberInfo AndAlso MemberInfo IsNot Nothing Then  'Data in tuples 
                                    ' Every naming field takes the member info text, and MKey
                                    ' holds that text rather than memberKey, so in tuple mode
                                    ' later lookups by key or caption see the same string.
                                    Dim NewRowGroup As New RowGroup
                                    NewRowGroup._ID = MemberInfo._ID
                                    NewRowGroup.Index = Index
                                    NewRowGroup.DisplayName = MemberInfo.text
                                    NewRowGroup.Caption = MemberInfo.text
                                    NewRowGroup.Group = MemberInfo.text
                                    NewRowGroup.RowValues = New List(Of RowGroup)
                                    NewRowGroup.Name = MemberInfo.text
                                    NewRowGroup.MKey = MemberInfo.text
                                    RowGroups.Add(NewRowGroup)
                                Else
                                    ' Without member info, the group is keyed and captioned from
                                    ' the raw member and named after the first row level name. The
                                    ' three log entries list each member info's level name, so the
                                    ' mismatch can be traced.
                                    If MemberInfo Is Nothing Then
                                        Dim Member As Member = Tuple.Members(j)
                                        Dim ID As String = Member._ID
                                        ' The diagnostic logging sits inside this check, so it is
                                        ' written once per new group and not once per tuple.
                                        If Not RowGroupExists(RowGroups, ID, Index) Then
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "API returned incorrect Member Info.", False, "", "Info", 33350, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                                            Dim MemberNames As String = ""
                                            For k As Integer = 0 To Tuple.MemberInfo.Count - 1
                                                MemberNames = MemberNames & Tuple.MemberInfo(k).levelName & ","
                                            Next
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Members returned: " & MemberNames, False, "", "Info", 33351, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Looking for memberinfo: " & Tuple.Members(j).Name, False, "", "Info", 33352, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)

                                            Dim NewRowGroup As New RowGroup
                                            NewRowGroup._ID = Member._ID
                                            NewRowGroup.Index = Index
                                            NewRowGroup.DisplayName = Member.Name
                                            NewRowGroup.Caption = Member.Name
                                            NewRowGroup.Group = Member.Name
                                            NewRowGroup.RowValues = New List(Of RowGroup)
                                            ' Groupings must be non-empty here. An empty list
                                            ' raises an exception that is logged and rethrown by
                                            ' the Catch.
                                            NewRowGroup.Name = Groupings(0)


                                            RowGroups.Add(NewRowGroup)
                                        End If
                                    ElseIf MemberInfo.levelName <> "" Then
                                        Dim Member As Member = Tuple.Members(j)
                                        Dim ID As String = Member._ID
                                        If Not RowGroupExists(RowGroups, ID, Index) Then
                                            Dim NewRowGroup As New RowGroup
                                            NewRowGroup._ID = MemberInfo._ID
                                            NewRowGroup.Index = Index
                                            NewRowGroup.DisplayName = Member.Name
                                            NewRowGroup.Caption = Member.Name
                                            NewRowGroup.Group = ID
                                            NewRowGroup.RowValues = New List(Of RowGroup)
                                            NewRowGroup.Name = GetGroupName(Tuple.MemberInfo, Member._ID)
                                            NewRowGroup.MKey = MemberInfo.memberKey
                                            RowGroups.Add(NewRowGroup)
                                        End If
                                    Else 'Row Dimension As a Tuple 
                                        ' A member with no level name but a real dimension is
                                        ' handled like a level member. A dimension of "Measures"
                                        ' or empty marks a measure instead.
                                        If MemberInfo.dimName <> "Measures" AndAlso MemberInfo.dimName <> "" Then
                                            Dim Member As Member = Tuple.Members(j)
                                            Dim ID As String = Member._ID
                                            If Not RowGroupExists(RowGroups, ID, Index) Then
                                                Dim NewRowGroup As New RowGroup
                                                NewRowGroup._ID = MemberInfo._ID
                                                NewRowGroup.Index = Index
                                                NewRowGroup.DisplayName = Member.Name
                                                NewRowGroup.Caption = Member.Name
                                                NewRowGroup.Group = ID
                                                NewRowGroup.RowValues = New List(Of RowGroup)
                                                NewRowGroup.Name = GetGroupName(Tuple.MemberInfo, Member._ID)
                                                NewRowGroup.MKey = MemberInfo.memberKey
                                                RowGroups.Add(NewRowGroup)
                                            End If

                                        Else 'Measure
                                            'Check if its done: 
                                            If Not Measures.Contains(MemberInfo.text) Then
                                                Measures.Add(MemberInfo.text)
                                            End If

                                        End If

                                    End If

                                End If

                            Else 'build sub levelgroups/measures for the rows

                                ' Each lower member attaches under the group of the member that
                                ' follows it in the array, in one of three ways depending on what
                                ' member info says about it.
                                Dim MemberInfo As SeeQueryResults.MemberInfo = GetMemberInfoByID(Tuple.MemberInfo, Tuple.Members(j)._ID)
                                ' Without member info, the parent is sought first by the higher
                                ' member's _ID and then by its caption. That way a parent created
                                ' from either member info or a raw member can still be found.
                                If MemberInfo Is Nothing Then
                                    Dim LevelNo As Integer = Tuple.Members.Count - 1 - j


                                    'Are we looking for a group by name or caption???
                                    'If we cant find member info by name we will need to use name but it wont use the dimension in its id.
                                    Dim RawMember As Member = Tuple.Members(j)
                                    Dim HigherMember As Member = Tuple.Members(j + 1)


                                    Dim NewRowGroup As RowGroup = ReturnRowGroup(RowGroups, HigherMember._ID, LevelNo - 1, 0)
                                    If NewRowGroup Is Nothing Then
                                        NewRowGroup = ReturnRowGroupByCaption(RowGroups, HigherMember.Name, LevelNo - 1, 0)
                                    End If
                                    If NewRowGroup IsNot Nothing Then

                                        ' Children here are de-duplicated by member name, and the
                                        ' new group's Group and caption are that name. The sub
                                        ' group takes its name from Groupings(LevelNo), so a tuple
                                        ' of 3 members needs at least 3 level names.
                                        If ReturnRowGroup(NewRowGroup.RowValues, RawMember.Name, 0, NewRowGroup.RowValues.Count - 1) Is Nothing Then
                                            'Add it: Pass members member info?
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "API returned incorrect Member Info.", False, "", "Info", 33350, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                                            Dim MemberNames As String = ""
                                            For k As Integer = 0 To Tuple.MemberInfo.Count - 1
                                                MemberNames = MemberNames & Tuple.MemberInfo(k).levelName & ","
                                            Next
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Members returned: " & MemberNames, False, "", "Info", 33351, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Looking for memberinfo: " & Tuple.Members(j).Name, False, "", "Info", 33352, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)

                                            Dim SubGroup As New RowGroup
                                            SubGroup._ID = RawMember._ID
                                            SubGroup.Index = Index
                                            SubGroup.DisplayName = RawMember.Name
                                            SubGroup.Caption = RawMember.Name
                                            SubGroup.Group = RawMember.Name
                                            SubGroup.RowValues = New List(Of RowGroup)
                                            SubGroup.Name = Groupings(LevelNo)

                                            NewRowGroup.RowValues.Add(SubGroup)
                                        End If

                                    End If

                                ElseIf MemberInfo.levelName <> "" Then

                                    ' The parent is found by the higher member's raw _ID at level
                                    ' LevelNo - 1. That matches the Group value stored by the
                                    ' top-level and sub-level level branches.
                                    Dim LevelNo As Integer = Tuple.Members.Count - 1 - j
                                    Dim RawMember As Member = Tuple.Members(j)
                                    Dim HigherMember As Member = Tuple.Members(j + 1)
                                    Dim HierarchInfo As MemberInfo = GetMemberInfoByID(Tuple.MemberInfo, HigherMember._ID)
                                    Dim NewRowGroup As RowGroup = ReturnRowGroup(RowGroups, HigherMember._ID, LevelNo - 1, RowGroups.Count - 1)

                                    If NewRowGroup IsNot Nothing Then

                                        ' Children are de-duplicated by raw member id within their
                                        ' parent, and the child stores that id as its Group, so
                                        ' the next level down can find it the same way.
                                        If ReturnRowGroup(NewRowGroup.RowValues, RawMember._ID, 0, NewRowGroup.RowValues.Count - 1) Is Nothing Then
                                            'Add it: Pass members member info?
                                            Dim SubGroup As New RowGroup
                                            SubGroup._ID = MemberInfo._ID
                                            SubGroup.Index = Index
                                            SubGroup.DisplayName = RawMember.Name
                                            SubGroup.Caption = RawMember.Name
                                            SubGroup.Group = RawMember._ID
                                            SubGroup.RowValues = New List(Of RowGroup)
                                            SubGroup.Name = GetGroupName(Tuple.MemberInfo, RawMember._ID)
                                            SubGroup.MKey = MemberInfo.memberKey
                                            NewRowGroup.RowValues.Add(SubGroup)
                                        End If

                                    End If

                                Else 'Row Dimension As a Tuple 
                                    ' A lower dimension member without a level name is attached to
                                    ' a parent whose key is rebuilt from the higher member's name
                                    ' and member key.
                                    If MemberInfo.dimName <> "Measures" AndAlso MemberInfo.dimName <> "" Then
                                        Dim LevelNo As Integer = Tuple.Members.Count - 1 - j

                                        Dim RawMember As Member = Tuple.Members(j)
                                        Dim HigherMember As Member = Tuple.Members(j + 1)
                                        Dim HierarchInfo As MemberInfo = GetMemberInfoByID(Tuple.MemberInfo, HigherMember._ID)

                                        'Code Added 25/09/25
                                        Dim NewNullGroupName As String = HigherMember.Name
                                        ' The parent key is the higher member's name, with its
                                        ' member key appended after a space when the two differ.
                                        ' Name "North" with memberKey "N1" gives "North N1", while
                                        ' memberKey "north" leaves "North", because the comparison
                                        ' ignores case. Without member info for the parent, the
                                        ' bare name is used.
                                        If HierarchInfo IsNot Nothing Then
                                            If HierarchInfo.memberKey <> NewNullGroupName Then
                                                'add this so groups can be handled correctly
                                                NewNullGroupName &= " " & HierarchInfo.memberKey
                                            End If
                                        End If
                                        'Code End 

                                        Dim NewRowGroup As RowGroup = ReturnRowGroup(RowGroups, NewNullGroupName, LevelNo - 1, RowGroups.Count - 1)
                                        If NewRowGroup IsNot Nothing Then

                                            ' As in the level branch, the child is keyed and
                                            ' stored by raw member id within its parent.
                                            If ReturnRowGroup(NewRowGroup.RowValues, RawMember._ID, 0, NewRowGroup.RowValues.Count - 1) Is Nothing Then
                                                'Add it: Pass members member info?
                                                Dim SubGroup As New RowGroup
                                                SubGroup._ID = MemberInfo._ID
                                                SubGroup.Index = Index
                                                SubGroup.DisplayName = RawMember.Name
                                                SubGroup.Caption = RawMember.Name
                                                SubGroup.Group = RawMember._ID
                                                SubGroup.RowValues = New List(Of RowGroup)
                                                SubGroup.Name = GetGroupName(Tuple.MemberInfo, RawMember._ID)
                                                SubGroup.MKey = MemberInfo.memberKey
                                                NewRowGroup.RowValues.Add(SubGroup)
                                            End If

                                        End If

                                    Else 'Measure
                                        'Check if its done: 
                                        If Not Measures.Contains(MemberInfo.text) Then
                                            Measures.Add(MemberInfo.text)
                                        End If

                                    End If

                                End If

                            End If
                        Next

                        ' Index moves on only after all members of the tuple are handled, so a top
                        ' group and its sub groups from one tuple share an Index.
                        Index += 1
                    Next

                End If
                ' From here on every axis is read as a row axis.
                strAxe = "Row"
            Next

            'Need to iterate through the rows and columns so we know what to look for when we check the results

            MyTable = AddColumnGroups(MyTable, ColGroups)
            ' Group columns are added before the measure columns. ConvertTableTypes relies on the
            ' measures being the last Measures.Count columns.
            MyTable = AddRowGroups(MyTable, RowGroups)

            ' With no measure seen, a single "Count" value column is added, so the table and the
            ' expected cell count each allow one value per leaf cell.
            If Measures.Count = 0 Then
                Measures.Add("Count")
            End If
            'Measures 
            For i = 0 To Measures.Count - 1
                'Add measure names to table 
                MyTable.Columns.Add(New DataColumn(Measures.Item(i), GetType(Decimal)))

            Next

            'There are three main components to building the data table:
            '1. Build Parameters for Run Query Method 
            '2. Build Column Group and Row Group Schema for data table
            '3. Using the schema and the params run query insert the correct data in the right column.
            'Add the rows

            Dim MeasureCount As Integer = 0
            ' A missing CellData array counts as 0 cells, which fails the check below unless the
            ' expected count is also 0. It never is, because every factor has a floor of 1.
            If QueryResult.Result.CellData IsNot Nothing Then
                MeasureCount = QueryResult.Result.CellData.Length
            End If
            ' The expected count is leaf rows × leaf columns × measures. For example, 10 leaf
            ' rows, 2 leaf columns and 3 measures give 60 cells, so a result of 48 cells stops the
            ' build.
            Dim ExpectedCellCount As Integer = GetExpectedDeepSeeCellCount(ColGroups, RowGroups, Measures.Count)

            If ExpectedCellCount <> MeasureCount Then

                Dim ShapeMismatchMessage As String = "DeepSee API result shape mismatch. The parser expected " & ExpectedCellCount &
                     " cells based on row groups, column groups, and measures, but the API returned " & MeasureCount &
                     " cells. This usually means the MDX/pivot axis is sparse, often because NON EMPTY removed empty measure/member combinations. " &
                     "Use a dense axis structure, such as CROSSJOIN without NON EMPTY on the affected axis, " &
                     "or otherwise ensure empty measure/member combinations are returned."

                ' The mismatch is logged twice, once with the explanation and once with the shape
                ' details. The throw then reaches the Catch below, which logs a third entry and
                ' rethrows.
                GlobalVars.WriteLog(GlobalVars.ProcessID,
                                    GlobalVars.CQVFileName,
                                    ShapeMismatchMessage,
                                    False,
                                    "PopulateDeepSeeTable",
                                    "Error",
                                    44411,
                                    MyConnection,
                                    Nothing)

                GlobalVars.WriteLog(GlobalVars.ProcessID,
                                    GlobalVars.CQVFileName,
                                    GetDeepSeeShapeDetails(QueryResult, ColGroups, RowGroups, Measures.Count),
                                    False,
                                    "PopulateDeepSeeTable",
                                    "Error",
                                    44412,
                                    MyConnection,
                                    Nothing)

                ' The exception stops the build before any rows are written, and before the
                ' connection's group lists are replaced.
                Throw New InvalidOperationException(ShapeMismatchMessage)
            End If

            'Start inserting rows into table
            MyTable = AddRowsForGroups(MyTable, ColGroups, RowGroups, QueryResult.Result.CellData, Measures.Count)
            ' The measure count lets ConvertTableTypes tell the trailing measure columns from the
            ' group columns.
            MyTable = ConvertTableTypes(MyTable, Measures.Count)


            'Set column/row Groups
            MyConnection.DSColGroups = ColGroups
            ' Both trees are stored only after the table is filled and retyped. A failed call
            ' leaves the connection's previous groups in place.
            MyConnection.DSRowGroup = RowGroups


            ' In tuple mode every column that is empty in at least one row is folded into a single
            ' MergedColumn. The remaining columns are copied as they are.
            If CheckMemberInfo = True Then
                'Change data to transposed form if there are no measures in columns: 
                Dim NewTable As New DataTable
                ' The list collects the ordinal of each column that is empty in at least one row.
                Dim EmptyColumnIndexes As New List(Of Integer)

                For Each MyRow As DataRow In MyTable.Rows
                    Dim index As Integer = 0
                    For Each item In MyRow.ItemArray

                        ' The test uses ToString, so DBNull counts as empty as well as "".
                        If item.ToString = "" Then
                            If Not EmptyColumnIndexes.Contains(index) Then
                                EmptyColumnIndexes.Add(index)
                            End If
                        End If
                        index += 1
                    Next
                Next

                EmptyColumnIndexes.Sort()

                'Add Column names for transposition including merge column.
                For i = 0 To MyTable.Columns.Count - 1
                    If Not EmptyColumnIndexes.Contains(i) Then
                        ' Kept columns keep their name and type. MergedColumn is added without a
                        ' type, so it is a String column and merged values are stored as text.
                        NewTable.Columns.Add(MyTable.Columns.Item(i).ColumnName, MyTable.Columns.Item(i).DataType)
                    End If
                Next
                NewTable.Columns.Add("MergedColumn")
                ' MergedColumn is always the last column of the new table.
                Dim MergedColumnIndex As Integer = NewTable.Columns.Item("MergedColumn").Ordinal

                'Transpose Data 
                For Each MyRow As DataRow In MyTable.Rows
                    'Add column names to the NewTable
                    Dim NewRow As DataRow = NewTable.NewRow
                    Dim index As Integer = 0
                    For Each Item In MyRow.ItemArray
                        'only add values if they are not empty 
                        If EmptyColumnIndexes.Contains(index) Then
                            ' When several folded columns have a value in the same row, the one
                            ' furthest right wins. For example, a row holding "A", "3", "5", where
                            ' columns 1 and 2 are folded, ends with MergedColumn = "5".
                            If Item.ToString <> "" Then
                                NewRow.Item(MergedColumnIndex) = Item
                            End If
                        Else
                            ' The source column is matched to its copy by name, because removing
                            ' the folded columns shifts the ordinals.
                            NewRow.Item(NewTable.Columns.Item(MyTable.Columns.Item(index).ColumnName).Ordinal) = Item
                        End If
                        index += 1
                    Next
                    NewTable.Rows.Add(NewRow)
                Next
                'Check if table should be merged
                Dim CheckNVC As Boolean = True
                For Each MyRow As DataRow In NewTable.Rows
                    ' One non-empty merged value is enough to keep the column.
                    If MyRow.Item(MergedColumnIndex).ToString <> "" Then
                        CheckNVC = False
                        Exit For
                    End If
                Next
                'Merge Colums?
                If CheckNVC = True Then
                    ' When every merged value is empty, the result is just the table without the
                    ' folded columns.
                    NewTable.Columns.RemoveAt(MergedColumnIndex)
                End If

                ' This transposed table is returned in place of the retyped one.
                Return NewTable

            Else 'measure returns
                Return MyTable
            End If

        Catch ex As Exception

            ' The bare Throw keeps the original stack trace for the caller.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error processing API results: " & ex.Message, False, "PopulateDeepSeeTable", "Error", 44410, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName), Nothing)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds a copy of Table whose columns are retyped and returns it. The last Measures columns
    ''' take their type from the current view's measure definitions, and every other column takes a
    ''' type inferred from its cell text. While scanning, it writes Nothing into cells of the
    ''' original Table, so when an exception returns that original, the changes are already in it.
    ''' </summary>
    Private Function ConvertTableTypes(Table As DataTable, Measures As Integer) As DataTable
        Dim _results As New DataTable
        Dim ColumnTypes As New List(Of Type)
        Try
            'Get a list of types from
            Dim ViewInfo As ViewInfo = GlobalVars.RunInfo.ReturnView
            ' Columns from this ordinal on are measures. With 5 columns and 2 measures, columns 3
            ' and 4 are measures.
            Dim MeasureIndex As Integer = Table.Columns.Count - Measures
            For i = 0 To Table.Columns.Count - 1
                'The measures will be determined by aggregations in view info
                If i >= MeasureIndex Then
                    'If there are no Measures the cols will need to take the first cols datatype
                    If ViewInfo.Measures.Count = 0 Then
                        ' A view without measure definitions makes every measure column Decimal.
                        ColumnTypes.Add(GetType(Decimal))
                    Else

                        ' A measure column takes the type of the ViewInfo measure with the same
                        ' name, or Decimal when there is none, so that exactly one type is added
                        ' per column. Under Option Compare Text this name match ignores case.
                        Dim TypeCount As Integer = ColumnTypes.Count
                        For j = 0 To ViewInfo.Measures.Count - 1
                            If ViewInfo.Measures(j).Name = Table.Columns.Item(i).ColumnName Then

                                Select Case ViewInfo.Measures(j).Datatype
                                    Case MDXDataTypes.STRING
                                        ColumnTypes.Add(GetType(String))
                                    Case MDXDataTypes.DATETIME
                                        ColumnTypes.Add(GetType(DateTime))
                                    Case MDXDataTypes.INTEGER
                                        ColumnTypes.Add(GetType(Int32))
                                    Case MDXDataTypes.DECIMAL
                                        ColumnTypes.Add(GetType(Decimal))
                                    Case MDXDataTypes.DATE
                                        ColumnTypes.Add(GetType(DateTime))
                                    Case Else
                                        ColumnTypes.Add(GetType(String))
                                End Select

                                Exit For
                            End If
                        Next
                        If ColumnTypes.Count = TypeCount Then ColumnTypes.Add(GetType(Decimal))
                    End If
                    ' Measure columns skip the value scan, so their cells are never cleared or
                    ' inspected.
                    Continue For
                End If

                ' String is the default, so a table with no rows gives String group columns.
                Dim PrimaryDatatype As Type = GetType(String)
                Dim TextFound As Boolean = False

                ' The first row sets the candidate type. In later rows "" becomes Nothing. A
                ' differing type ends the scan: it falls back to String when there is no null
                ' text, and takes the new row's type when there is, unless text was already seen.
                For j = 0 To Table.Rows.Count - 1
                    ' This branch runs when no null text is configured. Only "" is treated as
                    ' missing, and TextFound is never set.
                    If ViewInfo.NullValueText = "" Then
                        Dim Row As DataRow = Table.Rows(j)

                        Dim RowType As Type
                        ' The type is inferred from the cell's text through the two helpers. Row 0
                        ' always sets the candidate, even when its cell is empty.
                        RowType = ReturnColumnType(ReturnMDXDatatype(Row.Item(i).ToString))
                        If j > 0 Then
                            If Row.Item(i).ToString = "" Then
                                ' Empty cells after row 0 are cleared and do not affect the chosen
                                ' type.
                                Table.Rows(j)(i) = Nothing
                            Else
                                If Not PrimaryDatatype Is RowType Then
                                    PrimaryDatatype = GetType(String)
                                    Exit For
                                End If
                            End If
                        Else
                            PrimaryDatatype = RowType
                        End If
                    Else

                        Dim Row As DataRow = Table.Rows(j)
                        ' A cell equal to the configured null text is cleared and skipped. If row
                        ' 0 holds it, the candidate stays String, so the first later non-empty
                        ' cell differs, becomes the type if no text was seen, and ends the scan.
                        If Row.Item(i) = ViewInfo.NullValueText Then
                            Row.Item(i) = Nothing
                        Else

                            Dim RowType As Type
                            RowType = ReturnColumnType(ReturnMDXDatatype(Row.Item(i)))
                            ' TextFound records any non-empty cell inferred as String. Once it is
                            ' set, a later type change makes the column String instead of taking
                            ' the new type.
                            If RowType Is GetType(String) AndAlso Row.Item(i).ToString <> "" Then TextFound = True
                            If j > 0 Then
                                If Row.Item(i).ToString = "" Then
                                    Table.Rows(j)(i) = Nothing
                                Else
                                    If Not PrimaryDatatype Is RowType Then
                                        PrimaryDatatype = If(TextFound, GetType(String), RowType) 'Changed for Proc Forma 
                                        Exit For
                                    End If
                                End If
                            Else
                                PrimaryDatatype = RowType
                            End If
                        End If
                    End If

                Next

                ' Exactly one type is added per column, so ColumnTypes(i) lines up with column i
                ' in the loop below.
                ColumnTypes.Add(PrimaryDatatype)
            Next

            For i = 0 To Table.Columns.Count - 1
                _results.Columns.Add(Table.Columns.Item(i).ColumnName, ColumnTypes.Item(i))
            Next

            For iRow As Integer = 0 To Table.Rows.Count - 1
                ' ImportRow copies each row into the typed columns. A value that cannot be
                ' converted raises an exception, and the Catch then returns the original Table.
                _results.ImportRow(Table.Rows(iRow))
            Next

        Catch ex As Exception
            ' Any failure here, including an unconvertible value, hands back the untyped table and
            ' does not throw.
            Return Table
        End Try

        Return _results

    End Function

    ''' <summary>
    ''' Each factor that comes out as 0 is raised to 1, so an empty axis does not zero the product.
    ''' For example, no column groups, 4 leaf rows and 2 measures give 4 × 1 × 2 = 8 expected cells.
    ''' </summary>
    Private Function GetExpectedDeepSeeCellCount(ColGroups As List(Of ColGroup),
                                                  RowGroups As List(Of RowGroup),
                                                  MeasureCount As Integer) As Integer

        Dim LeafRowCount As Integer = GetDeepSeeLeafRowCount(RowGroups)
        Dim LeafColCount As Integer = GetDeepSeeLeafColCount(ColGroups)

        If LeafRowCount = 0 Then LeafRowCount = 1
        If LeafColCount = 0 Then LeafColCount = 1
        If MeasureCount = 0 Then MeasureCount = 1

        Return LeafRowCount * LeafColCount * MeasureCount
    End Function

    ''' <summary>
    ''' Counts the leaves of the row tree: a group without children counts 1, and a group with
    ''' children counts the leaves beneath it. Groups A, with children a1 and a2, and B, with no
    ''' children, give 2 + 1 = 3. Only an empty or Nothing top-level list can return 0, because
    ''' recursion happens only when a child list is non-empty.
    ''' </summary>
    Private Function GetDeepSeeLeafRowCount(RowGroups As List(Of RowGroup)) As Integer
        If RowGroups Is Nothing OrElse RowGroups.Count = 0 Then Return 0

        Dim Total As Integer = 0
        For Index = 0 To RowGroups.Count - 1

            If RowGroups(Index).RowValues IsNot Nothing AndAlso
                RowGroups(Index).RowValues.Count > 0 Then
                Total += GetDeepSeeLeafRowCount(RowGroups(Index).RowValues)
            Else
                Total += 1
            End If
        Next

        Return Total
    End Function

    ''' <summary>
    ''' Works the same way for column groups: each childless column group is one leaf column. The
    ''' result is multiplied by the row leaves and the measure count to give the expected cell
    ''' count.
    ''' </summary>
    Private Function GetDeepSeeLeafColCount(ColGroups As List(Of ColGroup)) As Integer
        If ColGroups Is Nothing OrElse ColGroups.Count = 0 Then Return 0

        Dim Total As Integer = 0
        For Index = 0 To ColGroups.Count - 1
            If ColGroups(Index).ColValues IsNot Nothing AndAlso
                ColGroups(Index).ColValues.Count > 0 Then
                Total += GetDeepSeeLeafColCount(ColGroups(Index).ColValues)
            Else
                Total += 1
            End If
        Next

        Return Total
    End Function

#End Region

End Class
