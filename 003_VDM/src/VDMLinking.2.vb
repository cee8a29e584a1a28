' Builds the table-join clause for a view, either for one connection (CreateLinkStatement) or for
' view-of-view names taken from the report's VoVJobs (CreateVoVLinkStatement), and adds small
' helpers for naming, quoting and adding fields. Both builders walk VDMSourceTables and sort each
' table's links with OrderTableLinks. Each link then becomes a new INNER/LEFT/RIGHT/FULL JOIN, an
' extra ON condition, or a bare implicit condition, all appended to one growing string. FirstTable
' and TablesAdded last for the whole walk, so only the first join writes its left-hand table and
' each destination is joined once. TName1/TName2 hold the last pair that opened a join. Option
' Compare Text makes the = operator and Select Case on strings case-insensitive, but
' List.Contains, String.Replace and EndsWith stay case-sensitive.
Option Compare Text
Imports System.IO
Imports System.Reflection.Emit
Imports DevExpress.XtraEditors.Filtering.Templates
Imports Microsoft.Win32
Imports VDM5

Partial Module VDMLinking
    ''' <summary>
    ''' Returns the join clause for the tables of connection Con, or an empty string when no link
    ''' qualifies. Links whose tables sit on another connection are skipped, and command tables are
    ''' swapped for their command text at the end. Example: links A→B Equal and B→C Left give "A
    ''' INNER JOIN B ON &lt;cond&gt; LEFT JOIN C ON &lt;cond&gt;". BuildLinkTableReference writes
    ''' the table references and BuildLinkCondition writes the conditions.
    ''' </summary>
    Public Function CreateLinkStatement(ByVal Con As ConnectionSchema) As String
        Dim I As VDMTable
        ' Set to False by whichever link writes the first JOIN. Only that link writes its source
        ' table reference, so every later join attaches to the growing clause with just its
        ' destination.
        Dim FirstTable As Boolean = True
        ' Holds the aliases of destination tables already joined, across all source tables. A new
        ' pair whose destination is listed here adds nothing. Contains is case-sensitive even
        ' under Option Compare Text.
        Dim TablesAdded As New List(Of String)
        Dim LinkStatement As String = ""
        ' TName1/TName2 hold the source and destination aliases of the last pair that opened a
        ' join. CheckPreviousTables compares each link against them to choose between a new JOIN
        ' and an extra ON condition.
        Dim TName1 As String = ""
        Dim TName2 As String = ""
        'Sort the tablelinks (in case the left table is NOT in the leftside of the relation
        For Each I In RunInfo.View.VDMSourceTables
            'Check previous Table
            TName1 = ""
            TName2 = ""
            ' OrderTableLinks gets an empty list and the current table, and its return value
            ' replaces the list; only the returned order is used below.
            Dim sortedList As New List(Of VDMTableLink)
            sortedList = OrderTableLinks(sortedList, I)
            For Each Link As VDMTableLink In sortedList
                ' Further links fetched for this link's destination. Each one is appended after
                ' the main ON condition, chained by its own Operand.
                Dim LinkTableAdditional As List(Of VDMTableLink) = GetAdditionalDestinationTableLinks(Link, I)
                ' Both ends are resolved from the aliases stored on the link. ST supplies a table
                ' reference only for the very first join; DT supplies one for every join.
                Dim ST As VDMTable = ReturnVDMTableByAlias(RunInfo.View, Link.SourceTable)
                Dim DT As VDMTable = ReturnVDMTableByAlias(RunInfo.View, Link.DestinationTable)
                'Check if the ST and the DT is in the same connection
                If (ST.Connection = Con.ConnectionName And DT.Connection = Con.ConnectionName) Or (ST.Connection Is Nothing Or DT.Connection Is Nothing Or ST.Connection = "" Or DT.Connection = "") Then
                    ' Matched case-insensitively under Option Compare Text; a type outside these
                    ' five adds nothing to the statement.
                    Select Case Link.Type
                        Case "Equal"
                            ' False means this pair differs from TName1/TName2, so a new join is
                            ' opened and the pair is recorded. Otherwise the link only extends the
                            ' ON clause already open (the Else branch below).
                            If CheckPreviousTables(TName1, TName2, Link.SourceTable, Link.DestinationTable) = False Then
                                TName1 = Link.SourceTable
                                TName2 = Link.DestinationTable
                                If FirstTable Then
                                    FirstTable = False
                                    ' First join of the whole statement: both table references are
                                    ' written, e.g. "A INNER JOIN B ON <cond>".
                                    LinkStatement &= BuildLinkTableReference(ST, Link.SourceTable) & " INNER JOIN " & BuildLinkTableReference(DT, Link.DestinationTable) & " ON " & _
                                        BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                    ' Records the destination alias so that a later link reaching
                                    ' the same table opens no second join.
                                    TablesAdded.Add(Link.DestinationTable)
                                    If LinkTableAdditional.Count > 0 Then
                                        For Each Additional In LinkTableAdditional
                                            ' Each additional condition is chained with its own
                                            ' Operand, e.g. " AND <cond>" when that operand is
                                            ' AND.
                                            LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                        Next
                                    End If
                                Else
                                    ' Later joins add only the destination. If that alias was
                                    ' already joined, nothing is appended for this link or its
                                    ' additional links, though TName1/TName2 were already moved to
                                    ' this pair.
                                    If TablesAdded.Contains(Link.DestinationTable) = False Then
                                        LinkStatement &= " INNER JOIN " & BuildLinkTableReference(DT, Link.DestinationTable) & " ON " & _
                                            BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                        TablesAdded.Add(Link.DestinationTable)
                                        If LinkTableAdditional.Count > 0 Then
                                            For Each Additional In LinkTableAdditional
                                                LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                            Next
                                        End If
                                    End If
                                End If
                            Else
                                ' Same pair as the previous join: the condition goes into the open
                                ' ON clause with the link's own operand, e.g. " AND <cond>". The
                                ' destination is added to TablesAdded again; repeats in that list
                                ' do not change what Contains answers.
                                LinkStatement &= " " & Link.Operand & " " & BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                TablesAdded.Add(Link.DestinationTable)
                                If LinkTableAdditional.Count > 0 Then
                                    For Each Additional In LinkTableAdditional
                                        LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                    Next
                                End If
                            End If
                        ' Same flow as the Equal case, with LEFT JOIN as the keyword and the
                        ' link's source kept on the left side.
                        Case "Left"
                            If CheckPreviousTables(TName1, TName2, Link.SourceTable, Link.DestinationTable) = False Then
                                TName1 = Link.SourceTable
                                TName2 = Link.DestinationTable
                                If FirstTable Then
                                    FirstTable = False
                                    LinkStatement &= BuildLinkTableReference(ST, Link.SourceTable) & " LEFT JOIN " & BuildLinkTableReference(DT, Link.DestinationTable) & " ON " & _
                                        BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                    TablesAdded.Add(Link.DestinationTable)
                                    If LinkTableAdditional.Count > 0 Then
                                        For Each Additional In LinkTableAdditional
                                            LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                        Next
                                    End If
                                Else
                                    If TablesAdded.Contains(Link.DestinationTable) = False Then
                                        LinkStatement &= " LEFT JOIN " & BuildLinkTableReference(DT, Link.DestinationTable) & " ON " & _
                                            BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                        TablesAdded.Add(Link.DestinationTable)
                                        If LinkTableAdditional.Count > 0 Then
                                            For Each Additional In LinkTableAdditional
                                                LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                            Next
                                        End If
                                    End If
                                End If
                            Else
                                LinkStatement &= " " & Link.Operand & " " & BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                TablesAdded.Add(Link.DestinationTable)
                                If LinkTableAdditional.Count > 0 Then
                                    For Each Additional In LinkTableAdditional
                                        LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                    Next
                                End If
                            End If
                        ' Same flow as the Equal case, with RIGHT JOIN as the keyword.
                        Case "Right"
                            If CheckPreviousTables(TName1, TName2, Link.SourceTable, Link.DestinationTable) = False Then
                                TName1 = Link.SourceTable
                                TName2 = Link.DestinationTable
                                If FirstTable Then
                                    FirstTable = False
                                    LinkStatement &= BuildLinkTableReference(ST, Link.SourceTable) & " RIGHT JOIN " & BuildLinkTableReference(DT, Link.DestinationTable) & " ON " & _
                                        BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                    TablesAdded.Add(Link.DestinationTable)
                                    If LinkTableAdditional.Count > 0 Then
                                        For Each Additional In LinkTableAdditional
                                            LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                        Next
                                    End If
                                Else
                                    If TablesAdded.Contains(Link.DestinationTable) = False Then
                                        LinkStatement &= " RIGHT JOIN " & BuildLinkTableReference(DT, Link.DestinationTable) & " ON " & _
                                            BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                        TablesAdded.Add(Link.DestinationTable)
                                        If LinkTableAdditional.Count > 0 Then
                                            For Each Additional In LinkTableAdditional
                                                LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                            Next
                                        End If
                                    End If
                                End If
                            Else
                                LinkStatement &= " " & Link.Operand & " " & BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                TablesAdded.Add(Link.DestinationTable)
                                If LinkTableAdditional.Count > 0 Then
                                    For Each Additional In LinkTableAdditional
                                        LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                    Next
                                End If
                            End If
                        ' Same flow as the Equal case, with FULL JOIN as the keyword.
                        Case "Full"
                            If CheckPreviousTables(TName1, TName2, Link.SourceTable, Link.DestinationTable) = False Then
                                TName1 = Link.SourceTable
                                TName2 = Link.DestinationTable
                                If FirstTable Then
                                    FirstTable = False
                                    LinkStatement &= BuildLinkTableReference(ST, Link.SourceTable) & " FULL JOIN " & BuildLinkTableReference(DT, Link.DestinationTable) & " ON " & _
                                        BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                    TablesAdded.Add(Link.DestinationTable)
                                    If LinkTableAdditional.Count > 0 Then
                                        For Each Additional In LinkTableAdditional
                                            LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                        Next
                                    End If
                                Else
                                    If TablesAdded.Contains(Link.DestinationTable) = False Then
                                        LinkStatement &= " FULL JOIN " & BuildLinkTableReference(DT, Link.DestinationTable) & " ON " & _
                                            BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                        TablesAdded.Add(Link.DestinationTable)
                                        If LinkTableAdditional.Count > 0 Then
                                            For Each Additional In LinkTableAdditional
                                                LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                            Next
                                        End If
                                    End If
                                End If
                            Else
                                LinkStatement &= " " & Link.Operand & " " & BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField)
                                TablesAdded.Add(Link.DestinationTable)
                                If LinkTableAdditional.Count > 0 Then
                                    For Each Additional In LinkTableAdditional
                                        LinkStatement &= " " & Additional.Operand & " " & BuildLinkCondition(Additional.SourceTable, Additional.SourceField, Additional.DestinationTable, Additional.DestinationField)
                                    Next
                                End If
                            End If
                        ' Implicit links write only a condition followed by the operand, with no
                        ' JOIN keyword. FirstTable, TName1/TName2 and TablesAdded are untouched,
                        ' so a join link that follows still counts as the first.
                        Case "Implicit"
                            LinkStatement &= BuildLinkCondition(Link.SourceTable, Link.SourceField, Link.DestinationTable, Link.DestinationField) & " " & Link.Operand & " "
                            Dim ImplicitOperand As String = " " & Link.Operand & " "
                    End Select
                End If
            Next
        Next
        ' Once all links are placed, each command table on Con has its reference replaced by its
        ' command text as a derived table. Only text of the form "Name Name" (the table name, a
        ' space, then the name again) is matched, and String.Replace is case-sensitive.
        For Each I In RunInfo.View.ReportTables
            If I.CommandTable Then
                If I.Connection = Con.ConnectionName Then
                    ' Oracle gets the alias straight after the closing parenthesis because it does
                    ' not accept AS before a table alias. Every other ReturnType gets ") As Name".
                    If Con.DConnection.ReturnType = "Oracle" Then
                        LinkStatement = LinkStatement.Replace(I.TableName & " " & I.TableName, "(" & I.ReturnCommandText(Con) & ") " & I.TableName)
                    Else
                        LinkStatement = LinkStatement.Replace(I.TableName & " " & I.TableName, "(" & I.ReturnCommandText(Con) & ") As " & I.TableName)
                    End If
                End If
            End If
        Next
        Return LinkStatement
    End Function
    ''' <summary>
    ''' Finds the first VoV job whose ViewName equals Table (case-insensitively under Option Compare
    ''' Text) and builds a name from its file name plus VoVViewSettings.Type. Returns an empty
    ''' string when no job matches.
    ''' </summary>
    Private Function SetVoVName(ByVal Report As ViewInfo, ByVal Table As String) As String
        Dim Val As String = ""
        For I As Integer = 0 To Report.VoVJobs.Count - 1
            If Report.VoVJobs(I).ViewName = Table Then
                ' Example with Type T: "Sales.vdm" gives "Sales_T", since the extension is dropped
                ' and any casing of .vdm counts. "C:\Data\sales.csv" gives "sales_csv_T", since
                ' that extension is kept and every dot becomes an underscore.
                If Report.VoVJobs(I).ViewName.ToUpper.EndsWith(".VDM") Then
                    Return IO.Path.GetFileNameWithoutExtension(Report.VoVJobs(I).ViewName) & "_" & Report.VoVJobs(I).VoVViewSettings.Type
                Else
                    Return IO.Path.GetFileName(Report.VoVJobs(I).ViewName).Replace(".", "_") & "_" & Report.VoVJobs(I).VoVViewSettings.Type
                End If
            End If
        Next
        Return Val
    End Function
    ''' <summary>
    ''' Builds the join clause for a view-of-view run. Every table is written as [#&lt;name&gt;] and
    ''' every field as [&lt;name&gt;_&lt;field&gt;], with &lt;name&gt; from SetVoVName. The flow
    ''' mirrors CreateLinkStatement, but there is no connection filter and no command-table step.
    ''' Conditions are written inline as equality tests instead of through BuildLinkCondition, and a
    ''' trailing implicit operand is trimmed.
    ''' </summary>
    Public Function CreateVoVLinkStatement() As String
        Dim Report As ViewInfo = RunInfo.ReturnView
        Dim FirstTable As Boolean = True
        Dim TablesAdded As New List(Of String)
        Dim LinkStatement As String = ""
        ' Operand text of the most recent Implicit link, with its surrounding spaces; used after
        ' the loops to cut a dangling operand.
        Dim LastOper As String = ""
        'Sort the tablelinks (in case the left table is NOT in the leftside of the relation
        For Each I In Report.VDMSourceTables
            'Check previous Table
            Dim TName1 As String = ""
            Dim TName2 As String = ""
            Dim sortedList As New List(Of VDMTableLink)
            sortedList = OrderTableLinks(sortedList, I)
            For Each Link As VDMTableLink In sortedList
                ' The VoV form of the additional-link lookup also takes the report.
                Dim LinkTableAdditional As List(Of VDMTableLink) = GetAdditionalDestinationVoVTableLinks(Link, I, Report)
                Dim ST As VDMTable = ReturnVDMTableByAlias(Report, Link.SourceTable)
                ' Sets VoVName on the resolved table object from its TableName, not its alias. A
                ' job named Sales.vdm with Type T gives [#Sales_T]; with no matching job the name
                ' becomes [#].
                ST.VoVName = "[#" & SetVoVName(Report, ST.TableName) & "]"
                Dim DT As VDMTable = ReturnVDMTableByAlias(Report, Link.DestinationTable)
                DT.VoVName = "[#" & SetVoVName(Report, DT.TableName) & "]"
                ' Field names carry the same prefix: field ID of that table becomes [Sales_T_ID],
                ' so a condition reads [#Sales_T].[Sales_T_ID] = [#...].[..._ID].
                Dim SField As String = "[" & SetVoVName(Report, ST.TableName) & "_" & Link.SourceField & "]"
                Dim DField As String = "[" & SetVoVName(Report, DT.TableName) & "_" & Link.DestinationField & "]"
                Select Case Link.Type
                    Case "Equal"
                        ' Pairs are compared here by VoV names, while TablesAdded still records
                        ' the link's destination alias.
                        If CheckPreviousTables(TName1, TName2, ST.VoVName, DT.VoVName) = False Then
                            TName1 = ST.VoVName
                            TName2 = DT.VoVName
                            If FirstTable Then
                                FirstTable = False
                                ' Example: "[#A_T] INNER JOIN [#B_T] ON [#A_T].[A_T_id] =
                                ' [#B_T].[B_T_id]".
                                LinkStatement &= ST.VoVName & " INNER JOIN " & DT.VoVName & " ON " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                                TablesAdded.Add(Link.DestinationTable)
                                If LinkTableAdditional.Count > 0 Then
                                    For Each Additional In LinkTableAdditional
                                        ' Additional field names come from the additional link's
                                        ' own table strings, passed straight to SetVoVName. They
                                        ' are qualified with the main link's ST and DT names,
                                        ' though.
                                        Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                        Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                        LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                    Next
                                End If
                            Else
                                ' Destination already joined: nothing is appended, but
                                ' TName1/TName2 were still moved to this pair above.
                                If TablesAdded.Contains(Link.DestinationTable) = False Then
                                    LinkStatement &= " INNER JOIN " & DT.VoVName & " ON " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                                    TablesAdded.Add(Link.DestinationTable)
                                    If LinkTableAdditional.Count > 0 Then
                                        For Each Additional In LinkTableAdditional
                                            Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                            Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                            LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            ' Repeat of the open pair: the equality is appended to the current ON
                            ' clause with the link's Operand.
                            LinkStatement &= " " & Link.Operand & " " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                            TablesAdded.Add(Link.DestinationTable)
                            If LinkTableAdditional.Count > 0 Then
                                For Each Additional In LinkTableAdditional
                                    Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                    Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                    LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                Next
                            End If
                        End If
                    ' Same flow as the Equal case, with LEFT JOIN.
                    Case "Left"
                        If CheckPreviousTables(TName1, TName2, ST.VoVName, DT.VoVName) = False Then
                            TName1 = ST.VoVName
                            TName2 = DT.VoVName
                            If FirstTable Then
                                FirstTable = False
                                LinkStatement &= ST.VoVName & " LEFT JOIN " & DT.VoVName & " ON " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                                TablesAdded.Add(Link.DestinationTable)
                                If LinkTableAdditional.Count > 0 Then
                                    For Each Additional In LinkTableAdditional
                                        Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                        Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                        LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                    Next
                                End If
                            Else
                                If TablesAdded.Contains(Link.DestinationTable) = False Then
                                    LinkStatement &= " LEFT JOIN " & DT.VoVName & " ON " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                                    TablesAdded.Add(Link.DestinationTable)
                                    If LinkTableAdditional.Count > 0 Then
                                        For Each Additional In LinkTableAdditional
                                            Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                            Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                            LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            LinkStatement &= " " & Link.Operand & " " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                            TablesAdded.Add(Link.DestinationTable)
                            If LinkTableAdditional.Count > 0 Then
                                For Each Additional In LinkTableAdditional
                                    Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                    Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                    LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                Next
                            End If
                        End If
                    ' Same flow as the Equal case, with RIGHT JOIN.
                    Case "Right"
                        If CheckPreviousTables(TName1, TName2, ST.VoVName, DT.VoVName) = False Then
                            TName1 = ST.VoVName
                            TName2 = DT.VoVName
                            If FirstTable Then
                                FirstTable = False
                                LinkStatement &= ST.VoVName & " RIGHT JOIN " & DT.VoVName & " ON " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                                TablesAdded.Add(Link.DestinationTable)
                                If LinkTableAdditional.Count > 0 Then
                                    For Each Additional In LinkTableAdditional
                                        Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                        Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                        LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                    Next
                                End If
                            Else
                                If TablesAdded.Contains(Link.DestinationTable) = False Then
                                    LinkStatement &= " RIGHT JOIN " & DT.VoVName & " ON " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                                    TablesAdded.Add(Link.DestinationTable)
                                    If LinkTableAdditional.Count > 0 Then
                                        For Each Additional In LinkTableAdditional
                                            Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                            Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                            LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            LinkStatement &= " " & Link.Operand & " " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                            TablesAdded.Add(Link.DestinationTable)
                            If LinkTableAdditional.Count > 0 Then
                                For Each Additional In LinkTableAdditional
                                    Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                    Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                    LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                Next
                            End If
                        End If
                    ' Same flow as the Equal case, with FULL JOIN.
                    Case "Full"
                        If CheckPreviousTables(TName1, TName2, ST.VoVName, DT.VoVName) = False Then
                            TName1 = ST.VoVName
                            TName2 = DT.VoVName
                            If FirstTable Then
                                FirstTable = False
                                LinkStatement &= ST.VoVName & " FULL JOIN " & DT.VoVName & " ON " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                                TablesAdded.Add(Link.DestinationTable)
                                If LinkTableAdditional.Count > 0 Then
                                    For Each Additional In LinkTableAdditional
                                        Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                        Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                        LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                    Next
                                End If
                            Else
                                If TablesAdded.Contains(Link.DestinationTable) = False Then
                                    LinkStatement &= " FULL JOIN " & DT.VoVName & " ON " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                                    TablesAdded.Add(Link.DestinationTable)
                                    If LinkTableAdditional.Count > 0 Then
                                        For Each Additional In LinkTableAdditional
                                            Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                            Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                            LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            LinkStatement &= " " & Link.Operand & " " & ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField
                            TablesAdded.Add(Link.DestinationTable)
                            If LinkTableAdditional.Count > 0 Then
                                For Each Additional In LinkTableAdditional
                                    Dim ASField As String = "[" & SetVoVName(Report, Additional.SourceTable) & "_" & Additional.SourceField & "]"
                                    Dim ADField As String = "[" & SetVoVName(Report, Additional.DestinationTable) & "_" & Additional.DestinationField & "]"
                                    LinkStatement &= " " & Additional.Operand & " " & ST.VoVName & "." & ASField & " = " & DT.VoVName & "." & ADField
                                Next
                            End If
                        End If
                    ' Implicit links add "cond Operand " without touching FirstTable,
                    ' TName1/TName2 or TablesAdded. LastOper remembers the operand so the final
                    ' one can be cut off.
                    Case "Implicit"
                        LinkStatement &= ST.VoVName & "." & SField & " = " & DT.VoVName & "." & DField & " " & Link.Operand & " "
                        LastOper = " " & Link.Operand & " "
                End Select
            Next
        Next
        ' Removes the operand left after the last condition. Implicit links joined by AND give "x
        ' = y AND p = q AND "; LastOper is " AND " (5 characters), so those 5 are cut. With no
        ' implicit link LastOper is empty, EndsWith returns True, and zero characters are removed.
        If LinkStatement.EndsWith(LastOper) Then
            LinkStatement = LinkStatement.Substring(0, LinkStatement.Length - LastOper.Length)
        End If
        Return LinkStatement
    End Function
    ''' <summary>
    ''' Appends a field named FieldName to CurrentTable and then registers it through
    ''' AddFieldToFilter. Its DataTypeIndex comes from
    ''' SmartFilteringProcessing.ReturnImageFromDatatype("None").
    ''' </summary>
    Private Sub CreateMasterDeskTable(ByVal CurrentTable As VDMTable, ByVal FieldName As String)
        Dim NewField As New VDMField With {.FieldName = FieldName, .DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype("None")}
        ' A table may arrive with no Fields list; creating one here keeps the Add below from
        ' hitting a null reference.
        If CurrentTable.Fields Is Nothing Then
            CurrentTable.Fields = New List(Of VDMField)
        End If
        CurrentTable.Fields.Add(NewField)
        AddFieldToFilter(CurrentTable, NewField)
    End Sub
    ''' <summary>
    ''' Wraps FieldName in square brackets when VDMSettings.SCSBrackets is set, otherwise in double
    ''' quotes, but only when IdentifierNeedsDelimiters returns True. Otherwise the name comes back
    ''' unchanged.
    ''' </summary>
    Private Function SetFieldName(ByVal FieldName As String) As String
        Dim StartDelim As String = ""
        Dim EndDelim As String = ""
        If VDMSettings.SCSBrackets Then
            StartDelim = "["
            EndDelim = "]"
        Else
            ' """" is the VB literal for a single double-quote character.
            StartDelim = """"
            EndDelim = """"
        End If
        If IdentifierNeedsDelimiters(FieldName) Then
            Return StartDelim & FieldName & EndDelim
        Else
            Return FieldName
        End If
    End Function
    ''' <summary>
    ''' Overload that always wraps FieldName in square brackets, consulting neither SCSBrackets nor
    ''' IdentifierNeedsDelimiters; Amount becomes [Amount].
    ''' </summary>
    Private Function SetFieldName(ByVal FieldName As String, ByVal Brackets As Boolean) As String
        Dim StartDelim As String = ""
        Dim EndDelim As String = ""
        StartDelim = "["
        EndDelim = "]"
        Return StartDelim & FieldName & EndDelim
    End Function

End Module
