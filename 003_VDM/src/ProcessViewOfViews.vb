' Combines the result tables of several view runs into one Views-of-Views grid. BuildVoVsDataSet
' stores the current run's detail or summary table in GlobalVars.dsVoV under a name derived from
' the view name. ProcessVoVDataSet then reads the tables held there and gathers the distinct
' values of their leading 1 to 6 key columns into the first table. It merges the other tables into
' that table through the matching MergeDataTables function and publishes the sorted result to
' BindingTableFiltered and the report grid. SetVoVColumnOrder reorders whatever
' BindingTableFiltered holds, so it follows ProcessVoVDataSet, and Option Compare Text makes the
' string = comparisons here ignore case.
Option Compare Text

Imports System.IO

''' <summary>
''' Holds no state of its own. The routines read and write GlobalVars (RunInfo, dsVoV, the summary
''' and binding tables) and the VDMMain form, so their results depend on what earlier steps of the
''' run left there.
''' </summary>
Module ProcessViewOfViews
#Region "Build and Process VoV"
    ' Subroutine Comments Start
    '++
    'FUNCTION:        BuildVoVsDataSet
    '
    'LANGUAGE:        Visual Basic
    '
    'DESCRIPTION:     This subroutine builds the base result dataset before it is processed as a Views-of-Views (VoV) setup.
    '
    'PARAMETERS:      None.
    '
    '--
    'Subroutine Comments End

    Public Sub BuildVoVsDataSet()
#Disable Warning BC42353
        ' An exception in any option branch lands in the Catch at the end, which records it as a
        ' view error and logs it. Tables already removed from or added to dsVoV before the failure
        ' stay that way.
        Try
            ' Both locals are placeholders. Each branch points them at an existing global table or
            ' at a freshly built one before naming it.
            Dim dtBuildVoVDetails As New DataTable
            Dim dtBuildVoVSummary As New DataTable

            ' Select Case on strings follows Option Compare Text, so "BuildDataSet" and
            ' "builddataset" choose the same branch. A VoVOption that matches neither label leaves
            ' dsVoV untouched.
            Select Case GlobalVars.RunInfo.VoV.VoVOption
                Case "BuildDataSet"
                    ' Details stores the detail rows, Summary stores the summary rows and
                    ' DetailsAndSummary stores both, each under its own suffixed name. Any other
                    ' value falls through and nothing is stored.
                    If GlobalVars.RunInfo.View.VoVSummaryType = "Details" Then
                        ' An empty filtered table is treated as no filter result, so the
                        ' unfiltered BindingTable is used and also written back into
                        ' BindingTableFiltered. Example: a filter that leaves 0 rows makes the
                        ' whole binding table the detail table for this view.
                        If GlobalVars.AppConnections.BindingTableFiltered.Rows.Count = 0 Then
                            GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.AppConnections.BindingTable
                            dtBuildVoVDetails = GlobalVars.AppConnections.BindingTableFiltered
                        Else
                            dtBuildVoVDetails = GlobalVars.AppConnections.BindingTableFiltered
                        End If

                        ' String.Contains compares ordinally and ignores Option Compare Text,
                        ' which is why ToUpper is needed: "Sales.vdm_12" and "Sales.VDM_12" both
                        ' take this branch. This branch puts the run number into the table name.
                        If GlobalVars.RunInfo.View.ViewName.ToUpper.Contains(".VDM_") Then
                            ' Path.GetExtension keeps the leading dot, so skipping 5 characters
                            ' drops ".VDM_" and leaves the run number. Example:
                            ' "C:\Views\Sales.Q1.VDM_12" gives ".VDM_12", then "12", which the
                            ' implicit conversion turns into 12. A suffix that is not a whole
                            ' number throws and ends in the Catch below.
                            Dim intVIDRun As Integer = Path.GetExtension(GlobalVars.RunInfo.View.ViewName).Substring(5)
                            ' Continuing the example, the file name without extension is
                            ' "Sales.Q1". Its dots become underscores and the table is named
                            ' "Sales_Q1_12_Details", so different run numbers keep several runs of
                            ' one view apart in dsVoV.
                            dtBuildVoVDetails.TableName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_" & intVIDRun & "_Details"
                            ' The namespace gets the same text as the name. DataTableCollection
                            ' identifies tables by name and namespace together, so the pair stays
                            ' unique as long as the names do.
                            dtBuildVoVDetails.Namespace = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_" & intVIDRun & "_Details"
                        Else
                            ' Without the ".VDM_" marker no run number is added. Example:
                            ' "Orders.Monthly.cqv" becomes "Orders_Monthly_Details", so a second
                            ' run of that view reuses the name and replaces the earlier table
                            ' below.
                            dtBuildVoVDetails.TableName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_Details"
                            dtBuildVoVDetails.Namespace = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_Details"
                        End If

                        ' ResetDS runs before the search, so the lookup and the Add below work on
                        ' dsVoV as ResetDS leaves it.
                        VDMMain.ResetDS()
                        ' Replaces a stored table of the same name instead of keeping two. The
                        ' loop bound is fixed on entry, and Exit For follows RemoveAt at once, so
                        ' the indexes shifted by the removal are never read. Names are compared
                        ' with = and therefore without regard to case.
                        For intCount = 0 To GlobalVars.dsVoV.Tables.Count - 1
                            If GlobalVars.dsVoV.Tables(intCount).TableName = dtBuildVoVDetails.TableName Then
                                GlobalVars.dsVoV.Tables.RemoveAt(intCount)
                                Exit For
                            End If
                        Next
                        ' Tables.Add rejects a second table with the same name and namespace, and
                        ' it rejects a table that already belongs to another DataSet. The removal
                        ' above handles the first case for tables held in dsVoV.
                        GlobalVars.dsVoV.Tables.Add(dtBuildVoVDetails)

                    ElseIf GlobalVars.RunInfo.View.VoVSummaryType = "Summary" Then
                        ' Unlike the detail branch there is no fallback here. The filtered summary
                        ' table is stored as it is, whether empty or not.
                        dtBuildVoVSummary = GlobalVars.dtSummaryFiltered
                        ' Applies the same naming rule as for details, with a "_Summary" suffix.
                        ' Example: "Sales.VDM_3" gives run number 3 and the table name
                        ' "Sales_3_Summary", and a view name without the marker gives
                        ' "Sales_Summary".
                        If GlobalVars.RunInfo.View.ViewName.ToUpper.Contains(".VDM_") Then
                            Dim intVIDRun As Integer = Path.GetExtension(GlobalVars.RunInfo.View.ViewName).Substring(5)
                            dtBuildVoVSummary.TableName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_" & intVIDRun & "_Summary"
                            dtBuildVoVSummary.Namespace = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_" & intVIDRun & "_Summary"
                        Else
                            dtBuildVoVSummary.TableName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_Summary"
                            dtBuildVoVSummary.Namespace = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_Summary"
                        End If

                        VDMMain.ResetDS()
                        ' Drops an earlier summary table of this view before the new one is added,
                        ' stopping at the first name match.
                        For intCount = 0 To GlobalVars.dsVoV.Tables.Count - 1
                            If GlobalVars.dsVoV.Tables(intCount).TableName = dtBuildVoVSummary.TableName Then
                                GlobalVars.dsVoV.Tables.RemoveAt(intCount)
                                Exit For
                            End If
                        Next
                        GlobalVars.dsVoV.Tables.Add(dtBuildVoVSummary)

                    ElseIf GlobalVars.RunInfo.View.VoVSummaryType = "DetailsAndSummary" Then
                        ' DetailsAndSummary stores two tables for one run, the detail table first
                        ' and the summary table second. It uses the same empty-table fallback and
                        ' naming rules as the single branches.
                        If GlobalVars.AppConnections.BindingTableFiltered.Rows.Count = 0 Then
                            GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.AppConnections.BindingTable
                            dtBuildVoVDetails = GlobalVars.AppConnections.BindingTableFiltered
                        Else
                            dtBuildVoVDetails = GlobalVars.AppConnections.BindingTableFiltered
                        End If

                        If GlobalVars.RunInfo.View.ViewName.ToUpper.Contains(".VDM_") Then
                            Dim intVIDRun As Integer = Path.GetExtension(GlobalVars.RunInfo.View.ViewName).Substring(5)
                            dtBuildVoVDetails.TableName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_" & intVIDRun & "_Details"
                            dtBuildVoVDetails.Namespace = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_" & intVIDRun & "_Details"
                        Else
                            dtBuildVoVDetails.TableName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_Details"
                            dtBuildVoVDetails.Namespace = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_Details"
                        End If
                        ' In this branch no ResetDS call comes before the detail search. The only
                        ' call comes after the detail table has been added, just before the
                        ' summary name is looked up.
                        For intCount = 0 To GlobalVars.dsVoV.Tables.Count - 1
                            If GlobalVars.dsVoV.Tables(intCount).TableName = dtBuildVoVDetails.TableName Then
                                GlobalVars.dsVoV.Tables.RemoveAt(intCount)
                                Exit For
                            End If
                        Next
                        GlobalVars.dsVoV.Tables.Add(dtBuildVoVDetails)

                        ' The summary half takes the filtered summary table unchanged, as the
                        ' Summary branch does, and renames it with the "_Summary" suffix.
                        dtBuildVoVSummary = GlobalVars.dtSummaryFiltered
                        If GlobalVars.RunInfo.View.ViewName.ToUpper.Contains(".VDM_") Then
                            Dim intVIDRun As Integer = Path.GetExtension(GlobalVars.RunInfo.View.ViewName).Substring(5)
                            dtBuildVoVSummary.TableName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_" & intVIDRun & "_Summary"
                            dtBuildVoVSummary.Namespace = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_" & intVIDRun & "_Summary"
                        Else
                            dtBuildVoVSummary.TableName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_Summary"
                            dtBuildVoVSummary.Namespace = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_Summary"
                        End If

                        VDMMain.ResetDS()
                        ' Removes an earlier summary table of the same name. The detail table just
                        ' added ends in "_Details", so this search never matches it.
                        For intCount = 0 To GlobalVars.dsVoV.Tables.Count - 1
                            If GlobalVars.dsVoV.Tables(intCount).TableName = dtBuildVoVSummary.TableName Then
                                GlobalVars.dsVoV.Tables.RemoveAt(intCount)
                                Exit For
                            End If
                        Next
                        GlobalVars.dsVoV.Tables.Add(dtBuildVoVSummary)
                    End If

                ' SingleSummary prepares the table of one run for later merging. It picks a source
                ' table, builds an empty schema when that source holds nothing, names the table
                ' after the view and prefixes each column name.
                Case "SingleSummary"
                    'Set VoV table to be returned/written to file/DB/Screen for Single runs only
                    If GlobalVars.RunInfo.View.DateGroupingOptions = "None" Then
                        If GlobalVars.dtSummaryFiltered.Rows.Count > 0 Then
                            dtBuildVoVSummary = GlobalVars.dtSummaryFiltered
                        ElseIf GlobalVars.dtSummary.Columns.Count > 0 Then
                            dtBuildVoVSummary = GlobalVars.dtSummary
                        Else
                            dtBuildVoVSummary = GlobalVars.dtSummaryFiltered
                        End If
                    ElseIf GlobalVars.dsMTMDVG.Tables.Count = 0 Then
                        If GlobalVars.dtSummaryFiltered.Rows.Count > 0 Then
                            dtBuildVoVSummary = GlobalVars.dtSummaryFiltered
                        ElseIf GlobalVars.dtSummary.Columns.Count > 0 Then
                            dtBuildVoVSummary = GlobalVars.dtSummary
                        Else
                            dtBuildVoVSummary = GlobalVars.dtSummaryFiltered
                        End If
                    ElseIf GlobalVars.dsMTMDVG.Tables(0).Columns.Count > 0 Then
                        dtBuildVoVSummary = GlobalVars.dsMTMDVG.Tables(0)
                    Else
                        dtBuildVoVSummary = GlobalVars.dtSummaryFiltered
                    End If

                    ' Or evaluates both sides, and either zero columns or zero rows triggers the
                    ' rebuild, so a source with columns but no rows is replaced too. The rebuilt
                    ' table has String columns: grouped fields first, summary fields after. This
                    ' keeps the grouped fields in the leading key positions that ProcessVoVDataSet
                    ' reads.
                    If dtBuildVoVSummary.Columns.Count = 0 Or dtBuildVoVSummary.Rows.Count = 0 Then
                        dtBuildVoVSummary = New DataTable
                        For intCount = 0 To GlobalVars.VDMCSGroupedFieldsName.Count - 1
                            Dim titleArray As String()
                            ' Grouped field names are dotted paths, and the last part becomes the
                            ' column name. Example: "Orders.Region" splits into 2 parts and adds
                            ' "Region"; "dbo.Orders.Region" splits into 3 parts and also adds
                            ' "Region".
                            titleArray = Split(GlobalVars.VDMCSGroupedFieldsName.Item(intCount).Value, ".")
                            Select Case titleArray.Count
                                Case 2
                                    dtBuildVoVSummary.Columns.Add(titleArray(1))
                                Case 3
                                    dtBuildVoVSummary.Columns.Add(titleArray(2))
                                ' A name with 1 part, or with more than 3 parts, adds no column,
                                ' so the rebuilt table can have fewer key columns than there are
                                ' grouped fields.
                                Case Else
                            End Select
                        Next
                        For intCount = 0 To GlobalVars.VDMCSSummaryFieldsName.Count - 1
                            ' Without a returned name, the column is named after the aggregate.
                            ' Example: SelectedFunction "sum" on Value "Orders.Amount" gives
                            ' "SUM(Orders.Amount)". A returned name is used as it stands, and two
                            ' fields that end up with the same name make Columns.Add throw into
                            ' the Catch.
                            If GlobalVars.VDMCSSummaryFieldsName.Item(intCount).ReturnedName = "" Then
                                dtBuildVoVSummary.Columns.Add(GlobalVars.VDMCSSummaryFieldsName.Item(intCount).SelectedFunction.ToUpper & "(" & GlobalVars.VDMCSSummaryFieldsName.Item(intCount).Value & ")")
                            Else
                                dtBuildVoVSummary.Columns.Add(GlobalVars.VDMCSSummaryFieldsName.Item(intCount).ReturnedName)
                            End If
                        Next
                    End If

                    ' Here the table name carries the run number but no Details or Summary suffix.
                    ' Example: "Sales.VDM_12" gives "Sales_12".
                    If GlobalVars.RunInfo.View.ViewName.ToUpper.Contains(".VDM_") Then
                        Dim intID As Integer = Path.GetExtension(GlobalVars.RunInfo.View.ViewName).Substring(5)
                        dtBuildVoVSummary.TableName = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_" & intID
                        dtBuildVoVSummary.Namespace = Path.GetFileNameWithoutExtension(GlobalVars.RunInfo.View.ViewName).Replace(".", "_") & "_" & intID
                    Else
                        ' Without the marker, the name comes from CQVFileName instead of the view
                        ' name, again without its extension. Example: "Monthly.cqv" gives
                        ' "Monthly"; dots inside the name are not replaced on this path.
                        dtBuildVoVSummary.TableName = Path.GetFileNameWithoutExtension(GlobalVars.CQVFileName)
                        dtBuildVoVSummary.Namespace = Path.GetFileNameWithoutExtension(GlobalVars.CQVFileName)
                    End If
                    ' Each column is renamed to the namespace followed directly by its old name,
                    ' with no separator. Example: namespace "Sales_12" and column "Region" give
                    ' "Sales_12Region". The merge functions skip values for colliding names, so
                    ' distinct prefixes let each view's columns, keys included, sit side by side
                    ' in the merged table.
                    For Each drc As DataColumn In dtBuildVoVSummary.Columns
                        drc.ColumnName = dtBuildVoVSummary.Namespace & drc.ColumnName
                    Next

                    ' Unlike the BuildDataSet branches, no search for an older table of the same
                    ' name comes before this Add.
                    VDMMain.ResetDS()
                    GlobalVars.dsVoV.Tables.Add(dtBuildVoVSummary)

            End Select
        Catch ex As Exception
            ' The error is recorded twice: as a view error tied to the "Processing VoV" step, and
            ' in the log with code 3293 against the selected connection.
            GlobalVars.AddViewError(ex.Message, "Processing VoV", "")
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Processing VoV. " & ex.Message, False, "", "Error", 3293, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ' Subroutine Comments Start
    '++
    'FUNCTION:        ProcessVoVDataSet
    '
    'LANGUAGE:        Visual Basic
    '
    'DESCRIPTION:     This subroutine process the base result dataset and returns it as a Views-of-Views (VoV) setup.
    '
    'PARAMETERS:      None.
    '
    '--
    'Subroutine Comments End
    Public Sub ProcessVoVDataSet()
#Disable Warning BC42353
        ' A failure anywhere in the merge closes the wait form in interactive runs and is logged.
        ' BindingTableFiltered and the grid are only assigned at the end of each level, but dsVoV
        ' tables may already have been changed when the error occurs.
        Try
            ' dt carries the merge result from one table to the next. After the first merge it
            ' refers to dsVoV.Tables(0) itself, because each merge function returns the table it
            ' was given as dtb1.
            Dim dt As New DataTable
            ' key and skey are loop counters shared by the loops of every level.
            Dim key As Integer
            Dim skey As Integer

            ' The group level is the number of leading columns that form the key in the dsVoV
            ' tables, paired by position, not by name. Tables(0) supplies the key column names and
            ' types and becomes the base of the result. A level outside 1 to 6 changes nothing.
            Select Case GlobalVars.RunInfo.VoV.VoVGroupLevel
                Case 1

                    ' Level one gathers the first-column value of each row of each table,
                    ' Tables(0) included, into one list.
                    Dim arlRefNo As New ArrayList
                    For skey = 0 To GlobalVars.dsVoV.Tables.Count - 1
                        Dim dtSKey As New DataTable
                        dtSKey = GlobalVars.dsVoV.Tables(skey)
                        For Each drRef As DataRow In dtSKey.Rows
                            arlRefNo.Add(drRef.Item(0))
                        Next
                    Next
                    ' DBNullFirstComparer puts DBNull values first and orders the rest with the
                    ' default comparer, so equal values end up next to each other for the removal
                    ' pass below.
                    arlRefNo.Sort(New DBNullFirstComparer)

                    ' Walks backwards so that RemoveAt never shifts an index still to be visited,
                    ' and drops an entry that equals its left neighbour as text. Example: [DBNull,
                    ' 7, 7, 9] becomes [DBNull, 7, 9].
                    For key = arlRefNo.Count - 1 To 1 Step -1
                        If arlRefNo(key).ToString = arlRefNo(key - 1).ToString Then
                            arlRefNo.RemoveAt(key)
                        End If
                    Next

                    ' Each distinct key is looked for in Tables(0), and a key not yet present is
                    ' appended. The first table thus ends up holding each key found in any table
                    ' and serves as the row base for the merges.
                    Dim blFound As Boolean = False
                    Dim strRef As String = ""
                    For key = 0 To arlRefNo.Count - 1
                        Try
                            ' The implicit conversion turns numeric or date keys into text for the
                            ' comparison below.
                            strRef = arlRefNo(key)
                        Catch ex As Exception

                        End Try

                        blFound = False
                        For Each drRef As DataRow In GlobalVars.dsVoV.Tables(0).Rows
                            ' A DBNull key in an existing row is read as "". The comparison is
                            ' late-bound and ignores case, so a key 5 and a stored "5" count as
                            ' the same key.
                            If strRef = If(IsDBNull(drRef.Item(0)), "", drRef.Item(0)) Then
                                blFound = True
                                Exit For
                            End If
                        Next
                        If Not blFound Then
                            ' Rows.Add with one value fills only the key column, and the row's
                            ' other columns stay DBNull until a merge copies values in. The
                            ' DataTable converts the text back to the key column's type.
                            GlobalVars.dsVoV.Tables(0).Rows.Add(strRef)
                        End If
                    Next
                    ' Create result table
                    For skey = 1 To GlobalVars.dsVoV.Tables.Count - 1
                        ' The first merge starts from Tables(0), and later ones chain onto dt, so
                        ' the tables are folded in the order they have in dsVoV. With a single
                        ' table in dsVoV this loop does not run, and dt stays the empty table from
                        ' its declaration.
                        If (skey = 1) Then
                            ' The match fields are the first column of the accumulated table and
                            ' the first column of the incoming one, whatever their names. After
                            ' SingleSummary prefixing, these names differ between tables.
                            dt = MergeDataTablesOneGroupLevel(GlobalVars.dsVoV.Tables(0), GlobalVars.dsVoV.Tables(skey),
                                                        GlobalVars.dsVoV.Tables(0).Columns(0).ColumnName,
                                                        GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName)
                        Else
                            dt = MergeDataTablesOneGroupLevel(dt, GlobalVars.dsVoV.Tables(skey),
                                                        dt.Columns(0).ColumnName,
                                                        GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName)
                        End If

                    Next

                    Dim dvSorted As New DataView
                    ' DataView.ToTable builds a new table in sorted order, so dtDVDetails is a
                    ' separate table sorted by the first key column, not dsVoV.Tables(0) itself.
                    GlobalVars.dtDVDetails = New DataView(dt) With {
                        .Sort = dt.Columns(0).ColumnName
                                }.ToTable

                    ' The sorted table becomes the filtered binding table and the grid's data
                    ' source, which is where SetVoVColumnOrder later picks it up.
                    GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.dtDVDetails
                    VDMMain.dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

                ' Level two follows level one with a two-column key, but it collects keys through
                ' a DataTable so that both values of a pair stay together while sorting.
                Case 2

                    Dim arlRefNo As New ArrayList
                    Dim dtDup As New DataTable
                    ' dtDup takes its two columns' names and types from Tables(0). Rows from the
                    ' other tables are added into those columns by position, so their first two
                    ' values must convert to the first table's key types.
                    For skey = 0 To GlobalVars.dsVoV.Tables.Count - 1
                        Dim dtSKey As New DataTable
                        dtSKey = GlobalVars.dsVoV.Tables(skey)
                        If skey = 0 Then
                            dtDup.Columns.Add(dtSKey.Columns(0).ColumnName, dtSKey.Columns(0).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(1).ColumnName, dtSKey.Columns(1).DataType)
                        End If
                        For Each drRef As DataRow In dtSKey.Rows
                            dtDup.Rows.Add(drRef.Item(0), drRef.Item(1))
                        Next
                    Next
                    Dim dv As New DataView
                    Dim dtSortedKeys As New DataTable
                    ' The DataView sorts by the first, then the second key column, and ToTable
                    ' copies the rows in that order, so equal pairs become neighbours.
                    dtSortedKeys = New DataView(dtDup) With {
                                               .Sort = dtDup.Columns(0).ColumnName & ", " & dtDup.Columns(1).ColumnName
                                   }.ToTable

                    ' Each sorted row is copied into a two-item ArrayList so that the removal pass
                    ' can compare and drop pairs by index.
                    For Each dr As DataRow In dtSortedKeys.Rows
                        Dim ar As New ArrayList
                        ar.Add(dr.Item(0))
                        ar.Add(dr.Item(1))

                        arlRefNo.Add(ar)
                    Next

                    ' Runs backwards because RemoveAt shifts later items. Two neighbouring pairs
                    ' count as one key when each of their values, as text, is equal.
                    For key = arlRefNo.Count - 1 To 1 Step -1
                        Dim ar As ArrayList = CType(arlRefNo(key), ArrayList)
                        Dim arPrev As ArrayList = CType(arlRefNo(key - 1), ArrayList)
                        If ar.Item(0).ToString = arPrev.Item(0).ToString AndAlso ar.Item(1).ToString = arPrev.Item(1).ToString Then
                            arlRefNo.RemoveAt(key)
                        End If
                    Next

                    ' strRef0 and strRef1 hold the candidate pair, and strRef2 and strRef3 hold
                    ' the pair of the Tables(0) row being checked. DBNull on either side is read
                    ' as "".
                    Dim blFound As Boolean = False
                    Dim strRef0 As String = ""
                    Dim strRef1 As String = ""
                    Dim strRef2 As String = ""
                    Dim strRef3 As String = ""
                    For key = 0 To arlRefNo.Count - 1
                        Dim ar As ArrayList = CType(arlRefNo(key), ArrayList)
                        ' The implicit conversion turns a date or number into text, so both the
                        ' comparison and the stored value for a missing pair go through a text
                        ' round trip.
                        If Not IsDBNull(ar.Item(0)) Then strRef0 = ar.Item(0) Else strRef0 = ""
                        If Not IsDBNull(ar.Item(1)) Then strRef1 = ar.Item(1) Else strRef1 = ""

                        blFound = False
                        For Each drRef As DataRow In GlobalVars.dsVoV.Tables(0).Rows
                            If drRef.Item(0) Is DBNull.Value Then
                                strRef2 = ""
                            Else
                                strRef2 = drRef.Item(0)
                            End If
                            If drRef.Item(1) Is DBNull.Value Then
                                strRef3 = ""
                            Else
                                strRef3 = drRef.Item(1)
                            End If
                            ' And evaluates both tests before combining them. The pair matches
                            ' only when both parts are equal as text, ignoring case.
                            If strRef0 = strRef2.ToString And strRef1 = strRef3.ToString Then
                                blFound = True
                                Exit For
                            End If
                        Next
                        ' A pair not found in Tables(0) is added as a new key row. Its values
                        ' start as Nothing and are set column by column below.
                        If Not blFound Then
                            Dim keyValue0 = Nothing
                            Dim keyValue1 = Nothing
                            ' An empty string cannot be stored in a DateTime column, so an empty
                            ' part becomes DBNull there. Other text is passed to the row and
                            ' converted by the column. Example: the pair (DBNull, "East") with a
                            ' DateTime first column adds the row (DBNull, "East").
                            If GlobalVars.dsVoV.Tables(0).Columns(0).DataType Is Type.GetType("System.DateTime") Then
                                If strRef0 = "" Then
                                    keyValue0 = DBNull.Value
                                Else
                                    keyValue0 = strRef0
                                End If
                            Else
                                keyValue0 = strRef0
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(1).DataType Is Type.GetType("System.DateTime") Then
                                If strRef1 = "" Then
                                    keyValue1 = DBNull.Value
                                Else
                                    keyValue1 = strRef1
                                End If
                            Else
                                keyValue1 = strRef1
                            End If
                            ' After this loop, Tables(0) lists each distinct pair found in the
                            ' tables, with only the key columns set on the added rows.
                            GlobalVars.dsVoV.Tables(0).Rows.Add(keyValue0, keyValue1)
                        End If
                    Next

                    ' Create result table
                    For skey = 1 To GlobalVars.dsVoV.Tables.Count - 1
                        If (skey = 1) Then
                            ' The first two match fields name the accumulated table's key columns
                            ' and the last two name the incoming table's, paired by position.
                            dt = MergeDataTablesTwoGroupLevel(GlobalVars.dsVoV.Tables(0), GlobalVars.dsVoV.Tables(skey),
                                                         GlobalVars.dsVoV.Tables(0).Columns(0).ColumnName,
                                                         GlobalVars.dsVoV.Tables(0).Columns(1).ColumnName,
                                                         GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName,
                                                         GlobalVars.dsVoV.Tables(skey).Columns(1).ColumnName)
                        Else
                            dt = MergeDataTablesTwoGroupLevel(dt, GlobalVars.dsVoV.Tables(skey),
                                                        dt.Columns(0).ColumnName,
                                                        dt.Columns(1).ColumnName,
                                                        GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName,
                                                        GlobalVars.dsVoV.Tables(skey).Columns(1).ColumnName)
                        End If

                    Next
                    Dim dvSorted As New DataView
                    ' Sorts the merged table by both key columns into a new table, as level one
                    ' does with one column.
                    GlobalVars.dtDVDetails = New DataView(dt) With {
                                    .Sort = dt.Columns(0).ColumnName & ", " & dt.Columns(1).ColumnName
                                }.ToTable

                    GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.dtDVDetails
                    VDMMain.dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

                ' Level three repeats the level-two steps with a three-column key: collect, sort,
                ' drop adjacent duplicates, add missing keys to Tables(0), merge and sort.
                Case 3

                    Dim arlRefNo As New ArrayList
                    Dim dtDup As New DataTable
                    For skey = 0 To GlobalVars.dsVoV.Tables.Count - 1
                        Dim dtSKey As New DataTable
                        dtSKey = GlobalVars.dsVoV.Tables(skey)
                        If skey = 0 Then
                            ' The schema comes from the first three columns of Tables(0). Each
                            ' table with rows needs at least three columns, or reading Item(2)
                            ' throws.
                            dtDup.Columns.Add(dtSKey.Columns(0).ColumnName, dtSKey.Columns(0).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(1).ColumnName, dtSKey.Columns(1).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(2).ColumnName, dtSKey.Columns(2).DataType)
                        End If
                        For Each drRef As DataRow In dtSKey.Rows
                            dtDup.Rows.Add(drRef.Item(0), drRef.Item(1), drRef.Item(2))
                        Next
                    Next
                    Dim dv As New DataView
                    Dim dtSortedKeys As New DataTable
                    ' Sorting on all three key columns puts identical triples next to each other
                    ' for the backward removal pass.
                    dtSortedKeys = New DataView(dtDup) With {
                                               .Sort = dtDup.Columns(0).ColumnName & ", " & dtDup.Columns(1).ColumnName & ", " & dtDup.Columns(2).ColumnName
                                   }.ToTable

                    For Each dr As DataRow In dtSortedKeys.Rows
                        Dim ar As New ArrayList
                        ar.Add(dr.Item(0))
                        ar.Add(dr.Item(1))
                        ar.Add(dr.Item(2))

                        arlRefNo.Add(ar)
                    Next

                    For key = arlRefNo.Count - 1 To 1 Step -1
                        Dim ar As ArrayList = CType(arlRefNo(key), ArrayList)
                        Dim arPrev As ArrayList = CType(arlRefNo(key - 1), ArrayList)
                        ' Runs backwards because RemoveAt shifts later items. The three parts are
                        ' compared one by one as text.
                        If ar.Item(0).ToString = arPrev.Item(0).ToString AndAlso ar.Item(1).ToString = arPrev.Item(1).ToString AndAlso ar.Item(2).ToString = arPrev.Item(2).ToString Then
                            arlRefNo.RemoveAt(key)
                        End If
                    Next

                    ' strRef0 to strRef2 hold the candidate key, and strRef3 to strRef5 hold the
                    ' key of the Tables(0) row being checked.
                    Dim blFound As Boolean = False
                    Dim strRef0 As String = ""
                    Dim strRef1 As String = ""
                    Dim strRef2 As String = ""
                    Dim strRef3 As String = ""
                    Dim strRef4 As String = ""
                    Dim strRef5 As String = ""
                    For key = 0 To arlRefNo.Count - 1
                        Dim ar As ArrayList = CType(arlRefNo(key), ArrayList)
                        If Not IsDBNull(ar.Item(0)) Then strRef0 = ar.Item(0) Else strRef0 = ""
                        If Not IsDBNull(ar.Item(1)) Then strRef1 = ar.Item(1) Else strRef1 = ""
                        If Not IsDBNull(ar.Item(2)) Then strRef2 = ar.Item(2) Else strRef2 = ""

                        blFound = False
                        For Each drRef As DataRow In GlobalVars.dsVoV.Tables(0).Rows
                            If drRef.Item(0) Is DBNull.Value Then
                                strRef3 = ""
                            Else
                                strRef3 = drRef.Item(0)
                            End If
                            If drRef.Item(1) Is DBNull.Value Then
                                strRef4 = ""
                            Else
                                strRef4 = drRef.Item(1)
                            End If
                            If drRef.Item(2) Is DBNull.Value Then
                                strRef5 = ""
                            Else
                                strRef5 = drRef.Item(2)
                            End If
                            ' A triple matches only when all three parts agree as text, ignoring
                            ' case, with DBNull read as "" on both sides.
                            If strRef0 = strRef3.ToString And strRef1 = strRef4.ToString And strRef2 = strRef5.ToString Then
                                blFound = True
                                Exit For
                            End If
                        Next
                        If Not blFound Then
                            Dim keyValue0 = Nothing
                            Dim keyValue1 = Nothing
                            Dim keyValue2 = Nothing
                            ' The DateTime rule from level two applies to each of the three
                            ' columns: an empty part becomes DBNull, and other text is converted
                            ' by the column.
                            If GlobalVars.dsVoV.Tables(0).Columns(0).DataType Is Type.GetType("System.DateTime") Then
                                If strRef0 = "" Then
                                    keyValue0 = DBNull.Value
                                Else
                                    keyValue0 = strRef0
                                End If
                            Else
                                keyValue0 = strRef0
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(1).DataType Is Type.GetType("System.DateTime") Then
                                If strRef1 = "" Then
                                    keyValue1 = DBNull.Value
                                Else
                                    keyValue1 = strRef1
                                End If
                            Else
                                keyValue1 = strRef1
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(2).DataType Is Type.GetType("System.DateTime") Then
                                If strRef2 = "" Then
                                    keyValue2 = DBNull.Value
                                Else
                                    keyValue2 = strRef2
                                End If
                            Else
                                keyValue2 = strRef2
                            End If
                            ' The new row sets only the three key columns, and its value columns
                            ' stay DBNull until a merge fills them.
                            GlobalVars.dsVoV.Tables(0).Rows.Add(keyValue0, keyValue1, keyValue2)
                        End If
                    Next

                    ' Create result table
                    For skey = 1 To GlobalVars.dsVoV.Tables.Count - 1
                        If (skey = 1) Then
                            ' The match fields come in two groups of three: first the accumulated
                            ' table's key columns, then the incoming table's.
                            dt = MergeDataTablesThreeGroupLevel(GlobalVars.dsVoV.Tables(0), GlobalVars.dsVoV.Tables(skey),
                                                             GlobalVars.dsVoV.Tables(0).Columns(0).ColumnName,
                                                             GlobalVars.dsVoV.Tables(0).Columns(1).ColumnName,
                                                             GlobalVars.dsVoV.Tables(0).Columns(2).ColumnName,
                                                             GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName,
                                                             GlobalVars.dsVoV.Tables(skey).Columns(1).ColumnName,
                                                             GlobalVars.dsVoV.Tables(skey).Columns(2).ColumnName)
                        Else
                            dt = MergeDataTablesThreeGroupLevel(dt, GlobalVars.dsVoV.Tables(skey),
                                                            dt.Columns(0).ColumnName,
                                                            dt.Columns(1).ColumnName,
                                                            dt.Columns(2).ColumnName,
                                                            GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName,
                                                            GlobalVars.dsVoV.Tables(skey).Columns(1).ColumnName,
                                                            GlobalVars.dsVoV.Tables(skey).Columns(2).ColumnName)
                        End If

                    Next

                    Dim dvSorted As New DataView
                    dvSorted = New DataView(dt)
                    ' Gives the same ordering as the other levels, written with an explicit
                    ' DataView, and ToTable then copies the rows in key order.
                    dvSorted.Sort = dt.Columns(0).ColumnName & ", " & dt.Columns(1).ColumnName & ", " & dt.Columns(2).ColumnName
                    GlobalVars.dtDVDetails = dvSorted.ToTable
                    GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.dtDVDetails
                    VDMMain.dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

                ' Level four follows the same steps with a four-column key. Tables(0) needs at
                ' least four columns, and so does each other table that has rows.
                Case 4

                    Dim arlRefNo As New ArrayList
                    Dim dtDup As New DataTable
                    For skey = 0 To GlobalVars.dsVoV.Tables.Count - 1
                        Dim dtSKey As New DataTable
                        dtSKey = GlobalVars.dsVoV.Tables(skey)
                        If skey = 0 Then
                            ' The four key column types come from Tables(0), and values from later
                            ' tables are converted to them as dtDup rows are added.
                            dtDup.Columns.Add(dtSKey.Columns(0).ColumnName, dtSKey.Columns(0).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(1).ColumnName, dtSKey.Columns(1).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(2).ColumnName, dtSKey.Columns(2).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(3).ColumnName, dtSKey.Columns(3).DataType)
                        End If
                        For Each drRef As DataRow In dtSKey.Rows
                            dtDup.Rows.Add(drRef.Item(0), drRef.Item(1), drRef.Item(2), drRef.Item(3))
                        Next
                    Next
                    Dim dv As New DataView
                    Dim dtSortedKeys As New DataTable
                    ' Sorting on the four columns in key order lines up equal quadruples for the
                    ' removal pass.
                    dtSortedKeys = New DataView(dtDup) With {
                        .Sort = dtDup.Columns(0).ColumnName & ", " & dtDup.Columns(1).ColumnName & ", " & dtDup.Columns(2).ColumnName & ", " & dtDup.Columns(3).ColumnName
                    }.ToTable

                    For Each dr As DataRow In dtSortedKeys.Rows
                        Dim ar As New ArrayList
                        ar.Add(dr.Item(0))
                        ar.Add(dr.Item(1))
                        ar.Add(dr.Item(2))
                        ar.Add(dr.Item(3))

                        arlRefNo.Add(ar)
                    Next

                    For key = arlRefNo.Count - 1 To 1 Step -1
                        Dim ar As ArrayList = CType(arlRefNo(key), ArrayList)
                        Dim arPrev As ArrayList = CType(arlRefNo(key - 1), ArrayList)
                        ' Runs backwards because RemoveAt shifts later items. The four parts are
                        ' compared one by one as text.
                        If ar.Item(0).ToString = arPrev.Item(0).ToString AndAlso ar.Item(1).ToString = arPrev.Item(1).ToString AndAlso ar.Item(2).ToString = arPrev.Item(2).ToString AndAlso ar.Item(3).ToString = arPrev.Item(3).ToString Then
                            arlRefNo.RemoveAt(key)
                        End If
                    Next

                    ' strRef0 to strRef3 hold the candidate key, and strRef4 to strRef7 hold the
                    ' key of the existing row.
                    Dim blFound As Boolean = False
                    Dim strRef0 As String = ""
                    Dim strRef1 As String = ""
                    Dim strRef2 As String = ""
                    Dim strRef3 As String = ""
                    Dim strRef4 As String = ""
                    Dim strRef5 As String = ""
                    Dim strRef6 As String = ""
                    Dim strRef7 As String = ""
                    For key = 0 To arlRefNo.Count - 1
                        Dim ar As ArrayList = CType(arlRefNo(key), ArrayList)
                        If Not IsDBNull(ar.Item(0)) Then strRef0 = ar.Item(0) Else strRef0 = ""
                        If Not IsDBNull(ar.Item(1)) Then strRef1 = ar.Item(1) Else strRef1 = ""
                        If Not IsDBNull(ar.Item(2)) Then strRef2 = ar.Item(2) Else strRef2 = ""
                        If Not IsDBNull(ar.Item(3)) Then strRef3 = ar.Item(3) Else strRef3 = ""

                        blFound = False
                        For Each drRef As DataRow In GlobalVars.dsVoV.Tables(0).Rows
                            If drRef.Item(0) Is DBNull.Value Then
                                strRef4 = ""
                            Else
                                strRef4 = drRef.Item(0)
                            End If
                            If drRef.Item(1) Is DBNull.Value Then
                                strRef5 = ""
                            Else
                                strRef5 = drRef.Item(1)
                            End If
                            If drRef.Item(2) Is DBNull.Value Then
                                strRef6 = ""
                            Else
                                strRef6 = drRef.Item(2)
                            End If
                            If drRef.Item(3) Is DBNull.Value Then
                                strRef7 = ""
                            Else
                                strRef7 = drRef.Item(3)
                            End If
                            ' All four parts must agree as text, ignoring case, for the key to
                            ' count as already present.
                            If strRef0 = strRef4.ToString And strRef1 = strRef5.ToString And strRef2 = strRef6.ToString And strRef3 = strRef7.ToString Then
                                blFound = True
                                Exit For
                            End If
                        Next
                        If Not blFound Then
                            Dim keyValue0 = Nothing
                            Dim keyValue1 = Nothing
                            Dim keyValue2 = Nothing
                            Dim keyValue3 = Nothing
                            ' Each of the four columns gets the DateTime treatment separately, so
                            ' a key can mix DBNull dates with text values.
                            If GlobalVars.dsVoV.Tables(0).Columns(0).DataType Is Type.GetType("System.DateTime") Then
                                If strRef0 = "" Then
                                    keyValue0 = DBNull.Value
                                Else
                                    keyValue0 = strRef0
                                End If
                            Else
                                keyValue0 = strRef0
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(1).DataType Is Type.GetType("System.DateTime") Then
                                If strRef1 = "" Then
                                    keyValue1 = DBNull.Value
                                Else
                                    keyValue1 = strRef1
                                End If
                            Else
                                keyValue1 = strRef1
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(2).DataType Is Type.GetType("System.DateTime") Then
                                If strRef2 = "" Then
                                    keyValue2 = DBNull.Value
                                Else
                                    keyValue2 = strRef2
                                End If
                            Else
                                keyValue2 = strRef2
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(3).DataType Is Type.GetType("System.DateTime") Then
                                If strRef3 = "" Then
                                    keyValue3 = DBNull.Value
                                Else
                                    keyValue3 = strRef3
                                End If
                            Else
                                keyValue3 = strRef3
                            End If
                            ' The row is added with the four key values only.
                            GlobalVars.dsVoV.Tables(0).Rows.Add(keyValue0, keyValue1, keyValue2, keyValue3)
                        End If
                    Next

                    ' Create result table
                    For skey = 1 To GlobalVars.dsVoV.Tables.Count - 1
                        If (skey = 1) Then
                            ' Four match fields name the accumulated table's keys, then four name
                            ' the incoming table's.
                            dt = MergeDataTablesFourGroupLevel(GlobalVars.dsVoV.Tables(0), GlobalVars.dsVoV.Tables(skey),
                                                             GlobalVars.dsVoV.Tables(0).Columns(0).ColumnName,
                                                             GlobalVars.dsVoV.Tables(0).Columns(1).ColumnName,
                                                             GlobalVars.dsVoV.Tables(0).Columns(2).ColumnName,
                                                             GlobalVars.dsVoV.Tables(0).Columns(3).ColumnName,
                                                             GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName,
                                                             GlobalVars.dsVoV.Tables(skey).Columns(1).ColumnName,
                                                             GlobalVars.dsVoV.Tables(skey).Columns(2).ColumnName,
                                                             GlobalVars.dsVoV.Tables(skey).Columns(3).ColumnName)
                        Else
                            dt = MergeDataTablesFourGroupLevel(dt, GlobalVars.dsVoV.Tables(skey),
                                                            dt.Columns(0).ColumnName,
                                                            dt.Columns(1).ColumnName,
                                                            dt.Columns(2).ColumnName,
                                                            dt.Columns(3).ColumnName,
                                                            GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName,
                                                            GlobalVars.dsVoV.Tables(skey).Columns(1).ColumnName,
                                                            GlobalVars.dsVoV.Tables(skey).Columns(2).ColumnName,
                                                            GlobalVars.dsVoV.Tables(skey).Columns(3).ColumnName)
                        End If

                    Next
                    Dim dvSorted As New DataView
                    dvSorted = New DataView(dt)
                    ' The final sort runs over all four key columns.
                    dvSorted.Sort = dt.Columns(0).ColumnName & ", " & dt.Columns(1).ColumnName & ", " & dt.Columns(2).ColumnName & ", " & dt.Columns(3).ColumnName
                    GlobalVars.dtDVDetails = dvSorted.ToTable
                    GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.dtDVDetails
                    VDMMain.dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

                ' Level five repeats the pattern with a five-column key, and tables with rows need
                ' at least five columns.
                Case 5

                    Dim arlRefNo As New ArrayList
                    Dim dtDup As New DataTable
                    For skey = 0 To GlobalVars.dsVoV.Tables.Count - 1
                        Dim dtSKey As New DataTable
                        dtSKey = GlobalVars.dsVoV.Tables(skey)
                        If skey = 0 Then
                            ' The column names and types for the five-part key are taken from the
                            ' first table only.
                            dtDup.Columns.Add(dtSKey.Columns(0).ColumnName, dtSKey.Columns(0).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(1).ColumnName, dtSKey.Columns(1).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(2).ColumnName, dtSKey.Columns(2).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(3).ColumnName, dtSKey.Columns(3).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(4).ColumnName, dtSKey.Columns(4).DataType)
                        End If
                        For Each drRef As DataRow In dtSKey.Rows
                            dtDup.Rows.Add(drRef.Item(0), drRef.Item(1), drRef.Item(2), drRef.Item(3), drRef.Item(4))
                        Next
                    Next
                    Dim dv As New DataView
                    Dim dtSortedKeys As New DataTable
                    ' The five-column sort brings identical keys together before adjacent
                    ' duplicates are removed.
                    dtSortedKeys = New DataView(dtDup) With {
                        .Sort = dtDup.Columns(0).ColumnName & ", " & dtDup.Columns(1).ColumnName & ", " & dtDup.Columns(2).ColumnName & ", " & dtDup.Columns(3).ColumnName & ", " & dtDup.Columns(4).ColumnName
                    }.ToTable

                    For Each dr As DataRow In dtSortedKeys.Rows
                        Dim ar As New ArrayList
                        ar.Add(dr.Item(0))
                        ar.Add(dr.Item(1))
                        ar.Add(dr.Item(2))
                        ar.Add(dr.Item(3))
                        ar.Add(dr.Item(4))

                        arlRefNo.Add(ar)
                    Next

                    For key = arlRefNo.Count - 1 To 1 Step -1
                        Dim ar As ArrayList = CType(arlRefNo(key), ArrayList)
                        Dim arPrev As ArrayList = CType(arlRefNo(key - 1), ArrayList)
                        ' Runs backwards because RemoveAt shifts later items. The five parts are
                        ' compared one by one as text.
                        If ar.Item(0).ToString = arPrev.Item(0).ToString AndAlso ar.Item(1).ToString = arPrev.Item(1).ToString AndAlso ar.Item(2).ToString = arPrev.Item(2).ToString AndAlso
                            ar.Item(3).ToString = arPrev.Item(3).ToString AndAlso ar.Item(4).ToString = arPrev.Item(4).ToString Then
                            arlRefNo.RemoveAt(key)
                        End If
                    Next

                    ' strRef0 to strRef4 hold the candidate key, and strRef5 to strRef9 hold the
                    ' existing row's key.
                    Dim blFound As Boolean = False
                    Dim strRef0 As String = ""
                    Dim strRef1 As String = ""
                    Dim strRef2 As String = ""
                    Dim strRef3 As String = ""
                    Dim strRef4 As String = ""
                    Dim strRef5 As String = ""
                    Dim strRef6 As String = ""
                    Dim strRef7 As String = ""
                    Dim strRef8 As String = ""
                    Dim strRef9 As String = ""
                    For key = 0 To arlRefNo.Count - 1
                        Dim ar As ArrayList = CType(arlRefNo(key), ArrayList)
                        If Not IsDBNull(ar.Item(0)) Then strRef0 = ar.Item(0) Else strRef0 = ""
                        If Not IsDBNull(ar.Item(1)) Then strRef1 = ar.Item(1) Else strRef1 = ""
                        If Not IsDBNull(ar.Item(2)) Then strRef2 = ar.Item(2) Else strRef2 = ""
                        If Not IsDBNull(ar.Item(3)) Then strRef3 = ar.Item(3) Else strRef3 = ""
                        If Not IsDBNull(ar.Item(4)) Then strRef4 = ar.Item(4) Else strRef4 = ""

                        blFound = False
                        For Each drRef As DataRow In GlobalVars.dsVoV.Tables(0).Rows
                            If drRef.Item(0) Is DBNull.Value Then
                                strRef5 = ""
                            Else
                                strRef5 = drRef.Item(0)
                            End If
                            If drRef.Item(1) Is DBNull.Value Then
                                strRef6 = ""
                            Else
                                strRef6 = drRef.Item(1)
                            End If
                            If drRef.Item(2) Is DBNull.Value Then
                                strRef7 = ""
                            Else
                                strRef7 = drRef.Item(2)
                            End If
                            If drRef.Item(3) Is DBNull.Value Then
                                strRef8 = ""
                            Else
                                strRef8 = drRef.Item(3)
                            End If
                            If drRef.Item(4) Is DBNull.Value Then
                                strRef9 = ""
                            Else
                                strRef9 = drRef.Item(4)
                            End If
                            ' A key is found only when all five parts agree as text.
                            If strRef0 = strRef5.ToString And strRef1 = strRef6.ToString And strRef2 = strRef7.ToString And strRef3 = strRef8.ToString And strRef4 = strRef9.ToString Then
                                blFound = True
                                Exit For
                            End If
                        Next
                        If Not blFound Then
                            Dim keyValue0 = Nothing
                            Dim keyValue1 = Nothing
                            Dim keyValue2 = Nothing
                            Dim keyValue3 = Nothing
                            Dim keyValue4 = Nothing
                            ' Empty parts become DBNull only in DateTime columns; other columns
                            ' receive the text and convert it.
                            If GlobalVars.dsVoV.Tables(0).Columns(0).DataType Is Type.GetType("System.DateTime") Then
                                If strRef0 = "" Then
                                    keyValue0 = DBNull.Value
                                Else
                                    keyValue0 = strRef0
                                End If
                            Else
                                keyValue0 = strRef0
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(1).DataType Is Type.GetType("System.DateTime") Then
                                If strRef1 = "" Then
                                    keyValue1 = DBNull.Value
                                Else
                                    keyValue1 = strRef1
                                End If
                            Else
                                keyValue1 = strRef1
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(2).DataType Is Type.GetType("System.DateTime") Then
                                If strRef2 = "" Then
                                    keyValue2 = DBNull.Value
                                Else
                                    keyValue2 = strRef2
                                End If
                            Else
                                keyValue2 = strRef2
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(3).DataType Is Type.GetType("System.DateTime") Then
                                If strRef3 = "" Then
                                    keyValue3 = DBNull.Value
                                Else
                                    keyValue3 = strRef3
                                End If
                            Else
                                keyValue3 = strRef3
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(4).DataType Is Type.GetType("System.DateTime") Then
                                If strRef4 = "" Then
                                    keyValue4 = DBNull.Value
                                Else
                                    keyValue4 = strRef4
                                End If
                            Else
                                keyValue4 = strRef4
                            End If
                            ' Adds the missing five-part key as a row whose other columns stay
                            ' empty for the merges.
                            GlobalVars.dsVoV.Tables(0).Rows.Add(keyValue0, keyValue1, keyValue2, keyValue3, keyValue4)
                        End If
                    Next

                    ' Create result table
                    For skey = 1 To GlobalVars.dsVoV.Tables.Count - 1
                        If (skey = 1) Then
                            ' The first five match fields belong to the accumulated table and the
                            ' next five to the incoming table.
                            dt = MergeDataTablesFiveGroupLevel(GlobalVars.dsVoV.Tables(0), GlobalVars.dsVoV.Tables(skey),
                                                               GlobalVars.dsVoV.Tables(0).Columns(0).ColumnName,
                                                               GlobalVars.dsVoV.Tables(0).Columns(1).ColumnName,
                                                               GlobalVars.dsVoV.Tables(0).Columns(2).ColumnName,
                                                               GlobalVars.dsVoV.Tables(0).Columns(3).ColumnName,
                                                               GlobalVars.dsVoV.Tables(0).Columns(4).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(1).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(2).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(3).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(4).ColumnName)
                        Else
                            dt = MergeDataTablesFiveGroupLevel(dt, GlobalVars.dsVoV.Tables(skey),
                                                              dt.Columns(0).ColumnName,
                                                              dt.Columns(1).ColumnName,
                                                              dt.Columns(2).ColumnName,
                                                              dt.Columns(3).ColumnName,
                                                              dt.Columns(4).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(1).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(2).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(3).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(4).ColumnName)
                        End If

                    Next
                    Dim dvSorted As New DataView
                    dvSorted = New DataView(dt)
                    ' The merged table is sorted by its five key columns into a new table.
                    dvSorted.Sort = dt.Columns(0).ColumnName & ", " & dt.Columns(1).ColumnName & ", " & dt.Columns(2).ColumnName & ", " & dt.Columns(3).ColumnName & ", " & dt.Columns(4).ColumnName
                    GlobalVars.dtDVDetails = dvSorted.ToTable
                    GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.dtDVDetails
                    VDMMain.dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

                ' Level six is the widest key: six leading columns, the same steps as the other
                ' levels, and at least six columns in each table with rows.
                Case 6

                    Dim arlRefNo As New ArrayList
                    Dim dtDup As New DataTable
                    For skey = 0 To GlobalVars.dsVoV.Tables.Count - 1
                        Dim dtSKey As New DataTable
                        dtSKey = GlobalVars.dsVoV.Tables(skey)
                        If skey = 0 Then
                            ' The six-column schema of dtDup mirrors the first six columns of
                            ' Tables(0).
                            dtDup.Columns.Add(dtSKey.Columns(0).ColumnName, dtSKey.Columns(0).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(1).ColumnName, dtSKey.Columns(1).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(2).ColumnName, dtSKey.Columns(2).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(3).ColumnName, dtSKey.Columns(3).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(4).ColumnName, dtSKey.Columns(4).DataType)
                            dtDup.Columns.Add(dtSKey.Columns(5).ColumnName, dtSKey.Columns(5).DataType)
                        End If
                        For Each drRef As DataRow In dtSKey.Rows
                            dtDup.Rows.Add(drRef.Item(0), drRef.Item(1), drRef.Item(2), drRef.Item(3), drRef.Item(4), drRef.Item(5))
                        Next
                    Next
                    Dim dv As New DataView
                    Dim dtSortedKeys As New DataTable
                    ' The six-column sort orders keys part by part so that duplicates become
                    ' neighbours.
                    dtSortedKeys = New DataView(dtDup) With {
                        .Sort = dtDup.Columns(0).ColumnName & ", " & dtDup.Columns(1).ColumnName & ", " & dtDup.Columns(2).ColumnName & ", " & dtDup.Columns(3).ColumnName & ", " & dtDup.Columns(4).ColumnName & ", " &
                          dtDup.Columns(5).ColumnName
                    }.ToTable

                    For Each dr As DataRow In dtSortedKeys.Rows
                        Dim ar As New ArrayList
                        ar.Add(dr.Item(0))
                        ar.Add(dr.Item(1))
                        ar.Add(dr.Item(2))
                        ar.Add(dr.Item(3))
                        ar.Add(dr.Item(4))
                        ar.Add(dr.Item(5))

                        arlRefNo.Add(ar)
                    Next

                    For key = arlRefNo.Count - 1 To 1 Step -1
                        Dim ar As ArrayList = CType(arlRefNo(key), ArrayList)
                        Dim arPrev As ArrayList = CType(arlRefNo(key - 1), ArrayList)
                        ' Runs backwards because RemoveAt shifts later items. The six parts are
                        ' compared one by one as text.
                        If ar.Item(0).ToString = arPrev.Item(0).ToString AndAlso ar.Item(1).ToString = arPrev.Item(1).ToString AndAlso ar.Item(2).ToString = arPrev.Item(2).ToString AndAlso
                            ar.Item(3).ToString = arPrev.Item(3).ToString AndAlso ar.Item(4).ToString = arPrev.Item(4).ToString AndAlso ar.Item(5).ToString = arPrev.Item(5).ToString Then
                            arlRefNo.RemoveAt(key)
                        End If
                    Next

                    ' strRef0 to strRef5 hold the candidate key, and strRef6 to strRef11 hold the
                    ' existing row's key.
                    Dim blFound As Boolean = False
                    Dim strRef0 As String = ""
                    Dim strRef1 As String = ""
                    Dim strRef2 As String = ""
                    Dim strRef3 As String = ""
                    Dim strRef4 As String = ""
                    Dim strRef5 As String = ""
                    Dim strRef6 As String = ""
                    Dim strRef7 As String = ""
                    Dim strRef8 As String = ""
                    Dim strRef9 As String = ""
                    Dim strRef10 As String = ""
                    Dim strRef11 As String = ""
                    For key = 0 To arlRefNo.Count - 1
                        Dim ar As ArrayList = CType(arlRefNo(key), ArrayList)
                        If Not IsDBNull(ar.Item(0)) Then strRef0 = ar.Item(0) Else strRef0 = ""
                        If Not IsDBNull(ar.Item(1)) Then strRef1 = ar.Item(1) Else strRef1 = ""
                        If Not IsDBNull(ar.Item(2)) Then strRef2 = ar.Item(2) Else strRef2 = ""
                        If Not IsDBNull(ar.Item(3)) Then strRef3 = ar.Item(3) Else strRef3 = ""
                        If Not IsDBNull(ar.Item(4)) Then strRef4 = ar.Item(4) Else strRef4 = ""
                        If Not IsDBNull(ar.Item(5)) Then strRef5 = ar.Item(5) Else strRef5 = ""

                        blFound = False
                        For Each drRef As DataRow In GlobalVars.dsVoV.Tables(0).Rows
                            If drRef.Item(0) Is DBNull.Value Then
                                strRef6 = ""
                            Else
                                strRef6 = drRef.Item(0)
                            End If
                            If drRef.Item(1) Is DBNull.Value Then
                                strRef7 = ""
                            Else
                                strRef7 = drRef.Item(1)
                            End If
                            If drRef.Item(2) Is DBNull.Value Then
                                strRef8 = ""
                            Else
                                strRef8 = drRef.Item(2)
                            End If
                            If drRef.Item(3) Is DBNull.Value Then
                                strRef9 = ""
                            Else
                                strRef9 = drRef.Item(3)
                            End If
                            If drRef.Item(4) Is DBNull.Value Then
                                strRef10 = ""
                            Else
                                strRef10 = drRef.Item(4)
                            End If
                            If drRef.Item(5) Is DBNull.Value Then
                                strRef11 = ""
                            Else
                                strRef11 = drRef.Item(5)
                            End If
                            ' All six parts must match as text, ignoring case, before the key
                            ' counts as present.
                            If strRef0 = strRef6.ToString And strRef1 = strRef7.ToString And strRef2 = strRef8.ToString And strRef3 = strRef9.ToString And strRef4 = strRef10.ToString And strRef5 = strRef11.ToString Then
                                blFound = True
                                Exit For
                            End If
                        Next
                        If Not blFound Then
                            Dim keyValue0 = Nothing
                            Dim keyValue1 = Nothing
                            Dim keyValue2 = Nothing
                            Dim keyValue3 = Nothing
                            Dim keyValue4 = Nothing
                            Dim keyValue5 = Nothing
                            ' The DateTime rule is checked column by column for the six key parts.
                            If GlobalVars.dsVoV.Tables(0).Columns(0).DataType Is Type.GetType("System.DateTime") Then
                                If strRef0 = "" Then
                                    keyValue0 = DBNull.Value
                                Else
                                    keyValue0 = strRef0
                                End If
                            Else
                                keyValue0 = strRef0
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(1).DataType Is Type.GetType("System.DateTime") Then
                                If strRef1 = "" Then
                                    keyValue1 = DBNull.Value
                                Else
                                    keyValue1 = strRef1
                                End If
                            Else
                                keyValue1 = strRef1
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(2).DataType Is Type.GetType("System.DateTime") Then
                                If strRef2 = "" Then
                                    keyValue2 = DBNull.Value
                                Else
                                    keyValue2 = strRef2
                                End If
                            Else
                                keyValue2 = strRef2
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(3).DataType Is Type.GetType("System.DateTime") Then
                                If strRef3 = "" Then
                                    keyValue3 = DBNull.Value
                                Else
                                    keyValue3 = strRef3
                                End If
                            Else
                                keyValue3 = strRef3
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(4).DataType Is Type.GetType("System.DateTime") Then
                                If strRef4 = "" Then
                                    keyValue4 = DBNull.Value
                                Else
                                    keyValue4 = strRef4
                                End If
                            Else
                                keyValue4 = strRef4
                            End If
                            If GlobalVars.dsVoV.Tables(0).Columns(5).DataType Is Type.GetType("System.DateTime") Then
                                If strRef5 = "" Then
                                    keyValue5 = DBNull.Value
                                Else
                                    keyValue5 = strRef5
                                End If
                            Else
                                keyValue5 = strRef5
                            End If
                            ' Adds the missing six-part key to Tables(0).
                            GlobalVars.dsVoV.Tables(0).Rows.Add(keyValue0, keyValue1, keyValue2, keyValue3, keyValue4, keyValue5)
                        End If
                    Next

                    ' Create result table
                    For skey = 1 To GlobalVars.dsVoV.Tables.Count - 1
                        If (skey = 1) Then
                            ' Six match fields for the accumulated table are followed by six for
                            ' the incoming table.
                            dt = MergeDataTablesSixGroupLevel(GlobalVars.dsVoV.Tables(0), GlobalVars.dsVoV.Tables(skey),
                                                               GlobalVars.dsVoV.Tables(0).Columns(0).ColumnName,
                                                               GlobalVars.dsVoV.Tables(0).Columns(1).ColumnName,
                                                               GlobalVars.dsVoV.Tables(0).Columns(2).ColumnName,
                                                               GlobalVars.dsVoV.Tables(0).Columns(3).ColumnName,
                                                               GlobalVars.dsVoV.Tables(0).Columns(4).ColumnName,
                                                               GlobalVars.dsVoV.Tables(0).Columns(5).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(1).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(2).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(3).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(4).ColumnName,
                                                               GlobalVars.dsVoV.Tables(skey).Columns(5).ColumnName)
                        Else
                            dt = MergeDataTablesSixGroupLevel(dt, GlobalVars.dsVoV.Tables(skey),
                                                              dt.Columns(0).ColumnName,
                                                              dt.Columns(1).ColumnName,
                                                              dt.Columns(2).ColumnName,
                                                              dt.Columns(3).ColumnName,
                                                              dt.Columns(4).ColumnName,
                                                              dt.Columns(5).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(0).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(1).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(2).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(3).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(4).ColumnName,
                                                              GlobalVars.dsVoV.Tables(skey).Columns(5).ColumnName)
                        End If

                    Next
                    Dim dvSorted As New DataView
                    dvSorted = New DataView(dt)
                    ' The result is sorted by all six key columns before it is published.
                    dvSorted.Sort = dt.Columns(0).ColumnName & ", " & dt.Columns(1).ColumnName & ", " & dt.Columns(2).ColumnName & ", " & dt.Columns(3).ColumnName & ", " & dt.Columns(4).ColumnName & ", " &
                         dt.Columns(5).ColumnName
                    GlobalVars.dtDVDetails = dvSorted.ToTable
                    GlobalVars.AppConnections.BindingTableFiltered = GlobalVars.dtDVDetails
                    VDMMain.dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered

            End Select
        Catch ex As Exception
            ' The wait form is closed only in interactive runs; service, Web API and web export
            ' runs skip it. Errors here are logged with code 3295 and, unlike in BuildVoVsDataSet,
            ' are not added as view errors.
            If (GlobalVars.RunInfo.ServiceProcess = False) AndAlso (GlobalVars.RunInfo.WebAPI = False) AndAlso (GlobalVars.RunInfo.WebExport = False) Then VDMMain.SplashScreenManager1.CloseWaitForm()
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error Processing VoV. " & ex.Message, False, "", "Error", 3295, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Merges dtb2 into dtb1 on one key column compared as text, and returns dtb1 itself, changed
    ''' in place. Columns of dtb2 with names new to dtb1 are added, and matched values are copied
    ''' onto the first dtb1 row with the same key. Each matched dtb2 row is removed, and rows left
    ''' without a match are appended, so both tables passed in are modified.
    ''' </summary>
    Private Function MergeDataTablesOneGroupLevel(dtb1 As DataTable, dtb2 As DataTable,
                              dtb1MatchField As String, dtb2MatchField As String) As DataTable
        ' resultDt is a second reference to dtb1, not a copy, so adding columns and rows here
        ' changes the caller's table.
        Dim resultDt As DataTable = dtb1
        Dim columnCollisions As New List(Of String)

        ' Try to add the other table's columns to the first
        For Each i As DataColumn In dtb2.Columns
            Try
                ' Columns.Add throws DuplicateNameException when dtb1 already has a column of that
                ' name, and DataTable compares names without case by default. Such names are
                ' recorded, and their values are not copied onto matched rows, so the first
                ' table's value is kept.
                resultDt.Columns.Add(i.ColumnName, i.DataType)
            Catch ex As DuplicateNameException
                columnCollisions.Add(i.ColumnName)
            End Try
        Next

        ' Loop over other table, start at the end
        For r2 = dtb2.Rows.Count - 1 To 0 Step -1
            ' Iterating backwards keeps the remaining indexes valid when a matched row is removed
            ' from dtb2. If dtb2 holds a key twice, both rows hit the same result row, and the
            ' lower-indexed row, handled last, leaves its values there.
            Dim dr2 As DataRow = dtb2.Rows(r2)
            Dim dr2Val = dr2(dtb2MatchField)

            ' Find the matching row in the result table
            For Each dr1 As DataRow In resultDt.Rows
                ' Keys match as text with case ignored: DBNull reads as "", and an Int32 5 matches
                ' a string "5".
                If dr1(dtb1MatchField).ToString = dr2Val.ToString Then

                    ' Copy over all the values
                    For Each i As DataColumn In dtb2.Columns
                        If columnCollisions.Contains(i.ColumnName) Then
                        Else
                            ' Assigning by name writes each value into the like-named column added
                            ' above.
                            dr1(i.ColumnName) = dr2(i.ColumnName)
                        End If
                    Next

                    ' The match loop stops at the first hit, so only the first result row with
                    ' this key is filled.
                    dtb2.Rows.Remove(dr2)
                    Exit For
                End If
            Next
        Next

        ' What remains in dtb2 found no key match. Each such row becomes a new result row with
        ' dtb2's columns set, colliding names included, while dtb1's other columns stay DBNull.
        For Each dr2 As DataRow In dtb2.Rows
            Dim newRow As DataRow = resultDt.NewRow

            For Each i As DataColumn In dtb2.Columns
                newRow.Item(i.ColumnName) = dr2(i.ColumnName)
            Next

            resultDt.Rows.Add(newRow)
        Next

        Return resultDt
    End Function

    ''' <summary>
    ''' Two-key form of MergeDataTablesOneGroupLevel. The first two match fields name dtb1's key
    ''' columns and the last two name dtb2's, whatever the dtbN numbering suggests. Column handling,
    ''' row removal and appending work as in the one-key form.
    ''' </summary>
    Private Function MergeDataTablesTwoGroupLevel(dtb1 As DataTable, dtb2 As DataTable,
                              dtb1MatchField As String, dtb2MatchField As String, dtb3MatchField As String, dtb4MatchField As String) As DataTable
        Dim resultDt As DataTable = dtb1
        Dim columnCollisions As New List(Of String)

        ' Try to add the other table's columns to the first
        For Each i As DataColumn In dtb2.Columns
            Try
                resultDt.Columns.Add(i.ColumnName, i.DataType)
            Catch ex As DuplicateNameException
                columnCollisions.Add(i.ColumnName)
            End Try
        Next

        ' Loop over other table, start at the end
        For r2 = dtb2.Rows.Count - 1 To 0 Step -1
            Dim dr2 As DataRow = dtb2.Rows(r2)
            ' dtb2's key values are read once per row, while the result table's keys are read
            ' again for each candidate row below.
            Dim dr2Val1 = dr2(dtb3MatchField)
            Dim dr2Val2 = dr2(dtb4MatchField)

            ' Find the matching row in the result table
            For Each dr1 As DataRow In resultDt.Rows
                Dim dr1Val1 = dr1(dtb1MatchField)
                Dim dr1Val2 = dr1(dtb2MatchField)
                ' Each key part is compared with its counterpart as text. The compare ignores
                ' case under Option Compare Text.
                If dr1Val1.ToString = dr2Val1.ToString AndAlso dr1Val2.ToString = dr2Val2.ToString Then

                    ' Copy over all the values
                    For Each i As DataColumn In dtb2.Columns
                        If columnCollisions.Contains(i.ColumnName) Then
                        Else
                            dr1(i.ColumnName) = dr2(i.ColumnName)
                        End If
                    Next

                    ' The matched row leaves dtb2, so it is not appended again at the end.
                    dtb2.Rows.Remove(dr2)
                    Exit For
                End If
            Next
        Next

        ' Unmatched rows are appended with dtb2's values, and dtb1's own key columns stay DBNull
        ' on them.
        For Each dr2 As DataRow In dtb2.Rows
            Dim newRow As DataRow = resultDt.NewRow

            For Each i As DataColumn In dtb2.Columns
                newRow.Item(i.ColumnName) = dr2(i.ColumnName)
            Next

            resultDt.Rows.Add(newRow)
        Next

        Return resultDt
    End Function

    ''' <summary>
    ''' Three-key form: fields 1 to 3 name dtb1's key columns and fields 4 to 6 name dtb2's, paired
    ''' by position. Otherwise it behaves like the one-key merge, changing and returning dtb1.
    ''' </summary>
    Private Function MergeDataTablesThreeGroupLevel(dtb1 As DataTable, dtb2 As DataTable,
                              dtb1MatchField As String, dtb2MatchField As String, dtb3MatchField As String,
                               dtb4MatchField As String, dtb5MatchField As String, dtb6MatchField As String) As DataTable
        Dim resultDt As DataTable = dtb1
        Dim columnCollisions As New List(Of String)

        ' Try to add the other table's columns to the first
        For Each i As DataColumn In dtb2.Columns
            Try
                resultDt.Columns.Add(i.ColumnName, i.DataType)
            Catch ex As DuplicateNameException
                columnCollisions.Add(i.ColumnName)
            End Try
        Next

        ' Loop over other table, start at the end
        For r2 = dtb2.Rows.Count - 1 To 0 Step -1
            Dim dr2 As DataRow = dtb2.Rows(r2)
            ' Reads the incoming row's three key values, which are compared as text with those of
            ' each result row.
            Dim dr2Val1 = dr2(dtb4MatchField)
            Dim dr2Val2 = dr2(dtb5MatchField)
            Dim dr2Val3 = dr2(dtb6MatchField)

            ' Find the matching row in the result table
            For Each dr1 As DataRow In resultDt.Rows
                Dim dr1Val1 = dr1(dtb1MatchField)
                Dim dr1Val2 = dr1(dtb2MatchField)
                Dim dr1Val3 = dr1(dtb3MatchField)
                ' All three parts must agree as text, ignoring case, for the row to be merged.
                If dr1Val1.ToString = dr2Val1.ToString AndAlso dr1Val2.ToString = dr2Val2.ToString AndAlso dr1Val3.ToString = dr2Val3.ToString Then

                    ' Copy over all the values
                    For Each i As DataColumn In dtb2.Columns
                        If columnCollisions.Contains(i.ColumnName) Then
                        Else
                            dr1(i.ColumnName) = dr2(i.ColumnName)
                        End If
                    Next

                    ' Removing from dtb2 does not disturb the loop over resultDt, because it is a
                    ' different collection and Exit For ends that loop immediately after.
                    dtb2.Rows.Remove(dr2)
                    Exit For
                End If
            Next
        Next

        For Each dr2 As DataRow In dtb2.Rows
            Dim newRow As DataRow = resultDt.NewRow

            For Each i As DataColumn In dtb2.Columns
                newRow.Item(i.ColumnName) = dr2(i.ColumnName)
            Next

            resultDt.Rows.Add(newRow)
        Next

        Return resultDt
    End Function

    ''' <summary>
    ''' Four-key form: fields 1 to 4 name dtb1's key columns and fields 5 to 8 name dtb2's.
    ''' Matching, copying, removal and appending follow the one-key merge.
    ''' </summary>
    Private Function MergeDataTablesFourGroupLevel(dtb1 As DataTable, dtb2 As DataTable,
                              dtb1MatchField As String, dtb2MatchField As String, dtb3MatchField As String,
                               dtb4MatchField As String, dtb5MatchField As String, dtb6MatchField As String,
                               dtb7MatchField As String, dtb8MatchField As String) As DataTable
        Dim resultDt As DataTable = dtb1
        Dim columnCollisions As New List(Of String)

        ' Try to add the other table's columns to the first
        For Each i As DataColumn In dtb2.Columns
            Try
                resultDt.Columns.Add(i.ColumnName, i.DataType)
            Catch ex As DuplicateNameException
                columnCollisions.Add(i.ColumnName)
            End Try
        Next

        ' Loop over other table, start at the end
        For r2 = dtb2.Rows.Count - 1 To 0 Step -1
            Dim dr2 As DataRow = dtb2.Rows(r2)
            Dim dr2Val1 = dr2(dtb5MatchField)
            Dim dr2Val2 = dr2(dtb6MatchField)
            Dim dr2Val3 = dr2(dtb7MatchField)
            Dim dr2Val4 = dr2(dtb8MatchField)

            ' Find the matching row in the result table
            For Each dr1 As DataRow In resultDt.Rows
                Dim dr1Val1 = dr1(dtb1MatchField)
                Dim dr1Val2 = dr1(dtb2MatchField)
                Dim dr1Val3 = dr1(dtb3MatchField)
                Dim dr1Val4 = dr1(dtb4MatchField)
                ' All four key parts must agree as text before values are copied.
                If dr1Val1.ToString = dr2Val1.ToString AndAlso dr1Val2.ToString = dr2Val2.ToString AndAlso dr1Val3.ToString = dr2Val3.ToString AndAlso dr1Val4.ToString = dr2Val4.ToString Then

                    ' Copy over all the values
                    For Each i As DataColumn In dtb2.Columns
                        If columnCollisions.Contains(i.ColumnName) Then
                        Else
                            dr1(i.ColumnName) = dr2(i.ColumnName)
                        End If
                    Next

                    dtb2.Rows.Remove(dr2)
                    Exit For
                End If
            Next
        Next

        ' Rows of dtb2 with no four-part match become new result rows.
        For Each dr2 As DataRow In dtb2.Rows
            Dim newRow As DataRow = resultDt.NewRow

            For Each i As DataColumn In dtb2.Columns
                newRow.Item(i.ColumnName) = dr2(i.ColumnName)
            Next

            resultDt.Rows.Add(newRow)
        Next

        Return resultDt
    End Function

    ''' <summary>
    ''' Five-key form: fields 1 to 5 name dtb1's key columns and fields 6 to 10 name dtb2's, and the
    ''' steps match the other merge functions.
    ''' </summary>
    Private Function MergeDataTablesFiveGroupLevel(dtb1 As DataTable, dtb2 As DataTable,
                              dtb1MatchField As String, dtb2MatchField As String, dtb3MatchField As String,
                               dtb4MatchField As String, dtb5MatchField As String, dtb6MatchField As String,
                               dtb7MatchField As String, dtb8MatchField As String, dtb9MatchField As String, dtb10MatchField As String) As DataTable
        Dim resultDt As DataTable = dtb1
        Dim columnCollisions As New List(Of String)

        ' Try to add the other table's columns to the first
        For Each i As DataColumn In dtb2.Columns
            Try
                resultDt.Columns.Add(i.ColumnName, i.DataType)
            Catch ex As DuplicateNameException
                columnCollisions.Add(i.ColumnName)
            End Try
        Next

        ' Loop over other table, start at the end
        For r2 = dtb2.Rows.Count - 1 To 0 Step -1
            Dim dr2 As DataRow = dtb2.Rows(r2)
            Dim dr2Val1 = dr2(dtb6MatchField)
            Dim dr2Val2 = dr2(dtb7MatchField)
            Dim dr2Val3 = dr2(dtb8MatchField)
            Dim dr2Val4 = dr2(dtb9MatchField)
            Dim dr2Val5 = dr2(dtb10MatchField)

            ' Find the matching row in the result table
            For Each dr1 As DataRow In resultDt.Rows
                Dim dr1Val1 = dr1(dtb1MatchField)
                Dim dr1Val2 = dr1(dtb2MatchField)
                Dim dr1Val3 = dr1(dtb3MatchField)
                Dim dr1Val4 = dr1(dtb4MatchField)
                Dim dr1Val5 = dr1(dtb5MatchField)
                ' All five key parts must agree as text, ignoring case, before values are copied.
                If dr1Val1.ToString = dr2Val1.ToString AndAlso dr1Val2.ToString = dr2Val2.ToString AndAlso dr1Val3.ToString = dr2Val3.ToString AndAlso dr1Val4.ToString = dr2Val4.ToString AndAlso
                    dr1Val5.ToString = dr2Val5.ToString Then

                    ' Copy over all the values
                    For Each i As DataColumn In dtb2.Columns
                        If columnCollisions.Contains(i.ColumnName) Then
                        Else
                            dr1(i.ColumnName) = dr2(i.ColumnName)
                        End If
                    Next

                    dtb2.Rows.Remove(dr2)
                    Exit For
                End If
            Next
        Next

        ' Any dtb2 rows still present had no five-part match and are appended.
        For Each dr2 As DataRow In dtb2.Rows
            Dim newRow As DataRow = resultDt.NewRow

            For Each i As DataColumn In dtb2.Columns
                newRow.Item(i.ColumnName) = dr2(i.ColumnName)
            Next

            resultDt.Rows.Add(newRow)
        Next

        Return resultDt
    End Function

    ''' <summary>
    ''' Six-key form: fields 1 to 6 name dtb1's key columns and fields 7 to 12 name dtb2's, and the
    ''' steps match the other merge functions.
    ''' </summary>
    Private Function MergeDataTablesSixGroupLevel(dtb1 As DataTable, dtb2 As DataTable,
                              dtb1MatchField As String, dtb2MatchField As String, dtb3MatchField As String,
                               dtb4MatchField As String, dtb5MatchField As String, dtb6MatchField As String,
                               dtb7MatchField As String, dtb8MatchField As String, dtb9MatchField As String,
                               dtb10MatchField As String, dtb11MatchField As String, dtb12MatchField As String) As DataTable
        Dim resultDt As DataTable = dtb1
        Dim columnCollisions As New List(Of String)

        ' Try to add the other table's columns to the first
        For Each i As DataColumn In dtb2.Columns
            Try
                resultDt.Columns.Add(i.ColumnName, i.DataType)
            Catch ex As DuplicateNameException
                columnCollisions.Add(i.ColumnName)
            End Try
        Next

        ' Loop over other table, start at the end
        For r2 = dtb2.Rows.Count - 1 To 0 Step -1
            Dim dr2 As DataRow = dtb2.Rows(r2)
            Dim dr2Val1 = dr2(dtb7MatchField)
            Dim dr2Val2 = dr2(dtb8MatchField)
            Dim dr2Val3 = dr2(dtb9MatchField)
            Dim dr2Val4 = dr2(dtb10MatchField)
            Dim dr2Val5 = dr2(dtb11MatchField)
            Dim dr2Val6 = dr2(dtb12MatchField)

            ' Find the matching row in the result table
            For Each dr1 As DataRow In resultDt.Rows
                Dim dr1Val1 = dr1(dtb1MatchField)
                Dim dr1Val2 = dr1(dtb2MatchField)
                Dim dr1Val3 = dr1(dtb3MatchField)
                Dim dr1Val4 = dr1(dtb4MatchField)
                Dim dr1Val5 = dr1(dtb5MatchField)
                Dim dr1Val6 = dr1(dtb6MatchField)
                ' All six key parts must agree as text, ignoring case, before values are copied.
                If dr1Val1.ToString = dr2Val1.ToString AndAlso dr1Val2.ToString = dr2Val2.ToString AndAlso dr1Val3.ToString = dr2Val3.ToString AndAlso dr1Val4.ToString = dr2Val4.ToString AndAlso
                    dr1Val5.ToString = dr2Val5.ToString AndAlso dr1Val6.ToString = dr2Val6.ToString Then

                    ' Copy over all the values
                    For Each i As DataColumn In dtb2.Columns
                        If columnCollisions.Contains(i.ColumnName) Then
                        Else
                            dr1(i.ColumnName) = dr2(i.ColumnName)
                        End If
                    Next

                    dtb2.Rows.Remove(dr2)
                    Exit For
                End If
            Next
        Next

        ' Any dtb2 rows still present had no six-part match and are appended.
        For Each dr2 As DataRow In dtb2.Rows
            Dim newRow As DataRow = resultDt.NewRow

            For Each i As DataColumn In dtb2.Columns
                newRow.Item(i.ColumnName) = dr2(i.ColumnName)
            Next

            resultDt.Rows.Add(newRow)
        Next

        Return resultDt
    End Function

    ''' <summary>
    ''' Moves the columns of BindingTableFiltered into the order listed in
    ''' RunInfo.VoV.VoVColumnOrder, then rebinds the grid. Names not found in the table are skipped.
    ''' A failure in either step is logged as a warning, and the method does not stop there.
    ''' </summary>
    Public Sub SetVoVColumnOrder()
#Disable Warning BC42353
        Try
            For intCount As Integer = 0 To GlobalVars.RunInfo.VoV.VoVColumnOrder.Count - 1
                ' The string indexer returns Nothing for an unknown name, and ?. then skips
                ' SetOrdinal. Moves run in list order. Example: columns [A, B, C] with order ["C",
                ' "A"] give [C, A, B]. With order ["X", "C"], X is skipped and C moves to position
                ' 1, so a missing name shifts the later positions.
                CType(GlobalVars.AppConnections.BindingTableFiltered.Columns(GlobalVars.RunInfo.VoV.VoVColumnOrder.Item(intCount)), DataColumn)?.SetOrdinal(intCount)
            Next
        Catch ex As Exception
            ' A reorder failure is logged with code 3296 as a warning, and the rebinding below
            ' still runs.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error setting VoV ColumnOrder. " & ex.Message, False, "", "Warning", 3296, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

        Try
            ' Clearing the data source before assigning the same table again gives the grid a new
            ' binding after its columns moved.
            VDMMain.dvgReportResults.DataSource = Nothing
            VDMMain.dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error gridview datasource. " & ex.Message, False, "", "Warning", 3297, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Orders DBNull before any other value and compares the rest with the default comparer.
    ''' </summary>
    Private Class DBNullFirstComparer
        Implements System.Collections.IComparer

        ''' <summary>
        ''' Ranks DBNull below any other value, with two DBNulls equal, and passes other pairs to
        ''' Comparer.Default. Example: sorting [3, DBNull, 1] gives [DBNull, 1, 3]. Non-null values
        ''' must be comparable with each other through the default comparer.
        ''' </summary>
        Public Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare
            If IsDBNull(x) Then Return If(IsDBNull(y), 0, -1)
            If IsDBNull(y) Then Return 1
            Return System.Collections.Comparer.Default.Compare(x, y)
        End Function
    End Class
#End Region

End Module
