' Builds and dismantles the table links of a view designer drawn on PanelLinking, and the
' view-of-views layout on PanelVoVs. GLMouseDown records the pressed field label in StartControl,
' and the join methods read it together with EndControl. Each join method resolves both tables
' from the labels' grandparent panel names, stores a VDMTableLink on the source table and
' registers that table in VDMSourceTables, so every link lives on the table it starts from.
' Right-click menus record the clicked panel in ControlName, and the removal methods read it to
' strip incoming and outgoing links, prune source tables left with no links and dispose the panel.
' Option Compare Text makes every = and <> on aliases and field names below case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

#Region "Global Variables"
    ''' <summary>
    ''' Panel chosen by the last right-click menu; RemoveControl and RemoveVoVViewControl act on it,
    ''' so it must be set before either runs, and it is disposed only at the end of a successful
    ''' removal.
    ''' </summary>
    Private ControlName As Control
    ''' <summary>
    ''' Table that owns RemovingLink; both must be set before RemoveGraphicalLink or
    ''' RemoveGraphicalLinkVoV runs, and both are reset to Nothing after a successful removal.
    ''' </summary>
    Private Removingtable As VDMTable
    Private SelectedTable As VDMTable
    ''' <summary>
    ''' Alias SelectedTable had when it was selected, kept apart from SelectedTable.TableAlias so
    ''' that during a rename the panel and the links can still be found under the old alias.
    ''' </summary>
    Private SelectedTableAlias As String
    Private RemovingLink As VDMTableLink
#End Region
#Region "JoinRightOuter"
    ''' <summary>
    ''' Records a right outer join from the dragged field (StartControl) to the drop field
    ''' (EndControl). Each label's Parent.Parent is taken to be the table panel, whose Name is the
    ''' table alias. The link is added to the source table's Links only, and the source table is
    ''' added to VDMSourceTables once. A second drag between the same fields adds a second link. Any
    ''' exception is logged, shown to the user, and the panel is repainted.
    ''' </summary>
    Private Sub VDMJoinRightOuter()
        Dim SourceTable As VDMTable
        Dim DestinationTable As VDMTable
        Dim SourceField As String
        Dim DestinationField As String

        Try

            SourceTable = ReturnVDMTableByAlias(RunInfo.View, StartControl.Parent.Parent.Name)
            DestinationTable = ReturnVDMTableByAlias(RunInfo.View, EndControl.Parent.Parent.Name)

            SourceField = StartControl.Name
            DestinationField = EndControl.Name

            Dim link As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = SourceField,
                .DestinationField = DestinationField,
                .Type = "Right"
            }

            If Not RunInfo.View.VDMSourceTables.Contains(SourceTable) Then RunInfo.View.VDMSourceTables.Add(SourceTable)

            SourceTable.Links.Add(link)

            ' Repaints so the new link line is drawn; this happens before the multi-database
            ' bookkeeping, so the line shows even if that part throws.
            PanelLinking.Invalidate()

            ' The two joined fields are recorded in MDSLinkedFields only when multiple databases
            ' are enabled and the report uses more than one connection. Each field is stored with
            ' its schema, bare table name and connection.
            If VDMSettings.MultipleDatabase = True Then
                If RetrieveReportConnections().Count > 1 Then

                    Dim SourceMDS As New ReportField
                    Dim DestinationMDS As New ReportField

                    SourceMDS.Field = SourceField
                    SourceMDS.Schema = SourceTable.TablePrefix
                    ' Strips the schema prefix (ordinal, so case-sensitive) and then a leading
                    ' dot. Example: prefix "dbo" and table name "dbo.Orders" give Substring(3) =
                    ' ".Orders", then "Orders". A name that does not start with the prefix, or an
                    ' empty prefix, keeps the name whole.
                    If SourceTable.TablePrefix <> "" AndAlso SourceTable.TableName.StartsWith(SourceTable.TablePrefix, StringComparison.Ordinal) Then
                        SourceMDS.Table = SourceTable.TableName.Substring(SourceTable.TablePrefix.Length)
                    Else
                        SourceMDS.Table = SourceTable.TableName
                    End If
                    If SourceMDS.Table.StartsWith(".") Then
                        SourceMDS.Table = SourceMDS.Table.Substring(1, SourceMDS.Table.Length - 1)
                    End If

                    SourceMDS.Connection = SourceTable.Connection

                    DestinationMDS.Field = DestinationField
                    DestinationMDS.Schema = DestinationTable.TablePrefix
                    If DestinationTable.TablePrefix <> "" AndAlso DestinationTable.TableName.StartsWith(DestinationTable.TablePrefix, StringComparison.Ordinal) Then
                        DestinationMDS.Table = DestinationTable.TableName.Substring(DestinationTable.TablePrefix.Length)
                    Else
                        DestinationMDS.Table = DestinationTable.TableName
                    End If
                    If DestinationMDS.Table.StartsWith(".") Then
                        DestinationMDS.Table = DestinationMDS.Table.Substring(1, DestinationMDS.Table.Length - 1)
                    End If

                    DestinationMDS.Connection = DestinationTable.Connection

                    SourceMDS.Type = "Data Field"
                    DestinationMDS.Type = "Data Field"

                    ' Whether a repeated field is skipped depends on how ReportField defines
                    ' equality for Contains. RemoveControl later finds these entries by bare table
                    ' name and connection.
                    If Not RunInfo.View.MDSLinkedFields.Contains(SourceMDS) Then RunInfo.View.MDSLinkedFields.Add(SourceMDS)
                    If Not RunInfo.View.MDSLinkedFields.Contains(DestinationMDS) Then RunInfo.View.MDSLinkedFields.Add(DestinationMDS)
                End If

            End If

        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " & ex.Message, False, "JoinRightOuter", "Warning", 3091, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " & ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub
