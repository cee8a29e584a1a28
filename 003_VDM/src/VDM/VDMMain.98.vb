' Ribbon button handlers that act on whichever grid the navigation frame currently shows, either
' the details grid (dvgReportResults) or the summary grid (dvgSummary); the pivot page is accepted
' but nothing is done for it. Adding a grid asks for a name, makes that name unique, builds a
' preconfigured GridView through NewGridView and adds it to the control's ViewCollection. It also
' stores the view's initial layout as an AlternateDVG in VoV.ReturnView, lists the view in the
' grid combo and rebinds data. Removing a grid undoes those steps and falls back to another view
' or a fresh default. The remaining handlers call grouping, filtering, find-panel and best-fit
' operations on the current MainView, and Option Compare Text makes the name comparisons here
' case-insensitive.
Option Compare Text

Imports System.Net.Mail
Imports System.Xml.Serialization
Imports DevExpress
Imports DevExpress.Charts.Native
Imports DevExpress.Data.Filtering
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraLayout
Imports Newtonsoft
Imports VDM.Interfaces

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Index into the current main view's Columns, read by the filter-editor and best-fit-column
    ''' buttons; it must be valid for whichever grid is showing when those buttons are pressed.
    ''' </summary>
    Private currentColumnNumber As Integer

    ''' <summary>
    ''' Adds a named alternate view to the visible grid, registers it with the saved view info and
    ''' the grid combo, makes it the main view, then rebinds the data. If the input box returns an
    ''' empty string, nothing is added.
    ''' </summary>
    Private Sub BtnAddNewGrid_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddNewGrid.ItemClick
        Try
            Dim ViewName As String = ""
            Dim v As New VDMInputBox

            v.InputQuestion = "Enter New Grid Name"
            v.InputType = "STRING"
            v.ShowDialog()

            ViewName = v.InputValue

            Dim newDVG As GridView = NewGridView()

            If ViewName <> "" Then
                If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                    ' Names are made unique with a numeric suffix that starts at the view count
                    ' plus one. For example, if "Sales" exists and the collection holds 3 views,
                    ' "Sales4" is tried first, then "Sales5" and so on. Because comparisons are
                    ' text-based, an existing "sales" also forces a suffix.
                    If DVGViewExists(dvgReportResults, ViewName) Then
                        Dim baseName As String = ViewName
                        Dim suffix As Integer = dvgReportResults.ViewCollection.Count + 1
                        ViewName = baseName & suffix.ToString
                        Do While DVGViewExists(dvgReportResults, ViewName)
                            suffix += 1
                            ViewName = baseName & suffix.ToString
                        Loop
                    End If
                    newDVG.Name = ViewName
                    ' The default "DetailView" is put into ViewCollection before the new view
                    ' replaces it as main view, so it stays listed beside the new one and
                    ' DVGViewExists can find it.
                    If dvgReportResults.MainView.Name = "DetailView" Then
                        If Not dvgReportResults.ViewCollection.Contains(dvgReportResults.MainView) Then
                            Dim i As Integer = dvgReportResults.ViewCollection.Add(dvgReportResults.MainView)
                        End If
                    End If
                    Dim iDV As Integer = dvgReportResults.ViewCollection.Add(newDVG)
                    Dim ap As New AlternateDVG
                    ap.Name = newDVG.Name
                    ' The layout is captured right after creation, so the stored AlternateDVG
                    ' holds the new grid's full initial layout. NewGridView turns on
                    ' StoreAppearance and StoreAllOptions, so appearance and options are part of
                    ' the stream.
                    newDVG.SaveLayoutToStream(ap.MemStream, OptionsLayoutBase.FullLayout)
                    VoV.ReturnView.AlternateDetails.Add(ap)
                    ' Switching MainView only after the view is in the collection and recorded
                    ' means the data-type images below are applied to the new view.
                    dvgReportResults.MainView = newDVG
                    ApplyDetailDataTypeImages(SelectedDir.BindingTableFiltered)
                ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                    ' Same uniqueness rule as the details branch, applied to the summary grid's
                    ' views.
                    If DVGViewExists(dvgSummary, ViewName) Then
                        Dim baseName As String = ViewName
                        Dim suffix As Integer = dvgSummary.ViewCollection.Count + 1
                        ViewName = baseName & suffix.ToString
                        Do While DVGViewExists(dvgSummary, ViewName)
                            suffix += 1
                            ViewName = baseName & suffix.ToString
                        Loop
                    End If
                    newDVG.Name = ViewName
                    ' Keeps the default "Summary" view in ViewCollection so it remains selectable
                    ' after the new view becomes main.
                    If dvgSummary.MainView.Name = "Summary" Then
                        If Not dvgSummary.ViewCollection.Contains(dvgSummary.MainView) Then
                            Dim i As Integer = dvgSummary.ViewCollection.Add(dvgSummary.MainView)
                        End If
                    End If
                    Dim iDV As Integer = dvgSummary.ViewCollection.Add(newDVG)
                    Dim ap As New AlternateDVG
                    ap.Name = newDVG.Name
                    newDVG.SaveLayoutToStream(ap.MemStream, OptionsLayoutBase.FullLayout)
                    ' Summary alternates go to AlternateSummary, separate from the details list,
                    ' so removal searches the matching list by name.
                    VoV.ReturnView.AlternateSummary.Add(ap)
                    dvgSummary.MainView = newDVG
                    ApplySummaryDataTypeImages(BindQueryResultsTable)
                ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                End If
                If newDVG.Name <> "" Then
                    Dim idd = CmbGrids.Items.Add(newDVG.Name)
                    ' Setting the edit value selects the new grid in the ribbon combo so it
                    ' matches the grid now on screen.
                    BarEditItemCmbGrid.EditValue = newDVG.Name
                End If

                ' The data source is set again after MainView changes so the newly installed view
                ' gets rows; a view-of-views source is used when IsVoV is set, otherwise the plain
                ' view.
                If VoV.IsVoV Then
                    SetDataSource(VoV.VoV)
                Else
                    SetDataSource(VoV.View)
                End If

                ApplyDetailDataTypeImages(SelectedDir.BindingTableFiltered)

            End If

            SetUpHelpHover()


        Catch ex As Exception
            ' Unlike the other handlers in this class, failures here are reported to the user in a
            ' message box instead of being silently ignored.
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the standard alternate grid view: read-only with no row add or delete, multi-cell
    ''' selection, footers and always-visible group footers, grid lines, and fixed column widths
    ''' with an always-visible horizontal scrollbar so wide results scroll instead of squeezing. Its
    ''' Images come from SVGCollectionDatatypes so data-type icons can be shown.
    ''' </summary>
    Private Function NewGridView() As GridView

        Dim DVG As New GridView

        DVG.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.False
        DVG.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.False

        DVG.OptionsBehavior.Editable = False
        DVG.OptionsLayout.StoreAppearance = True
        DVG.OptionsLayout.StoreAllOptions = True

        DVG.OptionsMenu.ShowGroupSummaryEditorItem = True
        DVG.OptionsMenu.ShowAddNewSummaryItem = DevExpress.Utils.DefaultBoolean.True
        DVG.OptionsMenu.ShowConditionalFormattingItem = True

        DVG.OptionsPrint.AutoWidth = False
        DVG.OptionsPrint.ExpandAllDetails = True

        DVG.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect
        DVG.OptionsSelection.MultiSelect = True

        DVG.OptionsView.GroupFooterShowMode = GroupFooterShowMode.VisibleAlways
        DVG.OptionsView.ColumnAutoWidth = False
        DVG.OptionsView.ShowFooter = True
        DVG.OptionsView.ShowGroupedColumns = True
        DVG.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.True
        DVG.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.True
        DVG.HorzScrollVisibility = DevExpress.XtraGrid.Views.Base.ScrollVisibility.Always

        DVG.Images = SVGCollectionDatatypes

        Return DVG

    End Function

    ''' <summary>
    ''' Linear scan of ViewCollection by Name, case-insensitive under Option Compare Text. It
    ''' returns False when no view matches, and also when an exception is caught, because the
    ''' function then ends with the Boolean default.
    ''' </summary>
    Private Function DVGViewExists(ByVal dvg As DevExpress.XtraGrid.GridControl, ByVal ViewName As String) As Boolean
        Try
            For i As Integer = 0 To dvg.ViewCollection.Count - 1
                If dvg.ViewCollection(i).Name = ViewName Then
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Removes the current main view of the visible grid from the combo, from the stored alternate
    ''' list and from ViewCollection, then installs a replacement so the grid always has a main
    ''' view. Names are read from MainView before it is removed from the collection.
    ''' </summary>
    Private Sub BtnRemoveGrid_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRemoveGrid.ItemClick
        Try


            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CmbGrids.Items.Remove(dvgReportResults.MainView.Name)
                Dim v As ViewInfo = VoV.ReturnView

                ' Only the first stored entry with the matching name is removed. Exit For is
                ' required because the loop bound was fixed at entry, so continuing after RemoveAt
                ' would index past the shortened list.
                For i As Integer = 0 To v.AlternateDetails.Count - 1
                    If v.AlternateDetails(i).Name = dvgReportResults.MainView.Name Then
                        v.AlternateDetails.RemoveAt(i)
                        Exit For
                    End If
                Next

                dvgReportResults.ViewCollection.Remove(dvgReportResults.MainView)

                ' The first remaining view becomes main; if none remain, a new default
                ' "DetailView" is created, added and listed in the combo, so the combo and
                ' collection never end up empty.
                If dvgReportResults.ViewCollection.Count > 0 Then
                    dvgReportResults.MainView = dvgReportResults.ViewCollection(0)
                    BarEditItemCmbGrid.EditValue = dvgReportResults.ViewCollection(0).Name
                Else
                    Dim v1 = NewGridView()
                    v1.Name = "DetailView"
                    Dim tich = dvgReportResults.ViewCollection.Add(v1)
                    dvgReportResults.MainView = v1
                    CmbGrids.Items.Add(v1.Name)
                    BarEditItemCmbGrid.EditValue = v1.Name
                End If

                ApplyDetailDataTypeImages(SelectedDir.BindingTableFiltered)

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                ' Summary counterpart of the details branch; its fallback default view is named
                ' "Summary".
                CmbGrids.Items.Remove(dvgSummary.MainView.Name)

                Dim v As ViewInfo = VoV.ReturnView

                For i As Integer = 0 To v.AlternateSummary.Count - 1
                    If v.AlternateSummary(i).Name = dvgSummary.MainView.Name Then
                        v.AlternateSummary.RemoveAt(i)
                        Exit For
                    End If
                Next

                dvgSummary.ViewCollection.Remove(dvgSummary.MainView)

                ' Same fallback rule as the details grid: first remaining view, otherwise a fresh
                ' default.
                If dvgSummary.ViewCollection.Count > 0 Then
                    dvgSummary.MainView = dvgSummary.ViewCollection(0)
                    BarEditItemCmbGrid.EditValue = dvgSummary.ViewCollection(0).Name
                Else
                    Dim v1 = NewGridView()
                    v1.Name = "Summary"
                    Dim tich = dvgSummary.ViewCollection.Add(v1)
                    dvgSummary.MainView = v1
                    Dim idd = CmbGrids.Items.Add(v1.Name)
                    BarEditItemCmbGrid.EditValue = v1.Name
                End If

                ApplySummaryDataTypeImages(BindQueryResultsTable)

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then


            End If

            SetUpHelpHover()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Expands every group in the visible grid's main view. Like the handlers below, it does
    ''' nothing on the pivot page. Any error, such as an InvalidCastException if the main view is
    ''' not a GridView, is swallowed by the empty Catch.
    ''' </summary>
    Private Sub BtnExpandAllGroups_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnExpandAllGroups.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .ExpandAllGroups()
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .ExpandAllGroups()
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Collapses every group in the current main view of the details or summary grid.
    ''' </summary>
    Private Sub BtnCollapseAllGroups_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCollapseAllGroups.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .CollapseAllGroups()
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .CollapseAllGroups()
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes all grouping from the current main view; group footers disappear until columns are
    ''' grouped again.
    ''' </summary>
    Private Sub BtnClearAllGroups_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnClearAllGroups.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .ClearGrouping()
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .ClearGrouping()
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens the find panel on the visible grid's main view.
    ''' </summary>
    Private Sub BtnShowFindPanel_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowFindPanel.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .ShowFindPanel()
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .ShowFindPanel()
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Closes the find panel on the visible grid's main view.
    ''' </summary>
    Private Sub BtnHideFindPanel_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnHideFindPanel.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .HideFindPanel()
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .HideFindPanel()
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens the filter editor with the column at currentColumnNumber as its starting column.
    ''' </summary>
    Private Sub BtnShowFilterEditor_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowFilterEditor.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .ShowFilterEditor(.Columns(currentColumnNumber))
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .ShowFilterEditor(.Columns(currentColumnNumber))
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Resizes every column to fit its content; with ColumnAutoWidth off, this can widen the grid
    ''' beyond the visible area.
    ''' </summary>
    Private Sub BtnBestFitAllColumns_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnBestFitAllColumns.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .BestFitColumns()
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .BestFitColumns()
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Best-fits only the column at currentColumnNumber in the current main view.
    ''' </summary>
    Private Sub BtnBestFitColumn_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnBestFitColumn.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(currentColumnNumber).BestFit()
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .Columns(currentColumnNumber).BestFit()
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens the column chooser for the current main view; unlike its neighbours, this handler does
    ''' not call SetUpHelpHover afterwards.
    ''' </summary>
    Private Sub BtnShowColumnChooser_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowColumnChooser.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .ColumnsCustomization()
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .ColumnsCustomization()
                End With
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Shows the auto-filter row on the current main view; the setting belongs to that view only,
    ''' so other alternate views keep their own state.
    ''' </summary>
    Private Sub BtnShowAutoFilter_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowAutoFilter.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .OptionsView.ShowAutoFilterRow = True
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .OptionsView.ShowAutoFilterRow = True
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Hides the auto-filter row on the current main view.
    ''' </summary>
    Private Sub BtnHideAutoFilter_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnHideAutoFilter.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .OptionsView.ShowAutoFilterRow = False
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .OptionsView.ShowAutoFilterRow = False
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Clears the column filters on the current main view.
    ''' </summary>
    Private Sub BtnClearFilter_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnClearFilter.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .ClearColumnsFilter()
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .ClearColumnsFilter()
                End With
            End If

            SetUpHelpHover()

        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
