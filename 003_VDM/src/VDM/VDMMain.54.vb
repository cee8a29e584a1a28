' Builds and places the table panels on PanelLinking, and handles a few filter, summary and
' export-image menu actions. CreateTable is the entry point. It marks the view as changed, then
' either logs the call (in service or task runs) or shows a progress overlay, and calls
' CreateTableControl. CreateTableControl looks up the VDMTable and sizes the panel from the
' table's stored geometry or from the NextAutoX cursor. It stores the layout back on the table,
' then adds a header, a close button, a field list and a join button. LinkingTableCount and
' TableNo grow only when a panel with that name is not already present.
Option Compare Text
Imports DevExpress.LookAndFeel
Imports DevExpress.Skins
Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Overwritten on every CreateTableControl call, so it refers only to the resize wrapper of the
    ''' last panel built.
    ''' </summary>
    Dim ADBox As AdvDashResizeControl

    ''' <summary>
    ''' Returns at once if GetTable finds no table. A zero stored width means "auto place": the row
    ''' depends on LinkingTableCount and the column comes from NextAutoX. With DefaultItemSizeX/Y =
    ''' 1, NextAutoX = 25 and LinkingTableCount = 2, the panel lands at (25, 15) and NextAutoX
    ''' becomes 245. A count of 5 uses row top 225, and 8 or more uses 435, so rows sit 210 apart.
    ''' Auto-placed positions are written back to the table so they persist.
    ''' </summary>
    Private Sub CreateTableControl(Report As ViewInfo, TableName As String, RepopList As Boolean)
        Dim t As VDMTable = GetTable(Report, TableName)
        If t Is Nothing Then Exit Sub

        Dim dashboarditem As New PanelControl
        If t Is Nothing Then
            If 25 + LinkingTableCount * 200 >= PanelLinking.Width - 200 Then
                dashboarditem.Width = 200 * DefaultItemSizeX
                dashboarditem.Height = 200 * DefaultItemSizeY
                dashboarditem.Top = 225
                dashboarditem.Left = NextAutoX
                dashboarditem.Name = t.TableAlias
                t.Width = 200 * DefaultItemSizeX
                t.Height = 200 * DefaultItemSizeY
                t.Top = 225 * DefaultItemSizeY
                t.Left = NextAutoX

                NextAutoX = dashboarditem.Left + 220 * DefaultItemSizeX
            Else
                dashboarditem.Width = 200 * DefaultItemSizeX
                dashboarditem.Height = 200 * DefaultItemSizeY
                dashboarditem.Top = 15 * DefaultItemSizeY
                dashboarditem.Left = NextAutoX
                dashboarditem.Name = t.TableAlias
                t.Width = 200 * DefaultItemSizeX
                t.Height = 200 * DefaultItemSizeY
                t.Top = 225 * DefaultItemSizeY
                t.Left = NextAutoX

                NextAutoX = dashboarditem.Left + 220 * DefaultItemSizeX
            End If
        Else

            ' A negative stored Top or Left is pulled back into the first row or onto the cursor.
            ' This happens before the width test, so a table with a real width keeps these
            ' corrected values.
            If t.Top < 0 Then
                t.Top = 15 * DefaultItemSizeY

            End If

            If t.Left < 0 Then

                t.Left = NextAutoX
            End If

            If t.Width = 0 Then
                If LinkingTableCount > 3 And LinkingTableCount < 8 Then
                    dashboarditem.Width = 200 * DefaultItemSizeX
                    dashboarditem.Height = 200 * DefaultItemSizeY
                    dashboarditem.Top = 225 * DefaultItemSizeY
                    dashboarditem.Left = NextAutoX
                    dashboarditem.Name = t.TableAlias
                    t.Width = 200 * DefaultItemSizeX
                    t.Height = 200 * DefaultItemSizeY
                    t.Top = 225 * DefaultItemSizeY
                    t.Left = NextAutoX

                    NextAutoX = dashboarditem.Left + 220 * DefaultItemSizeX
                ElseIf LinkingTableCount >= 8 Then
                    dashboarditem.Width = 200 * DefaultItemSizeX
                    dashboarditem.Height = 200 * DefaultItemSizeY
                    dashboarditem.Top = 435 * DefaultItemSizeY
                    dashboarditem.Left = NextAutoX
                    dashboarditem.Name = t.TableAlias
                    t.Width = 200 * DefaultItemSizeX
                    t.Height = 200 * DefaultItemSizeY
                    t.Top = 435 * DefaultItemSizeY
                    t.Left = NextAutoX

                    NextAutoX = dashboarditem.Left + 220 * DefaultItemSizeX
                Else
                    dashboarditem.Width = 200 * DefaultItemSizeX
                    dashboarditem.Height = 200 * DefaultItemSizeY

                    dashboarditem.Top = 15 * DefaultItemSizeY
                    dashboarditem.Left = NextAutoX
                    dashboarditem.Name = t.TableAlias
                    t.Width = 200 * DefaultItemSizeX
                    t.Height = 200 * DefaultItemSizeY
                    t.Top = 15 * DefaultItemSizeY
                    t.Left = NextAutoX

                    NextAutoX = dashboarditem.Left + 220 * DefaultItemSizeX
                End If
            Else
                ' The table already has a size, so its stored geometry is used unchanged. The
                ' cursor still moves one column step (220) past it.
                dashboarditem.Name = t.TableAlias
                dashboarditem.Width = t.Width
                dashboarditem.Height = t.Height
                dashboarditem.Top = t.Top

                dashboarditem.Left = t.Left
                NextAutoX = dashboarditem.Left + 220 * DefaultItemSizeX
            End If
        End If
        ' Wraps the cursor to the left margin once the next panel would not fit. For example, with
        ' a width of 1000 and scale 1 the limit is 780, so a cursor of 805 resets to 25.
        If NextAutoX >= PanelLinking.Width - 220 * DefaultItemSizeX Then
            NextAutoX = 25 * DefaultItemSizeX

        End If


        ' The panel background is the skin's light-panel foreground colour, translated through the
        ' active skin's palette.
        Dim currentSkin As DevExpress.Skins.Skin = CommonSkins.GetSkin(UserLookAndFeel.Default)
        Dim panelElement As DevExpress.Skins.SkinElement = currentSkin(CommonSkins.SkinGroupPanelLight)
        Dim panelColor As Color = panelElement.Color.ForeColor
        panelColor = currentSkin.TranslateColor(panelColor)
        ' A top padding of 30 keeps the docked field list below the 25-high header label and the
        ' buttons.
        dashboarditem.Padding = New Padding(5, 30, 3, 4)
        dashboarditem.Text = t.TableAlias
        dashboarditem.Tag = dashboarditem

        dashboarditem.BackColor = panelColor

        ADBox = New AdvDashResizeControl(dashboarditem)


        ' Option Compare Text makes this name match case-insensitive. On a match nothing is added,
        ' no handlers are wired, the counters stay as they are and Runqueries is not called. The
        ' geometry and NextAutoX changes above still apply.
        Dim blnFoundControl As Boolean = False
        For Each Ctrl As Control In PanelLinking.Controls
            If Ctrl.Name = dashboarditem.Name Then
                blnFoundControl = True
            End If
        Next

        If blnFoundControl = False Then


            PanelLinking.Controls.Add(dashboarditem)
            AddHandler dashboarditem.MouseDown, AddressOf dashboarditem_MouseMove

            Dim tableLabel As New CustomLabel
            tableLabel.AutoSize = False
            tableLabel.Text = t.TableAlias
            tableLabel.Location = New System.Drawing.Point(1, 3)
            ' Disabled, so the label itself does not respond to mouse input.
            tableLabel.Enabled = False
            tableLabel.Height = 25 * DefaultItemSizeY
            tableLabel.Font = New Font(tableLabel.Font.FontFamily, 10)


            dashboarditem.Controls.Add(tableLabel)

            tableLabel.Width = tableLabel.Parent.Width + 200 * DefaultItemSizeX

            tableLabel.Padding = New Padding(10, 0, 0, 0)

            Dim CloseTable As New SimpleButton()
            dashboarditem.Controls.Add(CloseTable)

            ' The close button sits 30 px in from the right edge and the join button at 55. Both
            ' are anchored top-right, so they follow the edge when the panel is resized.
            CloseTable.Left = tableLabel.Parent.Width - 30
            CloseTable.Width = 25
            CloseTable.Height = 25
            CloseTable.Anchor = AnchorStyles.Right Or AnchorStyles.Top
            CloseTable.BringToFront()
            CloseTable.ImageOptions.SvgImage = SVGCollection("cancel")
            CloseTable.ImageOptions.SvgImageSize = New Size(10, 10)
            CloseTable.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.TopCenter
            AddHandler CloseTable.Click, AddressOf CloseTableClick
            ' Counts only panels actually added. The auto-layout row choice above reads this
            ' count.
            LinkingTableCount += 1


            Dim newTableList As New ListBox With {.Text = t.TableAlias + "_List"}
            newTableList.Tag = newTableList
            newTableList.Name = t.TableAlias + "_List"
            newTableList.bgEnterColor = Color.Gray
            newTableList.bgLeaveColor = Color.Transparent
            newTableList.txtEnterColor = Color.Orange
            newTableList.txtLeaveColor = Color.Black
            ' DoubleBuffered is not public on the control, so it is set through reflection.
            GetType(ListBox).InvokeMember("DoubleBuffered",
                                          Reflection.BindingFlags.NonPublic Or
                                          Reflection.BindingFlags.Instance Or
                                          Reflection.BindingFlags.SetProperty, Nothing,
                                          newTableList, New Object() {True})
            ' A table with no field list gets an empty one, which leaves the list box empty and
            ' stores the new list on the table.
            If t.Fields Is Nothing Then t.Fields = New List(Of VDMField)
            For i As Integer = 0 To t.Fields.Count - 1
                newTableList.ItemCollection.Add(t.Fields(i), Nothing, Nothing, Nothing)
            Next

            newTableList.Dock = DockStyle.Fill
            newTableList.AllowDrop = True

            ' ListBox_Load runs after the fields are added and before the event handlers are
            ' attached.
            newTableList.ListBox_Load(newTableList)
            AddHandler newTableList.item_Clicked, AddressOf ListBox_ItemClick
            AddHandler newTableList.item_DragEnter, AddressOf ListBox_ItemDragEnter
            AddHandler newTableList.item_MouseMove, AddressOf ListBox_MouseMove
            AddHandler newTableList.item_DragDrop, AddressOf ListBox_ItemDragDrop
            AddHandler newTableList.listbox_Scrolling, AddressOf ListBox_Scrolling
            AddHandler newTableList.MouseWheel, AddressOf ListBox_MouseWheel
            AddHandler newTableList.item_MouseLeave, AddressOf ListBox_MouseLeave
            AddHandler newTableList.item_MouseEnter, AddressOf ListBox_MouseEnter




            dashboarditem.Controls.Add(newTableList)

            Dim addJoin As New SimpleButton
            dashboarditem.Controls.Add(addJoin)
            addJoin.Left = tableLabel.Parent.Width - 55
            addJoin.Width = 25
            addJoin.Height = 25
            addJoin.Anchor = AnchorStyles.Right Or AnchorStyles.Top
            addJoin.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.TopCenter
            addJoin.BringToFront()

            addJoin.ImageOptions.ImageList = SVGCollectionDatatypes
            addJoin.ImageOptions.ImageIndex = 9
            AddHandler addJoin.Click, AddressOf btnAddCloseJoin_Click
            ' Refreshes the list once the panel and its children are in place.
            newTableList.UpdateItems()


            TableNo += 1
            ' Only a newly added panel can trigger Runqueries, and only when the caller asked for
            ' a repopulation.
            If RepopList = True Then
                Runqueries(Report, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Service and task runs, unless they are WebAPI or WebExport, log the action and build the
    ''' panel with no overlay. Every other path shows a progress overlay, which the Finally block
    ''' closes even when creation throws.
    ''' </summary>
    Public Sub CreateTable(Report As ViewInfo, TableName As String, RepopList As Boolean)
        changes = True

        If (cVDMLive.ServiceProcess Or cVDMLive.TaskProcess) AndAlso Not cVDMLive.WebAPI AndAlso Not cVDMLive.WebExport Then
            AddToLog(strServiceName, cVDMLive.View.ViewName, "Create Table ", False, "", True, 7524, LoadDatabase.ReturnConnection(LoadDatabase.SelectedConnection))
            CreateTableControl(Report, TableName, RepopList)
        Else
            Dim overlayHandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
            Try
                overlayHandle = ShowProgressPanel()
                CreateTableControl(Report, TableName, RepopList)
            Finally
                CloseProgressPanel(overlayHandle)
            End Try
        End If

    End Sub
    Private Sub btnImageLookup_Click(sender As Object, e As EventArgs) Handles btnImageLookup.Click
        ' The last entry uses *.*, so it matches any file, not only images.
        ofdExportImage.Filter = "JPG Files (*.jpg)|*.jpg|Bitmap (*.bmp)|*.bmp|GIF (*.gif)|*.gif|PNG (*.png)|*.png|TIFF (*.tiff)|*.tiff|All Image Formats|*.*"
        ' Clearing FileName stops the dialog from preselecting the previous choice.
        ofdExportImage.FileName = ""

        ofdExportImage.ShowDialog()
        ' The dialog result is not checked. After a cancel, FileName keeps the empty value set
        ' above, so the text box is cleared.
        txtExportImage.Text = ofdExportImage.FileName
    End Sub

    Private Sub SummaryOnlyViewToolStripMenuItem_ItemClick(sender As Object, e As EventArgs) Handles SummaryOnlyViewToolStripMenuItem.ItemClick
        ' Turning summary-only on also turns client-side grouping off in the check box, in
        ' choice.CSG and in the view, and resets the status caption. Turning it off does not bring
        ' grouping back.
        If SummaryOnlyViewToolStripMenuItem.Checked Then
            cVDMLive.View.SummaryOnlyView = True
            chkClientSideGrouping.Checked = False
            choice.CSG = False
            cVDMLive.View.CSGrouping = False
            tssClientSideGrouping.Caption = "Client Side Grouping"
        Else
            cVDMLive.View.SummaryOnlyView = False
        End If
    End Sub
    ''' <summary>
    ''' Sets the view flag, brings the statement text box to the front and disables TLFilter.
    ''' </summary>
    Private Sub InitializeAdvancedFiltering()
        cVDMLive.View.AdvancedFilteringOption = True
        txtFilterStatement.BringToFront()
        TLFilter.Enabled = False


    End Sub
    ''' <summary>
    ''' Unchecking chkAdvFiltering is the only state change here. PerformLayout then forces
    ''' NavPageFSGS to lay out its controls again.
    ''' </summary>
    Private Sub StandardFilterToolStripMenuItem_ItemClick(sender As Object, e As EventArgs) Handles StandardFilterToolStripMenuItem.ItemClick
        chkAdvFiltering.Checked = False
        NavPageFSGS.PerformLayout()
    End Sub

End Class

End Namespace