#End Region
#Region "JoinFullOuter"

    ''' <summary>
    ''' Same as VDMJoinRightOuter but stores the link with Type "Full". The multi-database field
    ''' recording that follows is identical, including the prefix and dot stripping.
    ''' </summary>
    Private Sub VDMJoinFullOuter()
        Dim SourceTable As VDMTable
        Dim DestinationTable As VDMTable
        Dim SourceField As String
        Dim DestinationField As String

        Try

            SourceTable = ReturnVDMTableByAlias(RunInfo.View, StartControl.Parent.Parent.Name)
            DestinationTable = ReturnVDMTableByAlias(RunInfo.View, EndControl.Parent.Parent.Name)

            SourceField = StartControl.Name
            DestinationField = EndControl.Name

            Dim link As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = SourceField,
                .DestinationField = DestinationField,
                .Type = "Full"
            }

            If Not RunInfo.View.VDMSourceTables.Contains(SourceTable) Then RunInfo.View.VDMSourceTables.Add(SourceTable)

            SourceTable.Links.Add(link)


            PanelLinking.Invalidate()

            If VDMSettings.MultipleDatabase = True Then
                If RetrieveReportConnections().Count > 1 Then

                    Dim SourceMDS As New ReportField
                    Dim DestinationMDS As New ReportField

                    SourceMDS.Field = SourceField
                    SourceMDS.Schema = SourceTable.TablePrefix
                    If SourceTable.TablePrefix <> "" AndAlso SourceTable.TableName.StartsWith(SourceTable.TablePrefix, StringComparison.Ordinal) Then
                        SourceMDS.Table = SourceTable.TableName.Substring(SourceTable.TablePrefix.Length)
                    Else
                        SourceMDS.Table = SourceTable.TableName
                    End If
                    If SourceMDS.Table.StartsWith(".") Then
                        SourceMDS.Table = SourceMDS.Table.Substring(1, SourceMDS.Table.Length - 1)
                    End If

                    SourceMDS.Connection = SourceTable.Connection

                    DestinationMDS.Field = DestinationField
                    DestinationMDS.Schema = DestinationTable.TablePrefix
                    If DestinationTable.TablePrefix <> "" AndAlso DestinationTable.TableName.StartsWith(DestinationTable.TablePrefix, StringComparison.Ordinal) Then
                        DestinationMDS.Table = DestinationTable.TableName.Substring(DestinationTable.TablePrefix.Length)
                    Else
                        DestinationMDS.Table = DestinationTable.TableName
                    End If
                    If DestinationMDS.Table.StartsWith(".") Then
                        DestinationMDS.Table = DestinationMDS.Table.Substring(1, DestinationMDS.Table.Length - 1)
                    End If

                    DestinationMDS.Connection = DestinationTable.Connection

                    SourceMDS.Type = "Data Field"
                    DestinationMDS.Type = "Data Field"

                    If Not RunInfo.View.MDSLinkedFields.Contains(SourceMDS) Then RunInfo.View.MDSLinkedFields.Add(SourceMDS)
                    If Not RunInfo.View.MDSLinkedFields.Contains(DestinationMDS) Then RunInfo.View.MDSLinkedFields.Add(DestinationMDS)
                End If

            End If

        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " & ex.Message, False, "JoinFullOuter", "Warning", 3092, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " & ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub
