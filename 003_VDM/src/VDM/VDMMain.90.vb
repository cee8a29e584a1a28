' Turns the measure, column-group and row-group tree lists into the delimited strings used to
' build pivot and visualization queries. For each measure node, MeasureBuildOnOneSelectedNodePivot
' resolves the field through ReportField lookups and the available connections, then returns a
' field spec plus an aggregate, or Nothing. When it returns Nothing it may also set the shared
' flags LinkedTable, LinkedTableCustomField and ListDistinct, or add to TableOperators, and
' callers read these afterwards. The Visualization*BuildString functions nest tab-prefixed node
' names inside parentheses. Option Compare Text makes every = and <> string test here
' case-insensitive, but Contains and StartsWith still compare ordinally.
Option Compare Text
Imports System.Data.OleDb
Imports DevExpress.Utils.Menu
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.XtraBars.Docking2010
Imports DevExpress.XtraEditors
Imports System.Security.Cryptography.Pkcs
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports System.Net.Mail
Imports VDM.VDMMain.ReportSaveForm
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraSpellChecker
Imports DevExpress.Spreadsheet

Namespace VDM
Partial Public Class VDMMain

    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


#Region "Basket / Folder Processing Code"

    ''' <summary>
    ''' Reads the node's columns: 0 is the field key, 1 the measure, 2 the table spec, 3 the
    ''' aggregate, 5 an enable flag and 6 a calculated flag. CheckCalculatedStatus is True for the
    ''' pivot-table path, and CanCopy separates the source-table caller from the pivot caller.
    ''' </summary>
    Private Function MeasureBuildOnOneSelectedNodePivot(row As DevExpress.XtraTreeList.Nodes.TreeListNode, CanCopy As Boolean, CanOptimize As Boolean, ConSchema As ConnectionSchema, CheckCalculatedStatus As Boolean) As List(Of String)

        Dim CurrentList As New List(Of String)
        Dim CurrentMeasure As String = row.GetValue(1)
        Dim CurrentTable As String = row.GetValue(2)
        Dim CurrentAggregate As String = row.GetValue(3)
        Dim CurrentOption As Object = row.GetValue(5)
        Dim visuallyLinked As Boolean = False
        Dim UnviewableFieldLinked As Boolean = False

        ' A row whose column 5 is explicitly False is skipped, while an empty column 5 is treated
        ' as enabled.
        If row.GetValue(5) IsNot Nothing Then
            If row.GetValue(5) = False Then Return Nothing
        End If
        If CheckCalculatedStatus Then
            If row.GetValue(6) IsNot Nothing Then
                If row.GetValue(6) = True Then Return Nothing
            End If
        End If

        ' The New instance only serves to call GetField, and its result replaces it, so rf is
        ' Nothing when the key is not a known report field.
        Dim rf As New ReportField
        rf = rf.GetField(CurrentReport.View, row.GetValue(0))
        Dim fd As String = ""

        ' For an unknown field, fd starts as the raw key, and rf is built from that key. The
        ' connection is resolved only when more than one connection exists, and the field is then
        ' registered once in MDSLinkedFields.
        If rf Is Nothing Then
            fd = row.GetValue(0)
            rf = New ReportField
            rf.Import(row.GetValue(0))
            If CheckCalculatedStatus Then 'means we're in a pivot table - backend choice will happen wthin pivottable
                Dim Connections As List(Of String) = GetAllConnections()
                If Connections.Count > 1 Then
                    Dim vt As VDMTable = BuildVDMTable(CurrentReport.View, rf.DBTable)
                    If vt IsNot Nothing Then
                        rf.Connection = vt.Connection
                        If Not CurrentReport.View.MDSLinkedFields.Contains(rf) Then CurrentReport.View.MDSLinkedFields.Add(rf)
                        fd = rf.Value
                    End If
                End If
            Else 'not Pivot Table but Source Table/visualization
                Dim Connections As List(Of String) = GetAllConnections()
                If Connections.Count > 1 Then
                    Dim vt As VDMTable = BuildVDMTable(CurrentReport.View, rf.DBTable)
                    If vt IsNot Nothing Then
                        rf.Connection = vt.Connection
                        If Not CurrentReport.View.MDSLinkedFields.Contains(rf) Then CurrentReport.View.MDSLinkedFields.Add(rf)
                        ' Outside the pivot table, a field on another connection is written as the
                        ' placeholder vf{connection:field}, for example vf{Sales:Amount}.
                        fd = "vf{" & rf.Connection & ":" & rf.Field & "}"
                        visuallyLinked = True
                    End If
                End If
            End If
        Else
            If CheckCalculatedStatus Then 'means we're in a pivot table - backend choice will happen wthin pivottable
                fd = rf.Value
            Else 'not Pivot Table but Source Table/visualization
                ' With CanCopy, calculated fields are rejected and all other fields become vf
                ' placeholders. Without it, only calculated fields get through, using their stored
                ' value.
                If CanCopy Then 'must differentiate between when called for pivot table or for source table
                    If rf.Type = "Calculated" Then Return Nothing
                    fd = "vf{" & rf.Connection & ":" & rf.Field & "}"
                    visuallyLinked = True
                Else
                    'gate out calculated field
                    If rf.Type = "Calculated" Then
                        fd = rf.Value
                    Else
                        Return Nothing
                    End If
                End If
            End If
        End If
        ' An empty fd becomes a sentinel string, which is later rejected unless the table spec
        ' passes DateCheck.
        If fd = "" Then
            fd = "TABLE SOURCE ERROR"
        End If
        Dim CurrentFields As String = ""
        Dim crf As New ReportField
        ' The table column may itself name a report field. On the pivot path, a different
        ' non-empty connection sets LinkedTable and stops. Otherwise a differing connection turns
        ' the table into a vf placeholder.
        crf = crf.GetField(CurrentReport.View, CurrentTable)
        If crf IsNot Nothing Then
            If crf.Connection <> "" AndAlso crf.Connection <> rf.Connection AndAlso CheckCalculatedStatus Then
                LinkedTable = True
                Return Nothing
            End If
            If crf.Connection <> rf.Connection Then
                CurrentTable = "vf{" & crf.Connection & ":" & crf.Field & "}"
                UnviewableFieldLinked = True
            End If
        End If

        If visuallyLinked AndAlso UnviewableFieldLinked = False AndAlso Not row.GetValue(6) Then
            'exit function if a database connection filter is needed because of visualization across databases
            'and CurrentTable is not also from another database (and therefore does not need pivot table to manage 
            'and if the measure is not an avalible field choice in the pivot table (a uniquely named field
            Return Nothing
        End If
        '=================Manage Counts Being Counted by Distinct==============================
        If CurrentTable.Contains("?") And fd <> "============SINGLE FIELD============" Then
            ' A "?" in the table spec marks a distinct count. The marker is stripped, ManageCounts
            ' rewrites the table, and the result is always fd|aggregate|table.
            CurrentTable = ManageCounts(CurrentTable.Replace("?", ""), ConSchema)
            CurrentFields = fd & "|" & MeasureAggregate(CurrentMeasure) & "|" & CurrentTable
            CurrentList.Add(CurrentFields)
            CurrentList.Add(CurrentAggregate)
        Else
            If CurrentTable.Contains("?") And fd = "============SINGLE FIELD============" Then
                ' With the single-field sentinel, the stripped table is stored in ListDistinct for
                ' the caller instead of returning a spec.
                ListDistinct = CurrentTable.Replace("?", "")
                Return Nothing
            End If
            If fd = "TABLE SOURCE ERROR" And Not DateCheck(CurrentTable) Then Return Nothing
            ' The check is case-insensitive through ToUpper. Custom tables on the copy path set
            ' both linked flags so the caller routes to the pivot screen.
            If fd.ToUpper.Contains("[CUSTOM]") And CanCopy Then
                LinkedTable = True
                LinkedTableCustomField = True
                Return Nothing 'if the table needs to be customized, we must force it into pivot table screen
            End If
            ' On the pivot path, a field whose connection differs from the schema's connection
            ' cannot be queried directly, so LinkedTable is set.
            If rf.Connection <> "" AndAlso rf.Connection <> ConSchema.ConnectionName AndAlso CheckCalculatedStatus Then
                LinkedTable = True
                Return Nothing
            End If
            ' The table spec is a ";"-separated list, and its segment count is compared with
            ' AppSettings.MaxListSize below.
            Dim PossibleCombinationDuplicate() As String = Split(CurrentTable, ";")

            ' For count aggregates, CanOptimize keeps the full fd expression. Otherwise only the
            ' cleaned field alias is used, e.g. Amount|COUNT DISTINCT|Orders.
            If MeasureAggregate(CurrentMeasure) = "COUNT DISTINCT" Or MeasureAggregate(CurrentMeasure) = "COUNT NON-DISTINCT" Then
                If CanOptimize Then
                    CurrentFields = fd & "|" & MeasureAggregate(CurrentMeasure) & "|" & CurrentTable
                Else
                    CurrentFields = CleanAlias(rf.Field) & "|" & MeasureAggregate(CurrentMeasure) & "|" & CurrentTable
                End If
            Else
                ' Given "A;B;C" (three segments) and a MaxListSize of 2, a COUNT goes through
                ' ConcatCountTables instead of the per-table deduplication below.
                If (MeasureAggregate(CurrentMeasure) = "COUNT" Or MeasureAggregate(CurrentMeasure) = "COUNT DISTINCT") AndAlso PossibleCombinationDuplicate.Count > AppSettings.MaxListSize Then
                    CurrentFields = fd & "|" & MeasureAggregate(CurrentMeasure) & "|" & ConcatCountTables(CurrentTable, ConSchema)
                Else
                    'for this block it is about deduplicating tables joined together when they are two or more of the same table


                    If CurrentTable.StartsWith("(") Then
                        If CanOptimize Then
                            ' Table specs starting with "(" are passed whole to
                            ' MDS_DeduplicateMeasuresTable, which returns the complete field
                            ' string itself rather than only the table part.
                            CurrentFields = MDS_DeduplicateMeasuresTable(CurrentTable, fd, CurrentMeasure, rf.Table, rf.Field)
                        Else
                            ' A fd that is already a COUNT( expression is kept as is, because the
                            ' cleaned alias would lose the expression.
                            If fd.StartsWith("COUNT(") = True Then
                                CurrentFields = MDS_DeduplicateMeasuresTable(CurrentTable, fd, CurrentMeasure, rf.Table, rf.Field)
                            Else
                                CurrentFields = MDS_DeduplicateMeasuresTable(CurrentTable, CleanAlias(rf.Field), CurrentMeasure, rf.Table, CleanAlias(rf.Field))
                            End If
                        End If
                    ElseIf (CurrentTable.StartsWith("(") AndAlso CurrentTable.EndsWith("(")) Or CountCharacter(CurrentTable, "?"c) > 1 Then
                        If CurrentTable.StartsWith("(") Then CurrentTable = CurrentTable.Substring(1, CurrentTable.Length - 1)
                        If CurrentTable.EndsWith("(") Then CurrentTable = CurrentTable.Substring(0, CurrentTable.Length - 1)
                        ' Records the bare table name together with its measure in the shared
                        ' TableOperators list for later query building.
                        Dim MMB As New TableOperator With {
                    .Name = CurrentTable,
                    .POperator = CurrentMeasure
                }
                        TableOperators.Add(MMB)

                        ' A table spec that passes DateCheck is returned on its own, with no field
                        ' or aggregate parts.
                        If DateCheck(CurrentTable) Then
                            CurrentFields = CurrentTable
                        Else
                            If CanOptimize Then
                                CurrentFields = fd & "|" & MeasureAggregate(CurrentMeasure) & "|" & CurrentTable
                            Else
                                If fd.StartsWith("COUNT(") = True Then
                                    CurrentFields = fd & "|" & MeasureAggregate(CurrentMeasure) & "|" & CurrentTable
                                Else
                                    CurrentFields = CleanAlias(rf.Field) & "|" & MeasureAggregate(CurrentMeasure) & "|" & CurrentTable
                                End If
                            End If
                        End If
                    Else
                        ' Plain joined-table lists are deduplicated by
                        ' MDS_DeduplicateJoinedTables. When rf.Field is empty, the alias is taken
                        ' from fd instead.
                        If CanOptimize Then
                            CurrentFields = fd & "|" & MeasureAggregate(CurrentMeasure) & "|" & MDS_DeduplicateJoinedTables(CurrentTable, CurrentMeasure, rf.Table, rf.Field, CanOptimize)
                        Else
                            If fd.StartsWith("COUNT(") = True Then
                                CurrentFields = fd & "|" & MeasureAggregate(CurrentMeasure) & "|" & MDS_DeduplicateJoinedTables(CurrentTable, CurrentMeasure, rf.Table, rf.Field, CanOptimize)
                            Else
                                If rf.Field = "" Then
                                    CurrentFields = GetFieldAlias(fd) & "|" & MeasureAggregate(CurrentMeasure) & "|" & MDS_DeduplicateJoinedTables(CurrentTable, CurrentMeasure, rf.Table, rf.Field, CanOptimize)
                                Else
                                    CurrentFields = CleanAlias(rf.Field) & "|" & MeasureAggregate(CurrentMeasure) & "|" & MDS_DeduplicateJoinedTables(CurrentTable, CurrentMeasure, rf.Table, rf.Field, CanOptimize)
                                End If
                            End If
                        End If
                    End If
                End If

            End If
            ' A successful call always returns exactly two entries: the field spec and the column
            ' 3 aggregate.
            CurrentList.Add(CurrentFields)
            CurrentList.Add(CurrentAggregate)
        End If

        Return CurrentList
    End Function

    ''' <summary>
    ''' Only top-level measure nodes are read. Each name gets a "}" terminator and a leading tab,
    ''' and the first tab is trimmed off.
    ''' </summary>
    Private Function VisualizationMeasureBuildString() As String
        Dim MeasureString As String = ""
        For Each row As DevExpress.XtraTreeList.Nodes.TreeListNode In TLMeasures.Nodes
            MeasureString = MeasureString & Chr(9) & row.GetValue(1) & "}"
        Next
        If MeasureString.Length > 1 Then MeasureString = MeasureString.Substring(1)
        ' Two measures "A" and "B" give "A}" & tab & "B}", which is wrapped as "(A}" & tab &
        ' "B})". A single measure is left unwrapped, and no measures give "".
        If TLMeasures.Nodes.Count > 1 Then
            MeasureString = "(" & MeasureString & ")"
        End If
        Return MeasureString
    End Function
    ''' <summary>
    ''' ColGroups is reassigned rather than appended on each pass, so the last top-level column node
    ''' decides the result.
    ''' </summary>
    Private Function VisualizationColumnGroupsBuildString() As String
        Dim ColGroups As String = ""
        Dim cgc As Integer = TreeListNodeCount(TLColumnGroups)
        If TLColumnGroups.Nodes.Count > 0 Then
            For Each row As DevExpress.XtraTreeList.Nodes.TreeListNode In TLColumnGroups.Nodes
                If row.Nodes.Count > 0 Then
                    If TLMeasures.Nodes.Count > 0 Then
                        ' A node with children contributes its name and an opening " (" followed
                        ' by the depth-1 chain from its first child only.
                        ColGroups = Chr(9) & row.GetValue(1) & " (" & ColumnGroupMultiOrientedParentChild(row.Nodes(0), 1)
                    Else
                        ColGroups = Chr(9) & row.GetValue(1) & " (" & ColumnGroupMultiOrientedParentChild(row.Nodes(0), 1)
                    End If
                Else
                    ' When TreeListNodeCount reports more than one node, a leaf leaves ColGroups
                    ' unchanged.
                    If cgc > 1 Then
                    Else
                        If TLMeasures.Nodes.Count > 0 Then
                            ' A lone leaf column with measures produces tab & "Region;" & measures
                            ' & ")".
                            ColGroups = Chr(9) & row.GetValue(1) & "" & ";" & VisualizationMeasureBuildString() & ")"
                        Else
                            ColGroups = row.GetValue(1) & ""
                        End If
                    End If
                End If
            Next
        Else
            ' With no column groups at all, the string is the measure string alone.
            ColGroups = VisualizationMeasureBuildString()
        End If
        Return ColGroups
    End Function
    ''' <summary>
    ''' Works like the column version but never appends measures. Each pass overwrites RowGroups, so
    ''' only the last top-level row node counts.
    ''' </summary>
    Private Function VisualizationRowGroupsBuildString() As String

        Dim RowGroups As String = ""
        Dim cgc As Integer = TreeListNodeCount(TLRowGroups)
        For Each row As DevExpress.XtraTreeList.Nodes.TreeListNode In TLRowGroups.Nodes
            If row.Nodes.Count > 0 Then
                ' Unlike the column version, this closes the parenthesis it opens.
                RowGroups = Chr(9) & row.GetValue(1) & " (" & RowGroupMultiOrientedParentChild(row.Nodes(0)) & ")"
            Else
                If cgc > 1 Then
                Else
                    RowGroups = row.GetValue(1) & ""
                End If
            End If
        Next
        Return RowGroups
    End Function

    ''' <summary>
    ''' Follows only the first child at each level, so any sibling nodes are ignored. A chain A &gt;
    ''' B &gt; C yields tab &amp; "A (" &amp; tab &amp; "B (C))" when called from the row-group
    ''' builder.
    ''' </summary>
    Private Function RowGroupMultiOrientedParentChild(tn As DevExpress.XtraTreeList.Nodes.TreeListNode) As String
        If tn.Nodes.Count > 0 Then
            Return Chr(9) & tn.GetValue(1) & " (" & RowGroupMultiOrientedParentChild(tn.Nodes.Item(0)) & ")"
        Else
            Return tn.GetValue(1) & ""
        End If
    End Function

#End Region

End Class
End Namespace
