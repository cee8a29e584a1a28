' Builds the panel layout of an insights page from its template, and lets the user fill the active
' panel with a detail or summary grid or rename the page. AddSourcePageToTarget creates the panels
' and registers an InsightsPane with the same Name for each leaf panel. It also leaves the last
' panel built in activeSplitPanel. The grid buttons later find their pane by comparing pane Name
' with activeSplitPanel.Name, so panel and pane names must stay identical. Option Compare Text
' makes every = string comparison here case-insensitive, including that pane match and the
' duplicate check on rename.
Option Compare Text

Namespace VDM
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Page model whose SelectedPage receives every InsightsPane created here;
    ''' AddSourcePageToTarget and the grid buttons dereference SelectedPage without checking it.
    ''' </summary>
    Private insightsWidget As InsightsSettings
    ''' <summary>
    ''' Typed as Object, so .Name and .DetailGrid are resolved by late binding at runtime; while it
    ''' is Nothing the grid buttons skip loading and only save.
    ''' </summary>
    Private activeSplitPanel As Object
    ''' <summary>
    ''' Rebuilt from GenerateInsightsDataTable after every grid button click, whether or not the
    ''' dialog was confirmed.
    ''' </summary>
    Private cachedInsightsTable As DataTable
    ''' <summary>
    ''' Navigation item whose icon follows the chosen grid type and whose Caption and Name follow a
    ''' rename.
    ''' </summary>
    Private rootGroup As DevExpress.XtraNavBar.NavBarItem

    ''' <summary>
    ''' Replaces targetPage's content with empty panels laid out by sourcePage.Template and wires
    ''' each leaf panel's MouseClick to ActivePaneChanged. Panes go to
    ''' insightsWidget.SelectedPage.Panes rather than to sourcePage, and are appended to what is
    ''' already there. Only the single template takes its name from sourcePage.Name; the split
    ''' templates use insightsWidget.SelectedPage.Name.
    ''' </summary>
    Private Sub AddSourcePageToTarget(sourcePage As InsightsPage, targetPage As DevExpress.XtraBars.Navigation.NavigationPage)

        ' Runs backwards because disposing a WinForms control removes it from its parent's
        ' Controls, which would shift the indexes under a forward loop.
        For i As Integer = targetPage.Controls.Count - 1 To 0 Step -1
            targetPage.Controls(i).Dispose()
        Next
        ' Removes anything still attached after disposal, so the new layout starts on an empty
        ' page.
        targetPage.Controls.Clear()

        Select Case sourcePage.Template

            Case cThemeSingle 'Single Theme Template

                ' The only panel is made active at once, so a grid can be added before any click.
                Dim panelSingleChild = New DevExpress.XtraEditors.PanelControl() 'Panel Single
                panelSingleChild.Name = sourcePage.Name + cThemeTypeSingle
                panelSingleChild.Dock = DockStyle.Fill
                AddHandler panelSingleChild.MouseClick, AddressOf ActivePaneChanged
                targetPage.Controls.Add(panelSingleChild)
                activeSplitPanel = panelSingleChild

                Dim insightsPane = New VDM.InsightsPane 'Instantiate new InsightsPane control
                insightsPane.Name = sourcePage.Name + cThemeTypeSingle
                ' Sole pane of the page, so its location is fixed at 1.
                insightsPane.PaneLocation = 1
                insightsWidget.SelectedPage.Panes.Add(insightsPane)

            Case cThemeHorizontalSplit 'Horizontal Split Theme Template

                Dim splitHorizontalParent = New DevExpress.XtraEditors.SplitContainerControl() 'Split Parent
                splitHorizontalParent.Name = insightsWidget.SelectedPage.Name + cThemeTypeHorizontalSplit
                splitHorizontalParent.Horizontal = False 'must always be false. Horizontal refers to orientation of SplitScreenPanel (parent)
                splitHorizontalParent.Dock = DockStyle.Fill
                targetPage.Controls.Add(splitHorizontalParent)
                ' Puts the splitter halfway down; "/" yields a Double that is converted on
                ' assignment, so a height of 301 gives 150.5, stored as 150.
                splitHorizontalParent.SplitterPosition = splitHorizontalParent.Height / 2

                Dim locationCount As Integer = 1
                ' Numbers the container's panels from 1 in enumeration order; the number is both
                ' the name suffix and the PaneLocation.
                For Each child As DevExpress.XtraEditors.PanelControl In splitHorizontalParent.Controls 'Child Panel
                    ' The panel is renamed so the pane created next can share its name, e.g.
                    ' parent name + cThemeTypeChild + "1".
                    child.Name = splitHorizontalParent.Name + cThemeTypeChild + CStr(locationCount)

                    Dim insightsPane = New VDM.InsightsPane 'Instantiate new InsightsPane control
                    insightsPane.Name = child.Name
                    insightsPane.PaneLocation = locationCount
                    insightsWidget.SelectedPage.Panes.Add(insightsPane)
                    locationCount += 1

                    AddHandler child.MouseClick, AddressOf ActivePaneChanged
                    ' After the loop, the active target is the last child panel.
                    activeSplitPanel = child
                Next

            ' Stacked split whose second panel holds a nested side-by-side split; the first panel
            ' gets one pane and each inner panel gets its own.
            Case cThemeVerticalSplit2 'Vertical Split Theme Template

                Dim splitVerticalParent = New DevExpress.XtraEditors.SplitContainerControl() 'Split Parent
                splitVerticalParent.Name = insightsWidget.SelectedPage.Name + cThemeTypeVerticalSplit2
                splitVerticalParent.Horizontal = False 'must always be false. Horizontal refers to orientation of SplitScreenPanel (parent)
                splitVerticalParent.Dock = DockStyle.Fill
                targetPage.Controls.Add(splitVerticalParent)
                splitVerticalParent.SplitterPosition = splitVerticalParent.Height / 2

                Dim locationCount As Integer = 1
                For Each child As DevExpress.XtraEditors.PanelControl In splitVerticalParent.Controls 'Child Panel
                    ' Only the panel at position 2 gets the nested split; that outer panel itself
                    ' is not renamed and gets no pane or click handler, so only its inner panels
                    ' can become active.
                    If locationCount = 2 Then

                        Dim splitVerticalChild = New DevExpress.XtraEditors.SplitContainerControl() 'Split Child
                        splitVerticalChild.Name = insightsWidget.SelectedPage.Name + cThemeTypeVerticalSplit2Child
                        ' True lays the inner panels out side by side, dividing the lower area
                        ' into left and right.
                        splitVerticalChild.Horizontal = True
                        splitVerticalChild.Dock = DockStyle.Fill
                        child.Controls.Add(splitVerticalChild)
                        ' The nested splitter is set from the outer container's width, halving it.
                        splitVerticalChild.SplitterPosition = splitVerticalParent.Width / 2

                        Dim locationSplitCount As Integer = 1
                        For Each splitchild As DevExpress.XtraEditors.PanelControl In splitVerticalChild.Controls 'Child Panel
                            splitchild.Name = splitVerticalChild.Name + cThemeTypeChild + CStr(locationSplitCount)

                            Dim insightsPane = New VDM.InsightsPane 'Instantiate new InsightsPane control
                            insightsPane.Name = splitchild.Name
                            ' Inner numbering restarts at 1, so PaneLocation repeats on the page
                            ' (the top pane and the left inner pane both get 1); names stay
                            ' distinct because they carry the inner container's name.
                            insightsPane.PaneLocation = locationSplitCount
                            insightsWidget.SelectedPage.Panes.Add(insightsPane)
                            locationSplitCount += 1

                            AddHandler splitchild.MouseClick, AddressOf ActivePaneChanged
                            activeSplitPanel = splitchild
                        Next

                        ' Keeps the outer count in step, so any later outer panel is numbered 3.
                        locationCount += 1
                    Else
                        child.Name = splitVerticalParent.Name + cThemeTypeChild + CStr(locationCount)

                        Dim insightsPane = New VDM.InsightsPane 'Instantiate new InsightsPane control
                        insightsPane.Name = child.Name
                        insightsPane.PaneLocation = locationCount
                        insightsWidget.SelectedPage.Panes.Add(insightsPane)
                        locationCount += 1

                        AddHandler child.MouseClick, AddressOf ActivePaneChanged
                        activeSplitPanel = child
                    End If
                Next


            ' Mirror of the previous template: the nested side-by-side split sits in the first
            ' outer panel instead of the second.
            Case cThemeVerticalSplit1 'Vertical Split Theme Template

                Dim splitHorizontalParent = New DevExpress.XtraEditors.SplitContainerControl() 'Split Parent
                splitHorizontalParent.Name = insightsWidget.SelectedPage.Name + cThemeTypeVerticalSplit1
                splitHorizontalParent.Horizontal = False 'must always be false. Horizontal refers to orientation of SplitScreenPanel (parent)
                splitHorizontalParent.Dock = DockStyle.Fill
                targetPage.Controls.Add(splitHorizontalParent)
                splitHorizontalParent.SplitterPosition = splitHorizontalParent.Height / 2

                Dim locationCount As Integer = 1
                For Each child As DevExpress.XtraEditors.PanelControl In splitHorizontalParent.Controls 'Child Panel
                    ' Position 1 takes the nested split; the outer panel at that position gets no
                    ' pane or handler of its own.
                    If locationCount = 1 Then

                        Dim splitVerticalChild = New DevExpress.XtraEditors.SplitContainerControl() 'Split Child
                        splitVerticalChild.Name = insightsWidget.SelectedPage.Name + cThemeTypeVerticalSplit1Child
                        splitVerticalChild.Horizontal = True
                        splitVerticalChild.Dock = DockStyle.Fill
                        child.Controls.Add(splitVerticalChild)
                        splitVerticalChild.SplitterPosition = splitHorizontalParent.Width / 2

                        Dim SplitChildLocationCount As Integer = 1
                        For Each splitChild As DevExpress.XtraEditors.PanelControl In splitVerticalChild.Controls 'Child Panel
                            splitChild.Name = splitVerticalChild.Name + cThemeTypeChild + CStr(SplitChildLocationCount)

                            Dim insightsPane = New VDM.InsightsPane 'Instantiate new InsightsPane control
                            insightsPane.Name = splitChild.Name
                            insightsPane.PaneLocation = SplitChildLocationCount
                            insightsWidget.SelectedPage.Panes.Add(insightsPane)
                            SplitChildLocationCount += 1

                            AddHandler splitChild.MouseClick, AddressOf ActivePaneChanged
                            activeSplitPanel = splitChild
                        Next

                        locationCount += 1
                    Else
                        ' Reached for the lower panel, which is named with count 2 after the
                        ' nested branch advanced locationCount.
                        child.Name = splitHorizontalParent.Name + cThemeTypeChild + CStr(locationCount)

                        Dim insightsPane = New VDM.InsightsPane 'Instantiate new InsightsPane control
                        insightsPane.Name = child.Name
                        insightsPane.PaneLocation = locationCount
                        insightsWidget.SelectedPage.Panes.Add(insightsPane)
                        locationCount += 1

                        AddHandler child.MouseClick, AddressOf ActivePaneChanged
                        activeSplitPanel = child
                    End If
                Next


            ' Both stacked panels are split side by side, giving a two-by-two grid of leaf panels.
            Case cThemeSplit4 'Split 4 Theme Template

                Dim splitGridParent = New DevExpress.XtraEditors.SplitContainerControl() 'Split Parent
                splitGridParent.Name = insightsWidget.SelectedPage.Name + cThemeTypeSplit4
                splitGridParent.Horizontal = False 'must always be false. Horizontal refers to orientation of SplitScreenPanel (parent)
                splitGridParent.Dock = DockStyle.Fill
                targetPage.Controls.Add(splitGridParent)
                splitGridParent.SplitterPosition = splitGridParent.Height / 2

                Dim locationCount As Integer = 1
                For Each child As DevExpress.XtraEditors.PanelControl In splitGridParent.Controls 'Child Panel

                    Dim splitGridChild = New DevExpress.XtraEditors.SplitContainerControl() 'Split Child
                    ' Both nested containers get the same name, so leaf names must also carry the
                    ' outer number to stay unique.
                    splitGridChild.Name = insightsWidget.SelectedPage.Name + cThemeTypeSplit4Child
                    splitGridChild.Horizontal = True
                    splitGridChild.Dock = DockStyle.Fill
                    child.Controls.Add(splitGridChild)
                    splitGridChild.SplitterPosition = splitGridParent.Width / 2

                    Dim locationSplitCount As Integer = 1
                    For Each splitchild As DevExpress.XtraEditors.PanelControl In splitGridChild.Controls 'Child Panel
                        ' Example: the right leaf of the lower row is nested name + "2" +
                        ' cThemeTypeChild + "2".
                        splitchild.Name = splitGridChild.Name + CStr(locationCount) + cThemeTypeChild + CStr(locationSplitCount)

                        Dim insightsPane = New VDM.InsightsPane 'Instantiate new InsightsPane control
                        insightsPane.Name = splitchild.Name
                        ' Holds only the inner index, so the four panes get locations 1, 2, 1, 2.
                        insightsPane.PaneLocation = locationSplitCount
                        insightsWidget.SelectedPage.Panes.Add(insightsPane)
                        locationSplitCount += 1

                        AddHandler splitchild.MouseClick, AddressOf ActivePaneChanged
                        activeSplitPanel = splitchild

                    Next

                    locationCount += 1
                Next

            Case cThemeGrid6 'Grid Theme Template

        End Select
    End Sub

    ''' <summary>
    ''' Asks for a job, view and execution, then binds a detail grid to the pane of the active panel
    ''' and saves the page.
    ''' </summary>
    Private Sub BtnAddDetailGrid_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnAddDetailGrid.ItemClick

        Dim insigthsKeySelection As InsightsSelection
        insigthsKeySelection = New InsightsSelection

        Dim result As DialogResult = insigthsKeySelection.ShowDialog()

        ' Loading proceeds only when the dialog was neither canceled nor closed manually and a
        ' panel has been made active.
        If Not insigthsKeySelection.Canceled AndAlso activeSplitPanel IsNot Nothing AndAlso Not insigthsKeySelection.ClosedManually Then

            Dim gridsViewInfo As ViewInfo
            Dim aRS As DataSet
            Dim sh As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing

            Try
                ' The overlay is shown for the load; the Finally removes it even when loading
                ' throws.
                sh = ShowOverlayImage()

                ' Reads the view definition from InsightsDirectory, then job folder, then view
                ' name plus ".der", e.g. job J1 and view V1 give <InsightsDirectory>J1/V1.der.
                gridsViewInfo = GetER_Save(VDMInstance.InsightsDirectory & insigthsKeySelection.InsightsASJob & "/" &
                                                 insigthsKeySelection.InsightsASView & ".der", False, True, Nothing)

                For Each navPane As InsightsPane In insightsWidget.SelectedPage.Panes
                    ' Matches the pane created alongside the active panel by name,
                    ' case-insensitively under Option Compare Text; when no pane matches, nothing
                    ' is loaded but the page is still saved.
                    If navPane.Name = activeSplitPanel.Name Then
                        'Assign the panels AS properties
                        navPane.Execution = insigthsKeySelection.InsightsASExecution
                        navPane.Schedule = insigthsKeySelection.InsightsASJob
                        navPane.View = insigthsKeySelection.InsightsASView
                        navPane.ControlType = "Detail"

                        ' Rewinds the detail view to its first row before new data is bound.
                        gridsViewInfo.DVGDetails.Position = 0

                        'populate the grid controls based on panel AS profile
                        'Execute AS then assign the AS tables
                        aRS = SQLAS(navPane, navPane.Schedule, navPane.View, navPane.Execution)
                        ' Late-bound call, resolved at runtime against the object held in
                        ' activeSplitPanel.
                        activeSplitPanel.DetailGrid.LoadDatasources()
                        ' Detail grids take the first table of the SQLAS result.
                        LoadGridDatasources(True, gridsViewInfo.DVGDetails, aRS.Tables(0))
                        rootGroup.ImageOptions.SvgImage = SvgImageCollection1(ControlTypeResourceName("Detail"))
                        rootGroup.ImageOptions.SmallImageSize = New Drawing.Size(15, 15)
                        ' Stops at the first match, so only one pane is bound per click.
                        Exit For
                    End If
                Next

            Finally
                ' Without a Catch, an exception still propagates after this, and SaveCurrentPage
                ' below is skipped.
                DisposeOverlayImage(sh)
            End Try

        End If

        ' Runs after a cancel too, so the page is saved and the cache rebuilt on every click.
        SaveCurrentPage()
        cachedInsightsTable = GenerateInsightsDataTable()

    End Sub

    ''' <summary>
    ''' Same flow as the detail button, but marks the pane "Summary", uses DVGSummary and binds the
    ''' second result table.
    ''' </summary>
    Private Sub BtnAddSummaryGrid_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnAddSummaryGrid.ItemClick

        Dim insigthsKeySelection As InsightsSelection
        insigthsKeySelection = New InsightsSelection

        Dim result As DialogResult = insigthsKeySelection.ShowDialog()

        If Not insigthsKeySelection.Canceled AndAlso activeSplitPanel IsNot Nothing AndAlso Not insigthsKeySelection.ClosedManually Then

            Dim gridsViewInfo As ViewInfo
            Dim aRS As DataSet
            Dim sh As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing

            Try
                sh = ShowOverlayImage()

                gridsViewInfo = GetER_Save(VDMInstance.InsightsDirectory & insigthsKeySelection.InsightsASJob & "/" &
                                                 insigthsKeySelection.InsightsASView & ".der", False, True, Nothing)

                For Each navPane As InsightsPane In insightsWidget.SelectedPage.Panes
                    If navPane.Name = activeSplitPanel.Name Then
                        'Assign the panels AS properties
                        navPane.Execution = insigthsKeySelection.InsightsASExecution
                        navPane.Schedule = insigthsKeySelection.InsightsASJob
                        navPane.View = insigthsKeySelection.InsightsASView
                        navPane.ControlType = "Summary"

                        gridsViewInfo.DVGSummary.Position = 0

                        'populate the grid controls based on panel AS profile
                        'Execute AS then assign the AS tables
                        aRS = SQLAS(navPane, navPane.Schedule, navPane.View, navPane.Execution)
                        activeSplitPanel.DetailGrid.LoadDatasources()
                        ' Needs the SQLAS result to hold at least two tables; index 1 is the
                        ' summary data.
                        LoadGridDatasources(True, gridsViewInfo.DVGSummary, aRS.Tables(1))
                        rootGroup.ImageOptions.SvgImage = SvgImageCollection1(ControlTypeResourceName("Summary"))
                        rootGroup.ImageOptions.SmallImageSize = New Drawing.Size(15, 15)
                        Exit For
                    End If
                Next

            Finally
                DisposeOverlayImage(sh)
            End Try

        End If

        SaveCurrentPage()
        cachedInsightsTable = GenerateInsightsDataTable()

    End Sub


    ''' <summary>
    ''' Asks for a new caption and applies it to the navigation page, the page model and rootGroup,
    ''' unless a nav bar item already has that name.
    ''' </summary>
    Private Sub BtnRenamePage_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) _
        Handles BtnRenamePage.ItemClick

        If insightsWidget.SelectedPage Is Nothing Then Return
        ' Counted before the dialog opens, so an empty or rejected name still counts as a rename.
        CurrentVDMUsage.InsightsRenamePage += 1
        Dim inputBox = New VDMInputBox()
        inputBox.InputQuestion = "New name of the page?"
        inputBox.InputType = cStrAnyText
        inputBox.ShowDialog()

        ' Input made only of strSingleQuote characters counts as empty, and then nothing is
        ' renamed or saved; the Replace is used only for this test.
        If Not inputBox.InputValue.Replace(strSingleQuote, "") = "" Then
            'First step is to check whether there are other pages with the same name: if my text box (inputBox.InputValue) matches the
            'text contained in the tab of an already existing page, then with a message to the user we do nothing
            'If all is OK, then we proceed

            Dim boolNameFound As Boolean 'initialized to false by default
            For Each singlePage As DevExpress.XtraNavBar.NavBarItem In Me.NavBarControlInsights.Items
                ' Compared case-insensitively, so "Sales" is rejected when "SALES" exists.
                If singlePage.Name = inputBox.InputValue Then
                    boolNameFound = True
                    Exit For 'no need to waste time if we find a match: let's exit the loop
                End If
            Next

            If boolNameFound = False Then
                Dim currentPage = NavigationPaneInsights.SelectedPage
                With currentPage
                    ' The caption is stored exactly as typed, including any strSingleQuote
                    ' characters.
                    .Caption = inputBox.InputValue
                    insightsWidget.SelectedPage.Caption = .Caption
                    rootGroup.Caption = .Caption
                    ' Keeping rootGroup.Name equal to the caption lets the name check above see
                    ' the new name on later renames.
                    rootGroup.Name = .Caption
                End With
            Else
                DevExpress.XtraEditors.XtraMessageBox.Show("Page not renamed! Page with that name already exists: please choose another name")
            End If
            ' Runs after a rejected duplicate as well as after a successful rename.
            SaveCurrentPage()
        End If

    End Sub

End Class
End Namespace