#End Region
#Region "Union"

    ''' <summary>
    ''' Records a "Union" link between the two dragged fields. Unlike the outer joins, it writes
    ''' nothing to MDSLinkedFields, even with multiple databases enabled.
    ''' </summary>
    Private Sub VDMJoinFUnion()
        Dim SourceTable As VDMTable
        Dim DestinationTable As VDMTable
        Dim SourceField As String
        Dim DestinationField As String

        Try

            SourceTable = ReturnVDMTableByAlias(RunInfo.View, StartControl.Parent.Parent.Name)
            DestinationTable = ReturnVDMTableByAlias(RunInfo.View, EndControl.Parent.Parent.Name)

            SourceField = StartControl.Name
            DestinationField = EndControl.Name

            Dim link As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = SourceField,
                .DestinationField = DestinationField,
                .Type = "Union"
            }

            If Not RunInfo.View.VDMSourceTables.Contains(SourceTable) Then RunInfo.View.VDMSourceTables.Add(SourceTable)

            SourceTable.Links.Add(link)

            PanelLinking.Invalidate()

        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " & ex.Message, False, "JoinUnion", "Warning", 3093, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " & ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub
#End Region
#Region "Union All"

    ''' <summary>
    ''' Same as VDMJoinFUnion with Type "Union All". Its log entry reuses the "JoinUnion" tag, so
    ''' only the message number tells the two apart in the log.
    ''' </summary>
    Private Sub VDMJoinFUnionAll()
        Dim SourceTable As VDMTable
        Dim DestinationTable As VDMTable
        Dim SourceField As String
        Dim DestinationField As String

        Try
            SourceTable = ReturnVDMTableByAlias(RunInfo.View, StartControl.Parent.Parent.Name)
            DestinationTable = ReturnVDMTableByAlias(RunInfo.View, EndControl.Parent.Parent.Name)

            SourceField = StartControl.Name
            DestinationField = EndControl.Name

            Dim link As New VDMTableLink With {
                .SourceTable = SourceTable.TableAlias,
                .DestinationTable = DestinationTable.TableAlias,
                .SourceField = SourceField,
                .DestinationField = DestinationField,
                .Type = "Union All"
            }

            If Not RunInfo.View.VDMSourceTables.Contains(SourceTable) Then RunInfo.View.VDMSourceTables.Add(SourceTable)

            SourceTable.Links.Add(link)

            PanelLinking.Invalidate()

        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error linking the tables. " & ex.Message, False, "JoinUnion", "Warning", 3094, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error linking the tables. " & ex.Message, "Linking Error")
            PanelLinking.Invalidate()
        End Try
    End Sub
#End Region
#Region "Drag Enter"
    ''' <summary>
    ''' Accepts a drop only when the dragged data is a LabelControl, the payload GLMouseMove hands
    ''' to DoDragDrop. For anything else, Effect is left unchanged.
    ''' </summary>
    Private Sub GLDragEnter(ByVal sender As DevExpress.XtraEditors.LabelControl, ByVal e As DragEventArgs)

        If e.Data.GetDataPresent(GetType(DevExpress.XtraEditors.LabelControl)) Then
            e.Effect = DragDropEffects.All
        End If

    End Sub
