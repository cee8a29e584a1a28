' Rebuilds the Insights form from a saved layout and keeps its two navigators in step: a NavBar of
' page buttons and a navigation pane of pages. LoadLayoutFile disposes the controls and data
' sources on the current pages, reads the layout table from XML and creates one page per distinct
' page name, placing each row's control onto it. The same column order that CreateInsightsTable
' writes is read back by position when loading, so that order must not change. pInsightsSettings,
' pSelectedNavBarItem and pSelectedNavBarGroup are shared between loading, NavBar clicks and page
' deletion. Option Compare Text makes the string comparisons on names and captions here
' case-insensitive.
Option Compare Text
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraCharts
Imports DevExpress.XtraGrid
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.XtraReports.UI
Imports System.IO
Namespace VDM
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Hidden for view-only licences by SetRibbonSecurity.
    ''' </summary>
    Friend WithEvents BtnSaveAs As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnNewLayout As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' In-memory model of pages and their panes; replaced with a new instance on every layout load
    ''' and written out row by row by CreateInsightsTable.
    ''' </summary>
    Dim pInsightsSettings As InsightsSettings
    ''' <summary>
    ''' The first control on the page most recently opened from the NavBar.
    ''' </summary>
    Dim pSelectedControl As Object
    ''' <summary>
    ''' Raw rows read from the layout XML, one row per pane, with the page name repeated on every
    ''' row of that page.
    ''' </summary>
    Dim pInsightsSettingsTable As DataTable
    ''' <summary>
    ''' True only while LoadLayoutFile is rebuilding the pages.
    ''' </summary>
    Dim pLoadLayout As Boolean
    Dim pSelectedNavBarGroup As NavBarGroup
    Dim pSelectedNavBarItem As NavBarItem
    ''' <summary>
    ''' Layout file name without folder or extension; used as the form title and to find the
    ''' matching NavBar layout file.
    ''' </summary>
    Dim pInsightsLayoutFile As String


    '-----------------------------------------------------------------------------------------------------------
    Private Sub LoadLayoutFile(LayoutFile As String)
        VDMUsageData.InsightsOpened += 1
        pLoadLayout = True


        ' A fresh model is needed so InsightsPageExists starts empty and every saved page is
        ' recreated.
        pInsightsSettings = New InsightsSettings

        'Clean Up...
        For Each NavPane As NavigationPage In NavigationPaneInsights.Pages
            For Each ctrl As Object In NavPane.Controls
                ' The child list is copied first because disposing a control removes it from its
                ' parent's Controls collection, which would break enumeration of the live
                ' collection.
                For Each ChildCtrl As Object In New System.Collections.ArrayList(CType(ctrl, Control).Controls)
                    ' Errors are swallowed per control so one failing disposal does not stop the
                    ' rest of the clean-up.
                    Try
                        'Dispose of child controls...
                        If TypeOf ChildCtrl Is GridControl Then
                            ' TryCast with ?. skips the source disposal when the grid is not bound
                            ' to a DataTable.
                            TryCast(CType(ChildCtrl, GridControl).DataSource, DataTable)?.Dispose()
                            CType(ChildCtrl, GridControl).Dispose()
                        ElseIf TypeOf ChildCtrl Is PivotGridControl Then
                            TryCast(CType(ChildCtrl, PivotGridControl).DataSource, DataTable)?.Dispose()
                            CType(ChildCtrl, PivotGridControl).Dispose()
                        ElseIf TypeOf ChildCtrl Is ChartControl Then
                            TryCast(CType(ChildCtrl, ChartControl).DataSource, DataSet)?.Dispose()
                            CType(ChildCtrl, ChartControl).Dispose()
                        ElseIf TypeOf ChildCtrl Is DocumentViewer Then
                            Dim CTRlName As XtraReport = CType(CType(ChildCtrl, DocumentViewer).DocumentSource, XtraReport)
                            CType(CTRlName.DataSource, DataSet).Dispose()
                            CTRlName.DataSource = Nothing
                            CType(ChildCtrl, DocumentViewer).Dispose()
                        ElseIf TypeOf ChildCtrl Is DashboardViewer Then
                            For i As Integer = 0 To CType(ChildCtrl, DashboardViewer).Dashboard.DataSources.Count - 1
                                CType(CType(ChildCtrl, DashboardViewer).Dashboard.DataSources(i), DashboardObjectDataSource).DataSource.Dispose()
                            Next
                            CType(ChildCtrl, DashboardViewer).Dispose()
                        End If
                    Catch ex As Exception

                    End Try
                Next
            Next
        Next
        'Clean Up...
        NavigationPaneInsights.Pages.Clear()
        ' Items and groups are cleared so the NavBar holds only what this layout recreates.
        NavBarControlInsights.Items.Clear()
        NavBarControlInsights.Groups.Clear()

        pInsightsSettingsTable = New DataTable
        ' Forces collection of the data tables and controls just released before new ones are
        ' loaded.
        GC.Collect()

        ' If the file is missing the table stays empty, so only the empty "Insights" group is
        ' created below.
        If File.Exists(LayoutFile) Then
            pInsightsSettingsTable.ReadXml(LayoutFile)
        End If

        ' For example a path ending in "Sales.layout" gives "Sales", which becomes the window
        ' title.
        pInsightsLayoutFile = Path.GetFileNameWithoutExtension(LayoutFile)
        Text = pInsightsLayoutFile


        'Seems that we always need a group to "hold" our navbuttons...
        With NavBarControlInsights.Groups.Add(New NavBarGroup With {.Name = "Insights", .Caption = "Insights", .Expanded = True})
        End With


        'Create the pages that were saved to file...
        Dim IsNavBarGroupVisible As Boolean = False
        ' The first row seen for a page name creates that page and makes it SelectedPage; later
        ' rows with the same name reuse it.
        For Each Row As DataRow In pInsightsSettingsTable.Rows
            'Each Row in the pInsightsSettingsTable table represents a page control. Note that the same page name appears in as many different records as its controls...
            If InsightsPageExists(CType(Row(0), String)) = False Then
                Dim InsightsPage As New InsightsPage With {.Name = CType(Row(0), String), .Caption = CType(Row(1), String), .Template = CType(Row(2), String)}
                pInsightsSettings.Pages.Add(InsightsPage)
                pInsightsSettings.SelectedPage = InsightsPage
                'Added the new InsightsPage....

                AddPage(InsightsPage, True)
            End If

            'Now add the controls to the selected page...
            For Each r As DataRow In (From x In pInsightsSettingsTable Where x.Item(1) = pInsightsSettings.SelectedPage.Caption Select x)
                ' Rows without a control type in column 4 neither set an icon nor load a control.
                If IsDBNull(r(4)) = False Then

                    ' The NavBar item whose Name equals the page caption gets the icon for this
                    ' row's control type.
                    For Each it As NavBarItem In NavBarControlInsights.Items
                        If it.Name = pInsightsSettings.SelectedPage.Caption Then
                            it.ImageOptions.SvgImage = SvgImageCollection1(GetImageIndex(CType(r(4), String)))
                            it.ImageOptions.SmallImageSize = New Size(15, 15)
                            Exit For
                        End If
                    Next
                    'load the controls onto the page
                    LoadControl(r, IsNavBarGroupVisible)
                End If

            Next
            If IsNavBarGroupVisible Then pInsightsSettings.SelectedPage.Created = True

            ' Reset so the next row's page starts unflagged.
            IsNavBarGroupVisible = False

        Next

        ' Shows the first page after loading; with no pages the pane selection is left unchanged.
        If NavigationPaneInsights.Pages.Count > 0 Then NavigationPaneInsights.SelectedPage = NavigationPaneInsights.Pages(0)

        pLoadLayout = False
        'If the subpath does not yet exist... create it....
        If Directory.Exists(Mode.Settings.InsightsLayoutDirectory & "Layout") = False Then
            Dim di As DirectoryInfo = Directory.CreateDirectory(Mode.Settings.InsightsLayoutDirectory & "Layout")
        End If

        ' Restores the NavBar arrangement saved as XML in a .txt file named after the layout, for
        ' example Layout\Sales.txt.
        If File.Exists(Mode.Settings.InsightsLayoutDirectory & "Layout\" & pInsightsLayoutFile & ".txt") Then
            NavBarControlInsights.RestoreFromXml(Mode.Settings.InsightsLayoutDirectory & "Layout\" & pInsightsLayoutFile & ".txt")
        End If

        'restore the few remaining bits and bobs...
        If NavBarControlInsights.Groups.Count > 0 Then
            pSelectedNavBarGroup = NavBarControlInsights.Groups(0)
            NavBarControlInsights.ActiveGroup = pSelectedNavBarGroup
        Else
            pSelectedNavBarGroup = NavBarControlInsights.ActiveGroup
        End If
        ' Bold 12-point matches the style NavBarControl1_ActiveGroupChanged gives the active
        ' group.
        pSelectedNavBarGroup.Appearance.Font = New Font(pSelectedNavBarGroup.Appearance.Font.Name, 12, FontStyle.Bold)


        'Stop Bolding all the NavBarItems - bug #2773
        For i As Integer = 0 To NavBarControlInsights.Items.Count - 1
            With NavBarControlInsights.Items(i)
                .Appearance.Font = New Font(.Appearance.Font, FontStyle.Regular)
            End With
        Next

        'End of restoring remaining bits and bobs...

    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Private Sub Insights_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any failure during startup is only written to the verbose log and the form stays open.
        Try
            'Set the correct Icon based on the Mode/Application (VDM/F2K)
            Select Case System.Windows.Forms.Application.ProductName
                ' F2K and zaldatro share the same icon.
                Case "F2K"
                    Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                Case "zaldatro": Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                Case Else
                    Me.Icon = My.Resources.VDMv7 'Application Icon
            End Select

            ' Registers DataTable and DataSet as trusted classes with DevExpress deserialization
            ' before any layout is loaded.
            DeserializationSettings.RegisterTrustedClass(GetType(System.Data.DataTable))
            DeserializationSettings.RegisterTrustedClass(GetType(System.Data.DataSet))

            ' Base size in pixels multiplied by the screen scale factors.
            Me.Width = 1282 * ScaleWidth
            Me.Height = 773 * ScaleHeight
            ' Applied before loading so view-only users never see the editing commands.
            SetRibbonSecurity()

            LoadLayoutFile(Mode.Settings.InsightsLayoutDirectory & Mode.Settings.DefaultInsightsLayoutFile & ".layout")
        Catch ex As Exception
            WriteLogFile(ppVerboseLogFile, "", ":WriteSQLToGrid -> " + ex.Message, False, "", CalledFrom, 7022, Mode.ConnectionManager.ReturnConnection(Mode.ConnectionManager.SelectedConnection))
        End Try
    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Private Sub SetRibbonSecurity()
        ' Failures are ignored, leaving the ribbon fully enabled.
        Try
            If Mode.Settings.VDMLicense.ViewOnly = True Then
                Me.BtnNewLayout.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                Me.BtnSave.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                Me.BtnSaveAs.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                Me.RibbonPageGroups.Visible = False
                Me.BtnAddPage.Enabled = False
                Me.BtnRenamePage.Enabled = False
                Me.BtnDeletePage.Enabled = False
                Me.RibbonPageGroupControls.Visible = False
            End If

        Catch ex As Exception
        End Try

    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Private Function InsightsPageExists(InsightsPageName As String) As Boolean
        ' Compares on Name, not Caption, case-insensitively; returns False on an empty model.
        For Each Page As InsightsPage In pInsightsSettings.Pages
            If Page.Name = InsightsPageName Then Return True
        Next
        Return False
    End Function
    '-----------------------------------------------------------------------------------------------------------
    Private Function CreateInsightsTable() As DataTable
        ' LoadLayoutFile reads these columns back by position, so their order is part of the file
        ' format.
        Dim SettingsTbl As New DataTable
        SettingsTbl.TableName = "InsightsSettings"
        Dim SettingsViewNameCol As DataColumn = SettingsTbl.Columns.Add("SettingsViewName")
        Dim SettingsViewCaptionCol As DataColumn = SettingsTbl.Columns.Add("SettingsViewCaption")
        SettingsTbl.Columns.Add("SettingsTemplate")
        Dim SettingsControlNameCol As DataColumn = SettingsTbl.Columns.Add("SettingsControlName")
        Dim SettingsControlTypeCol As DataColumn = SettingsTbl.Columns.Add("SettingsControlType")
        SettingsTbl.Columns.Add("SettingsControlSchedule")
        Dim SettingsControlExecutionCol As DataColumn = SettingsTbl.Columns.Add("SettingsControlExecution")

        SettingsTbl.Columns.Add("SettingsControlPaneLocation")
        Dim SettingsControlJSONCol As DataColumn = SettingsTbl.Columns.Add("View")

        ' Rows are written only for panes, so a page with no panes produces no row and is not
        ' recreated on the next load.
        For Each Page As InsightsPage In pInsightsSettings.Pages
            For Each Pane As InsightsPane In Page.Panes
                Dim Row As DataRow = SettingsTbl.NewRow
                Row(0) = Page.Name
                Row(1) = Page.Caption
                Row(2) = Page.Template
                Row(3) = Pane.Name
                Row(4) = Pane.ControlType
                Row(5) = Pane.Schedule
                Row(6) = Pane.Execution
                Row(7) = Pane.PaneLocation
                Row(8) = Pane.View
                SettingsTbl.Rows.Add(Row)
            Next
        Next

        Return SettingsTbl
    End Function
    '-----------------------------------------------------------------------------------------------------------
    'Deleting the selected page
    '-----------------------------------------------------------------------------------------------------------
    Private Sub btnDeletePage_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDeletePage.ItemClick

        'Must have this test to stop deleting when double clicking over an existing page (activating)
        If pSelectedNavBarItem Is Nothing = False Then
            ' Runs only when a NavBar item has been clicked since the last deletion, so deletion
            ' needs a fresh selection each time.
            VDMUsageData.InsightsDeletePage += 1
            ' Removes the model's SelectedPage, then the displayed page and the clicked NavBar
            ' item; these are expected to refer to the same page.
            pInsightsSettings.Pages.Remove(pInsightsSettings.SelectedPage)
            NavigationPaneInsights.SelectedPage.Controls.Clear()
            Dim RV As Boolean = NavigationPaneInsights.Pages.Remove(NavigationPaneInsights.SelectedPage)
            NavBarControlInsights.Items.Remove(pSelectedNavBarItem)
            ' Cleared so a second click cannot delete another page without a new selection.
            pSelectedNavBarItem = Nothing
            RefreshPageNavigation()
        End If

    End Sub

    '-----------------------------------------------------------------------------------------------------------
    'Changing the active group on the NavBar...
    '-----------------------------------------------------------------------------------------------------------
    Private Sub NavBarControl1_ActiveGroupChanged(sender As Object, e As NavBarGroupEventArgs) Handles NavBarControlInsights.ActiveGroupChanged
        ' The previous group keeps its font size and only loses bold; the new group is set to bold
        ' 12-point.
        If pSelectedNavBarGroup Is Nothing = False Then
            pSelectedNavBarGroup.Appearance.Font = New Font(pSelectedNavBarGroup.Appearance.Font.Name, pSelectedNavBarGroup.Appearance.Font.Size, FontStyle.Regular)
        End If
        pSelectedNavBarGroup = e.Group
        If pSelectedNavBarGroup Is Nothing = False Then pSelectedNavBarGroup.Appearance.Font = New Font(pSelectedNavBarGroup.Appearance.Font.Name, 12, FontStyle.Bold)
    End Sub
    '-----------------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------------
    'Clicking an item on the NavBar...
    '-----------------------------------------------------------------------------------------------------------
    Private Sub NavBarControl1_LinkClicked(sender As Object, e As NavBarLinkEventArgs) Handles NavBarControlInsights.LinkClicked

        ' Clicking the item of the page already shown re-applies the model page whose Name matches
        ' that navigation page, through SetInsightsPage.
        If NavigationPaneInsights.SelectedPage.Caption = e.Link.Item.Caption Then
            For Each pane As InsightsPage In pInsightsSettings.Pages
                If GetInsightsPage(CType(e.Link.Item, NavBarItem).Caption).Name = pane.Name Then
                    SetInsightsPage(pane, GetInsightsPage(CType(e.Link.Item, NavBarItem).Caption))
                    Exit For
                End If
            Next
        End If
        ' Pages are located by caption, so NavBar item captions must match page captions.
        NavigationPaneInsights.SelectedPage = GetInsightsPage(CType(e.Link.Item, NavBarItem).Caption)
        With NavigationPaneInsights.SelectedPage
            ' Pages with no controls keep the previous pSelectedControl.
            If .Controls.Count > 0 Then pSelectedControl = .Controls(0)
        End With
        pSelectedNavBarItem = e.Link.Item
        pSelectedNavBarGroup = e.Link.Group

        ' Every item is set to regular first so that only the clicked item ends up bold.
        For i As Integer = 0 To NavBarControlInsights.Items.Count - 1
            With NavBarControlInsights.Items(i)
                .Appearance.Font = New Font(.Appearance.Font, FontStyle.Regular)
            End With
        Next

        With e.Link.Item
            .Appearance.Font = New Font(.Appearance.Font, FontStyle.Bold)
        End With

    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Private Function GetInsightsPage(InsightsPageName As String) As NavigationPage
        ' Returns the first page whose caption matches, case-insensitively, or Nothing when none
        ' does.
        For Each NavigationPage As NavigationPageBase In NavigationPaneInsights.Pages
            If NavigationPage.Caption = InsightsPageName Then
                Return NavigationPage
            End If
        Next

        Return Nothing
    End Function

    '-----------------------------------------------------------------------------------------------------------
    Private Function GetNextPageNavigationButtonNumber() As Integer
        ' Returns the highest number among groups named "Insight_N", or 0 if none has that form;
        ' for groups "Insights", "Insight_3" and "Insight_7" the first fails TryParse and the
        ' result is 7.
        Dim i As Integer = 0
        Dim Max As Integer = 0
        For j As Integer = 0 To NavBarControlInsights.Groups.Count - 1
            If Integer.TryParse(NavBarControlInsights.Groups(j).Name.Replace("Insight_", ""), i) Then
                If i > Max Then Max = i
            End If
        Next
        Return Max
    End Function
    '-----------------------------------------------------------------------------------------------------------

End Class
End Namespace
