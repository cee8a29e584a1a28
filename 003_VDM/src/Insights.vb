Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraSplashScreen

Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents RibbonPage2 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPage
    Friend WithEvents PrintPreviewRibbonPageGroup1 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup2 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup3 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup4 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup5 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup6 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup7 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup8 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents SVGCollectionDatatypes As DevExpress.Utils.SvgImageCollection

    ''' <summary>
    ''' Page and pane model for the Insight; the page layouts and grid choices made in this form are
    ''' written into it.
    ''' </summary>
    Private Settings As InsightsSettings
    ''' <summary>
    ''' The NavigationPage most recently built by CreatePage.
    ''' </summary>
    Dim CurrentPageOnLoad As DevExpress.XtraBars.Navigation.NavigationPage
    ''' <summary>
    ''' Rebuilt by UpdateInsightsTable after each grid is added, even when the dialog was cancelled.
    ''' </summary>
    Dim InsightsTable As DataTable
    ''' <summary>
    ''' Group that receives the link for each new page, so it must be set before CreatePage runs
    ''' with AddLink True.
    ''' </summary>
    Dim SelectedGroup As NavBarGroup
    ''' <summary>
    ''' Link of the current page; rename and grid icon changes are applied to it.
    ''' </summary>
    Dim SelectedLink As NavBarItem

    ''' <summary>
    ''' Modal Yes/No/Cancel prompt owned by this form; the caller acts on the returned DialogResult.
    ''' </summary>
    Private Function ShowSaveChangesPrompt() As DialogResult
        ShowSaveChangesPrompt = XtraMessageBox.Show(Me, "Would you like to save changes to the current Insight?", "Save Changes", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
    End Function

    ''' <summary>
    ''' Shows an overlay over this form and returns its handle, which must later be passed to
    ''' CloseProgressPanel.
    ''' </summary>
    Private Function ShowProgressPanel() As IOverlaySplashScreenHandle
        Return DevExpress.XtraSplashScreen.SplashScreenManager.ShowOverlayForm(Me)
    End Function

    ''' <summary>
    ''' Accepts Nothing, so a Finally block can call it even if ShowProgressPanel threw before the
    ''' handle was assigned.
    ''' </summary>
    Private Sub CloseProgressPanel(handle As IOverlaySplashScreenHandle)
        If handle IsNot Nothing Then
            SplashScreenManager.CloseOverlayForm(handle)
        End If
    End Sub

    ''' <summary>
    ''' Reads the number from the last page's name only, not the highest number. For example, pages
    ''' Page1 and Page3 give 3. It requires that name to be "Page" followed by digits, or CInt
    ''' throws. No pages gives 0.
    ''' </summary>
    Private Function GetLastPageNumber() As Integer
        If NavigationPaneInsights.Pages.Count > 0 Then
            GetLastPageNumber = CInt(NavigationPaneInsights.Pages(NavigationPaneInsights.Pages.Count - 1).Name.Replace("Page", ""))
        Else
            GetLastPageNumber = 0
        End If
    End Function

    Private Sub BtnAddPage_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddPage.ItemClick
        Dim Page As New InsightsPage
        ' The + binds tighter than &, so the number is incremented before it is joined: a last
        ' page of Page3 yields "Page4".
        Page.Name = "Page" & GetLastPageNumber() + 1
        Page.Caption = Page.Name
        Settings.Pages.Add(Page)
        ' Set before CreatePage because CreateTemplate adds the new panes to Settings.SelectedPage
        ' rather than to the Page argument.
        Settings.SelectedPage = Page
        CreatePage(Page)
        Changes()
    End Sub

    ''' <summary>
    ''' Maps a control type to an index in SvgImageCollection1. Index 4 is never returned, and an
    ''' unmatched type falls through to the Integer default of 0, the DetailGrid image.
    ''' </summary>
    Private Function ReturnImage(ByVal ControlType As String) As Integer
        Select Case ControlType
            Case "DetailGrid"
                ReturnImage = 0
            Case "SummaryGrid"
                ReturnImage = 1
            Case "PivotGrid"
                ReturnImage = 2
            Case "Chart"
                ReturnImage = 3
            Case "Visualization"
                ReturnImage = 5
            Case "FinishedReport"
                ReturnImage = 6
        End Select
    End Function
    ''' <summary>
    ''' Builds the NavigationPage for a model page, selects it and lays out its panels. When AddLink
    ''' is False no nav bar item is created and SelectedLink keeps its previous value.
    ''' </summary>
    Private Sub CreatePage(ByVal Page As InsightsPage, Optional ByVal AddLink As Boolean = True)
        Dim NavPage = New DevExpress.XtraBars.Navigation.NavigationPage
        NavPage.Name = Page.Name
        NavPage.Caption = Page.Caption
        ' Page-level clicks also go to PanelClick, so clicking the page itself makes it the
        ' SelectedControl.
        AddHandler NavPage.MouseDown, AddressOf PanelClick
        NavigationPaneInsights.Pages.Add(NavPage)
        CurrentPageOnLoad = NavPage
        NavigationPaneInsights.SelectedPage = NavPage
        CreateTemplate(Page, NavPage)
        If AddLink Then
            Dim NavBarItem = NavBarControlInsights.Items.Add()
            NavBarItem.Caption = Page.Caption
            ' The link name is taken from the caption; the rename duplicate check compares against
            ' these names.
            NavBarItem.Name = Page.Caption
            SelectedGroup.ItemLinks.Add(NavBarItem)
            SelectedLink = NavBarItem
            'Bold new Insight
            For Cntr = 0 To NavBarControlInsights.Items.Count - 1
                Dim item = NavBarControlInsights.Items.Item(Cntr)
                item.Appearance.Font = New Font(item.Appearance.Font, FontStyle.Regular)
            Next
            SelectedLink.Appearance.Font = New Font(SelectedLink.Appearance.Font, FontStyle.Bold)
        End If
    End Sub


    ''' <summary>
    ''' Handles MouseDown on pages and MouseClick on panels. Any button records the sender as
    ''' SelectedControl, which is the target of the grid buttons, and only a right click also opens
    ''' the page menu at the cursor.
    ''' </summary>
    Private Sub PanelClick(ByVal sender As Object, e As MouseEventArgs)
        SelectedControl = sender
        If e.Button = MouseButtons.Right Then
            PopupMenuPages.ShowPopup(Control.MousePosition)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the page's controls for Page.Template and appends one InsightsPane per leaf panel
    ''' to Settings.SelectedPage.Panes. Existing entries in Panes are not removed here.
    ''' SelectedControl ends on the last panel created, and template "6" or any unlisted value
    ''' leaves the page empty with no panes.
    ''' </summary>
    Private Sub CreateTemplate(ByVal Page As InsightsPage, ByVal NavPage As DevExpress.XtraBars.Navigation.NavigationPage)
        ' The child controls are disposed before Clear, because Clear only detaches them from the
        ' page.
        DisposeControls(NavPage)
        NavPage.Controls.Clear()
        Select Case Page.Template
            Case "1"
                Dim Panel = New DevExpress.XtraEditors.PanelControl()
                Panel.Name = Page.Name & "_Panel1"
                Panel.Dock = DockStyle.Fill
                AddHandler Panel.MouseClick, AddressOf PanelClick
                NavPage.Controls.Add(Panel)
                SelectedControl = Panel
                Dim Pane As New InsightsPane
                Pane.Name = Page.Name & "_Panel1"
                Pane.PaneLocation = 1
                Settings.SelectedPage.Panes.Add(Pane)
            Case "2"
                Dim SplitContainer = New DevExpress.XtraEditors.SplitContainerControl()
                SplitContainer.Name = Settings.SelectedPage.Name & "_SplitControl_Template2"
                ' Horizontal False stacks the two panels top and bottom; the container's Controls
                ' enumerate exactly those two panels, numbered 1 and 2 here.
                SplitContainer.Horizontal = False
                SplitContainer.Dock = DockStyle.Fill
                NavPage.Controls.Add(SplitContainer)
                ' Set after the container is added and docked, so Height reflects the page. The
                ' division gives a Double that is rounded on assignment: 601 gives 300.5, which
                ' becomes 300.
                SplitContainer.SplitterPosition = SplitContainer.Height / 2

                Dim SplitCounter As Integer = 1
                For Each PanelResult As DevExpress.XtraEditors.PanelControl In SplitContainer.Controls
                    Dim Panel = PanelResult
                    Panel.Name = SplitContainer.Name & "_Panel_" & SplitCounter
                    Dim Pane As New InsightsPane
                    Pane.Name = Panel.Name
                    Pane.PaneLocation = SplitCounter
                    Settings.SelectedPage.Panes.Add(Pane)
                    SplitCounter += 1
                    AddHandler Panel.MouseClick, AddressOf PanelClick
                    SelectedControl = Panel

                Next

            ' Plain top panel, with the bottom panel split side by side. The bottom panel gets no
            ' pane and keeps its default name, so there are three panes, with locations 1, 1 and
            ' 2, told apart only by name.
            Case "3"
                Dim SplitContainer = New DevExpress.XtraEditors.SplitContainerControl()
                SplitContainer.Name = Settings.SelectedPage.Name & "_SplitControl_Template3"
                SplitContainer.Horizontal = False
                SplitContainer.Dock = DockStyle.Fill
                NavPage.Controls.Add(SplitContainer)
                SplitContainer.SplitterPosition = SplitContainer.Height / 2
                Dim SplitCounter As Integer = 1
                For Each PanelResult As DevExpress.XtraEditors.PanelControl In SplitContainer.Controls
                    Dim Panel = PanelResult
                    If SplitCounter = 2 Then
                        Dim NewSplitContainer = New DevExpress.XtraEditors.SplitContainerControl()
                        NewSplitContainer.Name = Settings.SelectedPage.Name & "_SubSplitControl_Template3"
                        NewSplitContainer.Horizontal = True
                        NewSplitContainer.Dock = DockStyle.Fill
                        Panel.Controls.Add(NewSplitContainer)
                        ' The sub-splitter is positioned at half the outer container's width,
                        ' since the sub-container sits inside a panel of that width.
                        NewSplitContainer.SplitterPosition = SplitContainer.Width / 2
                        Dim NewSplitCounter As Integer = 1
                        For Each NewPanelResult As DevExpress.XtraEditors.PanelControl In NewSplitContainer.Controls
                            Dim NewPanel = NewPanelResult
                            NewPanel.Name = NewSplitContainer.Name & "_Panel_" & NewSplitCounter
                            Dim NewPane As New InsightsPane
                            NewPane.Name = NewPanel.Name
                            NewPane.PaneLocation = NewSplitCounter
                            Settings.SelectedPage.Panes.Add(NewPane)
                            NewSplitCounter += 1
                            AddHandler NewPanel.MouseClick, AddressOf PanelClick
                            SelectedControl = NewPanel
                        Next
                        SplitCounter += 1
                    Else
                        Panel.Name = SplitContainer.Name & "_Panel_" & SplitCounter
                        Dim Pane As New InsightsPane
                        Pane.Name = Panel.Name
                        Pane.PaneLocation = SplitCounter
                        Settings.SelectedPage.Panes.Add(Pane)
                        SplitCounter += 1
                        AddHandler Panel.MouseClick, AddressOf PanelClick
                        SelectedControl = Panel
                    End If

                Next

            ' Mirror of template 3: the top panel is split side by side and the bottom panel is
            ' plain, so the plain pane gets location 2.
            Case "4"
                Dim SplitContainer = New DevExpress.XtraEditors.SplitContainerControl()
                SplitContainer.Name = Settings.SelectedPage.Name & "_SplitControl_Template4"
                SplitContainer.Horizontal = False
                SplitContainer.Dock = DockStyle.Fill
                NavPage.Controls.Add(SplitContainer)
                SplitContainer.SplitterPosition = SplitContainer.Height / 2
                Dim SplitCounter As Integer = 1
                For Each PanelResult As DevExpress.XtraEditors.PanelControl In SplitContainer.Controls
                    Dim Panel = PanelResult
                    If SplitCounter = 1 Then
                        Dim NewSplitContainer = New DevExpress.XtraEditors.SplitContainerControl()
                        NewSplitContainer.Name = Settings.SelectedPage.Name & "_SubSplitControl_Template4"
                        NewSplitContainer.Horizontal = True
                        NewSplitContainer.Dock = DockStyle.Fill
                        Panel.Controls.Add(NewSplitContainer)
                        NewSplitContainer.SplitterPosition = SplitContainer.Width / 2
                        Dim NewSplitCounter As Integer = 1
                        For Each NewPanelResult As DevExpress.XtraEditors.PanelControl In NewSplitContainer.Controls
                            Dim NewPanel = NewPanelResult
                            NewPanel.Name = NewSplitContainer.Name & "_Panel_" & NewSplitCounter
                            Dim NewPane As New InsightsPane
                            NewPane.Name = NewPanel.Name
                            NewPane.PaneLocation = NewSplitCounter
                            Settings.SelectedPage.Panes.Add(NewPane)
                            NewSplitCounter += 1
                            AddHandler NewPanel.MouseClick, AddressOf PanelClick
                            SelectedControl = NewPanel
                        Next
                        SplitCounter += 1
                    Else
                        Panel.Name = SplitContainer.Name & "_Panel_" & SplitCounter
                        Dim Pane As New InsightsPane
                        Pane.Name = Panel.Name
                        Pane.PaneLocation = SplitCounter
                        Settings.SelectedPage.Panes.Add(Pane)
                        SplitCounter += 1
                        AddHandler Panel.MouseClick, AddressOf PanelClick
                        SelectedControl = Panel
                    End If

                Next

            ' Both halves are split, giving four panes. Both sub-containers share one name, so the
            ' outer counter is put into each panel name to keep it unique, for example
            ' Page2_SubSplitControl_Template51_Panel_2 and
            ' Page2_SubSplitControl_Template52_Panel_2.
            Case "5"
                Dim SplitContainer = New DevExpress.XtraEditors.SplitContainerControl()
                SplitContainer.Name = Settings.SelectedPage.Name & "_SplitControl_Template5"
                SplitContainer.Horizontal = False
                SplitContainer.Dock = DockStyle.Fill
                NavPage.Controls.Add(SplitContainer)
                SplitContainer.SplitterPosition = SplitContainer.Height / 2
                Dim SplitCounter As Integer = 1
                For Each PanelResult As DevExpress.XtraEditors.PanelControl In SplitContainer.Controls
                    Dim Panel = PanelResult
                    Dim NewSplitContainer = New DevExpress.XtraEditors.SplitContainerControl()
                    NewSplitContainer.Name = Settings.SelectedPage.Name & "_SubSplitControl_Template5"
                    NewSplitContainer.Horizontal = True
                    NewSplitContainer.Dock = DockStyle.Fill
                    Panel.Controls.Add(NewSplitContainer)
                    NewSplitContainer.SplitterPosition = SplitContainer.Width / 2
                    Dim NewSplitCounter As Integer = 1
                    For Each NewPanelResult As DevExpress.XtraEditors.PanelControl In NewSplitContainer.Controls
                        Dim NewPanel = NewPanelResult
                        NewPanel.Name = NewSplitContainer.Name & SplitCounter & "_Panel_" & NewSplitCounter
                        Dim NewPane As New InsightsPane
                        NewPane.Name = NewPanel.Name
                        NewPane.PaneLocation = NewSplitCounter
                        Settings.SelectedPage.Panes.Add(NewPane)
                        NewSplitCounter += 1
                        AddHandler NewPanel.MouseClick, AddressOf PanelClick
                        SelectedControl = NewPanel
                    Next
                    SplitCounter += 1
                Next
            Case "6"
        End Select
    End Sub

    ''' <summary>
    ''' Renames the selected page's caption in the navigation pane, the model and the link. The page
    ''' Name is not changed, so the numbering in GetLastPageNumber still works after a rename.
    ''' </summary>
    Private Sub BtnRenamePage_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRenamePage.ItemClick
        If Settings.SelectedPage IsNot Nothing Then
            Dim InputBox As New VDMInputBox
            InputBox.InputQuestion = "Enter the name of the page."
            InputBox.InputType = "Rename"
            InputBox.ShowDialog()
            ' Input that is empty or all spaces is ignored without marking changes.
            If InputBox.InputValue.Replace(" ", "") <> "" Then
                Dim NameAlreadyExists As Boolean
                ' The check includes the current page's own link, so re-entering the current name,
                ' even in different case, is reported as in use.
                For Each Item As NavBarItem In NavBarControlInsights.Items
                    If Item.Name = InputBox.InputValue Then
                        NameAlreadyExists = True
                        Exit For
                    End If
                Next
                If NameAlreadyExists = False Then
                    With NavigationPaneInsights.SelectedPage
                        .Caption = InputBox.InputValue
                        Settings.SelectedPage.Caption = .Caption
                        SelectedLink.Caption = .Caption
                        SelectedLink.Name = .Caption
                    End With
                Else
                    XtraMessageBox.Show("Name already in use.")
                End If
                ' Runs after a rejected duplicate name too.
                Changes()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Assigns a detail grid to the panel in SelectedControl. It proceeds only if the dialog was
    ''' not cancelled or closed manually and a panel is selected.
    ''' </summary>
    Private Sub BtnAddDetailGrid_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddDetailGrid.ItemClick
        Dim InputBox As New InsightsSelection
        InputBox.ShowDialog()
        If InputBox.Canceled = False Then
            If SelectedControl IsNot Nothing Then
                If InputBox.ClosedManually = False Then
                    Dim handle As IOverlaySplashScreenHandle = Nothing
                    Try
                        handle = ShowProgressPanel()
                        ' The saved layout is read from InsightsDirectory\job\view\Layout, built
                        ' from the job and view chosen in the dialog.
                        Dim View As ViewInfo = CustomView.LoadView(VDMSettings.InsightsDirectory & InputBox.InsightsASJob & "\" & InputBox.InsightsASView & "\Layout", False, True, Nothing)
                        For Each Pane In Settings.SelectedPage.Panes
                            ' Panes and panels share names by construction in CreateTemplate. If
                            ' no pane matches, nothing on screen changes.
                            If Pane.Name = SelectedControl.Name Then
                                ' Execution, job and view are stored on the pane so its data
                                ' source is recorded with the Insight.
                                Pane.Execution = InputBox.InsightsASExecution
                                Pane.Schedule = InputBox.InsightsASJob
                                Pane.View = InputBox.InsightsASView
                                Pane.ControlType = "DetailGrid"
                                View.DVGDetails.Position = 0
                                Dim DS As DataSet = LoadData(Pane, Pane.Schedule, Pane.View, Pane.Execution)
                                ' SelectedControl is emptied, with its old children disposed,
                                ' before CreateGrid is called.
                                DisposeControls(SelectedControl)
                                SelectedControl.Controls.Clear()
                                ' Detail grids bind the first table of the loaded DataSet.
                                CreateGrid(True, View.DVGDetails, DS.Tables(0))
                                SelectedLink.ImageOptions.SvgImage = SvgImageCollection1(ReturnImage("DetailGrid"))
                                SelectedLink.ImageOptions.SmallImageSize = New Size(15, 15)
                                Exit For
                            End If
                        Next
                    Finally
                        ' Runs even if loading throws, so the overlay is never left over the form.
                        CloseProgressPanel(handle)
                    End Try
                End If
            End If
        End If
        ' Runs on every path, including when the dialog was cancelled.
        Changes()
        InsightsTable = UpdateInsightsTable()
    End Sub

    ''' <summary>
    ''' Same flow as BtnAddDetailGrid_ItemClick, but it uses the view's DVGSummary and the
    ''' ControlType SummaryGrid.
    ''' </summary>
    Private Sub BtnAddSummaryGrid_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddSummaryGrid.ItemClick
        Dim InputBox As New InsightsSelection
        InputBox.ShowDialog()
        If InputBox.Canceled = False Then
            If SelectedControl IsNot Nothing Then
                If InputBox.ClosedManually = False Then
                    Dim handle As IOverlaySplashScreenHandle = Nothing
                    Try
                        handle = ShowProgressPanel()
                        Dim View As ViewInfo = CustomView.LoadView(VDMSettings.InsightsDirectory & InputBox.InsightsASJob & "\" & InputBox.InsightsASView & "\Layout", False, True, Nothing)
                        For Each Pane In Settings.SelectedPage.Panes
                            If Pane.Name = SelectedControl.Name Then
                                Pane.Execution = InputBox.InsightsASExecution
                                Pane.Schedule = InputBox.InsightsASJob
                                Pane.View = InputBox.InsightsASView
                                Pane.ControlType = "SummaryGrid"
                                View.DVGSummary.Position = 0
                                Dim DS As DataSet = LoadData(Pane, Pane.Schedule, Pane.View, Pane.Execution)
                                DisposeControls(SelectedControl)
                                SelectedControl.Controls.Clear()
                                ' Summary grids bind the second table of the DataSet, so LoadData
                                ' must return at least two tables.
                                CreateGrid(True, View.DVGSummary, DS.Tables(1))
                                ' The page link shows the summary icon, index 1 from ReturnImage.
                                SelectedLink.ImageOptions.SvgImage = SvgImageCollection1(ReturnImage("SummaryGrid"))
                                SelectedLink.ImageOptions.SmallImageSize = New Size(15, 15)
                                Exit For
                            End If
                        Next
                    Finally
                        CloseProgressPanel(handle)
                    End Try
                End If
            End If
        End If
        Changes()
        InsightsTable = UpdateInsightsTable()
    End Sub

End Class