#End Region
#Region "Mouse Actions"
    ''' <summary>
    ''' Remembers the pressed field label as the start of a possible link; the join methods later
    ''' read it as the source field.
    ''' </summary>
    Private Sub GLMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim SourceLabel As Object = CType(sender, DevExpress.XtraEditors.LabelControl)
        StartControl = SourceLabel
    End Sub

    Private Sub GLMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' sender.parent is resolved late-bound and converted to this ListBox type on assignment,
        ' which supplies MouseIsDown.
        Dim ParentList As ListBox = sender.parent
        If ParentList.MouseIsDown Then
            ' Cleared before DoDragDrop, which handles waiting messages before it returns (mono's
            ' does): a mouse move among them would otherwise start a second drag.
            ParentList.MouseIsDown = False
            DoDragDrop(sender, DragDropEffects.All)
        End If
    End Sub

    ''' <summary>
    ''' Handles clicks on a table panel. A right-click offers a menu whose "Remove Table" item runs
    ''' RemoveControl on the panel stored in ControlName. A left-click selects the clicked table in
    ''' PropertyGridTable. If the grid still holds an uncommitted alias edit, that rename is applied
    ''' first to the current SelectedTable, its panel, its title label and every link. Only then is
    ''' the clicked table selected.
    ''' </summary>
    Private Sub GLControlAction(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            Dim TablePanel As PanelControl = CType(sender, PanelControl)
            Dim PointPanel As PanelControl = CType(sender, PanelControl)
            Dim TableMenu As New ContextMenuStrip
            ' Disposal is posted with BeginInvoke so the menu is disposed after the current close
            ' and click handling has finished, not while it is still being processed.
            AddHandler TableMenu.Closed, Sub(s, a) BeginInvoke(New MethodInvoker(AddressOf TableMenu.Dispose))
            ControlName = TablePanel
            TableMenu.Items.Add("Remove Table", Nothing, AddressOf RemoveControl)
            ' Converts the screen cursor position into the panel's coordinates so the menu opens
            ' where the click happened.
            Dim ClickPoint As Point = PointPanel.PointToClient(MousePosition)
            TableMenu.Show(TablePanel, ClickPoint.X, ClickPoint.Y)
        ElseIf e.Button = MouseButtons.Left Then
            If PropertyGridTable.EditingValue Is Nothing Then
                Dim TablePanel As PanelControl = CType(sender, PanelControl)
                ' Tables are matched by alias, which is also the panel's Name; the first match
                ' wins.
                For i As Integer = 0 To RunInfo.View.ReportTables.Count - 1
                    If RunInfo.View.ReportTables(i).TableAlias = TablePanel.Name Then
                        SelectedTable = RunInfo.View.ReportTables(i)
                        SelectedTableAlias = RunInfo.View.ReportTables(i).TableAlias
                        PropertyGridTable.SelectedObject = RunInfo.View.ReportTables(i)
                        Exit For
                    End If
                Next
            Else
                Try
                    Dim TablePanel As PanelControl
                    ' A pending edit counts as a rename only if it differs from the current alias.
                    ' Under Option Compare Text, a change of letter case alone is not a rename.
                    If SelectedTable.TableAlias <> PropertyGridTable.EditingValue Then
                        SelectedTable.TableAlias = CStr(PropertyGridTable.EditingValue)
                        ' The panel is looked up under the old alias, so Tag must be set before
                        ' Name changes. Afterwards the panel is reached under the new alias.
                        PanelLinking.Controls(SelectedTableAlias).Tag = SelectedTable.TableAlias
                        PanelLinking.Controls(SelectedTableAlias).Name = SelectedTable.TableAlias
                        ' The first LabelControl inside the table panel is its title and is set to
                        ' the new alias; other child controls are left alone.
                        For i As Integer = 0 To PanelLinking.Controls(SelectedTable.TableAlias).Controls.Count - 1
                            If TypeOf PanelLinking.Controls(SelectedTable.TableAlias).Controls(i) Is LabelControl Then
                                PanelLinking.Controls(SelectedTable.TableAlias).Controls(i).Text = SelectedTable.TableAlias
                                Exit For
                            End If
                        Next
                        ' Every link in every source table that names the old alias, on either
                        ' end, is rewritten, so links drawn both from and to this table keep
                        ' pointing at it.
                        For i As Integer = 0 To RunInfo.View.VDMSourceTables.Count - 1
                            For j As Integer = 0 To RunInfo.View.VDMSourceTables(i).Links.Count - 1
                                If RunInfo.View.VDMSourceTables(i).Links(j).DestinationTable = SelectedTableAlias Then
                                    RunInfo.View.VDMSourceTables(i).Links(j).DestinationTable = SelectedTable.TableAlias
                                End If
                                If RunInfo.View.VDMSourceTables(i).Links(j).SourceTable = SelectedTableAlias Then
                                    RunInfo.View.VDMSourceTables(i).Links(j).SourceTable = SelectedTable.TableAlias
                                End If
                            Next
                        Next
                        ' The old alias is replaced only after all rewrites, since each comparison
                        ' above relies on it. AddHistoricalLinks then runs on the renamed table
                        ' and the panel is repainted.
                        SelectedTableAlias = SelectedTable.TableAlias
                        AddHistoricalLinks(SelectedTable)
                        PanelLinking.Invalidate()
                    End If
                    TablePanel = CType(sender, PanelControl)
                    For i As Integer = 0 To RunInfo.View.ReportTables.Count - 1
                        If RunInfo.View.ReportTables(i).TableAlias = TablePanel.Name Then
                            SelectedTable = Nothing
                            PropertyGridTable.SelectedObject = Nothing
                            SelectedTable = RunInfo.View.ReportTables(i)
                            SelectedTableAlias = RunInfo.View.ReportTables(i).TableAlias
                            PropertyGridTable.SelectedObject = RunInfo.View.ReportTables(i)
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same click handling for a view panel on PanelVoVs. A right-click offers "Remove View", which
    ''' runs RemoveVoVViewControl via ControlName. A left-click shows the matching VoV job's
    ''' VoVViewSettings in PropertyGridView, matched by ViewName against the panel Name.
    ''' </summary>
    Private Sub RemoveVoVView(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            Dim ViewPanel As PanelControl = CType(sender, PanelControl)
            Dim PointPanel As PanelControl = CType(sender, PanelControl)
            Dim ViewMenu As New ContextMenuStrip
            AddHandler ViewMenu.Closed, Sub(s, a) BeginInvoke(New MethodInvoker(AddressOf ViewMenu.Dispose))
            ControlName = ViewPanel
            ViewMenu.Items.Add("Remove View", Nothing, AddressOf RemoveVoVViewControl)
            Dim ClickPoint As Point = PointPanel.PointToClient(MousePosition)
            ViewMenu.Show(ViewPanel, ClickPoint.X, ClickPoint.Y)
        ElseIf e.Button = MouseButtons.Left Then
            Dim ViewPanel As PanelControl = CType(sender, PanelControl)
            For i As Integer = 0 To CurrentVoVBuilder.VoVJobs.Count - 1
                If CurrentVoVBuilder.VoVJobs(i).ViewName = ViewPanel.Name Then
                    PropertyGridView.SelectedObject = CurrentVoVBuilder.VoVJobs(i).VoVViewSettings
                    Exit For
                End If
            Next
        End If
    End Sub
#End Region
#Region "Remove Controls"
    ''' <summary>
    ''' Removes the view panel held in ControlName from the view-of-views builder. First, links from
    ''' other tables that end at this view are dropped, and their source field labels are reset to
    ''' transparent. The field labels are taken to be children of each panel's second child control
    ''' (index 1). Then the view's own table entry is removed with its outgoing links, source tables
    ''' left without links are pruned, and the matching VoV job is dropped. Finally the panel is
    ''' disposed and ChangesMade is called.
    ''' </summary>
    Private Sub RemoveVoVViewControl()
        Try
            For i As Integer = 0 To CurrentVoVBuilder.VDMSourceTables.Count - 1
                ' Runs backward because RemoveAt shifts later links down; a forward loop would
                ' skip the link after each removal and run past the shrunken end.
                For j As Integer = CurrentVoVBuilder.VDMSourceTables(i).Links.Count - 1 To 0 Step -1
                    If CurrentVoVBuilder.VDMSourceTables(i).Links(j).DestinationTable = ControlName.Name Then
                        PanelVoVs.Controls(CurrentVoVBuilder.VDMSourceTables(i).Links(j).SourceTable).Controls(1).Controls(CurrentVoVBuilder.VDMSourceTables(i).Links(j).SourceField).BackColor = Color.Transparent
                        CurrentVoVBuilder.VDMSourceTables(i).Links.RemoveAt(j)
                    End If
                Next
            Next
            For i As Integer = 0 To CurrentVoVBuilder.ReportTables.Count - 1
                If ControlName.Name = CurrentVoVBuilder.ReportTables(i).TableAlias Then
                    ' When the view is itself a source table, its outgoing links go with it: each
                    ' destination field label is reset, then the table is removed. Any other
                    ' source table whose Links is now empty is pruned as well.
                    If CurrentVoVBuilder.VDMSourceTables.Contains(CurrentVoVBuilder.ReportTables(i)) Then
                        For j As Integer = 0 To CurrentVoVBuilder.ReportTables(i).Links.Count - 1
                            PanelVoVs.Controls(CurrentVoVBuilder.ReportTables(i).Links(j).DestinationTable).Controls(1).Controls(CurrentVoVBuilder.ReportTables(i).Links(j).DestinationField).BackColor = Color.Transparent
                        Next
                        CurrentVoVBuilder.VDMSourceTables.Remove(CurrentVoVBuilder.ReportTables(i))
                        For k As Integer = CurrentVoVBuilder.VDMSourceTables.Count - 1 To 0 Step -1
                            If CurrentVoVBuilder.VDMSourceTables(k).Links.Count = 0 Then CurrentVoVBuilder.VDMSourceTables.RemoveAt(k)
                        Next
                    Else
                        ' When the view is not a source table, any remaining links aimed at it are
                        ' removed and tables left with no links are pruned. The first loop already
                        ' dropped the incoming links, so this mainly does the pruning.
                        For k As Integer = CurrentVoVBuilder.VDMSourceTables.Count - 1 To 0 Step -1
                            For j As Integer = CurrentVoVBuilder.VDMSourceTables(k).Links.Count - 1 To 0 Step -1
                                If CurrentVoVBuilder.VDMSourceTables(k).Links(j).DestinationTable = ControlName.Name Then
                                    CurrentVoVBuilder.VDMSourceTables(k).Links.RemoveAt(j)
                                End If
                            Next
                            If CurrentVoVBuilder.VDMSourceTables(k).Links.Count = 0 Then
                                CurrentVoVBuilder.VDMSourceTables.RemoveAt(k)
                            End If
                        Next
                    End If
                    ' The entry is removed from SourceTables by alias and from ReportTables by
                    ' index. RemoveAt(i) inside the forward loop is safe only because Exit For
                    ' follows at once.
                    CurrentVoVBuilder.SourceTables.Remove(CurrentVoVBuilder.ReportTables(i).TableAlias)
                    CurrentVoVBuilder.ReportTables.RemoveAt(i)
                    Exit For
                End If
            Next
            For i As Integer = 0 To CurrentVoVBuilder.VoVJobs.Count - 1
                If ControlName.Name = CurrentVoVBuilder.VoVJobs(i).ViewName Then
                    CurrentVoVBuilder.VoVJobs.RemoveAt(i)
                    PropertyGridView.SelectedObject = Nothing
                    Exit For
                End If
            Next
            ' The panel is disposed only after all model updates succeed; if any step throws, the
            ' error is logged and the panel stays on screen.
            ControlName.Dispose()
            PanelVoVs.Invalidate()
            ChangesMade()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error removing control. " & ex.Message, False, "RemoveControl", "Warning", 3095, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the table panel held in ControlName from the linking designer. It clears the table's
    ''' multi-database fields, every link that starts or ends at it, and its entries in
    ''' VDMSourceTables, SourceTables and ReportTables. Field labels of surviving tables are reset
    ''' to transparent; they are taken from each panel's fourth child control (index 3). A missing
    ''' label is ignored, so it cannot stop the removal.
    ''' </summary>
    Private Sub RemoveControl()
        Try
            For i As Integer = 0 To RunInfo.View.ReportTables.Count - 1
                ' Candidates are collected first and removed afterwards, because removing from
                ' MDSLinkedFields while the j loop walks it would skip entries and go out of
                ' range. The list is recreated for each table, so it stays empty for every table
                ' except the one being removed.
                Dim RemoveFields As New List(Of ReportField)
                If RunInfo.View.ReportTables(i).TableAlias = ControlName.Name Then
                    For j As Integer = 0 To RunInfo.View.MDSLinkedFields.Count - 1
                        Dim TableName As String = ""
                        ' Builds the same bare name the join methods stored, with prefix and
                        ' leading dot removed. A field matches only when both that name and the
                        ' connection agree, so same-named tables on another connection keep their
                        ' fields.
                        If RunInfo.View.ReportTables(i).TablePrefix <> "" AndAlso RunInfo.View.ReportTables(i).TableName.StartsWith(RunInfo.View.ReportTables(i).TablePrefix, StringComparison.Ordinal) Then
                            TableName = RunInfo.View.ReportTables(i).TableName.Substring(RunInfo.View.ReportTables(i).TablePrefix.Length)
                        Else
                            TableName = RunInfo.View.ReportTables(i).TableName
                        End If
                        If TableName.StartsWith(".") Then
                            TableName = TableName.Substring(1, TableName.Length - 1)
                        End If
                        If RunInfo.View.MDSLinkedFields(j).Table = TableName AndAlso RunInfo.View.MDSLinkedFields(j).Connection = RunInfo.View.ReportTables(i).Connection Then
                            RemoveFields.Add(RunInfo.View.MDSLinkedFields(j))
                        End If
                    Next
                End If
                For j As Integer = 0 To RemoveFields.Count - 1
                    RunInfo.View.MDSLinkedFields.Remove(RemoveFields(j))
                Next
            Next
            ' Drops incoming links first, from every source table, resetting the highlighted
            ' source field of each.
            For i As Integer = 0 To RunInfo.View.VDMSourceTables.Count - 1
                For j As Integer = RunInfo.View.VDMSourceTables(i).Links.Count - 1 To 0 Step -1
                    If RunInfo.View.VDMSourceTables(i).Links(j).DestinationTable = ControlName.Name Then
                        Try
                            PanelLinking.Controls(RunInfo.View.VDMSourceTables(i).Links(j).SourceTable).Controls(3).Controls(RunInfo.View.VDMSourceTables(i).Links(j).SourceField).BackColor = Color.Transparent
                        Catch ex As Exception
                        End Try
                        RunInfo.View.VDMSourceTables(i).Links.RemoveAt(j)
                    End If
                Next
            Next
            For i As Integer = 0 To RunInfo.View.ReportTables.Count - 1
                If ControlName.Name = RunInfo.View.ReportTables(i).TableAlias Then
                    ' Same pruning as in RemoveVoVViewControl. If the table is a source, its
                    ' outgoing destination labels are reset and it is removed; otherwise any
                    ' leftover links aimed at it are removed. In both cases, source tables left
                    ' with no links are dropped.
                    If RunInfo.View.VDMSourceTables.Contains(RunInfo.View.ReportTables(i)) Then
                        For j As Integer = 0 To RunInfo.View.ReportTables(i).Links.Count - 1
                            Try
                                PanelLinking.Controls(RunInfo.View.ReportTables(i).Links(j).DestinationTable).Controls(3).Controls(RunInfo.View.ReportTables(i).Links(j).DestinationField).BackColor = Color.Transparent
                            Catch ex As Exception
                            End Try
                        Next
                        RunInfo.View.VDMSourceTables.Remove(RunInfo.View.ReportTables(i))
                        For k As Integer = RunInfo.View.VDMSourceTables.Count - 1 To 0 Step -1
                            If RunInfo.View.VDMSourceTables(k).Links.Count = 0 Then RunInfo.View.VDMSourceTables.RemoveAt(k)
                        Next
                    Else
                        For k As Integer = RunInfo.View.VDMSourceTables.Count - 1 To 0 Step -1
                            For j As Integer = RunInfo.View.VDMSourceTables(k).Links.Count - 1 To 0 Step -1
                                If RunInfo.View.VDMSourceTables(k).Links(j).DestinationTable = ControlName.Name Then
                                    RunInfo.View.VDMSourceTables(k).Links.RemoveAt(j)
                                End If
                            Next
                            If RunInfo.View.VDMSourceTables(k).Links.Count = 0 Then
                                RunInfo.View.VDMSourceTables.RemoveAt(k)
                            End If
                        Next
                    End If
                    RunInfo.View.SourceTables.Remove(RunInfo.View.ReportTables(i).TableAlias)
                    RunInfo.View.ReportTables.RemoveAt(i)
                    Exit For
                End If
            Next
            ' As with views, the panel is disposed only after all model updates succeed.
            ControlName.Dispose()
            PanelLinking.Invalidate()
            ChangesMade()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error removing control. " & ex.Message, False, "RemoveControl", "Warning", 3096, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Deletes RemovingLink from Removingtable, which must both be set before the call. The table
    ''' leaves VDMSourceTables once it has no links left. The link is also removed from the selected
    ''' connection's HistoricalLinks if that list holds it. Field colours are then left to
    ''' ResetLinkingFieldColors.
    ''' </summary>
    Private Sub RemoveGraphicalLink()
        Try
            Removingtable.Links.Remove(RemovingLink)
            If Removingtable.Links.Count = 0 Then
                RunInfo.View.VDMSourceTables.Remove(Removingtable)
            End If
            If AppConnections.ReturnConnection(AppConnections.SelectedConnection).HistoricalLinks.Contains(RemovingLink) Then
                AppConnections.ReturnConnection(AppConnections.SelectedConnection).HistoricalLinks.Remove(RemovingLink)
            End If
            Removingtable = Nothing
            RemovingLink = Nothing
            ResetLinkingFieldColors()
            PanelLinking.Invalidate()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error Removing Link. " & ex.Message, False, "RemoveLink", "Warning", 3097, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' View-of-views counterpart of RemoveGraphicalLink. Both end labels are reset to transparent
    ''' first, because the link's table aliases and field names are needed to find them; the labels
    ''' sit under child index 1 of each panel. A missing label throws here, which is logged and
    ''' leaves the link in place. Unlike RemoveGraphicalLink, this method also calls ChangesMade.
    ''' </summary>
    Private Sub RemoveGraphicalLinkVoV()
        Try
            PanelVoVs.Controls(RemovingLink.SourceTable).Controls(1).Controls(RemovingLink.SourceField).BackColor = Color.Transparent
            PanelVoVs.Controls(RemovingLink.DestinationTable).Controls(1).Controls(RemovingLink.DestinationField).BackColor = Color.Transparent

            Removingtable.Links.Remove(RemovingLink)
            If Removingtable.Links.Count = 0 Then
                CurrentVoVBuilder.VDMSourceTables.Remove(Removingtable)
            End If
            If AppConnections.ReturnConnection(AppConnections.SelectedConnection).HistoricalLinks.Contains(RemovingLink) Then
                AppConnections.ReturnConnection(AppConnections.SelectedConnection).HistoricalLinks.Remove(RemovingLink)
            End If
            Removingtable = Nothing
            RemovingLink = Nothing
            PanelVoVs.Invalidate()
            ChangesMade()
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error Removing Link. " & ex.Message, False, "RemoveLink", "Warning", 3098, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub
End Class
