' Loads a saved Insights layout into the form and lets the user rearrange its navigation.
' LoadLayouts first disposes every page control with its data source and clears both the
' navigation pane and the nav bar. It then reads the layout XML into InsightsTable, one row per
' pane, and rebuilds the pages and panes from it. Last it restores the nav bar groups from a
' separate file in the Navigation folder. UpdateInsightsTable turns Settings.Pages back into the
' same nine-column table. The nav bar handlers share SelectedGroup, SelectedLink and downHitInfo,
' and call Changes after edits. Option Compare Text makes every = string comparison here
' case-insensitive.
Option Compare Text

Imports System.IO
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraGrid
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.UI

Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Hidden, along with the save buttons, when the license is view-only.
    ''' </summary>
    Friend WithEvents BtnNewLayout As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' Set by MouseDown only for a left-button press on a group caption; MouseMove reads it to
    ''' start a group drag and then clears it.
    ''' </summary>
    Private downHitInfo As NavBarHitInfo
    ''' <summary>
    ''' Layout file name without folder or extension; it becomes the window title and the name of
    ''' the nav bar file under Navigation.
    ''' </summary>
    Private SelectedLayout As String
    Private SelectedLayoutFile As String

    ''' <summary>
    ''' Rebuilds the whole form from a layout file. Calling it again replaces the current layout:
    ''' old controls are disposed before the new rows are read. A missing file leaves InsightsTable
    ''' empty, so only the Default group is shown.
    ''' </summary>
    Private Sub LoadLayouts(ByVal LayoutFile As String)
        GlobalVars.Usage.InsightsOpened += 1

        ' Stays True while pages and panes are rebuilt and is reset before the nav bar layout is
        ' restored.
        Loading = True
        'Dispose of Components and Reset Pages and Settings
        Settings = New InsightsSettings


        ' Walks three levels: each page, its direct controls, then each of their child controls,
        ' which are the ones disposed.
        For Each Page As NavigationPage In NavigationPaneInsights.Pages
            For Each Contr In Page.Controls
                ' Loops over a copy, because disposing a control removes it from its parent's
                ' Controls collection and would change the collection being enumerated.
                For Each Ctrl In New System.Collections.ArrayList(CType(Contr, Control).Controls)
                    ' The data source is disposed before its control. A grid, pivot or chart with
                    ' a missing or differently typed source still has its control disposed; for
                    ' the others such a source throws, and the empty Catch moves on to the next
                    ' control.
                    Try
                        'GridControls
                        If TypeOf (Ctrl) Is GridControl Then
                            TryCast(CType(Ctrl, GridControl).DataSource, DataTable)?.Dispose()
                            CType(Ctrl, GridControl).Dispose()
                        ElseIf TypeOf (Ctrl) Is PivotGridControl Then
                            TryCast(CType(Ctrl, PivotGridControl).DataSource, DataTable)?.Dispose()
                            CType(Ctrl, PivotGridControl).Dispose()
                        ElseIf TypeOf (Ctrl) Is DevExpress.XtraCharts.ChartControl Then
                            ' Charts are bound to a DataSet rather than a DataTable, so the cast
                            ' differs from the grid and pivot cases.
                            TryCast(CType(Ctrl, DevExpress.XtraCharts.ChartControl).DataSource, DataSet)?.Dispose()
                            CType(Ctrl, DevExpress.XtraCharts.ChartControl).Dispose()
                        ElseIf TypeOf (Ctrl) Is DevExpress.XtraPrinting.Preview.DocumentViewer Then
                            Dim Report As XtraReport = CType(Ctrl, DevExpress.XtraPrinting.Preview.DocumentViewer).DocumentSource
                            DirectCast(Report.DataSource, DataSet).Dispose()
                            Report.DataSource = Nothing
                            CType(Ctrl, DevExpress.XtraPrinting.Preview.DocumentViewer).Dispose()
                        ElseIf TypeOf (Ctrl) Is DevExpress.DashboardWin.DashboardViewer Then
                            ' Each dashboard data source is cast to an ObjectDataSource so that
                            ' its underlying data object can be disposed.
                            For dI As Integer = 0 To CType(Ctrl, DevExpress.DashboardWin.DashboardViewer).Dashboard.DataSources.Count - 1
                                DirectCast(CType(CType(Ctrl, DevExpress.DashboardWin.DashboardViewer).Dashboard.DataSources.Item(dI),
                                                            DevExpress.DashboardCommon.DashboardObjectDataSource),
                                           DevExpress.DataAccess.ObjectBinding.ObjectDataSource) _
                                           .DataSource.Dispose()
                            Next
                            CType(Ctrl, DevExpress.DashboardWin.DashboardViewer).Dispose()
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Next
        Next
        'Clear Pages
        NavigationPaneInsights.Pages.Clear()
        'Clear Nav Bar
        NavBarControlInsights.Items.Clear()
        ' Groups are emptied too; a single Default group is added again once the new table is
        ' read.
        NavBarControlInsights.Groups.Clear()

        'Clear Table
        InsightsTable = New DataTable
        GC.Collect()
        'Verify Layout File Exists
        If File.Exists(LayoutFile) Then
            'Load Layout
            InsightsTable.ReadXml(LayoutFile)
        End If

        ' For example, a LayoutFile of C:\Layouts\Sales.vdmi gives "Sales".
        SelectedLayout = Path.GetFileNameWithoutExtension(LayoutFile)
        SelectedLayoutFile = LayoutFile
        Text = SelectedLayout

        NavBarControlInsights.Groups.Add(New NavBarGroup With {.Name = "Default", .Caption = "Default", .Expanded = True})

        'Add Panes to Each Page
        Dim Added As Boolean = False 'used to determine if the current layout is the callers layout.  Created will default to false to trigger only the initial records for callers layout.
        ' Columns are read by index in the order UpdateInsightsTable writes them: 0 PageName, 1
        ' PageCaption, 2 PageTemplate, 4 PaneControlType.
        For Each rw As DataRow In InsightsTable.Rows
            ' Only the first row for each page name creates the page, and the name match ignores
            ' case. Later rows of that page skip this block, and SelectedPage stays on the last
            ' page created.
            If Not (PageExists(rw(0))) Then
                'Page Does Not Exist, Must Create Page
                Dim P As New InsightsPage
                P.Name = rw(0)
                P.Caption = rw(1)
                P.Template = rw(2)
                Settings.Pages.Add(P)
                ' SelectedPage is set before CreatePage, and the pane query below relies on it.
                Settings.SelectedPage = P
                CreatePage(P, True)
            End If

            ' Picks every row whose PageName matches the selected page, i.e. the page created most
            ' recently. The comparison ignores case under Option Compare Text.
            Dim PagePanes = From PageInfo In InsightsTable
            Where PageInfo.Field(Of String)("PageName") = Settings.SelectedPage.Name
            Select PageInfo

            For Each PageInfo In PagePanes
                ' Rows with no control type are skipped: no icon is changed and no pane is
                ' created.
                If Not (IsDBNull(PageInfo(4))) Then
                    'Change Nav Bar Image
                    For Each nf As NavBarItem In NavBarControlInsights.Items
                        ' Nav items are matched by their Name against the page caption.
                        If nf.Name = Settings.SelectedPage.Caption Then
                            nf.ImageOptions.SvgImage = SvgImageCollection1(ReturnImage(PageInfo(4)))
                            nf.ImageOptions.SmallImageSize = New Size(15, 15)
                            Exit For
                        End If
                    Next

                    ' Added is changed nowhere in this method, only possibly inside CreateOnLoad.
                    ' The check after the loop reads whatever value it comes back with.
                    CreateOnLoad(PageInfo, Added)
                End If
            Next
            ' The page is marked Created only when the pane loop set Added. The flag is then reset
            ' so each row starts at False.
            If Added Then Settings.SelectedPage.Created = True
            Added = False
        Next

        ' The first page is shown whenever the layout produced any pages.
        If NavigationPaneInsights.Pages.Count > 0 Then
            NavigationPaneInsights.SelectedPage = NavigationPaneInsights.Pages(0)
        End If

        Loading = False

        ' Paths are joined by plain concatenation, so InsightsLayoutDirectory must end with a
        ' separator. For example, C:\Insights\ gives C:\Insights\Navigation\Sales.xml for layout
        ' Sales.
        If Not (Directory.Exists(GlobalVars.VDMSettings.InsightsLayoutDirectory & "Navigation")) Then
            Directory.CreateDirectory(GlobalVars.VDMSettings.InsightsLayoutDirectory & "Navigation")
        End If
        'Get Layout for nav Bar
        If File.Exists(GlobalVars.VDMSettings.InsightsLayoutDirectory & "Navigation\" & SelectedLayout & ".xml") Then
            ' The saved nav bar layout is applied over the Default group and the items made by
            ' CreatePage.
            NavBarControlInsights.RestoreFromXml(GlobalVars.VDMSettings.InsightsLayoutDirectory & "Navigation\" & SelectedLayout & ".xml")
        End If

        'See if there are any groups
        If NavBarControlInsights.Groups.Count > 0 Then
            ' The first group becomes both the selected group and the active group.
            SelectedGroup = NavBarControlInsights.Groups(0)
            NavBarControlInsights.ActiveGroup = SelectedGroup
        Else
            SelectedGroup = NavBarControlInsights.ActiveGroup
        End If

        ' Same style that ActiveGroupChanged gives the active group: bold at size 12.
        SelectedGroup.Appearance.Font = New Font(SelectedGroup.Appearance.Font.Name,
                                                     12,
                                                     FontStyle.Bold)

        'Setup Nav Bar Icons
        For x As Integer = 0 To NavBarControlInsights.Items.Count - 1
            Dim n = NavBarControlInsights.Items(x)
            n.Appearance.Font = New Font(n.Appearance.Font,
                                             FontStyle.Regular)
        Next


    End Sub
    Private Sub Insights_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The two product names that share one icon are matched without regard to case.
            Select Case Application.ProductName
                Case "Elreria Reports™"
                    Icon = AppResources.zaldatro_blue_white_Y37_icon
                Case "Analytics"
                    Icon = AppResources.zaldatro_blue_white_Y37_icon
                Case Else
                    Icon = AppResources.VDMv7
            End Select
            'Add Class to Security
            DeserializationSettings.RegisterTrustedClass(GetType(DataTable))
            DeserializationSettings.RegisterTrustedClass(GetType(DataSet))
            ' The base size of 1282 x 773 is multiplied by the global scale factors; a widthscale
            ' of 1.5 gives a width of 1923.
            Width = 1282 * GlobalVars.widthscale
            Height = 773 * GlobalVars.heightscale

            ' Buttons are hidden before the layout loads, so a view-only user never sees them.
            DisableContents()
            ' The default layout path is the layout directory, then the default file name, then
            ' ".vdmi".
            LoadLayouts(GlobalVars.VDMSettings.InsightsLayoutDirectory & GlobalVars.VDMSettings.DefaultInsightsLayoutFile & ".vdmi")
        Catch ex As Exception
            ' A load failure is logged with code 7022, and the form still opens with whatever was
            ' built.
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error Loading Layout: " & ex.Message, False, "", "Error", 7022, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' Only hides or disables controls. Nothing here shows them again, and any error is swallowed.
    ''' </summary>
    Private Sub DisableContents()
        'Disable components according to the callers viewonly rights
        Try
            If GlobalVars.VDMSettings.VDMLicense.ViewOnly = True Then
                'Layouts Page

                BtnNewLayout.Visibility = BarItemVisibility.Never
                BtnSave.Visibility = BarItemVisibility.Never
                BtnSaveAs.Visibility = BarItemVisibility.Never

                RibbonPageGroups.Visible = False

                'Page Manpulation
                BtnAddPage.Enabled = False
                BtnRenamePage.Enabled = False
                BtnDeletePage.Enabled = False
                RibbonPageGroupControls.Visible = False


            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns False unless a page name matches; the function variable starts at False. The match
    ''' ignores case.
    ''' </summary>
    Private Function PageExists(ByVal Name As String) As Boolean
        For Each p As InsightsPage In Settings.Pages

            If p.Name = Name Then
                PageExists = True
                Exit For
            End If

        Next
    End Function
    ''' <summary>
    ''' Builds a table named "Insights" with one row per pane. Its column order must match the
    ''' indexes LoadLayouts reads. A page with no panes writes no row, so LoadLayouts cannot rebuild
    ''' it from this table.
    ''' </summary>
    Private Function UpdateInsightsTable() As DataTable
        UpdateInsightsTable = New DataTable
        UpdateInsightsTable.TableName = "Insights"
        UpdateInsightsTable.Columns.Add("PageName")
        UpdateInsightsTable.Columns.Add("PageCaption")
        UpdateInsightsTable.Columns.Add("PageTemplate")
        UpdateInsightsTable.Columns.Add("PaneName")
        UpdateInsightsTable.Columns.Add("PaneControlType")
        UpdateInsightsTable.Columns.Add("PaneSchedule")
        UpdateInsightsTable.Columns.Add("PaneExecution")
        UpdateInsightsTable.Columns.Add("PanePaneLocation")
        UpdateInsightsTable.Columns.Add("PaneView")

        For Each p As InsightsPage In Settings.Pages
            For Each pn As InsightsPane In p.Panes
                Dim PageRow = UpdateInsightsTable.NewRow
                PageRow(0) = p.Name
                PageRow(1) = p.Caption
                PageRow(2) = p.Template
                PageRow(3) = pn.Name
                PageRow(4) = pn.ControlType
                PageRow(5) = pn.Schedule
                PageRow(6) = pn.Execution
                PageRow(7) = pn.PaneLocation
                PageRow(8) = pn.View
                UpdateInsightsTable.Rows.Add(PageRow)
            Next
        Next

    End Function
    ''' <summary>
    ''' Does nothing until a nav link has been clicked. It removes Settings.SelectedPage and the
    ''' pane's selected page, which are taken to be the same page.
    ''' </summary>
    Private Sub BtnDeletePage_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeletePage.ItemClick
        'Delete Page
        If SelectedLink IsNot Nothing Then

            Settings.Pages.Remove(Settings.SelectedPage)
            NavigationPaneInsights.SelectedPage.Controls.Clear()
            NavigationPaneInsights.Pages.Remove(NavigationPaneInsights.SelectedPage)

            NavBarControlInsights.Items.Remove(SelectedLink)
            ' Cleared so that a second click does nothing until another link is selected.
            SelectedLink = Nothing
            Changes()
        End If
    End Sub

    ''' <summary>
    ''' The old group goes back to regular weight at its current size, and the new group is shown
    ''' bold at 12. For example, a group shown bold at 12 becomes regular at 12.
    ''' </summary>
    Private Sub NavBarControlInsights_ActiveGroupChanged(sender As Object, e As NavBarGroupEventArgs) Handles NavBarControlInsights.ActiveGroupChanged
        If SelectedGroup IsNot Nothing Then
            SelectedGroup.Appearance.Font = New Font(SelectedGroup.Appearance.Font.Name,
                                                     SelectedGroup.Appearance.Font.Size,
                                                     FontStyle.Regular)
        End If
        SelectedGroup = e.Group

        If SelectedGroup IsNot Nothing Then
            SelectedGroup.Appearance.Font = New Font(SelectedGroup.Appearance.Font.Name,
                                                     12,
                                                     FontStyle.Bold)
        End If
    End Sub

    Private Sub NavBarControlInsights_LinkClicked(sender As Object, e As NavBarLinkEventArgs) Handles NavBarControlInsights.LinkClicked

        ' Clicking the link of the page already shown reloads that page. The InsightsPage is
        ' matched by Name against the navigation page found by caption.
        If NavigationPaneInsights.SelectedPage.Caption = e.Link.Item.Caption Then
            'Rebuild Charts
            For Each p As InsightsPage In Settings.Pages
                If ReturnSelectedPage(e.Link.Item.Caption).Name = p.Name Then
                    LoadPage(p, ReturnSelectedPage(e.Link.Item.Caption))
                    Exit For
                End If
            Next
        End If
        ' The page is found by caption, so SelectedPage becomes Nothing if no caption matches.
        NavigationPaneInsights.SelectedPage = ReturnSelectedPage(e.Link.Item.Caption)

        With NavigationPaneInsights.SelectedPage

            If .Controls.Count > 0 Then SelectedControl = .Controls(0)
        End With

        ' Stores the item, not the link, because BtnDeletePage removes it from Items.
        SelectedLink = e.Link.Item

        SelectedGroup = e.Link.Group

        'Remove Bold from Other Selected Links
        For x As Integer = 0 To NavBarControlInsights.Items.Count - 1
            Dim n = NavBarControlInsights.Items(x)
            n.Appearance.Font = New Font(n.Appearance.Font,
                                             FontStyle.Regular)
        Next

        'Make Selected Nav Element Font Bold
        e.Link.Item.Appearance.Font = New Font(e.Link.Item.Appearance.Font,
                                           FontStyle.Bold)

    End Sub

    ''' <summary>
    ''' Returns the first page whose caption matches, ignoring case, or Nothing.
    ''' </summary>
    Private Function ReturnSelectedPage(ByVal Name As String) As NavigationPage
        For Each np As NavigationPageBase In NavigationPaneInsights.Pages
            If np.Caption = Name Then
                Return np
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds the highest N among groups named "GroupN". For Default, Group2 and Group5 it returns
    ''' 5, and 0 if there are none. String.Replace matches case exactly, so "group3" does not parse.
    ''' </summary>
    Private Function GetLastGroupNumber() As Integer
        Dim num As Integer = 0
        Dim lastnumber As Integer = 0

        For x As Integer = 0 To NavBarControlInsights.Groups.Count - 1

            If Integer.TryParse(NavBarControlInsights.Groups(x).Name.Replace("Group", ""), num) Then
                If num > lastnumber Then
                    lastnumber = num
                End If
            End If

        Next

        Return lastnumber
    End Function
    Private Sub BtnAddGroup_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddGroup.ItemClick
        ' Both calls return the same number because no group is added between them. With Group5
        ' present the new name and caption are Group6.
        Dim Group As New NavBarGroup With {.Name = "Group" & GetLastGroupNumber() + 1, .Caption = "Group" & GetLastGroupNumber() + 1, .Expanded = True}
        NavBarControlInsights.Groups.Add(Group)
        NavBarControlInsights.ActiveGroup = Group
        Changes()
    End Sub
    Private Sub BtnRenameGroup_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRenameGroup.ItemClick
        'Rename the Group
        Dim inputbox As New VDMInputBox With {.InputQuestion = "Enter the name of the group.", .InputType = "Rename"}
        inputbox.ShowDialog()
        If Not (inputbox.InputValue.Replace(" ", "") = "") Then
            ' Only the caption changes; Name keeps its GroupN form, so numbering for new groups is
            ' unaffected. Blank or all-space input is ignored.
            SelectedGroup.Caption = inputbox.InputValue
        End If
        Changes()
    End Sub

    Private Sub NavBarControlInsights_MouseDown(sender As Object, e As MouseEventArgs) Handles NavBarControlInsights.MouseDown
        Try
            ' Activates the group under the pointer; outside any group c.Group is Nothing.
            Dim c As NavBarHitInfo = NavBarControlInsights.CalcHitInfo(e.Location)
            NavBarControlInsights.ActiveGroup = c.Group

            Dim n As NavBarControl = sender
            downHitInfo = Nothing
            Dim hi As NavBarHitInfo = n.CalcHitInfo(New Point(e.X, e.Y))
            ' A drag can start only from a left-button press on a group caption.
            If e.Button = Windows.Forms.MouseButtons.Left And hi.InGroupCaption Then downHitInfo = hi
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Selecting Nav Bar Item: " & ex.Message, False, "", "Error", 7023, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    Private Sub NavBarControlInsights_MouseMove(sender As Object, e As MouseEventArgs) Handles NavBarControlInsights.MouseMove
        Dim n As NavBarControl = sender
        If e.Button = Windows.Forms.MouseButtons.Left And downHitInfo IsNot Nothing Then
            Dim dragSize As Size = SystemInformation.DragSize
            ' The rectangle has the system drag size, centred on the press point. With a 4 x 4
            ' size and a press at (100,50) it spans x 98–101, so moving to x 103 starts the drag.
            Dim dragRect As Rectangle = New Rectangle(New Point(CInt((downHitInfo.HitPoint.X - dragSize.Width / 2)), CInt((downHitInfo.HitPoint.Y - dragSize.Height / 2))), dragSize)
            If Not dragRect.Contains(New Point(e.X, e.Y)) Then
                n.DoDragDrop(downHitInfo.Group, DragDropEffects.Move)
                downHitInfo = Nothing
                ' Marks the mouse event handled and clears downHitInfo, so one press starts at
                ' most one drag.
                DXMouseEventArgs.GetMouseArgs(e).Handled = True
            End If
        End If
    End Sub

    Private Sub NavBarControlInsights_DragOver(sender As Object, e As DragEventArgs) Handles NavBarControlInsights.DragOver
        ' Dragged item links return without setting an effect.
        If e.Data.GetDataPresent(GetType(NavBarItemLink)) Then
            Return
        End If
        Dim n As NavBarControl = sender
        ' Drag coordinates are in screen space and are converted to client space before hit
        ' testing.
        Dim pt As Point = n.PointToClient(New Point(e.X, e.Y))
        If n.CalcHitInfo(pt).InGroup And e.Data.GetDataPresent(GetType(NavBarGroup)) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub NavBarControlInsights_DragDrop(sender As Object, e As DragEventArgs) Handles NavBarControlInsights.DragDrop
        Dim n As NavBarControl = sender
        Dim group As NavBarGroup = e.Data.GetData(GetType(NavBarGroup))
        If group Is Nothing Then Return
        Dim pt As Point = n.PointToClient(New Point(e.X, e.Y))
        Dim targetGroup As NavBarGroup = n.CalcHitInfo(pt).Group
        If targetGroup IsNot Nothing Then
            ' The dragged group takes the target group's index. Dropping a group on itself leaves
            ' the order unchanged.
            n.Groups.Move(n.Groups.IndexOf(group), n.Groups.IndexOf(targetGroup))
        End If
    End Sub
    Private Sub BtnDeleteGroup_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteGroup.ItemClick

        Dim c As New VDMYesNoMessageBox
        c.LabelControl1.Text = "Deleting this group will delete any pages remaining.  Would you like to Continue?"
        c.YesNoType = "Delete Group"
        c.ShowDialog()

        If c.Response = "Yes" Then
            Try
                Dim lst As New List(Of NavBarItem)
                ' Each link's item caption is compared with InsightsPage.Name, not with the
                ' caption.
                For Each i As NavBarItemLink In SelectedGroup.ItemLinks

                    For Each p As InsightsPage In Settings.Pages

                        If i.Item.Caption = p.Name Then
                            ' Exit For follows right after the removal, so the loop over
                            ' Settings.Pages never goes on after that collection has changed.
                            Settings.Pages.Remove(p)
                            Dim Page As NavigationPage = ReturnNavPage(p.Name)
                            Page.Controls.Clear()
                            NavigationPaneInsights.Pages.Remove(Page)

                            lst.Add(i.Item)
                            Exit For
                        End If

                    Next

                Next
                ' Items are removed only after the loop, so the group's ItemLinks is not changed
                ' while it is being enumerated.
                For Each i As NavBarItem In lst

                    NavBarControlInsights.Items.Remove(i)

                Next

                NavBarControlInsights.Groups.Remove(SelectedGroup)
                Changes()
            Catch ex As Exception
                ' Any failure is logged with code 7021, and the group may then be left partly
                ' emptied.
                GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error Saving Layout: " & ex.Message, False, "", "Error", 7021, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End Try
        End If

    End Sub


End Class
