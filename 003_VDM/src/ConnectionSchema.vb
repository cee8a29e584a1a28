Option Compare Text

Imports System.Data.SqlClient
Imports PELLANIA.DeepSea
Imports PELLANIA.DeepSea.SeeQueryResults


Partial Public Class ConnectionSchema

    ''' <summary>
    ''' WIP - Populate DeepSee Data.
    ''' </summary>
    ''' <param name="QueryResult"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PopulateDeepSeeTable(ByVal QueryResult As MDXQueryResult, ByVal RawData As String) As DataTable

        Try
            ' This shared counter is reset so a value left by an earlier parse does not carry into
            ' this one.
            GlobalVars.Cell = 0

            Dim Result As DataTable = New DataTable
            ' The connection is fetched once, for logging and for storing the parsed groups at the
            ' end.
            Dim CurrentConnection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(m_ConnectionName)

            Dim Members As List(Of SeeDataItem) = New List(Of SeeDataItem)

            Dim ColGroups As List(Of ColGroup) = New List(Of ColGroup)
            Dim RowGroups As List(Of RowGroup) = New List(Of RowGroup)
            'Measures will need to handle being row groups...
            Dim Measures As List(Of String) = New List(Of String)

            If QueryResult.AxesInfo Is Nothing Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "API returned nothing for Axis", False, "", "Error", 33353, CurrentConnection, Nothing)
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, RawData, False, "", "Error", 33354, CurrentConnection, Nothing)
                ' A missing axis description returns an empty table with no columns instead of
                ' throwing. The raw response is logged for diagnosis.
                Return Result
            End If

            ' AxesInfo must hold at least three entries, since indexes 1 and 2 are read.
            Dim RowsOnColumns As Boolean = CheckRowGroups(QueryResult.AxesInfo(2).Text)

            ' Did we expect row groups to be on the column?
            Dim ExpectedGroups As List(Of String)
            ' Entry 2 decides where row groups sit. The expected group names then come from entry
            ' 1 when they are on columns and from entry 2 otherwise.
            If RowsOnColumns Then
                ExpectedGroups = GetRowGroups(QueryResult.AxesInfo(1).Text)
            Else
                ExpectedGroups = GetRowGroups(QueryResult.AxesInfo(2).Text)
            End If

            Dim Axis As String = "Column"

            ' The first axis in the result is always treated as columns and every later axis as
            ' rows, because Axis is switched to "Row" after the first pass.
            For Each SingleAxis As Axis In QueryResult.Result.Axes

                If Axis = "Column" Then
                    'The structure should be consistant across the board, allowing us to loop through
                    'and set values or just build them out. As they should be in the same index in each
                    'tuple array. We are currently going to do that - Short sighted.
                    Dim TupleCount As Integer = 0
                    For Each SingleTuple As Tuple In SingleAxis.Tuples
                        ' Members are walked from last to first because the last member of a tuple
                        ' becomes the top-level group. Each earlier member is attached under the
                        ' member after it, so the parent must already exist when its child is
                        ' reached.
                        For i As Integer = SingleTuple.Members.Count() - 1 To 0 Step -1
                            If i = SingleTuple.Members.Count() - 1 Then

                                'End Groupings should exist on the last level of each tuple.
                                ' We attempt to load the MemberInfo for our Member object, 
                                ' however the OrderBy statement appears to break everything
                                ' atleast when it comes to row groups. So we attempt to load
                                ' by name/text as well but this appears to be incorrect.
                                Dim ThisMemberInfo As MemberInfo = GetMemberInfoByID(SingleTuple.MemberInfo, SingleTuple.Members(i)._ID)
                                If ThisMemberInfo Is Nothing Then Continue For

                                ' Option Compare Text makes this test and the "Measures" tests
                                ' below ignore case.
                                If ThisMemberInfo.levelName <> "" Then
                                    ' Add the Column Group if it does not exist.
                                    Dim ThisMember As Member = SingleTuple.Members(i)
                                    ' The group key is the member name followed by its _ID with no
                                    ' separator. Child lookups below rebuild the parent key the
                                    ' same way, so the two must stay identical.
                                    Dim ThisMemberHeader As String = ThisMember.Name & ThisMember._ID
                                    If GroupExists(ColGroups, ThisMemberHeader, TupleCount) = False Then
                                        Dim NewGroup As ColGroup = New ColGroup
                                        NewGroup._ID = ThisMember.Name & ThisMember._ID
                                        NewGroup.Index = TupleCount
                                        NewGroup.DisplayName = ThisMember.Name
                                        NewGroup.Caption = ThisMember.Name
                                        NewGroup.Group = ThisMemberHeader
                                        NewGroup.ColValues = New List(Of ColGroup)
                                        NewGroup.MKey = ThisMemberInfo.memberKey
                                        'NewGroup.Name expecting to get header text
                                        NewGroup.Name = GetGroupName(SingleTuple.MemberInfo, ThisMember._ID)
                                        ColGroups.Add(NewGroup)
                                    End If
                                Else
                                    ' RENLAZA Tags
                                    If ThisMemberInfo.dimName <> "Measures" AndAlso ThisMemberInfo.dimName <> "" Then
                                        Dim ThisMember As Member = SingleTuple.Members(i)
                                        Dim ThisMemberHeader As String = ThisMember.Name & ThisMember._ID
                                        If GroupExists(ColGroups, ThisMemberHeader, TupleCount) = False Then
                                            Dim NewGroup As ColGroup = New ColGroup
                                            NewGroup._ID = ThisMember.Name & ThisMember._ID
                                            NewGroup.Index = TupleCount
                                            NewGroup.DisplayName = ThisMember.Name
                                            NewGroup.Caption = ThisMember.Name
                                            NewGroup.Group = ThisMemberHeader
                                            NewGroup.ColValues = New List(Of ColGroup)
                                            NewGroup.MKey = ThisMemberInfo.memberKey
                                            'NewGroup.Name expecting to get header text
                                            NewGroup.Name = GetGroupName(SingleTuple.MemberInfo, ThisMember._ID)
                                            ColGroups.Add(NewGroup)
                                        End If
                                    Else
                                        ' Measures are collected in first-seen order, and that
                                        ' becomes the order of the measure columns. List.Contains
                                        ' still compares with case, whatever Option Compare says.
                                        If Measures.Contains(ThisMemberInfo.text) = False Then Measures.Add(ThisMemberInfo.text)

                                    End If
                                End If

                            Else


                                ' Get properties by first checking our member info to get the MDX Name
                                Dim ThisMemberInfo As MemberInfo = GetMemberInfoByID(SingleTuple.MemberInfo, SingleTuple.Members(i)._ID)
                                If ThisMemberInfo Is Nothing Then Continue For
                                If ThisMemberInfo.levelName <> "" Then
                                    ' Get our Parent Group then find the matching column.
                                    Dim MatchingColGroupIndex As Integer = SingleTuple.Members.Count() - 1 - i
                                    ' This is valid because this branch only runs for i below the
                                    ' last index, so i + 1 is always a member of the tuple.
                                    Dim ParentMember As Member = SingleTuple.Members(i + 1)
                                    'We need to return top Group for the level.
                                    Dim ParentMemberInfo As MemberInfo = GetMemberInfoByID(SingleTuple.MemberInfo, ParentMember._ID)
                                    Dim ThisMember As Member = SingleTuple.Members(i)
                                    Dim ThisMemberHeader As String = ParentMember.Name & ParentMember._ID
                                    ' When no parent group is returned, this member is dropped
                                    ' without any log entry.
                                    Dim ColGroup As ColGroup = ReturnGroup(ColGroups, ThisMemberHeader, MatchingColGroupIndex - 1, ColGroups.Count - 1)
                                    If ColGroup IsNot Nothing Then
                                        Dim NewHeaderText As String = ThisMember.Name & ThisMember._ID
                                        ' Children are deduplicated within their own parent only,
                                        ' so the same member under two parents yields two entries.
                                        If ReturnGroup(ColGroup.ColValues, NewHeaderText, 0, ColGroup.ColValues.Count - 1) Is Nothing Then
                                            Dim NewGroup As ColGroup = New ColGroup
                                            NewGroup._ID = ThisMember.Name & ThisMember._ID
                                            NewGroup.Index = TupleCount
                                            NewGroup.DisplayName = ThisMember.Name
                                            NewGroup.Caption = ThisMember.Name
                                            NewGroup.Group = NewHeaderText
                                            NewGroup.ColValues = New List(Of ColGroup)
                                            'NewGroup.Name expecting to get header text
                                            NewGroup.Name = GetGroupName(SingleTuple.MemberInfo, ThisMember._ID)
                                            NewGroup.MKey = ThisMemberInfo.memberKey
                                            ColGroup.ColValues.Add(NewGroup)
                                        End If
                                    End If
                                Else
                                    'RENLAZA TAGS
                                    If ThisMemberInfo.dimName <> "Measures" AndAlso ThisMemberInfo.dimName <> "" Then
                                        ' Get our Parent Group then find the matching column.
                                        Dim MatchingColGroupIndex As Integer = SingleTuple.Members.Count() - 1 - i
                                        Dim ParentMember As Member = SingleTuple.Members(i + 1)
                                        'We need to return top Group for the level.
                                        Dim ParentMemberInfo As MemberInfo = GetMemberInfoByID(SingleTuple.MemberInfo, ParentMember._ID)
                                        Dim ThisMember As Member = SingleTuple.Members(i)
                                        Dim ParentCaptionText As String = ParentMember.Name & ParentMember._ID
                                        Dim ColGroup As ColGroup = ReturnGroup(ColGroups, ParentCaptionText, MatchingColGroupIndex - 1, ColGroups.Count - 1)
                                        If ColGroup IsNot Nothing Then
                                            Dim NewHeaderText As String = ThisMember.Name & ThisMember._ID
                                            If ReturnGroup(ColGroup.ColValues, NewHeaderText, 0, ColGroup.ColValues.Count - 1) Is Nothing Then
                                                Dim NewGroup As ColGroup = New ColGroup
                                                NewGroup._ID = ThisMember.Name & ThisMember._ID
                                                NewGroup.Index = TupleCount
                                                NewGroup.DisplayName = ThisMember.Name
                                                NewGroup.Caption = ThisMember.Name
                                                NewGroup.Group = NewHeaderText
                                                NewGroup.ColValues = New List(Of ColGroup)
                                                'NewGroup.Name expecting to get header text
                                                NewGroup.Name = GetGroupName(SingleTuple.MemberInfo, ThisMember._ID)
                                                NewGroup.MKey = ThisMemberInfo.memberKey
                                                ColGroup.ColValues.Add(NewGroup)
                                            End If
                                        End If
                                    Else
                                        ' Leaf level RENLAZA is on a sub Group which ideally should ad a value in the measures array.
                                        ' but it isn't. So lets. Measures contains check does pretty much nothing
                                        ' but is a fail safe in case the flag gets stuck from something earlier
                                        If Measures.Contains(ThisMemberInfo.text) = False Then Measures.Add(ThisMemberInfo.text)
                                    End If
                                End If
                            End If
                        Next

                        ' This is counted after all members of a tuple, so every group created
                        ' from one tuple shares the same Index. The count restarts for each axis.
                        TupleCount += 1

                    Next
                Else

                    'We should start with the first group loop in this until we reach the
                    'last - measures. Basically just like col groups.

                    Dim TupleCount As Integer = 0 ' Iterated with Group... Or inversely.
                    For Each SingleTuple As Tuple In SingleAxis.Tuples
                        For i As Integer = SingleTuple.Members.Count() - 1 To 0 Step -1
                            If i = SingleTuple.Members.Count() - 1 Then

                                'End Groupings should exist on the last level of each tuple.
                                ' We attempt to load the MemberInfo for our Member object, 
                                ' however the OrderBy statement appears to break everything
                                ' atleast when it comes to row groups. So we attempt to load
                                ' by name/text as well but this appears to be incorrect.
                                Dim ThisMemberInfo As MemberInfo = GetMemberInfoByID(SingleTuple.MemberInfo, SingleTuple.Members(i)._ID)

                                ' With row groups on columns, the last member of every tuple adds
                                ' a new top-level row group keyed and captioned by its text. There
                                ' is no duplicate check, so there is one entry per tuple. A missing
                                ' MemberInfo entry goes to the fallback below.
                                If RowsOnColumns AndAlso ThisMemberInfo IsNot Nothing Then
                                    'Grab Measure only from the last column on the axis.
                                    Dim newGroup As New RowGroup
                                    newGroup._ID = ThisMemberInfo._ID
                                    newGroup.Index = TupleCount
                                    newGroup.DisplayName = ThisMemberInfo.text
                                    newGroup.Caption = ThisMemberInfo.text
                                    newGroup.Group = ThisMemberInfo.text
                                    newGroup.RowValues = New List(Of RowGroup)
                                    'NewGroup.Name expecting to get header text
                                    newGroup.Name = ThisMemberInfo.text
                                    newGroup.MKey = ThisMemberInfo.text
                                    RowGroups.Add(newGroup)


                                Else

                                    ' When the member's info cannot be found, the group is built
                                    ' from the member itself and named after the first expected
                                    ' group, so ExpectedGroups must not be empty.
                                    If ThisMemberInfo Is Nothing Then
                                        Dim ThisMember As Member = SingleTuple.Members(i)
                                        Dim GroupSearch As Boolean = RowGroupExists(RowGroups, ThisMember._ID, TupleCount)
                                        If GroupSearch = False Then
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName,
                                                                "API returned incorrect Member Info.",
                                                                False,
                                                                "",
                                                                "Info",
                                                                33350,
                                                                GlobalVars.AppConnections.ReturnConnection(m_ConnectionName),
                                                                Nothing)
                                            ' This lists the level name of every member info in
                                            ' the tuple, each followed by a comma, for the log
                                            ' only.
                                            Dim MembersString As String = ""
                                            For z As Integer = 0 To SingleTuple.MemberInfo.Count() - 1
                                                MembersString &= SingleTuple.MemberInfo(z).levelName & ","
                                            Next
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName,
                                                                "Members returned: " & MembersString,
                                                                False,
                                                                "",
                                                                "Info",
                                                                33351,
                                                                GlobalVars.AppConnections.ReturnConnection(m_ConnectionName),
                                                                Nothing)
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName,
                                                                "Looking for memberinfo: " & SingleTuple.Members(i).Name,
                                                                False,
                                                                "",
                                                                "Info",
                                                                33352,
                                                                GlobalVars.AppConnections.ReturnConnection(m_ConnectionName),
                                                                Nothing)
                                            ' Work around for pivot in confluence.
                                            Dim newGroup As New RowGroup
                                            newGroup._ID = ThisMember._ID
                                            newGroup.Index = TupleCount
                                            newGroup.DisplayName = ThisMember.Name
                                            newGroup.Caption = ThisMember.Name
                                            newGroup.Group = ThisMember.Name
                                            newGroup.RowValues = New List(Of RowGroup)
                                            'NewGroup.Name expecting to get header text
                                            newGroup.Name = ExpectedGroups(0)
                                            RowGroups.Add(newGroup)
                                        End If

                                    ElseIf ThisMemberInfo.levelName <> "" Then
                                        Dim ThisMember As Member = SingleTuple.Members(i)
                                        ' Row groups are keyed by _ID alone, while column groups
                                        ' use the name plus the _ID.
                                        Dim ThisMemberHeader As String = ThisMember._ID
                                        Dim GroupSearch As Boolean = RowGroupExists(RowGroups, ThisMemberHeader, TupleCount)
                                        If GroupSearch = False Then
                                            Dim newGroup As New RowGroup
                                            newGroup._ID = ThisMemberInfo._ID
                                            newGroup.Index = TupleCount
                                            newGroup.DisplayName = ThisMember.Name
                                            newGroup.Caption = ThisMember.Name
                                            newGroup.Group = ThisMemberHeader
                                            newGroup.RowValues = New List(Of RowGroup)
                                            'NewGroup.Name expecting to get header text
                                            newGroup.Name = GetGroupName(SingleTuple.MemberInfo, ThisMember._ID)
                                            newGroup.MKey = ThisMemberInfo.memberKey
                                            RowGroups.Add(newGroup)
                                        End If
                                        'The last group should expected be Measures.
                                    Else
                                        If ThisMemberInfo.dimName <> "Measures" AndAlso ThisMemberInfo.dimName <> "" Then
                                            'RENLAZA Dims shows with caption on the row.
                                            Dim ThisMember As Member = SingleTuple.Members(i)
                                            Dim ThisMemberHeader As String = ThisMember._ID
                                            Dim GroupSearch As Boolean = RowGroupExists(RowGroups, ThisMemberHeader, TupleCount)
                                            If GroupSearch = False Then
                                                Dim newGroup As New RowGroup
                                                newGroup._ID = ThisMemberInfo._ID
                                                newGroup.Index = TupleCount
                                                newGroup.DisplayName = ThisMember.Name
                                                newGroup.Caption = ThisMember.Name
                                                newGroup.Group = ThisMemberHeader
                                                newGroup.RowValues = New List(Of RowGroup)
                                                'NewGroup.Name expecting to get header text
                                                newGroup.Name = GetGroupName(SingleTuple.MemberInfo, ThisMember._ID)
                                                newGroup.MKey = ThisMemberInfo.memberKey
                                                RowGroups.Add(newGroup)
                                            End If
                                        Else
                                            'We will be dealing with measures here. 
                                            If Measures.Contains(ThisMemberInfo.text) = False Then Measures.Add(ThisMemberInfo.text)
                                        End If
                                    End If


                                End If

                            Else
                                ' Get properties by first checking our member info to get the MDX Name
                                Dim ThisMemberInfo As MemberInfo = GetMemberInfoByID(SingleTuple.MemberInfo, SingleTuple.Members(i)._ID)

                                If ThisMemberInfo Is Nothing Then
                                    ' Get our Parent Group then find the matching column.
                                    Dim MatchingColGroupIndex As Integer = SingleTuple.Members.Count() - 1 - i
                                    Dim ParentMember As Member = SingleTuple.Members(i + 1)
                                    ' We need to return top Group for the level.
                                    Dim ParentGroup = ReturnRowGroup(RowGroups, ParentMember._ID, MatchingColGroupIndex - 1, 0)
                                    If ParentGroup Is Nothing Then
                                        ' When no parent matches by _ID, it is looked up by
                                        ' caption instead. If neither matches, this member is
                                        ' skipped.
                                        ParentGroup = ReturnRowGroupByCaption(RowGroups, ParentMember.Name, MatchingColGroupIndex - 1, 0)
                                    End If

                                    ' This should allow this to work as well
                                    If ParentGroup IsNot Nothing Then
                                        Dim ThisMember As Member = SingleTuple.Members(i)
                                        ' On this path the child is keyed and deduplicated by
                                        ' name, not by _ID.
                                        Dim ThisMemberHeader As String = ThisMember.Name
                                        If ReturnRowGroup(ParentGroup.RowValues, ThisMemberHeader, 0, ParentGroup.RowValues.Count - 1) Is Nothing Then
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName,
                                                                "API returned incorrect Member Info.",
                                                                False,
                                                                "",
                                                                "Info",
                                                                33350,
                                                                GlobalVars.AppConnections.ReturnConnection(m_ConnectionName),
                                                                Nothing)
                                            Dim MembersString As String = ""
                                            For z As Integer = 0 To SingleTuple.MemberInfo.Count() - 1
                                                MembersString &= SingleTuple.MemberInfo(z).levelName & ","
                                            Next
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName,
                                                                "Members returned: " & MembersString,
                                                                False,
                                                                "",
                                                                "Info",
                                                                33351,
                                                                GlobalVars.AppConnections.ReturnConnection(m_ConnectionName),
                                                                Nothing)
                                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName,
                                                                "Looking for memberinfo: " & SingleTuple.Members(i).Name,
                                                                False,
                                                                "",
                                                                "Info",
                                                                33352,
                                                                GlobalVars.AppConnections.ReturnConnection(m_ConnectionName),
                                                                Nothing)
                                            ' Work around for pivot in confluence.
                                            Dim newGroup As New RowGroup
                                            newGroup._ID = ThisMember._ID
                                            newGroup.Index = TupleCount
                                            newGroup.DisplayName = ThisMember.Name
                                            newGroup.Caption = ThisMember.Name
                                            newGroup.Group = ThisMember.Name
                                            newGroup.RowValues = New List(Of RowGroup)
                                            'NewGroup.Name expecting to get header text
                                            newGroup.Name = ExpectedGroups(i)
                                            ParentGroup.RowValues.Add(newGroup)
                                        End If
                                    End If

                                ElseIf ThisMemberInfo.levelName <> "" Then
                                    ' Get our Parent Group then find the matching column.
                                    Dim MatchingColGroupIndex As Integer = SingleTuple.Members.Count() - 1 - i
                                    Dim ParentMember As Member = SingleTuple.Members(i + 1)
                                    'We need to return top Group for the level.
                                    Dim ParentMemberInfo As MemberInfo = GetMemberInfoByID(SingleTuple.MemberInfo, ParentMember._ID)
                                    Dim ParentMemberHeaderText As String = If(ParentMemberInfo IsNot Nothing, ParentMemberInfo._ID, ParentMember._ID)
                                    Dim RowGroup As RowGroup = ReturnRowGroup(RowGroups, ParentMemberHeaderText, MatchingColGroupIndex - 1, RowGroups.Count - 1)
                                    If RowGroup IsNot Nothing Then
                                        Dim ThisMember As Member = SingleTuple.Members(i)
                                        Dim ThisMemberHeader As String = ThisMember._ID
                                        If ReturnRowGroup(RowGroup.RowValues, ThisMemberHeader, 0, RowGroup.RowValues.Count - 1) Is Nothing Then
                                            Dim NewGroup As New RowGroup
                                            NewGroup._ID = ThisMemberInfo._ID
                                            NewGroup.Index = TupleCount
                                            NewGroup.DisplayName = ThisMember.Name
                                            NewGroup.Caption = ThisMember.Name
                                            NewGroup.Group = ThisMemberHeader
                                            NewGroup.RowValues = New List(Of RowGroup)
                                            'NewGroup.Name expecting to get header text
                                            NewGroup.Name = GetGroupName(SingleTuple.MemberInfo, ThisMember._ID)
                                            NewGroup.MKey = ThisMemberInfo.memberKey
                                            RowGroup.RowValues.Add(NewGroup)
                                        End If
                                    End If
                                Else
                                    If ThisMemberInfo.dimName <> "Measures" AndAlso ThisMemberInfo.dimName <> "" Then
                                        'RENLAZA Dims.
                                        Dim MatchingColGroupIndex As Integer = SingleTuple.Members.Count() - 1 - i
                                        Dim ParentMember As Member = SingleTuple.Members(i + 1)
                                        'We need to return top Group for the level.
                                        Dim ParentMemberInfo As MemberInfo = GetMemberInfoByID(SingleTuple.MemberInfo, ParentMember._ID)
                                        ' The parent key here is the member name, followed by a
                                        ' space and the memberKey when the key differs from the
                                        ' name. A name "North" with key "N1" gives "North N1".
                                        Dim ParentMemberHeaderText As String = ParentMember.Name
                                        ' Under Option Compare Text this <> ignores case, so a key
                                        ' that differs from the name only in case is not appended.
                                        If ParentMemberInfo IsNot Nothing AndAlso ParentMemberInfo.memberKey <> ParentMemberHeaderText Then
                                            ParentMemberHeaderText &= " " & ParentMemberInfo.memberKey
                                        End If
                                        Dim RowGroup As RowGroup = ReturnRowGroup(RowGroups, ParentMemberHeaderText, MatchingColGroupIndex - 1, RowGroups.Count - 1)
                                        If RowGroup IsNot Nothing Then
                                            Dim ThisMember As Member = SingleTuple.Members(i)
                                            Dim ThisMemberHeader As String = ThisMember._ID
                                            If ReturnRowGroup(RowGroup.RowValues, ThisMemberHeader, 0, RowGroup.RowValues.Count - 1) Is Nothing Then
                                                Dim NewGroup As New RowGroup
                                                NewGroup._ID = ThisMemberInfo._ID
                                                NewGroup.Index = TupleCount
                                                NewGroup.DisplayName = ThisMember.Name
                                                NewGroup.Caption = ThisMember.Name
                                                NewGroup.Group = ThisMemberHeader
                                                NewGroup.RowValues = New List(Of RowGroup)
                                                'NewGroup.Name expecting to get header text
                                                NewGroup.Name = GetGroupName(SingleTuple.MemberInfo, ThisMember._ID)
                                                NewGroup.MKey = ThisMemberInfo.memberKey
                                                RowGroup.RowValues.Add(NewGroup)
                                            End If
                                        End If
                                    Else
                                        If Measures.Contains(ThisMemberInfo.text) = False Then Measures.Add(ThisMemberInfo.text)
                                    End If
                                End If
                            End If
                        Next
                        TupleCount += 1
                    Next

                End If

                'We will not be revisiting adding columns in. 
                'At this point our groups should be complete. 

                Axis = "Row"

            Next

            Result = AddColumnGroups(Result, ColGroups)

            Result = AddRowGroups(Result, RowGroups)

            'We will not be resetting our Measures...on off chance of a problem earlier, we call it blank here.
            'It's why we will not being revisiting adding columns in. 
            If Measures.Count = 0 Then
                ' With no measures found, a single "Count" column is added. This matches the
                ' expected cell count, which also treats zero measures as one.
                Measures.Add("Count")
            End If

            ' Measure columns are appended after the group columns. ConvertTableTypes treats the
            ' last Measures.Count columns as measures, so no column may be added after this loop.
            ' A measure whose text equals an existing column name makes Add throw.
            For i As Integer = 0 To Measures.Count - 1
                Result.Columns.Add(New System.Data.DataColumn(Measures(i), GetType(Decimal)))
            Next

            Dim ResultCellCount As Integer = 0

            ' The expected count is never below 1, so a missing CellData always fails the shape
            ' check below.
            If QueryResult.Result.CellData IsNot Nothing Then
                ResultCellCount = QueryResult.Result.CellData.Length
            End If

            ' Expected cells are leaf rows times leaf columns times measures, each taken as 1 when
            ' zero. With 3 leaf row groups, 4 leaf column groups and 2 measures the API must
            ' return 24 cells, or parsing stops before any rows are written.
            Dim ExpectedCellCount As Integer = GetExpectedDeepSeeCellCount(ColGroups, RowGroups, Measures.Count)

            If ExpectedCellCount <> ResultCellCount Then
                Dim ShapeMessage = "DeepSee API result shape mismatch. The parser expected " & ExpectedCellCount &
                    " cells based on row groups, column groups, and measures, but the API returned " & ResultCellCount &
                    " cells. This usually means the MDX/pivot axis is sparse, often because NON EMPTY removed empty measure/member combinations. " &
                    "Use a dense axis structure, such as CROSSJOIN without NON EMPTY on the affected axis, or otherwise ensure empty measure/member combinations are returned."

                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName,
                                    ShapeMessage,
                                    False,
                                    "PopulateDeepSeeTable",
                                    "Error",
                                    44411,
                                    CurrentConnection,
                                    Nothing)

                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName,
                                    GetDeepSeeShapeDetails(QueryResult, ColGroups, RowGroups, Measures.Count),
                                    False,
                                    "PopulateDeepSeeTable",
                                    "Error",
                                    44412,
                                    CurrentConnection,
                                    Nothing)

                ' This is thrown inside the Try, so the outer handler also logs 44410 and
                ' rethrows. A mismatch therefore writes three error entries.
                Throw New InvalidOperationException(ShapeMessage)
            End If

            ' This is reached only when the cell count matches the grid.
            Result = AddRowsForGroups(Result, ColGroups, RowGroups, QueryResult.Result.CellData, Measures.Count)

            ' ConvertTableTypes returns its input table on any failure, so the column types set so
            ' far may remain.
            Result = ConvertTableTypes(Result, Measures.Count)

            ' Groups are stored on the connection only after the table is built, so a failed parse
            ' leaves the previously stored groups in place.
            CurrentConnection.DSColGroups = ColGroups
            CurrentConnection.DSRowGroup = RowGroups

            If RowsOnColumns Then
                Dim Table As DataTable = New DataTable
                Dim ColumnsToDelete As List(Of Integer) = New List(Of Integer)
                ' A column is marked for dropping if any row holds an empty value in it. DBNull
                ' also reads as an empty string here.
                For Each SourceRow As DataRow In Result.Rows
                    Dim Itemnumber As Integer = 0
                    For Each Item In SourceRow.ItemArray
                        If Item.ToString = "" Then
                            If ColumnsToDelete.Contains(Itemnumber) = False Then
                                ColumnsToDelete.Add(Itemnumber)
                            End If
                        End If
                        Itemnumber += 1
                    Next
                Next
                ColumnsToDelete.Sort()
                For ColumnIterator As Integer = 0 To Result.Columns.Count - 1
                    If ColumnsToDelete.Contains(ColumnIterator) = False Then
                        Table.Columns.Add(Result.Columns.Item(ColumnIterator).ColumnName, Result.Columns.Item(ColumnIterator).DataType)
                    End If
                Next
                ' This column is added without a type, so it holds strings. Its name must not
                ' match a kept column, or Add throws.
                Table.Columns.Add("MergedColumn")
                Dim MergedColumn As Integer = Table.Columns("MergedColumn").Ordinal
                For Each SourceRow As DataRow In Result.Rows
                    Dim TargetRow As DataRow = Table.NewRow
                    Dim ItemNumber As Integer = 0
                    For Each Item In SourceRow.ItemArray
                        If ColumnsToDelete.Contains(ItemNumber) Then
                            If Item.ToString <> "" Then
                                ' When several dropped columns are non-empty in the same row, the
                                ' last of them wins.
                                TargetRow(MergedColumn) = Item
                            End If
                        Else
                            TargetRow(Table.Columns(Result.Columns.Item(ItemNumber).ColumnName).Ordinal) = Item
                        End If
                        ItemNumber += 1
                    Next
                    Table.Rows.Add(TargetRow)
                Next
                Dim empty As Boolean = True
                For Each rowIterator As DataRow In Table.Rows
                    If rowIterator.Item(MergedColumn).ToString <> "" Then
                        empty = False
                        Exit For
                    End If
                Next
                ' The merged column is removed again when no row received a value in it.
                If empty = True Then
                    Table.Columns.RemoveAt(MergedColumn)
                End If

                Return Table
            End If

            Return Result
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName,
                "Error processing API results: " & ex.Message,
                False,
                "PopulateDeepSeeTable",
                        "Error",
                        44410,
                        GlobalVars.AppConnections.ReturnConnection(m_ConnectionName),
                        Nothing)
            Throw

        End Try
    End Function

    ''' <summary>
    ''' function exist to convert column format to match numbers and text so math can be done with table. 
    ''' </summary>
    ''' <param name="Table"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvertTableTypes(Table As DataTable, Measures As Integer) As DataTable

        ' This builds a typed copy of the table. On any failure the input table is returned
        ' instead, but cells already set to Nothing stay that way.
        Dim typedTable As DataTable = New DataTable
        Dim ColumnDataTypes As List(Of Type) = New List(Of Type)

        Try
            Dim currentView As ViewInfo = GlobalVars.RunInfo.ReturnView()

            ' Measure columns are the last Measures columns. With 5 columns and 2 measures,
            ' indexes 3 and 4 are measures and 0 to 2 are dimensions.
            Dim dimensionalNumber = Table.Columns.Count - Measures

            ' Coumns are Dimensions and Measures 
            For i As Integer = 0 To Table.Columns.Count - 1


                'This is all we need to do on our measures. Everything
                'Else is dimensions being column groups, row groups, and such.
                'All situations should result in strings. Not just certain ones. 
                If i >= dimensionalNumber Then
                    'Measures.
                    If currentView.Measures.Count = 0 Then
                        ' With no view measures defined, every measure column is typed Decimal.
                        ColumnDataTypes.Add(GetType(Decimal))
                    Else
                        For mesureIterator As Integer = 0 To currentView.Measures.Count - 1
                            ' The first view measure whose name matches the column sets the type,
                            ' and under Option Compare Text the match ignores case. Unlisted type
                            ' codes fall back to String.
                            If currentView.Measures(mesureIterator).Name = Table.Columns(i).ColumnName Then
                                Select Case currentView.Measures(mesureIterator).Datatype
                                    Case 1
                                        ColumnDataTypes.Add(GetType(String))
                                    Case 2
                                        ColumnDataTypes.Add(GetType(Date))
                                    Case 3
                                        ColumnDataTypes.Add(GetType(Integer))
                                    Case 26
                                        ColumnDataTypes.Add(GetType(Decimal))
                                    Case 6 '5 is likely, but I'm not sure. So I'm adding extra options for thought. System.DateTime is shared
                                        ColumnDataTypes.Add(GetType(Date))
                                    Case Else
                                        ColumnDataTypes.Add(GetType(String))
                                End Select
                                Exit For
                            End If
                        Next
                        If ColumnDataTypes.Count = i Then ColumnDataTypes.Add(GetType(Decimal))
                        'Need some typing handling.
                    End If
                    Continue For
                End If

                ' Dimension columns default to String, which is also the result for a table with
                ' no rows.
                Dim DataType As Type = GetType(String)

                'get type from first cell in column
                For l As Integer = 0 To Table.Rows.Count - 1


                    ' With an empty NullValueText, row 0 sets the column type, and the first later
                    ' cell of a different type forces String.
                    If currentView.NullValueText = "" Then
                        Dim row = Table.Rows(l)
                        Dim Celldata As String = row(i).ToString

                        Dim ColumnDataType As Type = ReturnColumnType(ReturnMDXDatatype(Celldata))
                        'Database Nulls are showing up in our measures text caption. As a result if we take something that is not supposed to be a decimal
                        'and force convert it to a decimal measure, we will get a DB null because we expect the measure caption column. 
                        If l > 0 Then
                            'We are in Dimension text. And need to assure that all values are strings. 
                            If Table.Rows(l).Item(i).ToString = "" Then
                                'no type assume string need to change this one to null
                                Table.Rows(l).Item(i) = Nothing
                            Else
                                'Our current type doesn't exist in our converted list. We are revalidating our data type at this point to assure that each column has a data type.
                                If DataType IsNot ColumnDataType Then
                                    'If we are a string we have all hit our clause, That a string is a string. So no matter what we will get back Strings unless our type is a date value.
                                    DataType = GetType(String)
                                    Exit For
                                End If
                            End If
                        Else
                            'Dimension row for data type check.
                            'The column of values we are evaluating is checking the data type of the value in its first index
                            'Source data for row 0 not row 1. This is important because we will update the type here based
                            'on the value of cell (0,columnnumber) cell. We also want it to be a type matching Dimension.
                            DataType = ColumnDataType
                        End If
                    Else
                        Dim row As DataRow = Table.Rows(l)
                        'Need to find empty cells
                        'Need a column data type, empty can look like anything, and data dropping
                        'from clear can change the values of cells. we should only be able to
                        'record DB nulls in measured columns. 
                        If row(i) = currentView.NullValueText Then
                            row(i) = Nothing
                            Continue For
                        End If
                        Dim Celldata As String = row(i)

                        Dim ColumnDataType As Type = ReturnColumnType(ReturnMDXDatatype(Celldata))
                        'Database Nulls are showing up in our measures text caption. As a result if we take something that is not supposed to be a decimal
                        'and force convert it to a decimal measure, we will get a DB null because we expect the measure caption column. 
                        If l > 0 Then
                            'We are in Dimension text. And need to assure that all values are strings. 
                            If row(i).ToString = "" Then
                                'no type assume string need to change this one to null
                                Table.Rows(l)(i) = Nothing
                            Else
                                'Our current type doesn't exist in our converted list. 
                                If DataType IsNot ColumnDataType Then
                                    ' Here a mismatch falls back to String and stops scanning,
                                    ' as the branch above does.
                                    DataType = GetType(String)
                                    Exit For
                                End If
                            End If
                        Else
                            'Dimension row for data type check.
                            DataType = ColumnDataType
                        End If
                    End If


                Next
                ColumnDataTypes.Add(DataType)
            Next

            For i As Integer = 0 To Table.Columns.Count - 1
                ' ColumnDataTypes needs exactly one entry per column, in column order.
                typedTable.Columns.Add(Table.Columns(i).ColumnName, ColumnDataTypes(i))
            Next

            For l As Integer = 0 To Table.Rows.Count - 1
                ' ImportRow converts each value to the new column type. A value that cannot be
                ' converted ends in the catch below.
                typedTable.ImportRow(Table.Rows(l))
            Next

        Catch ex As Exception
            ' Any failure returns the input table instead of the typed copy.
            Return Table
        End Try
        Return typedTable

    End Function

    ''' <summary>
    ''' This is the number of cells the API must return for a dense grid. An axis with no groups, or
    ''' no measures, counts as 1, so the minimum is 1.
    ''' </summary>
    Private Function GetExpectedDeepSeeCellCount(ColGroups As List(Of ColGroup), RowGroups As List(Of RowGroup), MeasureCount As Integer) As Integer

        Dim ExpectedRowCount As Integer = GetDeepSeeLeafRowCount(RowGroups)
        Dim ExpectedColCount As Integer = GetDeepSeeLeafColCount(ColGroups)

        If ExpectedRowCount = 0 Then ExpectedRowCount = 1
        If ExpectedColCount = 0 Then ExpectedColCount = 1
        If MeasureCount = 0 Then MeasureCount = 1

        Return ExpectedRowCount * ExpectedColCount * MeasureCount

    End Function

    ''' <summary>
    ''' This counts leaf row groups: a group with no children counts as 1, otherwise its children
    ''' are counted in its place. A top-level A with children a1 and a2, plus a childless B, gives
    ''' 3. Nothing or an empty list gives 0.
    ''' </summary>
    Private Function GetDeepSeeLeafRowCount(RowGroups As List(Of RowGroup)) As Integer

        If RowGroups Is Nothing OrElse RowGroups.Count = 0 Then Return 0

        Dim Count As Integer = 0

        For i As Integer = 0 To RowGroups.Count - 1
            If RowGroups(i).RowValues IsNot Nothing AndAlso RowGroups(i).RowValues.Count > 0 Then
                Count += GetDeepSeeLeafRowCount(RowGroups(i).RowValues)
            Else
                Count += 1
            End If
        Next

        Return Count

    End Function

    ''' <summary>
    ''' This applies the same leaf rule to column groups: a childless group counts as 1, and Nothing
    ''' or an empty list gives 0.
    ''' </summary>
    Private Function GetDeepSeeLeafColCount(ColGroups As List(Of ColGroup)) As Integer

        If ColGroups Is Nothing OrElse ColGroups.Count = 0 Then Return 0

        Dim Count As Integer = 0

        For i As Integer = 0 To ColGroups.Count - 1
            If ColGroups(i).ColValues IsNot Nothing AndAlso ColGroups(i).ColValues.Count > 0 Then
                Count += GetDeepSeeLeafColCount(ColGroups(i).ColValues)
            Else
                Count += 1
            End If
        Next

        Return Count

    End Function

End Class
