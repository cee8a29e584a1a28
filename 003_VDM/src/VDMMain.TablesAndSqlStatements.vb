' Handles edits made in the filter and table property grids, adds report tables and their stored
' historical links to the open view, and builds SQL text fragments (sort, group, summary, select,
' filter) from the tree lists on the form. Renaming a table alias moves the new alias through the
' Linking panel and through every source-table link, then reapplies historical links under that
' alias. Adding a table runs the connection check on the thread pool, then adds the list item and
' report table on the form's thread. The group and summary builders rebuild shared lists in
' GlobalVars on each call, so readers of those lists see the latest call's rows. Option Compare
' Text makes every = and <> string comparison here case-insensitive, including alias and
' filter-name checks.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports DevExpress.AIIntegration
Imports DevExpress.Charts.Model
Imports DevExpress.Data.Filtering
Imports DevExpress.Diagram.Core
Imports DevExpress.Export
Imports DevExpress.Utils
Imports DevExpress.Utils.Controls
Imports DevExpress.Utils.Drawing.Layout
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraBars.Ribbon.ViewInfo
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Data
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Events
Imports Newtonsoft.Json

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Property Grids"
    ''' <summary>
    ''' While updatingBeltalorParameterSettings is set, edits are ignored and nothing is marked
    ''' changed.
    ''' </summary>
    Private Sub PropertyGridVariableFilters_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridVariableFilters.CellValueChanged
        If updatingBeltalorParameterSettings Then Return
        Try
            ' Library filter edits are saved at once and return early, so ChangesMade is not
            ' called and the list text is not synchronised for them.
            If IsEditingVariableFilterLibraryFilter() Then
                PersistSelectedVariableFilterLibraryFilter()
                Return
            ElseIf GlobalVars.SelectedVariableFilter.Name <> SelectedVariableFilterName Then
                ' With no selection SelectedIndex is -1 and the indexer throws; the empty Catch
                ' swallows it, so ChangesMade below is skipped as well.
                lstVariableFilters.Items(lstVariableFilters.SelectedIndex) = GlobalVars.SelectedVariableFilter.Name
                SelectedVariableFilterName = GlobalVars.SelectedVariableFilter.Name
            End If
            ' Reached for every non-library edit, whether or not the name changed.
            GlobalVars.ChangesMade()
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Handles edits in the table grid. SelectedTableAlias still holds the alias from before the
    ''' edit, while SelectedTable already carries the edited value. When they differ, the table box
    ''' on PanelLinking, its caption and all link endpoints are renamed. Each changed link is
    ''' recorded so the Catch can undo exactly those changes, and historical links are then
    ''' reapplied under the new alias.
    ''' </summary>
    Private Sub PropertyGridTable_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridTable.CellValueChanged
        ' Keeps the alias from entry; the Catch compares it with SelectedTableAlias to tell
        ' whether the rename had already been committed when the failure happened.
        Dim OldAlias As String = SelectedTableAlias
        ' TablePanel and the two lists below record only what has been changed so far, so a
        ' failure reverts just those pieces.
        Dim TablePanel As Control = Nothing
        Dim MovedDestinations As New List(Of VDMTableLink)
        Dim MovedSources As New List(Of VDMTableLink)
        Try
            ' Case-insensitive here: changing "orders" to "Orders" counts as no rename, and the
            ' controls and links keep the old casing.
            If SelectedTable.TableAlias <> SelectedTableAlias Then
                TablePanel = PanelLinking.Controls(SelectedTableAlias)
                ' Tag and Name both carry the alias. Once Name changes, the panel can only be
                ' found by the new alias, which is why the loop below looks it up with
                ' SelectedTable.TableAlias.
                PanelLinking.Controls(SelectedTableAlias).Tag = SelectedTable.TableAlias
                PanelLinking.Controls(SelectedTableAlias).Name = SelectedTable.TableAlias
                For i = 0 To PanelLinking.Controls(SelectedTable.TableAlias).Controls.Count - 1
                    ' Only the first LabelControl child, the box caption, gets the new text.
                    If TypeOf (PanelLinking.Controls(SelectedTable.TableAlias).Controls(i)) Is LabelControl Then
                        PanelLinking.Controls(SelectedTable.TableAlias).Controls(i).Text = SelectedTable.TableAlias
                        Exit For
                    End If
                Next
                ' Every link of every source table is scanned. A link with this table at both ends
                ' is recorded in both lists and renamed at both ends.
                For i = 0 To GlobalVars.RunInfo.View.VDMSourceTables.Count - 1
                    For i2 = 0 To GlobalVars.RunInfo.View.VDMSourceTables(i).Links.Count - 1
                        If GlobalVars.RunInfo.View.VDMSourceTables(i).Links(i2).DestinationTable = SelectedTableAlias Then
                            GlobalVars.RunInfo.View.VDMSourceTables(i).Links(i2).DestinationTable = SelectedTable.TableAlias
                            MovedDestinations.Add(GlobalVars.RunInfo.View.VDMSourceTables(i).Links(i2))
                        End If
                        If GlobalVars.RunInfo.View.VDMSourceTables(i).Links(i2).SourceTable = SelectedTableAlias Then
                            GlobalVars.RunInfo.View.VDMSourceTables(i).Links(i2).SourceTable = SelectedTable.TableAlias
                            MovedSources.Add(GlobalVars.RunInfo.View.VDMSourceTables(i).Links(i2))
                        End If
                    Next
                Next
                ' Commit point. If a failure comes after this line, the Catch sees equal aliases
                ' and keeps the rename.
                SelectedTableAlias = SelectedTable.TableAlias 'set alias to new name
                ' Runs after the alias is committed, so stored historical links are matched
                ' against the new name.
                AddHistoricalLinks(SelectedTable)
                PanelLinking.Invalidate()
            End If
            GlobalVars.ChangesMade()
        Catch ex As Exception
            ' With no table selected there is nothing to rename or put back.
            If SelectedTable Is Nothing Then Exit Sub
            If SelectedTable.TableAlias <> SelectedTableAlias Then
                ' The rename did not complete, so the previous alias is put back everywhere.
                If TablePanel IsNot Nothing Then
                    ' SelectedTableAlias still holds the old alias here, so it is the value being
                    ' restored.
                    TablePanel.Tag = SelectedTableAlias
                    TablePanel.Name = SelectedTableAlias
                    For Each Child As Control In TablePanel.Controls
                        If TypeOf Child Is LabelControl Then
                            Child.Text = SelectedTableAlias
                            Exit For
                        End If
                    Next
                End If
                For Each MovedLink As VDMTableLink In MovedDestinations
                    MovedLink.DestinationTable = SelectedTableAlias
                Next
                For Each MovedLink As VDMTableLink In MovedSources
                    MovedLink.SourceTable = SelectedTableAlias
                Next
                ' Setting the object back and refreshing makes the grid show the old alias again.
                SelectedTable.TableAlias = SelectedTableAlias
                PropertyGridTable.Refresh()
            ElseIf OldAlias <> SelectedTableAlias Then
                GlobalVars.ChangesMade()
            End If
            ' Every failure in this handler reaches the user, unlike the empty Catch blocks
            ' elsewhere in this class.
            XtraMessageBox.Show(ex.Message)
        End Try
    End Sub
#End Region


#Region "Saving/Loading/Building Filters"
    ''' <summary>
    ''' The list item and report table are added only after the connection check completes, and its
    ''' Boolean result is not read. The item's Tag carries the connection name. AddReportTable adds
    ''' the table as the tables tree does: its fields, its box on the Linking page, its historical links.
    ''' </summary>
    Private Async Sub WaitForTable(Con As ConnectionSchema, Attempts As Integer, Message As String, TableName As String)
        ' The caller does not await this Async Sub, so BtnAddTable_Click carries on and calls
        ' ChangesMade before the table is added.
        Await CheckConnectionInUseAsync(Con, Attempts, Message, True)
        ' Invoke runs the list and report-table updates on the form's thread and blocks until they
        ' finish.
        Me.Invoke(Sub()
                      Dim li As ListViewItem
                      li = Me.lstReportTables.Items.Add(TableName) 'Set Name
                      li.Tag = Con.ConnectionName
                      AddReportTable(TableName)
                  End Sub)
    End Sub

    ''' <summary>
    ''' Checks on the thread pool whether Con is in use, trying Attempts times (True: still in use).
    ''' </summary>
    Public Function CheckConnectionInUseAsync(Con As ConnectionSchema, Attempts As Integer, Message As String, Tables As Boolean) As Task(Of Boolean)
        ' Task.Run keeps the blocking check off the UI thread; the check's Boolean becomes the
        ' task's result.
        Return Task.Run(Function() AppConnections.CheckConnectionInUse(Con, Attempts, Message, Tables))
    End Function

    Private Sub BtnAddTable_Click(sender As Object, e As EventArgs) Handles btnAddTable.Click
        ' ShowDialog blocks until the dialog closes; an empty Table afterwards means no table was
        ' chosen.
        Dim AddTable = New AddTable

        AddTable.ShowDialog()
        Try
            ' An empty choice skips the add, but ChangesMade below still runs.
            If AddTable.Table <> "" Then
                ' The table is always tied to the currently selected connection; the check gets
                ' five attempts and the label "(Add Table)".
                Dim Con As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)

                WaitForTable(Con, 5, "(Add Table)", AddTable.Table)
            End If
            ' Runs right after WaitForTable starts, before its check completes and the table is
            ' listed.
            GlobalVars.ChangesMade()
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Goes through every report table and every historical link stored on the selected connection.
    ''' It adds a link when the link joins Table with a report table in either direction and no
    ''' equivalent link is already in the view. It also orders VDMSourceTables so that a link's
    ''' source comes before its destination. When the report spans more than one connection, it
    ''' records both linked fields in MDSLinkedFields. An exception ends the scan silently, and
    ''' links added up to that point stay in place.
    ''' </summary>
    Private Sub AddHistoricalLinks(Table As VDMTable)
        Try
            Dim Con As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
            For i = 0 To GlobalVars.RunInfo.View.ReportTables.Count - 1 'loop through each report table
                For i2 = 0 To Con.HistoricalLinks.Count - 1 'loop through each historical link
                    ' First case: the report table is the link's source and Table its destination,
                    ' so the link is stored on the report table.
                    If GlobalVars.RunInfo.View.ReportTables(i).TableAlias = Con.HistoricalLinks(i2).SourceTable And Table.TableAlias = Con.HistoricalLinks(i2).DestinationTable Then 'matching name and table
                        ' Ordering is applied even when an equivalent link already exists and
                        ' nothing is added.
                        AddHistoricalSourceTable(GlobalVars.RunInfo.View.ReportTables(i), Con.HistoricalLinks(i2))
                        ' Table is passed as pending because it may not be in ReportTables yet, so
                        ' its own links are checked too.
                        If Not ViewContainsHistoricalLinkIdentity(Con.HistoricalLinks(i2), Table) Then
                            GlobalVars.RunInfo.View.ReportTables(i).Links.Add(Con.HistoricalLinks(i2)) 'add the historical link that is equal to the current table and report table
                            ' When RetrieveReportConnections(True) returns more than one entry,
                            ' both ends of the link are recorded as linked fields with their
                            ' connection.
                            If RetrieveReportConnections(True).Count > 1 Then
                                ' If no table has this alias, reading TablePrefix throws, and the
                                ' outer Catch ends the whole scan.
                                Dim SourceTable As VDMTable = ReturnVDMTableByAlias(GlobalVars.RunInfo.View, Con.HistoricalLinks(i2).SourceTable)
                                Dim SourceField As New ReportField 'field
                                SourceField.Field = Con.HistoricalLinks(i2).SourceField
                                SourceField.Schema = SourceTable.TablePrefix
                                ' Only a leading prefix is removed, and a leading
                                ' "." is dropped below. For example, "dbo.Orders" with prefix
                                ' "dbo" gives ".Orders", then "Orders".
                                If SourceTable.TablePrefix <> "" AndAlso SourceTable.TableName.StartsWith(SourceTable.TablePrefix, StringComparison.Ordinal) Then
                                    SourceField.Table = SourceTable.TableName.Substring(SourceTable.TablePrefix.Length)
                                Else
                                    SourceField.Table = SourceTable.TableName
                                End If
                                If SourceField.Table.StartsWith(".") Then
                                    SourceField.Table = SourceField.Table.Substring(1, SourceField.Table.Length - 1)
                                End If
                                SourceField.Connection = SourceTable.Connection
                                GlobalVars.RunInfo.View.MDSLinkedFields.Add(SourceField)

                                Dim DestinationTable As VDMTable = ReturnVDMTableByAlias(GlobalVars.RunInfo.View, Con.HistoricalLinks(i2).DestinationTable)
                                Dim DestinationField As New ReportField 'field
                                DestinationField.Field = Con.HistoricalLinks(i2).DestinationField
                                DestinationField.Schema = DestinationTable.TablePrefix
                                ' Same prefix and leading-dot stripping as for the source field,
                                ' for example "dbo.Customers" with prefix "dbo" becomes
                                ' "Customers".
                                If DestinationTable.TablePrefix <> "" AndAlso DestinationTable.TableName.StartsWith(DestinationTable.TablePrefix, StringComparison.Ordinal) Then
                                    DestinationField.Table = DestinationTable.TableName.Substring(DestinationTable.TablePrefix.Length)
                                Else
                                    DestinationField.Table = DestinationTable.TableName
                                End If
                                If DestinationField.Table.StartsWith(".") Then
                                    DestinationField.Table = DestinationField.Table.Substring(1, DestinationField.Table.Length - 1)
                                End If
                                DestinationField.Connection = DestinationTable.Connection
                                GlobalVars.RunInfo.View.MDSLinkedFields.Add(DestinationField)
                            End If
                        End If
                    End If

                    ' Second case: Table is the link's source and the report table its
                    ' destination, so the link is stored on Table and Table is moved ahead of its
                    ' destination.
                    If GlobalVars.RunInfo.View.ReportTables(i).TableAlias = Con.HistoricalLinks(i2).DestinationTable And Table.TableAlias = Con.HistoricalLinks(i2).SourceTable Then 'matching name and table
                        AddHistoricalSourceTable(Table, Con.HistoricalLinks(i2))
                        If Not ViewContainsHistoricalLinkIdentity(Con.HistoricalLinks(i2), Table) Then
                            Table.Links.Add(Con.HistoricalLinks(i2)) 'add the historical link that is equal to the current table and report table
                            If RetrieveReportConnections(True).Count > 1 Then
                                Dim SourceTable As VDMTable = ReturnVDMTableByAlias(GlobalVars.RunInfo.View, Con.HistoricalLinks(i2).SourceTable)
                                Dim SourceField As New ReportField 'field
                                SourceField.Field = Con.HistoricalLinks(i2).SourceField
                                SourceField.Schema = SourceTable.TablePrefix
                                ' In this case the table name is stored as it is, with no prefix
                                ' or dot stripping.
                                SourceField.Table = SourceTable.TableName
                                SourceField.Connection = SourceTable.Connection
                                GlobalVars.RunInfo.View.MDSLinkedFields.Add(SourceField)

                                Dim DestinationTable As VDMTable = ReturnVDMTableByAlias(GlobalVars.RunInfo.View, Con.HistoricalLinks(i2).DestinationTable)
                                Dim DestinationField As New ReportField 'field
                                DestinationField.Field = Con.HistoricalLinks(i2).DestinationField
                                DestinationField.Schema = DestinationTable.TablePrefix
                                DestinationField.Table = DestinationTable.TableName
                                DestinationField.Connection = DestinationTable.Connection
                                GlobalVars.RunInfo.View.MDSLinkedFields.Add(DestinationField)
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Keeps VDMSourceTables ordered so that SourceTable sits before the link's destination. A
    ''' table not yet listed is inserted just ahead of the destination, or appended when the
    ''' destination isn't listed; a table that is already ahead stays where it is. Example: for
    ''' [Orders, Customers] with source Customers and destination Orders, SourceIndex 1 is greater
    ''' than DestinationIndex 0. Customers is removed and reinserted at 0, which gives [Customers,
    ''' Orders].
    ''' </summary>
    Private Sub AddHistoricalSourceTable(SourceTable As VDMTable, Link As VDMTableLink)
        If SourceTable Is Nothing OrElse Link Is Nothing Then
            Return
        End If

        Dim SourceTables As List(Of VDMTable) = GlobalVars.RunInfo.View.VDMSourceTables
        Dim DestinationTable As VDMTable = ReturnVDMTableByAlias(GlobalVars.RunInfo.View, Link.DestinationTable)
        Dim SourceIndex As Integer = SourceTables.IndexOf(SourceTable)
        Dim DestinationIndex As Integer = SourceTables.IndexOf(DestinationTable)

        ' Also covers a destination alias that matches no table: IndexOf(Nothing) is -1, so the
        ' source is appended.
        If SourceIndex < 0 Then
            If DestinationIndex >= 0 Then
                SourceTables.Insert(DestinationIndex, SourceTable)
            Else
                SourceTables.Add(SourceTable)
            End If
            Return
        End If

        If DestinationIndex >= 0 AndAlso SourceIndex > DestinationIndex Then
            SourceTables.RemoveAt(SourceIndex)
            ' The destination lies before the removed slot, so its index is unchanged; it is read
            ' again before inserting.
            DestinationIndex = SourceTables.IndexOf(DestinationTable)
            SourceTables.Insert(DestinationIndex, SourceTable)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when any link already on PendingTable or on any report table shares historical
    ''' identity with Link, as SharesHistoricalIdentity decides. A missing Link, run info, view or
    ''' report-table list gives False.
    ''' </summary>
    Private Function ViewContainsHistoricalLinkIdentity(Link As VDMTableLink, Optional PendingTable As VDMTable = Nothing) As Boolean
        If Link Is Nothing OrElse GlobalVars.RunInfo Is Nothing OrElse GlobalVars.RunInfo.View Is Nothing OrElse GlobalVars.RunInfo.View.ReportTables Is Nothing Then
            Return False
        End If

        ' The pending table is searched first because it may not be among ReportTables yet.
        If PendingTable IsNot Nothing AndAlso PendingTable.Links IsNot Nothing Then
            For Each ExistingLink As VDMTableLink In PendingTable.Links
                If Link.SharesHistoricalIdentity(ExistingLink) Then
                    Return True
                End If
            Next
        End If

        For Each ReportTable As VDMTable In GlobalVars.RunInfo.View.ReportTables
            If ReportTable IsNot Nothing AndAlso ReportTable.Links IsNot Nothing Then
                For Each ExistingLink As VDMTableLink In ReportTable.Links
                    If Link.SharesHistoricalIdentity(ExistingLink) Then
                        Return True
                    End If
                Next
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Tests whether an alias is free among the report tables. With Counter 0 it tests
    ''' Table.TableAlias as it is and changes nothing. Otherwise it tests Alias_Counter and, when
    ''' that is free, renames Table to it. Example: for alias Orders with Counter 2, where Orders
    ''' and Orders_1 exist, "Orders_2" is free, so TableAlias becomes Orders_2 and True is returned.
    ''' The comparisons ignore case.
    ''' </summary>
    Private Function CheckIfTableExists(Table As VDMTable, Counter As Integer) As Boolean
        Dim NotFound As Boolean = True
        If Counter = 0 Then
            For i = 0 To GlobalVars.RunInfo.View.ReportTables.Count - 1
                If GlobalVars.RunInfo.View.ReportTables(i).TableAlias = Table.TableAlias Then
                    NotFound = False
                End If
            Next
            Return NotFound
        Else
            For i = 0 To GlobalVars.RunInfo.View.ReportTables.Count - 1
                If GlobalVars.RunInfo.View.ReportTables(i).TableAlias = Table.TableAlias & "_" & Counter Then
                    NotFound = False
                End If
            Next

            If NotFound Then
                Table.TableAlias = Table.TableAlias & "_" & Counter
            End If
            Return NotFound
        End If
    End Function

    ''' <summary>
    ''' Only the file name without extension is checked. A hyphen cancels the save and keeps the
    ''' dialog open.
    ''' </summary>
    Private Sub SfdProfile_FileOk(sender As Object, e As CancelEventArgs)
        Dim filename As String = Path.GetFileNameWithoutExtension(sfdProfile.FileName)
        If filename.Contains("-") Then
            DevExpress.XtraEditors.XtraMessageBox.Show("Invalid Character ""-""")
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Writes the literal token into the third column (index 2) of the focused filter row. With no
    ''' focused node the exception is swallowed and nothing changes.
    ''' </summary>
    Private Sub BtnAtFirstDayThisMonth_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtFirstDayThisMonth.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@FirstDayThisMonth")
            TLFilter.Focus()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnAtLastDayThisMonth_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtLastDayThisMonth.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@LastDayThisMonth")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtLastDayXMonthsAgo_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtLastDayXMonthsAgo.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@LastDayXMonthsAgo")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtLastDayXMonthsOut_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtLastDayXMonthsOut.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@LastDayXMonthsOut")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the sort list from TLSorting, where column 0 is the field and column 1 the direction.
    ''' Every entry starts with ", ", so a non-empty result begins with a comma and no rows give "".
    ''' Example without MDS: rows (Orders.Date, DESC) and (Orders.Id, ASC) give ", Orders.Date DESC,
    ''' Orders.Id ASC". With MDS each field is resolved through GetField and written as
    ''' [#Connection].[Field] followed by the direction.
    ''' </summary>
    Private Function CreateSortStatement(Con As ConnectionSchema, MDS As Boolean) As String
        Dim SortStatement As String = ""
        For i = 0 To TLSorting.Nodes.count - 1


            Dim Node As TreeListNode = TLSorting.Nodes(i)
            ' Rows whose field cell is empty or Nothing are skipped, since Nothing compares equal
            ' to "".
            If Node.GetValue(0) <> "" Then
                If MDS Then
                    Dim Field As New ReportField
                    Field = Field.GetField(GlobalVars.RunInfo.View, Node.GetValue(0))
                    SortStatement = SortStatement & ", [#" & Field.Connection & "].[" & Field.Field & "] " & Node.GetValue(1)
                Else
                    SortStatement = SortStatement & ", " & Node.GetValue(0) & " " & Node.GetValue(1)
                End If
            End If
        Next
        Return SortStatement
    End Function

    ''' <summary>
    ''' Client-side variant of the sort list. With MDS every field becomes [#Connection].[Field]
    ''' with no direction. Otherwise only fields from Con's connection are kept, reduced to their
    ''' column by GetField and followed by the direction. Example with PrefixSchema off: Orders.Date
    ''' DESC on Con gives ", Date DESC".
    ''' </summary>
    Private Function CreateClientSideSortStatement(Con As ConnectionSchema, MDS As Boolean) As String
        Dim SortStatement As String = ""
        For i = 0 To TLSorting.Nodes.count - 1


            Dim Node As TreeListNode = TLSorting.Nodes(i)
            If Node.GetValue(0) <> "" Then
                Dim Field As New ReportField
                Field = Field.GetField(GlobalVars.RunInfo.View, Node.GetValue(0))
                If MDS Then
                    SortStatement = SortStatement & ", [#" & Field.Connection & "].[" & Field.Field & "]"
                Else
                    If Field.Connection = Con.ConnectionName Then
                        SortStatement = SortStatement & ", " & GetField(Node.GetValue(0)) & " " & Node.GetValue(1)
                    End If
                End If
            End If
        Next
        Return SortStatement
    End Function

    ''' <summary>
    ''' Reduces a dotted field name to its column part; names containing "VDMEX" pass through
    ''' unchanged. With PrefixSchema on, "dbo.Orders.Date" gives "Date" and "Orders.Date" also gives
    ''' "Date", while longer names return their third part. With it off, "Orders.Date" gives "Date"
    ''' and "Date" stays "Date".
    ''' </summary>
    Private Function GetField(Name As String) As String
        If Name.Contains("VDMEX") Then
            Return Name
        Else
            If GlobalVars.AppConnections.PrefixSchema Then
                Dim FieldArray() As String = Split(Name, ".")
                If FieldArray.Count < 3 Then
                    Return FieldArray(1)
                Else
                    Return FieldArray(2)
                End If
            Else
                Dim FieldArray() As String = Split(Name, ".")
                If FieldArray.Count > 1 Then
                    Return FieldArray(1)
                Else
                    Return FieldArray(0)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Replaces GlobalVars.VDMCSGroupedFieldsName on each call and fills it from TLGrouping, using
    ''' columns 0 to 2 for field, option and returned name. Only the field enters the text, each
    ''' followed by a comma, for example "Region,Year,".
    ''' </summary>
    Public Function CreateGroupStatement() As String
        Dim GroupStatement As String = ""
        GlobalVars.VDMCSGroupedFieldsName = New List(Of GlobalVars.VDMGroup)

        For i = 0 To TLGrouping.Nodes.Count - 1
            Dim Node As TreeListNode = TLGrouping.Nodes(i)

            If Node.GetValue(0) <> "" Then
                Dim fgroup As New GlobalVars.VDMGroup
                fgroup.Value = Node.GetValue(0)
                fgroup.SelectedOption = Node.GetValue(1)
                fgroup.ReturnedName = Node.GetValue(2)

                GlobalVars.VDMCSGroupedFieldsName.Add(fgroup)
                GroupStatement = GroupStatement & fgroup.Value & ","

            End If
        Next
        Return GroupStatement
    End Function

    ''' <summary>
    ''' Replaces VDMCSSummaryFieldsName and builds the aggregate list, uppercasing the function.
    ''' Example: Amount with sum and no returned name gives "SUM(Amount)," with ColumnName
    ''' "SUM(Amount)". With returned name Total it gives "SUM(Amount) As Total," and ColumnName
    ''' Total.
    ''' </summary>
    Public Function CreateSummaryStatement() As String
        Dim SummaryStatement As String = ""
        GlobalVars.VDMCSSummaryFieldsName = New List(Of GlobalVars.VDMSummary)

        For i = 0 To TLSummary.Nodes.Count - 1
            Dim Node As TreeListNode = TLSummary.Nodes(i)

            If Node.GetValue(0) <> "" Then
                Dim fsummary As New GlobalVars.VDMSummary
                fsummary.Value = Node.GetValue(0)
                fsummary.SelectedFunction = Node.GetValue(1)
                fsummary.ReturnedName = Node.GetValue(2)
                GlobalVars.VDMCSSummaryFieldsName.Add(fsummary)
                If fsummary.ReturnedName = "" Then
                    fsummary.ColumnName = fsummary.SelectedFunction.ToUpper & "(" & fsummary.Value & ")"
                    SummaryStatement = SummaryStatement & fsummary.SelectedFunction.ToUpper & "(" & fsummary.Value & "),"
                Else
                    fsummary.ColumnName = fsummary.ReturnedName
                    SummaryStatement = SummaryStatement & fsummary.SelectedFunction.ToUpper & "(" & fsummary.Value & ") As " & fsummary.ReturnedName & ","
                End If


            End If
        Next
        Return SummaryStatement
    End Function

    ''' <summary>
    ''' Builds the select list: Expression fields become quoted literals, and other fields become
    ''' "[#" followed by Value(True, True). Entries are comma-separated, and the last field is
    ''' detected by index so there is no trailing comma.
    ''' </summary>
    Private Function CreateMDSSelectStatement(Report As ViewInfo) As String
        Dim SelectStatement As String = ""
        For h = 0 To Report.ReportFields.Count - 1 'create select statement
            If Report.ReportFields(h).Type = "Expression" Then
                If h = Report.ReportFields.Count - 1 Then
                    SelectStatement = SelectStatement & "'" & Report.ReportFields(h).Value & "'"
                Else
                    SelectStatement = SelectStatement & "'" & Report.ReportFields(h).Value & "', "
                End If
            Else
                If h = Report.ReportFields.Count - 1 Then
                    SelectStatement = SelectStatement & "[#" & Report.ReportFields(h).Value(True, True)
                Else
                    SelectStatement = SelectStatement & "[#" & Report.ReportFields(h).Value(True, True) & ", "
                End If
            End If
        Next
        Return SelectStatement
    End Function

    ''' <summary>
    ''' Builds the filter text from the top-level TLFilter rows. GetNodeStatement gives each row's
    ''' condition and operator, and child rows from ReturnSubNodeStatement are wrapped in
    ''' parentheses together with their parent. The first entry opens a parenthesis, the last closes
    ''' it, and every other entry ends with its operator and a line break. Example: rows "A = 1"
    ''' with And and "B = 2" produce "(A = 1 And" plus CrLf, then "B = 2)", which join into " (A = 1
    ''' And" + CrLf + " B = 2)".
    ''' </summary>
    Private Function CreateFilterStatement(ExcludeExpressions As Boolean, UseTableName As Boolean, Con As ConnectionSchema, ExcludeConnection As Boolean) As String
        Dim DoesIncludeVariableFilter As Boolean = False
        Dim Parameters As New List(Of String)
        'get a list of parameters
        For h = 0 To TLFilter.Nodes.Count - 1
            Dim Break As Boolean = False
            Dim FNode As TreeListNode
            FNode = TLFilter.Nodes(h)
            ' Column 3 holds the row's operator text; only "Or" is tested against it below.
            Dim Statement As String = FNode.GetValue(3)
            ' Nothing means the row yields no condition for these options, and the Else branch
            ' handles that.
            Dim CurrentStatements As List(Of String) = GetNodeStatement(FNode, ExcludeExpressions, UseTableName, Con, ExcludeConnection)
            If CurrentStatements IsNot Nothing Then
                If h = 0 Then
                    ' When the first row is also the last, the opening and closing parentheses go
                    ' into one entry.
                    If FNode Is TLFilter.Nodes.LastNode Then
                        If FNode.Nodes.Count > 0 Then
                            Dim SubNodeStatements As List(Of String) = ReturnSubNodeStatement(FNode, ExcludeExpressions, UseTableName, Con, ExcludeConnection)
                            If SubNodeStatements Is Nothing Then
                                Parameters.Add("(" & CurrentStatements(0) & ")")
                            Else
                                Parameters.Add("((" & CurrentStatements(0) & " " & CurrentStatements(1) & " " & SubNodeStatements(0) & "))")
                            End If
                        Else
                            Parameters.Add("(" & CurrentStatements(0) & ")")
                        End If
                    Else
                        If FNode.Nodes.Count > 0 Then
                            Dim SubNodeStatements As List(Of String) = ReturnSubNodeStatement(FNode, ExcludeExpressions, UseTableName, Con, ExcludeConnection)
                            If SubNodeStatements Is Nothing Then
                                Parameters.Add("(" & CurrentStatements(0) & " " & CurrentStatements(1) & vbCrLf)
                            Else
                                Parameters.Add("((" & CurrentStatements(0) & " " & CurrentStatements(1) & " " & SubNodeStatements(0) & ") " & SubNodeStatements(1) & vbCrLf)
                            End If
                        Else
                            Parameters.Add("(" & CurrentStatements(0) & " " & CurrentStatements(1) & vbCrLf)
                        End If
                    End If
                Else
                    If FNode Is TLFilter.Nodes.LastNode Then
                        If FNode.Nodes.Count > 0 Then
                            Dim SubNodeStatements As List(Of String) = ReturnSubNodeStatement(FNode, ExcludeExpressions, UseTableName, Con, ExcludeConnection)
                            If SubNodeStatements Is Nothing Then
                                Parameters.Add(CurrentStatements(0) & ")")
                            Else
                                Parameters.Add("(" & CurrentStatements(0) & " " & CurrentStatements(1) & " " & SubNodeStatements(0) & "))")
                            End If
                        Else
                            Parameters.Add(CurrentStatements(0) & ")")
                        End If
                    Else
                        If FNode.Nodes.Count > 0 Then
                            Dim SubNodeStatements As List(Of String) = ReturnSubNodeStatement(FNode, ExcludeExpressions, UseTableName, Con, ExcludeConnection)
                            If SubNodeStatements Is Nothing Then
                                Parameters.Add(CurrentStatements(0) & " " & CurrentStatements(1) & vbCrLf)
                            Else
                                Parameters.Add("(" & CurrentStatements(0) & " " & CurrentStatements(1) & " " & SubNodeStatements(0) & ") " & SubNodeStatements(1) & vbCrLf)
                            End If
                        Else
                            Parameters.Add(CurrentStatements(0) & " " & CurrentStatements(1) & vbCrLf)
                        End If
                    End If
                End If
            Else
                ' Break is declared inside the loop, so it is always False here. Only an empty
                ' last row whose operator is Or returns an empty filter.
                If ((Statement = "Or") Or Break) And h = TLFilter.Nodes.Count - 1 Then
                    Return "" 'break because or operator is when end of filter
                End If
                If h = 0 Then
                    If FNode Is TLFilter.Nodes.LastNode Then
                        Return ""
                    Else
                        Parameters.Add("(")
                    End If
                End If
            End If
            If Statement = "Or" Then Break = True
        Next

        'get return string
        Dim TrueReturnFilter As String = ""
        Dim ParamsToRemove As New List(Of Integer)

        ' Entries are tested with all parentheses removed, so "(A = 1" is passed to
        ' IsVariableFilter as "A = 1".
        For q = 0 To Parameters.Count - 1
            Dim SimplifiedParam = Parameters(q).Replace("(", "")
            SimplifiedParam = SimplifiedParam.Replace(")", "")
            If IsVariableFilter(SimplifiedParam) Then ParamsToRemove.Add(q)
        Next

        ' DoesIncludeVariableFilter is never reset, so from the first marked entry onward each
        ' entry first drops a trailing operator from the text built so far.
        If ParamsToRemove.Count > 0 Then
            For j = 0 To Parameters.Count - 1
                For t = 0 To ParamsToRemove.Count - 1
                    If ParamsToRemove(t) = j Then
                        DoesIncludeVariableFilter = True
                    End If
                Next

                If DoesIncludeVariableFilter Then
                    If TrueReturnFilter.EndsWith("And" & vbCrLf) Then
                        ' 6 and 5 are the lengths of " And" + CrLf and " Or" + CrLf, so the space
                        ' before the operator is removed along with it.
                        TrueReturnFilter = TrueReturnFilter.Substring(0, TrueReturnFilter.Length - 6)
                    ElseIf TrueReturnFilter.EndsWith("Or" & vbCrLf) Then
                        TrueReturnFilter = TrueReturnFilter.Substring(0, TrueReturnFilter.Length - 5)
                    End If

                    TrueReturnFilter = TrueReturnFilter & " " & Parameters(j)
                Else
                    TrueReturnFilter = TrueReturnFilter & " " & Parameters(j)
                End If
            Next
        Else
            For i = 0 To Parameters.Count - 1
                TrueReturnFilter = TrueReturnFilter & " " & Parameters(i)
            Next
        End If

        ' A trailing operator left at the end is removed, and ")" closes the group opened by the
        ' first entry.
        If TrueReturnFilter.EndsWith("And" & vbCrLf) Then
            TrueReturnFilter = TrueReturnFilter.Substring(0, TrueReturnFilter.Length - 6) & ")"
        ElseIf TrueReturnFilter.EndsWith("Or" & vbCrLf) Then
            TrueReturnFilter = TrueReturnFilter.Substring(0, TrueReturnFilter.Length - 5) & ")"
        End If

        ' " (" is all that remains when only an empty first row added its opening parenthesis.
        If TrueReturnFilter = " (" Then TrueReturnFilter = "" 'in case nothing is created
        Return TrueReturnFilter
    End Function
#End Region

End Class
