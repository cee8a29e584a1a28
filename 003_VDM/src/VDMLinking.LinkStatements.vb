' Builds the join text of a view's SQL from the links stored on its source tables. Each source
' table's links come from OrderTableLinks and are handled in turn: the first join writes both
' table references, later joins write only the destination, repeat links extend the last condition
' with their operand, and Implicit links write only conditions. CreateLinkStatement works on one
' database connection and then swaps command tables for their query text, while
' CreateVoVLinkStatement names tables and columns from the report's view-of-view jobs through
' SetVoVName. Option Compare Text makes every = comparison and Select Case on strings here
' case-insensitive, but not .NET methods such as EndsWith, Replace or List.Contains.
Option Compare Text

Imports VDMDataVisualizer.DatabaseDriver

Partial Module VDMLinking

    ''' <summary>
    ''' Returns the join text for the links of GlobalVars.RunInfo.View whose tables belong to Con,
    ''' or to no connection. A link Type other than Equal, Left, Right, Full or Implicit adds
    ''' nothing. After every link is walked, the trailing operand of the last Implicit link is
    ''' removed, and command tables on Con are rewritten as subqueries. The result is an empty
    ''' string when no link passes the checks, and it has no leading keyword: it is the text that
    ''' follows the caller's own clause keyword.
    ''' </summary>
    Public Function CreateLinkStatement(ByVal Con As ConnectionSchema) As String

        'First time flag
        Dim FirstTime As Boolean = True
        ' PreviousDestinationTables, like FirstTime above, lives across all source tables. A later
        ' JOIN whose destination alias is already listed is skipped, so each destination alias
        ' gets at most one JOIN keyword. Contains compares case-sensitively, unlike the =
        ' comparisons under Option Compare Text.
        Dim PreviousDestinationTables As New List(Of String)
        ' Reassigned for each link before the connection check runs. Its entries are appended only
        ' after a JOIN or repeat condition has been written for that same link.
        Dim AdditionalDestinationTableLinks As List(Of VDMTableLink)
        Dim LinkStatement As String = ""
        ' Holds " Operand ", with its surrounding spaces, for the most recent Implicit link only.
        ' The trim after the loops compares against this exact text.
        Dim LastOperand As String = ""

        ' The source tables are walked in the order the view stores them. Joins from an earlier
        ' table come first in the statement, and a later table's link may find its destination
        ' already joined.
        For Each TempTable As VDMTable In GlobalVars.RunInfo.View.VDMSourceTables

            ' SourceTable and DestinationTable remember the alias pair of the last link that
            ' opened a join. They are reset for each source table, so CheckPreviousTables only
            ' compares links of the same source table.
            Dim SourceTable As String = ""
            Dim DestinationTable As String = ""
            Dim LinkTables As New List(Of VDMTableLink)
            ' OrderTableLinks receives an empty list together with the table. Its return value
            ' replaces LinkTables, so the links walked are only those it returns for TempTable.
            LinkTables = OrderTableLinks(LinkTables, TempTable)

            For Each TempLink As VDMTableLink In LinkTables

                ' Fetched for every link, including Implicit ones and links that the connection
                ' check then rejects. In those cases the result is never appended.
                AdditionalDestinationTableLinks = GetAdditionalDestinationTableLinks(TempLink, TempTable)
                Dim CurrentSourceTable As VDMTable = ReturnVDMTableByAlias(GlobalVars.RunInfo.View, TempLink.SourceTable)
                ' The If below groups as (source on Con AndAlso destination on Con) Or either
                ' Connection is Nothing Or either is "". AndAlso binds tighter than Or, so a table
                ' with no connection lets the link through whatever the other table's connection
                ' is. The plain Or operators evaluate every operand.
                Dim CurrentDestinationTable As VDMTable = ReturnVDMTableByAlias(GlobalVars.RunInfo.View, TempLink.DestinationTable)

                'Check that the connection is equal (on the top of this method we would rather check the Command)
                If (CurrentSourceTable.Connection = Con.ConnectionName _
                        AndAlso CurrentDestinationTable.Connection = Con.ConnectionName _
                        Or CurrentSourceTable.Connection Is Nothing _
                        Or CurrentDestinationTable.Connection Is Nothing _
                        Or CurrentSourceTable.Connection = "" _
                        Or CurrentDestinationTable.Connection = "") Then
                    ' Matching on Type ignores case under Option Compare Text, so "left" selects
                    ' the Left case. Any other Type value falls through, and the link adds no
                    ' text.
                    Select Case TempLink.Type

                        ' Equal writes INNER JOIN. The Left, Right and Full cases below repeat
                        ' this exact branch structure and differ only in the join keyword, so a
                        ' change to one case has to be made to all four.
                        Case "Equal"
                            ' CheckPreviousTables compares the remembered pair with this link's
                            ' aliases. False sends the link down the join path, and this also
                            ' holds for the first link of each source table, where the remembered
                            ' pair is still empty. True sends it to the Else branch, which adds
                            ' only another condition.
                            If CheckPreviousTables(SourceTable, DestinationTable, TempLink.SourceTable, TempLink.DestinationTable) = False Then

                                ' Remembering the pair here gives the next link of this source
                                ' table something to compare against in CheckPreviousTables.
                                SourceTable = TempLink.SourceTable
                                DestinationTable = TempLink.DestinationTable

                                ' Nothing has been written yet, so this first join names both
                                ' tables. Example: references RA and RB with condition C give "RA
                                ' INNER JOIN RB ON C", with no leading space.
                                If FirstTime = True Then
                                    FirstTime = False

                                    LinkStatement = LinkStatement & BuildLinkTableReference(CurrentSourceTable, TempLink.SourceTable) & " INNER JOIN " & BuildLinkTableReference(CurrentDestinationTable, TempLink.DestinationTable) & " ON " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                    ' Listing the destination stops a later link of any source
                                    ' table from joining the same alias again.
                                    PreviousDestinationTables.Add(TempLink.DestinationTable)

                                    'Add the additional link if any
                                    If AdditionalDestinationTableLinks.Count > 0 Then

                                        ' Each additional link extends the ON clause just written
                                        ' as " Operand condition", in list order. Example: operand
                                        ' AND turns "ON C" into "ON C AND C2".
                                        For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                            LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                        Next

                                    End If

                                Else

                                    ' An already joined destination gets no second JOIN. This
                                    ' link's condition and its additional links are then dropped,
                                    ' not added to the earlier ON clause.
                                    If PreviousDestinationTables.Contains(TempLink.DestinationTable) = False Then

                                        ' A continuation join starts with a space and writes only
                                        ' the destination reference. Example: "RA INNER JOIN RB ON
                                        ' C" becomes "RA INNER JOIN RB ON C INNER JOIN RD ON C3".
                                        LinkStatement = LinkStatement & " INNER JOIN " & BuildLinkTableReference(CurrentDestinationTable, TempLink.DestinationTable) & " ON " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                        PreviousDestinationTables.Add(TempLink.DestinationTable)

                                        'Add the aadditional link if any
                                        If AdditionalDestinationTableLinks.Count > 0 Then

                                            For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                                LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                            Next

                                        End If

                                    End If
                                End If
                            Else

                                ' When CheckPreviousTables returns True, no JOIN keyword is
                                ' written and the condition is added at the end of the text with
                                ' the link's own Operand. Example: "... ON C" becomes "... ON C OR
                                ' C4". The destination is added to the list again, and a repeated
                                ' entry does not change how Contains behaves.
                                LinkStatement = LinkStatement & " " & TempLink.Operand & " " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                PreviousDestinationTables.Add(TempLink.DestinationTable)

                                'Add the additional link if any
                                If AdditionalDestinationTableLinks.Count > 0 Then

                                    For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                        LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                    Next

                                End If

                            End If

                        ' LEFT JOIN variant of the Equal branch, with the same pair check,
                        ' first-join handling, duplicate-destination skip and additional-link
                        ' handling. "If FirstTime" tests the same flag as "FirstTime = True" does
                        ' in the other cases.
                        Case "Left"

                            ' The pair check and its True branch behave as in Equal. Only the
                            ' keyword in the written join differs.
                            If CheckPreviousTables(SourceTable, DestinationTable, TempLink.SourceTable, TempLink.DestinationTable) = False Then

                                SourceTable = TempLink.SourceTable
                                DestinationTable = TempLink.DestinationTable

                                If FirstTime Then

                                    FirstTime = False
                                    ' First join of the whole statement with LEFT JOIN. Both
                                    ' references are written because the text is still empty here.
                                    LinkStatement = LinkStatement & BuildLinkTableReference(CurrentSourceTable, TempLink.SourceTable) & " LEFT JOIN " & BuildLinkTableReference(CurrentDestinationTable, TempLink.DestinationTable) & " ON " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                    PreviousDestinationTables.Add(TempLink.DestinationTable)

                                    'Add the additional link if any

                                    If AdditionalDestinationTableLinks.Count > 0 Then

                                        For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                            LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                        Next

                                    End If

                                Else

                                    ' An already joined destination is skipped here too, together
                                    ' with its additional links.
                                    If PreviousDestinationTables.Contains(TempLink.DestinationTable) = False Then

                                        LinkStatement = LinkStatement & " LEFT JOIN " & BuildLinkTableReference(CurrentDestinationTable, TempLink.DestinationTable) & " ON " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                        PreviousDestinationTables.Add(TempLink.DestinationTable)

                                        'Add the additional link if any
                                        If AdditionalDestinationTableLinks.Count > 0 Then

                                            For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                                LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                            Next

                                        End If

                                    End If

                                End If
                            Else

                                ' Repeat link: its condition extends the end of the text with its
                                ' Operand, and no LEFT JOIN is written.
                                LinkStatement = LinkStatement & " " & TempLink.Operand & " " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                PreviousDestinationTables.Add(TempLink.DestinationTable)

                                'Add the additional link if any

                                If AdditionalDestinationTableLinks.Count > 0 Then

                                    For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                        LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                    Next

                                End If

                            End If

                        ' RIGHT JOIN variant of the Equal branch. Its state updates are identical:
                        ' remembered pair, FirstTime and the destination list.
                        Case "Right"

                            If CheckPreviousTables(SourceTable, DestinationTable, TempLink.SourceTable, TempLink.DestinationTable) = False Then

                                SourceTable = TempLink.SourceTable
                                DestinationTable = TempLink.DestinationTable

                                If FirstTime = True Then

                                    FirstTime = False
                                    ' Source and destination references are written only for the
                                    ' first join of the statement. Later RIGHT JOINs name only
                                    ' their destination.
                                    LinkStatement = LinkStatement & BuildLinkTableReference(CurrentSourceTable, TempLink.SourceTable) & " RIGHT JOIN " & BuildLinkTableReference(CurrentDestinationTable, TempLink.DestinationTable) & " ON " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                    PreviousDestinationTables.Add(TempLink.DestinationTable)

                                    'Add the additional link if any
                                    If AdditionalDestinationTableLinks.Count > 0 Then

                                        For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                            LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                        Next

                                    End If
                                Else

                                    If PreviousDestinationTables.Contains(TempLink.DestinationTable) = False Then

                                        ' Continuation RIGHT JOIN. It is written only when the
                                        ' destination alias is not yet listed.
                                        LinkStatement = LinkStatement & " RIGHT JOIN " & BuildLinkTableReference(CurrentDestinationTable, TempLink.DestinationTable) & " ON " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                        PreviousDestinationTables.Add(TempLink.DestinationTable)

                                        'Add the additional link if any

                                        If AdditionalDestinationTableLinks.Count > 0 Then

                                            For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                                LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                            Next

                                        End If

                                    End If

                                End If

                            Else

                                ' A repeat link adds " Operand condition" rather than a new RIGHT
                                ' JOIN.
                                LinkStatement = LinkStatement & " " & TempLink.Operand & " " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                PreviousDestinationTables.Add(TempLink.DestinationTable)

                                'Add the additional link if any
                                If AdditionalDestinationTableLinks.Count > 0 Then

                                    For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                        LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                    Next

                                End If

                            End If

                        ' FULL JOIN variant of the Equal branch, with the same rules for pairs,
                        ' the first join and already joined destinations.
                        Case "Full"

                            If CheckPreviousTables(SourceTable, DestinationTable, TempLink.SourceTable, TempLink.DestinationTable) = False Then

                                SourceTable = TempLink.SourceTable
                                DestinationTable = TempLink.DestinationTable

                                If FirstTime = True Then

                                    FirstTime = False
                                    ' First join of the statement with FULL JOIN, both references
                                    ' included.
                                    LinkStatement = LinkStatement & BuildLinkTableReference(CurrentSourceTable, TempLink.SourceTable) & " FULL JOIN " & BuildLinkTableReference(CurrentDestinationTable, TempLink.DestinationTable) & " ON " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                    PreviousDestinationTables.Add(TempLink.DestinationTable)

                                    'Add the additional link if any

                                    If AdditionalDestinationTableLinks.Count > 0 Then

                                        For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                            LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                        Next

                                    End If

                                Else

                                    If PreviousDestinationTables.Contains(TempLink.DestinationTable) = False Then

                                        ' Continuation FULL JOIN for a destination not yet joined.
                                        LinkStatement = LinkStatement & " FULL JOIN " & BuildLinkTableReference(CurrentDestinationTable, TempLink.DestinationTable) & " ON " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                        PreviousDestinationTables.Add(TempLink.DestinationTable)

                                        'Add the additional link if any
                                        If AdditionalDestinationTableLinks.Count > 0 Then

                                            For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                                LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                            Next

                                        End If

                                    End If

                                End If

                            Else

                                ' A repeat link adds only its condition, joined by its Operand.
                                LinkStatement = LinkStatement & " " & TempLink.Operand & " " & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField)
                                PreviousDestinationTables.Add(TempLink.DestinationTable)

                                'Add the additional link if any
                                If AdditionalDestinationTableLinks.Count > 0 Then

                                    For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                        LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & BuildLinkCondition(TempAdditionalTableLink.SourceTable, TempAdditionalTableLink.SourceField, TempAdditionalTableLink.DestinationTable, TempAdditionalTableLink.DestinationField)

                                    Next

                                End If

                            End If

                        Case "Implicit"

                            ' Implicit links write no JOIN keyword and no table references. They
                            ' append "cond Operand " and change neither FirstTime nor the
                            ' destination list. The operand after the last one is removed at the end.
                            LinkStatement = LinkStatement & BuildLinkCondition(TempLink.SourceTable, TempLink.SourceField, TempLink.DestinationTable, TempLink.DestinationField) & " " & TempLink.Operand & " "
                            ' Overwritten by each Implicit link, so the trim below only looks at
                            ' the operand of the latest one.
                            LastOperand = " " & TempLink.Operand & " "

                    End Select

                End If
            Next

        Next

        ' Example: two Implicit links with operand AND give "X1 AND X2 AND ", which ends with "
        ' AND " and trims to "X1 AND X2". If a join was written after the last Implicit link, the
        ' text no longer ends with that operand and nothing is removed. String.EndsWith here uses
        ' culture-sensitive, case-sensitive comparison, not Option Compare Text.
        If LinkStatement.EndsWith(LastOperand) Then
            LinkStatement = LinkStatement.Substring(0, LinkStatement.Length - LastOperand.Length)
        End If

        'Link command tables too
        For Each TempTable As VDMTable In GlobalVars.RunInfo.View.ReportTables
            ' This step runs after the join text is complete. It only touches report tables
            ' flagged as CommandTable whose Connection matches Con, compared case-insensitively;
            ' tables with no connection are not rewritten here.
            If TempTable.CommandTable Then

                'For the current connection
                If TempTable.Connection = Con.ConnectionName Then

                    ' Oracle does not accept AS before a table alias, so the subquery is followed
                    ' directly by the name. Every other ReturnType gets "As". The ReturnType test
                    ' ignores case.
                    If Con.DConnection.ReturnType = "Oracle" Then
                        ' Every occurrence of the table name written twice with one space between
                        ' is replaced. Example: for a command table named Q, "Q Q" becomes
                        ' "(command text) Q" here and "(command text) As Q" in the other branch.
                        ' String.Replace matches case-sensitively.
                        LinkStatement = LinkStatement.Replace(TempTable.TableName & " " & TempTable.TableName, "(" & TempTable.ReturnCommandText(Con) & ") " & TempTable.TableName)
                    Else
                        LinkStatement = LinkStatement.Replace(TempTable.TableName & " " & TempTable.TableName, "(" & TempTable.ReturnCommandText(Con) & ") As " & TempTable.TableName)

                    End If
                End If

            End If
        Next

        ' Callers get the finished text. A statement made only of Implicit links contains
        ' conditions but no table references.
        Return LinkStatement

    End Function

    ''' <summary>
    ''' Scans Report.VoVJobs for the first job whose ViewName equals Table, ignoring case, and
    ''' builds a name from that job's file name plus "_" and its VoVViewSettings.Type. It returns an
    ''' empty string when no job matches. CreateVoVLinkStatement uses the result both for table
    ''' names and as the prefix of column names.
    ''' </summary>
    Private Function SetVoVName(ByVal Report As ViewInfo, ByVal Table As String) As String
        Dim VoVName As String = ""

        'Find the corresponding VoV name for the table
        For X As Integer = 0 To Report.VoVJobs.Count - 1

            ' The match is on the full ViewName text, path included. Table must therefore carry
            ' the same path that the job stores.
            If Report.VoVJobs(X).ViewName = Table Then

                ' The .VDM test upper-cases first, so any case of the extension matches. Example:
                ' ViewName "C:\Data\Sales.vdm" with Type T gives "Sales_T".
                If Report.VoVJobs(X).ViewName.ToUpper.EndsWith(".VDM") Then
                    VoVName = System.IO.Path.GetFileNameWithoutExtension(Report.VoVJobs(X).ViewName) & "_" & Report.VoVJobs(X).VoVViewSettings.Type
                    ' Exit For keeps the first matching job. Later jobs with the same ViewName are
                    ' never read.
                    Exit For

                Else
                    ' Other files keep their extension, with every dot turned into an underscore.
                    ' Example: "D:\in\orders.v2.csv" with Type T gives "orders_v2_csv_T".
                    ' GetFileName drops the folder first, so dots in folder names never reach the
                    ' result.
                    VoVName = System.IO.Path.GetFileName(Report.VoVJobs(X).ViewName).Replace(".", "_") & "_" & Report.VoVJobs(X).VoVViewSettings.Type
                    Exit For

                End If
            End If

        Next

        Return VoVName
    End Function

    ''' <summary>
    ''' Builds the join text for the report returned by GlobalVars.RunInfo.ReturnView from
    ''' view-of-view names rather than from BuildLinkTableReference and BuildLinkCondition. It walks
    ''' links the same way CreateLinkStatement does but has no connection filter and no
    ''' command-table rewrite. As a side effect it sets VoVName on each table reached through a link
    ''' alias, and that value stays on the table objects after the call.
    ''' </summary>
    Public Function CreateVoVLinkStatement() As String

        ' The view is read once here, and every lookup below uses this Report.
        Dim Report As ViewInfo = GlobalVars.RunInfo.ReturnView

        'First time flag
        Dim FirstTime As Boolean = True
        ' The list stores link aliases, while CheckPreviousTables below receives VoV names. The
        ' already-joined test therefore works per alias, and the pair test per derived name.
        Dim PreviousDestinationTables As New List(Of String)
        Dim AdditionalDestinationTableLinks As List(Of VDMTableLink)
        Dim LinkStatement As String = ""
        Dim LastOperand As String = ""

        ' No connection check follows: every link of every source table reaches the Select Case.
        For Each TempTable As VDMTable In Report.VDMSourceTables

            Dim LinkTables As New List(Of VDMTableLink)
            Dim DestinationTable As String = ""
            Dim SourceTable As String = ""
            ' As in CreateLinkStatement, the walked links are only what OrderTableLinks returns
            ' for this table.
            LinkTables = OrderTableLinks(LinkTables, TempTable)

            For Each TempLink As VDMTableLink In LinkTables

                'Get additional links for the Destination table of the outer loop if any
                AdditionalDestinationTableLinks = GetAdditionalDestinationVoVTableLinks(TempLink, TempTable, Report)
                ' Example: a source table whose TableName maps through SetVoVName to "Sales_T"
                ' gets VoVName "[#Sales_T]". The value is written onto the table object each time
                ' a link reaches it.
                Dim CurrentSourceTable As VDMTable = ReturnVDMTableByAlias(Report, TempLink.SourceTable)
                CurrentSourceTable.VoVName = "[#" & SetVoVName(Report, CurrentSourceTable.TableName) & "]"
                Dim CurrentDestinationTable As VDMTable = ReturnVDMTableByAlias(Report, TempLink.DestinationTable)
                ' Both tables need VoVName set before any text is written, because every branch
                ' below reads it.
                CurrentDestinationTable.VoVName = "[#" & SetVoVName(Report, CurrentDestinationTable.TableName) & "]"

                'First check if it is a self join or a variation of Implicit
                Dim V1 As String = "[" & SetVoVName(Report, CurrentSourceTable.TableName) & "_" & TempLink.SourceField & "]"
                ' Column names combine the derived table name and the field. Example: "Sales_T"
                ' with field Id gives V1 "[Sales_T_Id]", and a condition then reads
                ' "[#Sales_T].[Sales_T_Id] = [#Orders_T].[Orders_T_SaleId]".
                Dim V2 As String = "[" & SetVoVName(Report, CurrentDestinationTable.TableName) & "_" & TempLink.DestinationField & "]"

                ' As in CreateLinkStatement, the Select Case ignores the case of Type, and other
                ' Type values add nothing.
                Select Case TempLink.Type

                    Case "Equal"

                        ' Because the pair check compares VoV names, two aliases of one underlying
                        ' table are indistinguishable to it.
                        If CheckPreviousTables(SourceTable, DestinationTable, CurrentSourceTable.VoVName, CurrentDestinationTable.VoVName) = False Then

                            SourceTable = CurrentSourceTable.VoVName
                            DestinationTable = CurrentDestinationTable.VoVName

                            If FirstTime = True Then

                                FirstTime = False
                                ' First join, written with both VoV names and the V1 = V2
                                ' condition. Example: "[#Sales_T] INNER JOIN [#Orders_T] ON
                                ' [#Sales_T].[Sales_T_Id] = [#Orders_T].[Orders_T_SaleId]".
                                LinkStatement = LinkStatement & CurrentSourceTable.VoVName & " INNER JOIN " & CurrentDestinationTable.VoVName & " ON " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                                ' The alias is recorded, not the VoV name, so a second alias of
                                ' the same table can still be joined.
                                PreviousDestinationTables.Add(TempLink.DestinationTable)

                                'Add the additional link if any
                                If AdditionalDestinationTableLinks.Count > 0 Then

                                    For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                        ' Additional links resolve their own SourceTable and
                                        ' DestinationTable aliases to table names for SetVoVName. The
                                        ' columns are still qualified with the cache names of the
                                        ' current link's tables.
                                        Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                        Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                        LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                    Next

                                End If

                            Else

                                ' The already-joined check is per alias, matching what was stored
                                ' at the first join.
                                If PreviousDestinationTables.Contains(TempLink.DestinationTable) = False Then

                                    ' Continuation INNER JOIN naming only the destination's VoV
                                    ' name.
                                    LinkStatement = LinkStatement & " INNER JOIN " & CurrentDestinationTable.VoVName & " ON " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                                    PreviousDestinationTables.Add(TempLink.DestinationTable)

                                    'Add the additional link if any
                                    If AdditionalDestinationTableLinks.Count > 0 Then

                                        For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                            Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                            Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                            LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                        Next

                                    End If

                                End If
                            End If
                        Else

                            ' Repeat link: " Operand V1-condition" is added to the end of the
                            ' text, and no JOIN is written.
                            LinkStatement = LinkStatement & " " & TempLink.Operand & " " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                            PreviousDestinationTables.Add(TempLink.DestinationTable)

                            'Add the aadditional link if any
                            If AdditionalDestinationTableLinks.Count > 0 Then

                                For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                    Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                    Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                    LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                Next

                            End If

                        End If

                    ' LEFT JOIN variant of the Equal branch, with the same VoV-name pair check and
                    ' alias-based destination list.
                    Case "Left"

                        If CheckPreviousTables(SourceTable, DestinationTable, CurrentSourceTable.VoVName, CurrentDestinationTable.VoVName) = False Then

                            SourceTable = CurrentSourceTable.VoVName
                            DestinationTable = CurrentDestinationTable.VoVName

                            If FirstTime Then

                                FirstTime = False
                                ' First LEFT JOIN of the statement, naming both cache tables.
                                LinkStatement = LinkStatement & CurrentSourceTable.VoVName & " LEFT JOIN " & CurrentDestinationTable.VoVName & " ON " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                                PreviousDestinationTables.Add(TempLink.DestinationTable)

                                'Add the additional link if any
                                If AdditionalDestinationTableLinks.Count > 0 Then

                                    For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                        Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                        Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                        LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                    Next

                                End If

                            Else

                                If PreviousDestinationTables.Contains(TempLink.DestinationTable) = False Then

                                    ' Continuation LEFT JOIN, written only for an alias not yet
                                    ' joined.
                                    LinkStatement = LinkStatement & " LEFT JOIN " & CurrentDestinationTable.VoVName & " ON " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                                    PreviousDestinationTables.Add(TempLink.DestinationTable)

                                    'Add the additional link if any
                                    If AdditionalDestinationTableLinks.Count > 0 Then

                                        For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                            Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                            Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                            LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                        Next

                                    End If

                                End If

                            End If
                        Else

                            ' A repeat link's condition is joined by its Operand and no LEFT JOIN
                            ' keyword is written.
                            LinkStatement = LinkStatement & " " & TempLink.Operand & " " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                            PreviousDestinationTables.Add(TempLink.DestinationTable)

                            'Add the additional link if any
                            If AdditionalDestinationTableLinks.Count > 0 Then

                                For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                    Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                    Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                    LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                Next

                            End If

                        End If

                    ' RIGHT JOIN variant. Its state updates mirror the Equal branch.
                    Case "Right"

                        If CheckPreviousTables(SourceTable, DestinationTable, CurrentSourceTable.VoVName, CurrentDestinationTable.VoVName) = False Then

                            SourceTable = CurrentSourceTable.VoVName
                            DestinationTable = CurrentDestinationTable.VoVName

                            If FirstTime = True Then

                                FirstTime = False
                                ' First RIGHT JOIN of the statement, naming both cache tables.
                                LinkStatement = LinkStatement & CurrentSourceTable.VoVName & " RIGHT JOIN " & CurrentDestinationTable.VoVName & " ON " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                                PreviousDestinationTables.Add(TempLink.DestinationTable)

                                'Add the additional link if any
                                If AdditionalDestinationTableLinks.Count > 0 Then

                                    For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                        Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                        Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                        LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                    Next

                                End If

                            Else

                                If PreviousDestinationTables.Contains(TempLink.DestinationTable) = False Then

                                    ' Continuation RIGHT JOIN for a destination alias not yet
                                    ' listed.
                                    LinkStatement = LinkStatement & " RIGHT JOIN " & CurrentDestinationTable.VoVName & " ON " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                                    PreviousDestinationTables.Add(TempLink.DestinationTable)

                                    'Add the additional link if any
                                    If AdditionalDestinationTableLinks.Count > 0 Then

                                        For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                            Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                            Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                            LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                        Next

                                    End If

                                End If
                            End If

                        Else

                            ' A repeat link adds its condition with its Operand.
                            LinkStatement = LinkStatement & " " & TempLink.Operand & " " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                            PreviousDestinationTables.Add(TempLink.DestinationTable)

                            'Add the additional link if any
                            If AdditionalDestinationTableLinks.Count > 0 Then

                                For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                    Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                    Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                    LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                Next

                            End If

                        End If

                    ' FULL JOIN variant. Its state updates mirror the Equal branch.
                    Case "Full"

                        If CheckPreviousTables(SourceTable, DestinationTable, CurrentSourceTable.VoVName, CurrentDestinationTable.VoVName) = False Then

                            SourceTable = CurrentSourceTable.VoVName
                            DestinationTable = CurrentDestinationTable.VoVName

                            If FirstTime = True Then

                                FirstTime = False
                                ' First FULL JOIN of the statement, naming both cache tables.
                                LinkStatement = LinkStatement & CurrentSourceTable.VoVName & " FULL JOIN " & CurrentDestinationTable.VoVName & " ON " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                                PreviousDestinationTables.Add(TempLink.DestinationTable)

                                'Add the additional link if any
                                If AdditionalDestinationTableLinks.Count > 0 Then

                                    For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                        Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                        Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                        LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                    Next

                                End If

                            Else

                                If PreviousDestinationTables.Contains(TempLink.DestinationTable) = False Then

                                    ' Continuation FULL JOIN for a destination alias not yet
                                    ' listed.
                                    LinkStatement = LinkStatement & " FULL JOIN " & CurrentDestinationTable.VoVName & " ON " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                                    PreviousDestinationTables.Add(TempLink.DestinationTable)

                                    'Add the additional link if any
                                    If AdditionalDestinationTableLinks.Count > 0 Then

                                        For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                            Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                            Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                            LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                        Next

                                    End If

                                End If

                            End If
                        Else

                            ' A repeat link adds its condition with its Operand.
                            LinkStatement = LinkStatement & " " & TempLink.Operand & " " & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2
                            PreviousDestinationTables.Add(TempLink.DestinationTable)

                            'Add the additional link if any
                            If AdditionalDestinationTableLinks.Count > 0 Then

                                For Each TempAdditionalTableLink As VDMTableLink In AdditionalDestinationTableLinks

                                    Dim V3 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.SourceTable).TableName) & "_" & TempAdditionalTableLink.SourceField & "]"
                                    Dim V4 As String = "[" & SetVoVName(Report, ReturnVDMTableByAlias(Report, TempAdditionalTableLink.DestinationTable).TableName) & "_" & TempAdditionalTableLink.DestinationField & "]"
                                    LinkStatement = LinkStatement & " " & TempAdditionalTableLink.Operand & " " & CurrentSourceTable.VoVName & "." & V3 & " = " & CurrentDestinationTable.VoVName & "." & V4

                                Next

                            End If

                        End If

                    Case "Implicit"

                        ' An Implicit link writes "cond Operand " with no JOIN and leaves
                        ' FirstTime, the remembered pair and the destination list unchanged.
                        ' Example: "[#A_T].[A_T_k] = [#B_T].[B_T_k] AND ".
                        LinkStatement = LinkStatement & CurrentSourceTable.VoVName & "." & V1 & " = " & CurrentDestinationTable.VoVName & "." & V2 & " " & TempLink.Operand & " "
                        LastOperand = " " & TempLink.Operand & " "

                End Select

            Next
        Next

        ' Removes only the latest Implicit operand, and only when it ends the text, as in
        ' CreateLinkStatement. Example: "X1 AND X2 AND " becomes "X1 AND X2".
        If LinkStatement.EndsWith(LastOperand) Then
            LinkStatement = LinkStatement.Substring(0, LinkStatement.Length - LastOperand.Length)
        End If

        ' The VoVName values set on the tables during this call remain after it returns.
        Return LinkStatement

    End Function

    ''' <summary>
    ''' Adds a field named FieldName to CurrentTable with the data-type index that
    ''' SmartFilteringProcessing returns for "None", then passes the same field instance to
    ''' AddFieldToFilter. The table and the filter step therefore share one VDMField object.
    ''' </summary>
    Private Sub CreateMasterDeskTable(ByVal CurrentTable As VDMTable, ByVal FieldName As String)

        Dim DesktopField As New VDMField With {
            .FieldName = FieldName,
            .DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype("None")
        }

        'Check if the destination table has a field list to add to
        If CurrentTable.Fields Is Nothing Then
            ' A table can come with Fields set to Nothing, so the list is created before Add.
            CurrentTable.Fields = New List(Of VDMField)
        End If

        'Add the field to the destination table
        CurrentTable.Fields.Add(DesktopField)
        ' The field is already in CurrentTable.Fields when AddFieldToFilter runs.
        AddFieldToFilter(CurrentTable, DesktopField)

    End Sub

    ''' <summary>
    ''' Wraps FieldName in delimiters only when GlobalVars.IdentifierNeedsDelimiters returns True
    ''' for it; otherwise the name comes back unchanged. Square brackets are used when
    ''' VDMSettings.SCSBrackets is set, and double quotes when it is not. The name text itself is
    ''' never altered.
    ''' </summary>
    Private Function SetFieldName(ByVal FieldName As String) As String

        'All SCS fields must be bracketed
        Dim Ans As String
        Dim sOpen As String = ""
        Dim sClose As String = ""

        ' The setting is read on every call, so a change to SCSBrackets affects the next name
        ' built.
        If GlobalVars.VDMSettings.SCSBrackets Then
            sOpen = "["
            sClose = "]"

        Else
            ' """" is the VB literal for a single double-quote character.
            sOpen = """"
            sClose = """"

        End If

        ' Example: for a name that IdentifierNeedsDelimiters accepts, such as Order Date, the
        ' result is [Order Date] with SCSBrackets on and "Order Date" with it off.
        If GlobalVars.IdentifierNeedsDelimiters(FieldName) Then
            Ans = sOpen & FieldName & sClose

        Else
            Ans = FieldName

        End If

        Return Ans

    End Function

    ''' <summary>
    ''' Always returns FieldName inside square brackets. Neither the Brackets argument, the
    ''' SCSBrackets setting nor IdentifierNeedsDelimiters changes the result. Example: Amount gives
    ''' [Amount].
    ''' </summary>
    Private Function SetFieldName(ByVal FieldName As String, Brackets As Boolean) As String
        'All SCS fields must be bracketed
        Dim Ans As String = ""
        Dim sOpen As String = "["
        Dim sClose As String = "]"
        Return sOpen & FieldName & sClose
    End Function

End Module
