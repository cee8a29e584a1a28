' Adds saved views to a View-of-Views (VoV) design panel and manages the links drawn between them.
' A chosen .vdm file is checked for version and expression use, then loaded and given a VoV path.
' It is then drawn as a draggable panel holding its field list, and registered in
' GlobalVars.CurrentVoVBuilder. Panel placement uses shared counters in GlobalVars
' (GraphicalLinkPanelCount, VoVLastPanelLeftValue). Mouse handlers on PanelVoVs hit-test each link
' path to select it, remove it, or change its join type. Option Compare Text makes every string =
' comparison below case-insensitive, including the table-prefix checks and the duplicate
' panel-name test.
Option Compare Text
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Mail
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.UI

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Resize helper for the panel built in the most recent CreateVoVView call. It is replaced on
    ''' each call, even when that panel is then discarded as a duplicate.
    ''' </summary>
    Private rc As AdvDashResizeControl
    ''' <summary>
    ''' Holds the Type of the link most recently selected by a left click on PanelVoVs.
    ''' </summary>
    Private HighLight As String


    ''' <summary>
    ''' Loads a user-picked view file and adds it to the current VoV. A view is rejected, with a log
    ''' entry and a message box, when it was saved before 7.1. It is also rejected when it uses
    ''' non-embedded expressions while multiple-database mode is on. Otherwise it is drawn as a
    ''' panel and queued as a job, or read for group and sum columns.
    ''' </summary>
    Private Sub BtnAddVoVView_Click(sender As System.Object, e As System.EventArgs) Handles BtnAddVoVView.Click
        Try
            BtnClearVoVLinks.Visible = True
            BtnRebuildVoV.Visible = True
            BtnAddVoVView.Visible = True
            OpenFileDialog1.Filter = GlobalVars.ApplicationName & "Views (*.vdm)|*.vdm"
            OpenFileDialog1.InitialDirectory = GlobalVars.VDMSettings.DefaultViewDirectory
            OpenFileDialog1.FileName = ""
            ' Any dialog result other than Cancel continues, so the rest of the method assumes
            ' OpenFileDialog1.FileName holds the chosen path.
            If OpenFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
                VoVChecked = False
                Dim FileVersion As Version = CustomView.GetViewVersion(OpenFileDialog1.FileName)
                Dim MinVersion As New Version(7, 1, 0, 0)
                'Views prior to allowing reuse of calculations cause recursion errors with calculations in calculations.  
                If FileVersion < MinVersion Then
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "View is too old to be added to a new VoV.  Please save the view in 7.1 or higher.", False, "", "Warning", 6150, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    XtraMessageBox.Show("View is too old to be added to a new VoV.  Please save the view in 7.1 or higher.", "Unable to use view")
                Else
                    Dim SelectedView As ViewInfo = CustomView.LoadView(OpenFileDialog1.FileName, False, False, Nothing)

                    ' Check to see if view WITHOUT embedded expressions has expressions.  If so, can't use because the Expression cannot be retrieved.
                    If SelectedView.EmbedExpressions = False AndAlso CheckForExpressions(SelectedView) AndAlso GlobalVars.VDMSettings.MultipleDatabase Then
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "View has embedded expressions disabled and is using Expressions.  " &
                                            "Unable to retrieve Expression information for the VoV.  " &
                                            "Turn on Embedded Expressions for this view and try again or connect to the Database where the Expressions reside.", False, "", "Warning", 12354, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                        XtraMessageBox.Show("View has embedded expressions disabled and is using Expressions.  Unable to retrieve Expression information for the VoV.  Turn on Embedded Expressions for this view and try again or connect to the Database where the Expressions reside.", "Unable to use view")
                    Else
                        ' A blank RealName falls back to ViewName, so later code can rely on it
                        ' being set.
                        If SelectedView.RealName = "" Then SelectedView.RealName = SelectedView.ViewName
                        Dim i As Integer = 0
                        ' Calls CheckIfViewExists with i = 0, 1, 2 and so on until it returns
                        ' True. The loop has no other exit, so it depends on that method
                        ' eventually returning True.
                        Do While CheckIfViewExists(SelectedView, i) = False
                            i += 1
                        Loop
                        ' ToUpper makes the extension test case-insensitive: "Sales.VDM" and
                        ' "sales.vdm" both use the whole name as the path.
                        If SelectedView.ViewName.ToUpper.EndsWith(".VDM") Then
                            SelectedView.VoVViewSettings.ViewPath = SelectedView.ViewName
                        Else
                            ' When ViewName does not end in .vdm, the path is everything before
                            ' the last underscore. For example, "C:\Views\Sales.vdm_1" gives
                            ' "C:\Views\Sales.vdm". A name with no underscore is its own path.
                            Dim index = SelectedView.ViewName.LastIndexOf("_")
                            ' Without this guard, LastIndexOf would return -1 and Substring(0, -1)
                            ' would throw.
                            If index < 0 Then index = SelectedView.ViewName.Length
                            SelectedView.VoVViewSettings.ViewPath = SelectedView.ViewName.Substring(0, index)
                        End If
                        SelectedView.VoVViewSettings.ViewName = SelectedView.ViewName
                        'Draw Table on panel 
                        CreateVoVView(SelectedView)
                        ' Copies the builder's saved option onto the builder itself before the
                        ' branch below reads VoVSettings.VoVOption again.
                        GlobalVars.CurrentVoVBuilder.VoVOption = GlobalVars.CurrentVoVBuilder.VoVSettings.VoVOption
                        ' VDMViewArray gets the view name whichever branch follows.
                        VDMViewArray.Add(SelectedView.ViewName)
                        ' In SingleSummary mode, the view contributes its group and sum columns
                        ' instead of being queued as a Details job.
                        If GlobalVars.CurrentVoVBuilder.VoVSettings.VoVOption = "SingleSummary" Then
                            'Read View and Store Group By Columns and Sum Columns
                            GetGroupsAndSumColumns(SelectedView)
                        Else
                            SelectedView.VoVViewSettings.Type = "Details"
                            GlobalVars.CurrentVoVBuilder.VoVJobs.Add(SelectedView)
                        End If
                        ' Shows the new view's VoV settings in the property grid so they can be
                        ' edited right away.
                        PropertyGridView.SelectedObject = SelectedView.VoVViewSettings
                        PrepBadges()
                        GlobalVars.ChangesMade()

                    End If
                End If

            End If
        Catch ex As Exception
            ' On failure the three VoV buttons are shown again and the error is logged under 6151.
            ' No message box is raised, so the user sees only the log.
            BtnClearVoVLinks.Visible = True
            BtnRebuildVoV.Visible = True
            BtnAddVoVView.Visible = True
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error adding View to VoV. " & ex.Message, False, "", "Error", 6151, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    Private Function CheckForExpressions(View As ViewInfo) As Boolean
        'Return true if there are expressions on this view.
        Try
            For i = 0 To View.ReportFields.Count - 1
                If View.ReportFields(i).Table = "@VDMEX" Then
                    CheckForExpressions = True
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' Builds one panel for a view: it sizes and positions the panel and skips it if a panel of the
    ''' same name exists. It then fills a field list from either the grouping and summary
    ''' definitions (Summary type) or every report field, and wires the list's drag and mouse events
    ''' to the linking handlers.
    ''' </summary>
    Sub CreateVoVView(ByVal Report As ViewInfo)
        Dim DraggablePanel As New DevExpress.XtraEditors.PanelControl

        ' Decides between two rows from the count of panels already added. Each panel counts 180
        ' unscaled units plus a 25 margin, so with 4 panels the test value is 745. Once it reaches
        ' PanelVoVs.Width minus LinkingFieldFilterDelayMilliseconds, new panels go to the lower
        ' row at Top 225.
        If 25 + GlobalVars.GraphicalLinkPanelCount * 180 >= PanelVoVs.Width - LinkingFieldFilterDelayMilliseconds Then
            DraggablePanel.Width = 150 * GlobalVars.widthscale
            DraggablePanel.Height = 200 * GlobalVars.heightscale
            DraggablePanel.Top = 225
            DraggablePanel.Left = GlobalVars.VoVLastPanelLeftValue
            DraggablePanel.Name = Report.ViewName
            ' Advances the shared left position by one slot. At widthscale 1 that is 180, leaving
            ' a 30 gap after a 150-wide panel.
            GlobalVars.VoVLastPanelLeftValue = (DraggablePanel.Left) + 180 * GlobalVars.widthscale
        Else
            DraggablePanel.Width = 150 * GlobalVars.widthscale
            DraggablePanel.Height = 200 * GlobalVars.heightscale
            DraggablePanel.Top = 15
            DraggablePanel.Left = GlobalVars.VoVLastPanelLeftValue
            DraggablePanel.Name = Report.ViewName
            GlobalVars.VoVLastPanelLeftValue = (DraggablePanel.Left) + 180 * GlobalVars.widthscale

        End If
        ' Wraps back to the left margin near the right edge. With PanelVoVs 1000 wide at scale 1,
        ' lefts run 25, 205, 385, 565, 745; the next value, 925, is at least 800, so it resets to
        ' 25.
        If GlobalVars.VoVLastPanelLeftValue >= PanelVoVs.Width - 200 * GlobalVars.widthscale Then
            GlobalVars.VoVLastPanelLeftValue = 25 * GlobalVars.widthscale
        End If


        'Center contents of new transit field in view
        DraggablePanel.Padding = New Padding(3, 22, 3, 4)
        DraggablePanel.Text = Report.ViewName
        ' The panel is its own Tag.
        DraggablePanel.Tag = DraggablePanel
        DraggablePanel.BackColor = Color.Silver
        DraggablePanel.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        ' Attaches resize behaviour before the duplicate check, so rc is replaced even if this
        ' panel is never shown.
        rc = New AdvDashResizeControl(DraggablePanel)
        'Check to make sure Panel is not already on view
        Dim AlreadyAdded As Boolean = False
        ' Duplicate test by Name, case-insensitive under Option Compare Text. A duplicate is
        ' dropped, but VoVLastPanelLeftValue has already moved on.
        For Each btn As Control In PanelVoVs.Controls
            If btn.Name = DraggablePanel.Name Then
                AlreadyAdded = True
            End If
        Next
        If AlreadyAdded = False Then
            PanelVoVs.Controls.Add(DraggablePanel)
            ' A mouse press on the panel itself goes to RemoveVoVView.
            AddHandler DraggablePanel.MouseDown, New MouseEventHandler(AddressOf RemoveVoVView)
            ' The caption shows only the file name of ViewName and is disabled, so it does not
            ' take mouse input.
            Dim PanelCopyLabel As New DevExpress.XtraEditors.LabelControl With {.AutoSize = False, .Text = System.IO.Path.GetFileName(Report.ViewName), .Location = New Point(1, 1), .Enabled = False, .Height = 20 * GlobalVars.heightscale}
            DraggablePanel.Controls.Add(PanelCopyLabel)

            PanelCopyLabel.Width = PanelCopyLabel.Parent.Width + (LinkingFieldFilterDelayMilliseconds * GlobalVars.widthscale)

            PanelCopyLabel.Padding = New Padding(10, 0, 0, 0)
            PanelCopyLabel.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center

            ' Only panels actually added raise the count used by the row test above.
            GlobalVars.GraphicalLinkPanelCount += 1
            Dim NewField As New ListBox With {.Text = Path.GetFileName(Report.ViewName) & "-Fields"}
            NewField.Tag = NewField
            NewField.Name = Path.GetFileName(Report.ViewName) & "-Fields"
            NewField.bgEnterColor = Color.Gray
            NewField.bgLeaveColor = Color.Transparent
            NewField.txtEnterColor = Color.Orange
            NewField.txtLeaveColor = Color.Black
            ' DoubleBuffered is protected on controls, so reflection is used to turn it on and
            ' reduce flicker while the list redraws.
            GetType(ListBox).InvokeMember("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.SetProperty, Nothing, NewField, New Object() {True})
            ' For a Summary view, the stored grouping and summary XML streams are rewound to
            ' Position 0 so ImportFromXml reads them from the start. The tree lists are cleared
            ' first so the import replaces rather than appends.
            If Report.VoVViewSettings.Type = "Summary" Then
                Report.GroupInfo.Position = 0
                Report.SummaryInfo.Position = 0
                TLGrouping.Nodes.Clear()
                TLGrouping.ImportFromXml(Report.GroupInfo)
                TLSummary.Nodes.Clear()
                TLSummary.ImportFromXml(Report.SummaryInfo)
                ' Both statements are built before the loops below, which read
                ' GlobalVars.VDMCSGroupedFieldsName and VDMCSSummaryFieldsName.
                CreateGroupStatement()
                CreateSummaryStatement()
                For i = 0 To GlobalVars.VDMCSGroupedFieldsName.Count - 1
                    ' Splits a qualified name on dots: "dbo.Orders.Amount" gives table
                    ' "dbo.Orders" and column "Amount"; "Orders.Amount" gives "Orders" and
                    ' "Amount". A name with no dot leaves both empty, and any fourth part is
                    ' ignored.
                    Dim Fieldsplit() As String = Split(GlobalVars.VDMCSGroupedFieldsName(i).Value, ".")
                    Dim TableStr As String = ""
                    Dim ColumnStr As String = ""
                    If Fieldsplit.Count > 2 Then
                        TableStr = Fieldsplit(0) & "." & Fieldsplit(1)
                        ColumnStr = Fieldsplit(2)
                    ElseIf Fieldsplit.Count > 1 Then
                        TableStr = Fieldsplit(0)
                        ColumnStr = Fieldsplit(1)
                    End If
                    ' Fields fall into four kinds. Ordinary table fields are looked up in the
                    ' view's table. @DBF fields get DataTypeIndex 4 without a lookup. @VDMEX
                    ' fields take their type from the expression. @VDM fields get DataTypeIndex 4.
                    If TableStr <> "@VDMEX" And TableStr <> "@VDM" Then
                        If TableStr = "@DBF" Then
                            Dim NewFieldValue As New VDMField
                            NewFieldValue.DataTypeIndex = 4
                            NewFieldValue.FieldName = ColumnStr
                            NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                        Else
                            ' A column the lookup cannot find returns Nothing and is left out of
                            ' the list silently.
                            Dim NewFieldValue As VDMField = GlobalVars.ReturnVDMField(ReturnVDMTable(Report, TableStr), ColumnStr)
                            If NewFieldValue IsNot Nothing Then NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                        End If
                    Else
                        If TableStr = "@VDMEX" Then
                            Dim NewFieldValue As New VDMField
                            Dim vdmEX As VDMExpression
                            If Report.EmbedExpressions Then
                                vdmEX = GlobalVars.ReadExpressionFromView(Report, ColumnStr)
                            Else
                                ' Non-embedded expressions are read from DefaultFormulasDirectory
                                ' + database name + "\" + name + ".vdmex". The database comes from
                                ' GlobalVars.RunInfo.View's expression connection, not from
                                ' Report.
                                vdmEX = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ColumnStr)) & "\" & ColumnStr & ".vdmex", ColumnStr)
                            End If
                            ' This loop has no local Try. If vdmEX comes back Nothing, the
                            ' resulting exception ends CreateVoVView and is handled by the
                            ' caller's Catch.
                            NewFieldValue.DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype(vdmEX.DataType)
                            NewFieldValue.FieldName = ColumnStr
                            NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                        Else
                            Dim NewFieldValue As New VDMField
                            NewFieldValue.FieldName = ColumnStr
                            NewFieldValue.DataTypeIndex = 4
                            NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                        End If
                    End If
                Next
                For i = 0 To GlobalVars.VDMCSSummaryFieldsName.Count - 1
                    Dim Fieldsplit() As String = Split(GlobalVars.VDMCSSummaryFieldsName(i).Value, ".")
                    Dim TableStr As String = ""
                    Dim ColumnStr As String = ""
                    If Fieldsplit.Count > 2 Then
                        TableStr = Fieldsplit(0) & "." & Fieldsplit(1)
                        ColumnStr = Fieldsplit(2)
                    ElseIf Fieldsplit.Count > 1 Then
                        TableStr = Fieldsplit(0)
                        ColumnStr = Fieldsplit(1)
                    End If
                    Dim NewFieldValue As New VDMField
                    If TableStr <> "@VDMEX" And TableStr <> "@VDM" Then
                        If TableStr = "@DBF" Then
                            NewFieldValue.DataTypeIndex = 4
                            NewFieldValue.FieldName = ColumnStr
                            NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                        Else
                            ' Looks up the underlying field so its data type and key flags can be
                            ' reused for the summary entry.
                            NewFieldValue = GlobalVars.ReturnVDMField(ReturnVDMTable(Report, TableStr), ColumnStr)
                            If NewFieldValue IsNot Nothing Then
                                ' The copy keeps type, index and key flags but takes the summary's
                                ' ColumnName, leaving the object returned by ReturnVDMField
                                ' unchanged.
                                Dim NewFieldValue2 As New VDMField With {.DataTypeIndex = NewFieldValue.DataTypeIndex, .FieldName = NewFieldValue.FieldName, .IsIndex = NewFieldValue.IsIndex, .IsKey = NewFieldValue.IsKey}
                                NewFieldValue2.FieldName = GlobalVars.VDMCSSummaryFieldsName(i).ColumnName
                                NewField.ItemCollection.Add(NewFieldValue2, Nothing, Nothing, Nothing)
                            End If
                        End If
                    Else
                        If TableStr = "@VDMEX" Then
                            Dim vdmEX As VDMExpression
                            If Report.EmbedExpressions Then
                                vdmEX = GlobalVars.ReadExpressionFromView(Report, ColumnStr)
                            Else
                                vdmEX = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ColumnStr)) & "\" & ColumnStr & ".vdmex", ColumnStr)
                            End If
                            NewFieldValue.DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype(vdmEX.DataType)
                            NewFieldValue.FieldName = ColumnStr
                            NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                        Else
                            NewFieldValue.FieldName = ColumnStr
                            NewFieldValue.DataTypeIndex = 4
                            NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                        End If
                    End If
                Next
            Else
                ' Non-summary views list every report field. Each field has its own Try, so a
                ' failing field is logged under 19875 and the remaining fields are still added.
                For i = 0 To Report.ReportFields.Count - 1
                    Dim Fieldsplit() As String = Split(Report.ReportFields(i).Value, ".")
                    Dim TableStr As String = ""
                    Dim ColumnStr As String = ""
                    If Fieldsplit.Count > 2 Then
                        TableStr = Fieldsplit(0) & "." & Fieldsplit(1)
                        ColumnStr = Fieldsplit(2)
                    ElseIf Fieldsplit.Count > 1 Then
                        TableStr = Fieldsplit(0)
                        ColumnStr = Fieldsplit(1)
                    End If
                    Dim NewItem As New DevExpress.XtraEditors.Controls.ImageListBoxItem
                    NewItem.Value = Report.ReportFields(i).Value
                    NewItem.Description = Report.ReportFields(i).Value
                    Dim NewFieldValue As New VDMField
                    Try
                        If TableStr <> "@VDMEX" And TableStr <> "@VDM" Then
                            If TableStr = "@DBF" Then
                                NewFieldValue.DataTypeIndex = 4
                                NewFieldValue.FieldName = ColumnStr
                                NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                            Else
                                ' As in the summary branch, a lookup that returns Nothing is
                                ' simply not added.
                                NewFieldValue = GlobalVars.ReturnVDMField(ReturnVDMTable(Report, TableStr), ColumnStr)
                                If NewFieldValue IsNot Nothing Then NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                            End If
                        Else
                            If TableStr = "@VDMEX" Then
                                Dim vdmEX As VDMExpression
                                If Report.EmbedExpressions Then
                                    vdmEX = GlobalVars.ReadExpressionFromView(Report, ColumnStr)
                                Else
                                    vdmEX = GlobalVars.ReadExpression(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.GetExpressionsConnection(GlobalVars.RunInfo.View, ColumnStr)) & "\" & ColumnStr & ".vdmex", ColumnStr)
                                End If
                                NewFieldValue.DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype(vdmEX.DataType)
                                NewFieldValue.FieldName = ColumnStr
                                NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                            Else
                                NewFieldValue.FieldName = ColumnStr
                                NewFieldValue.DataTypeIndex = 4
                                NewField.ItemCollection.Add(NewFieldValue, Nothing, Nothing, Nothing)
                            End If

                        End If
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error adding field to list: " & ColumnStr & ". " & ex.Message, False, "CreateVoVView", "Error", 19875, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                Next
            End If
            ' The list fills the panel below the 22-pixel top padding that the caption sits in.
            NewField.Dock = DockStyle.Fill
            NewField.AllowDrop = True
            ' ListBox_Load runs after the items are collected and before the event handlers are
            ' attached.
            NewField.ListBox_Load(NewField)


            ' These handlers give the list its drag-to-link behaviour; dropping onto a field goes
            ' to VoVDragDrop.
            AddHandler NewField.item_Clicked, AddressOf GLMouseDown
            AddHandler NewField.item_DragEnter, AddressOf GLDragEnter
            AddHandler NewField.item_MouseMove, AddressOf GLMouseMove
            AddHandler NewField.item_DragDrop, AddressOf VoVDragDrop
            AddHandler NewField.item_MouseLeave, AddressOf GLMouseLeave
            AddHandler NewField.item_MouseEnter, AddressOf GLMouseEnter

            DraggablePanel.Controls.Add(NewField)
            ' UpdateItems runs after the list is parented, so it draws inside the panel.
            NewField.UpdateItems()
        End If

    End Sub


    ''' <summary>
    ''' Right-aligns the selected column on whichever page is showing. Details and Summary also
    ''' record the choice through RememberFormatting; the pivot change is applied only. Any failure,
    ''' such as SelectedColumnName not matching a column, is swallowed.
    ''' </summary>
    Private Sub BtnAlignRight_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAlignRight.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                RememberFormatting("Align", "R")
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                RememberFormatting("Align", "R")
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                PivotHitInfo.CellInfo.DataField.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Hit-tests every link path in every source table against the cursor, using a 5-pixel pen so a
    ''' click near the line counts.
    ''' </summary>
    Private Sub PanelVoVs_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PanelVoVs.MouseClick
        ' Check for enabled link above.  If present, attempt to remove graph link
        Try
            ' The pen only widens the hit area for IsOutlineVisible and is disposed when the
            ' handler ends.
            Using p As New Pen(Brushes.Black, 5)

            Select Case e.Button
                ' Left click selects the first link under the cursor and repaints. Exit Select
                ' leaves both loops at the first hit. Links tested before the hit clear
                ' SelectedLink along the way, and with no source tables nothing changes.
                Case Windows.Forms.MouseButtons.Left
                    'Checks to see if the link was clicked
                    For i = 0 To GlobalVars.CurrentVoVBuilder.VDMSourceTables.Count - 1
                        For Each ThisLink In GlobalVars.CurrentVoVBuilder.VDMSourceTables(i).Links
                            If ThisLink.Path.IsOutlineVisible(PanelVoVs.PointToClient(Control.MousePosition), p) Then
                                SelectedLink = ThisLink
                                HighLight = ThisLink.Type
                                PanelVoVs.Invalidate()
                                Exit Select
                            Else
                                'Redraw
                                SelectedLink = Nothing
                                PanelVoVs.Invalidate()
                            End If
                        Next
                    Next

                ' Right click on a link stores its table and the link itself in Removingtable and
                ' RemovingLink, then offers "Remove Link", which calls RemoveGraphicalLinkVoV.
                Case Windows.Forms.MouseButtons.Right

                    For i = 0 To GlobalVars.CurrentVoVBuilder.VDMSourceTables.Count - 1
                        For Each ThisLink In GlobalVars.CurrentVoVBuilder.VDMSourceTables(i).Links
                            'Start Right-Click Menu
                            If ThisLink.Path.IsOutlineVisible(PanelVoVs.PointToClient(Control.MousePosition), p) Then
                                Dim cms As New ContextMenuStrip
                                ' Disposal is posted with BeginInvoke so the menu is freed after
                                ' its Closed event finishes, not during it.
                                AddHandler cms.Closed, Sub(s, a) BeginInvoke(New MethodInvoker(AddressOf cms.Dispose))
                                Removingtable = GlobalVars.CurrentVoVBuilder.VDMSourceTables(i)
                                RemovingLink = ThisLink

                                cms.Items.Add("Remove Link", Nothing, Sub() RemoveGraphicalLinkVoV())
                                ' The menu is shown on the form, so the cursor is converted to
                                ' form coordinates rather than PanelVoVs coordinates.
                                Dim MenuPoint As Point = PointToClient(Control.MousePosition)
                                cms.Show(Me, MenuPoint.X, MenuPoint.Y)
                                ' Exit For leaves only the inner loop over links; the outer loop
                                ' over tables continues.
                                Exit For

                            End If
                        Next
                    Next

            End Select
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Double-clicking a link makes it SelectedLink and opens the join-type menu. Each choice
    ''' (implicit, equal, full, left, right) calls the matching VoVUpdate method, which acts on
    ''' SelectedLink. Errors are logged under 3162.
    ''' </summary>
    Private Sub PanelVoVs_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PanelVoVs.MouseDoubleClick
        Try
            Using p As New Pen(Brushes.Black, 5)

            For i = 0 To GlobalVars.CurrentVoVBuilder.VDMSourceTables.Count - 1
                For Each ThisLink In GlobalVars.CurrentVoVBuilder.VDMSourceTables(i).Links
                    ' Every link under the cursor opens its own menu, and SelectedLink ends as the
                    ' last one tested that matched.
                    If ThisLink.Path.IsOutlineVisible(PanelVoVs.PointToClient(Control.MousePosition), p) Then
                        SelectedLink = ThisLink
                        Dim cms As ContextMenuStrip = CreateLinkingJoinMenu(Sub() VoVUpdateJoinImplicit(), Sub() VoVUpdateJoinEqual(), Sub() VoVUpdateJoinFull(), Sub() VoVUpdateLeftJoin(), Sub() VoVUpdateRightJoin())
                        Dim MenuPoint As Point = PointToClient(Control.MousePosition)
                        cms.Show(Me, MenuPoint.X, MenuPoint.Y)
                    End If
                Next
            Next
            End Using
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error updating link. " & ex.Message, False, "", "Error", 3162, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
End Class
