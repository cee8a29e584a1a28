' Ribbon and combo handlers that apply grid commands to whichever grid the main navigation frame
' is showing: dvgReportResults on the Details page, dvgSummary on the Summary page and, for the
' number-format buttons, the pivot data field under PivotHitInfo. Each handler tests SelectedPage,
' casts the grid's MainView to GridView and acts on it, and most then call ChangesMade. Removing
' or selecting a grid keeps several things in step by view name: the CmbGrids items, the
' BarEditItemCmbGrid value, the ViewInfo alternate lists and the grid's ViewCollection. Option
' Compare Text makes every `=` string comparison here case-insensitive, and each empty Catch
' discards errors so that a failed command simply does nothing.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPivotGrid

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Removes the current main view from the combo items, the matching ViewInfo alternate list and
    ''' the grid's ViewCollection. It then shows the first remaining view, or builds a fresh default
    ''' view so the grid always keeps one. For example, with views [GridView1, Sales] and Sales
    ''' shown, removing it leaves GridView1 as the main view and as the edit value.
    ''' </summary>
    Private Sub BtnRemoveGrid_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRemoveGrid.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                ' These removals read MainView.Name, so they must run before MainView is
                ' reassigned below; after that the name would belong to a different view.
                CmbGrids.Items.Remove(dvgReportResults.MainView.Name)
                Dim v As ViewInfo = RunInfo.ReturnView()
                ' The For bound is evaluated once, so Exit For after RemoveAt is what stops the
                ' loop from indexing past the shortened list. Only the first entry with a matching
                ' name is removed.
                For i As Integer = 0 To v.AlternateDetails.Count - 1
                    ' Under Option Compare Text this match ignores case, so "sales" and "Sales"
                    ' count as the same grid.
                    If v.AlternateDetails(i).Name = dvgReportResults.MainView.Name Then
                        v.AlternateDetails.RemoveAt(i)
                        Exit For
                    End If
                Next
                dvgReportResults.ViewCollection.Remove(dvgReportResults.MainView)
                If dvgReportResults.ViewCollection.Count > 0 Then
                    dvgReportResults.MainView = dvgReportResults.ViewCollection(0)
                    BarEditItemCmbGrid.EditValue = dvgReportResults.ViewCollection(0).Name
                Else
                    ' The replacement view takes the default name GridView1, which
                    ' CanRenameSelectedGrid refuses. This lets the combo list and the edit value
                    ' point at a real view again.
                    Dim gvnew As GridView = CreateGridView()
                    gvnew.Name = "GridView1"
                    dvgReportResults.ViewCollection.Add(gvnew)
                    dvgReportResults.MainView = gvnew
                    CmbGrids.Items.Add(gvnew.Name)
                    BarEditItemCmbGrid.EditValue = gvnew.Name
                End If
                ' Re-applies the data-type images to the view now shown, built from the filtered
                ' binding table.
                ApplyDetailDataTypeImages(AppConnections.BindingTableFiltered)
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                ' Mirrors the Details branch, using AlternateSummary and the default name
                ' GridView2.
                CmbGrids.Items.Remove(dvgSummary.MainView.Name)
                Dim v As ViewInfo = RunInfo.ReturnView()
                For i As Integer = 0 To v.AlternateSummary.Count - 1
                    If v.AlternateSummary(i).Name = dvgSummary.MainView.Name Then
                        v.AlternateSummary.RemoveAt(i)
                        Exit For
                    End If
                Next
                dvgSummary.ViewCollection.Remove(dvgSummary.MainView)
                If dvgSummary.ViewCollection.Count > 0 Then
                    dvgSummary.MainView = dvgSummary.ViewCollection(0)
                    BarEditItemCmbGrid.EditValue = dvgSummary.ViewCollection(0).Name
                Else
                    Dim gvnew As GridView = CreateGridView()
                    gvnew.Name = "GridView2"
                    dvgSummary.ViewCollection.Add(gvnew)
                    dvgSummary.MainView = gvnew
                    CmbGrids.Items.Add(gvnew.Name)
                    BarEditItemCmbGrid.EditValue = gvnew.Name
                End If
                ' Summary images come from dtSummaryFiltered rather than the details binding
                ' table.
                ApplySummaryDataTypeImages(dtSummaryFiltered)
            End If
            ' Runs after EditValue has been changed above, so the rename button reflects the grid
            ' that is now selected.
            UpdateRenameGridButtonState()
            ChangesMade()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' If MainView is not a GridView, the cast throws and the Catch turns the click into a no-op.
    ''' The same holds for every GridView command below.
    ''' </summary>
    Private Sub BtnExpandAllGroups_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnExpandAllGroups.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).ExpandAllGroups()
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).ExpandAllGroups()
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnCollapseAllGroups_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCollapseAllGroups.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).CollapseAllGroups()
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).CollapseAllGroups()
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' ClearGrouping ungroups every grouped column of the active view.
    ''' </summary>
    Private Sub BtnClearAllGroups_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnClearAllGroups.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).ClearGrouping()
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).ClearGrouping()
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Opens the search panel of the active view. ChangesMade is still called afterwards, as it is
    ''' for the layout commands.
    ''' </summary>
    Private Sub BtnShowFindPanel_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowFindPanel.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).ShowFindPanel()
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).ShowFindPanel()
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Hides the search panel again, with the same page selection as the show command.
    ''' </summary>
    Private Sub BtnHideFindPanel_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnHideFindPanel.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).HideFindPanel()
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).HideFindPanel()
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Opens the filter editor with the column at SelectedColumnIndex preselected. An index outside
    ''' the Columns range throws, so the editor does not open.
    ''' </summary>
    Private Sub BtnShowFilterEditor_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowFilterEditor.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .ShowFilterEditor(.Columns(SelectedColumnIndex))
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .ShowFilterEditor(.Columns(SelectedColumnIndex))
                End With
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' BestFitColumns sizes every column of the active view to its content.
    ''' </summary>
    Private Sub BtnBestFitAllColumns_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnBestFitAllColumns.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).BestFitColumns()
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).BestFitColumns()
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sizes only the column at SelectedColumnIndex. An out-of-range index ends the handler before
    ''' ChangesMade runs.
    ''' </summary>
    Private Sub BtnBestFitColumn_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnBestFitColumn.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).Columns(SelectedColumnIndex).BestFit()
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).Columns(SelectedColumnIndex).BestFit()
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Opens the column chooser. Unlike the other grid commands, this handler does not call
    ''' ChangesMade.
    ''' </summary>
    Private Sub BtnShowColumnChooser_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowColumnChooser.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).ColumnsCustomization()
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).ColumnsCustomization()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Turns on the auto-filter row of the active view. BtnHideAutoFilter turns it off.
    ''' </summary>
    Private Sub BtnShowAutoFilter_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowAutoFilter.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).OptionsView.ShowAutoFilterRow = True
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).OptionsView.ShowAutoFilterRow = True
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Turns the auto-filter row off. It does not clear filters already applied; BtnClearFilter
    ''' does that.
    ''' </summary>
    Private Sub BtnHideAutoFilter_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnHideAutoFilter.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).OptionsView.ShowAutoFilterRow = False
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).OptionsView.ShowAutoFilterRow = False
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' ClearColumnsFilter removes the column filters of the active view only; the other grid's
    ''' filters stay.
    ''' </summary>
    Private Sub BtnClearFilter_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnClearFilter.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                CType(dvgReportResults.MainView, GridView).ClearColumnsFilter()
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                CType(dvgSummary.MainView, GridView).ClearColumnsFilter()
            End If
            ChangesMade()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A missing or non-string edit value becomes an empty string and yields False. Otherwise only
    ''' the two default names are refused, ignoring case. For example, "Sales" returns True, while
    ''' "gridview1" and "GridView2" return False.
    ''' </summary>
    Private Function CanRenameSelectedGrid() As Boolean
        Dim selectedGridViewName As String = If(TryCast(BarEditItemCmbGrid.EditValue, String), String.Empty)
        If selectedGridViewName = "" Then
            Return False
        End If

        Return Not selectedGridViewName.Equals("GridView1", StringComparison.OrdinalIgnoreCase) AndAlso
               Not selectedGridViewName.Equals("GridView2", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Called after a grid is removed or selected, so the rename button follows the current combo
    ''' value.
    ''' </summary>
    Private Sub UpdateRenameGridButtonState()
        BtnRenameGrid.Enabled = CanRenameSelectedGrid()
    End Sub

    ''' <summary>
    ''' Finds the view whose name equals the BarEditItemCmbGrid value, not the CmbGrids sender, and
    ''' makes it the main view; the first match wins. If no name matches, the main view stays as it
    ''' was. A Nothing edit value throws on ToString and is discarded.
    ''' </summary>
    Private Sub CmbGrids_SelectedValueChanged(sender As Object, e As EventArgs) Handles CmbGrids.SelectedValueChanged
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                For i As Integer = 0 To dvgReportResults.ViewCollection.Count - 1
                    If dvgReportResults.ViewCollection(i).Name = BarEditItemCmbGrid.EditValue.ToString Then
                        dvgReportResults.MainView = dvgReportResults.ViewCollection(i)
                        ' Only the Details branch rebinds the image collection to the switched-in
                        ' view before the data-type images are applied.
                        CType(dvgReportResults.MainView, GridView).Images = SVGCollectionDatatypes
                        ApplyDetailDataTypeImages(AppConnections.BindingTableFiltered)
                        Exit For
                    End If
                Next
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                For i As Integer = 0 To dvgSummary.ViewCollection.Count - 1
                    ' Same name match for the Summary page, here without reassigning Images.
                    If dvgSummary.ViewCollection(i).Name = BarEditItemCmbGrid.EditValue.ToString Then
                        dvgSummary.MainView = dvgSummary.ViewCollection(i)
                        ApplySummaryDataTypeImages(dtSummaryFiltered)
                        Exit For
                    End If
                Next
            End If
            UpdateRenameGridButtonState()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the selected column as currency with no decimals and right-aligns it. On the grid
    ''' pages the choice is recorded through RememberFormatting; on the pivot page it is not. For
    ''' example, under an en-US culture 1234.56 displays as "$1,235".
    ''' </summary>
    Private Sub BtnC0_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnC0.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                ' The column is looked up by SelectedColumnName. A name missing from the active
                ' view raises an error, and the format is not applied.
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.Numeric
                    .Columns(SelectedColumnName).DisplayFormat.FormatString = "C0"
                    .Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    RememberFormatting("Currency", "C0")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.Numeric
                    .Columns(SelectedColumnName).DisplayFormat.FormatString = "C0"
                    .Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    RememberFormatting("Currency", "C0")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                ' Relies on PivotHitInfo holding a hit on a data cell. If CellInfo or its
                ' DataField is Nothing, the access fails and nothing is changed.
                Dim currentPivotGridField As PivotGridField = PivotHitInfo.CellInfo.DataField
                currentPivotGridField.CellFormat.FormatType = FormatType.Numeric
                currentPivotGridField.CellFormat.FormatString = "C0"
                currentPivotGridField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same as BtnC0 but with two decimals. Under an en-US culture 1234.5 displays as "$1,234.50",
    ''' and the recorded pair is ("Currency", "C2").
    ''' </summary>
    Private Sub BtnC2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnC2.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.Numeric
                    .Columns(SelectedColumnName).DisplayFormat.FormatString = "C2"
                    .Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    RememberFormatting("Currency", "C2")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.Numeric
                    .Columns(SelectedColumnName).DisplayFormat.FormatString = "C2"
                    .Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    RememberFormatting("Currency", "C2")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                Dim currentPivotGridField As PivotGridField = PivotHitInfo.CellInfo.DataField
                currentPivotGridField.CellFormat.FormatType = FormatType.Numeric
                currentPivotGridField.CellFormat.FormatString = "C2"
                currentPivotGridField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Format "0" shows whole numbers with no group separators, so 1234.56 displays as "1235". The
    ''' value recorded is the key "N0", not the format string that was applied.
    ''' </summary>
    Private Sub BtnNumeric1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNumeric1.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.Numeric
                    .Columns(SelectedColumnName).DisplayFormat.FormatString = "0"
                    .Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    RememberFormatting("Numeric", "N0")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.Numeric
                    .Columns(SelectedColumnName).DisplayFormat.FormatString = "0"
                    .Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    RememberFormatting("Numeric", "N0")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                Dim currentPivotGridField As PivotGridField = PivotHitInfo.CellInfo.DataField
                currentPivotGridField.CellFormat.FormatType = FormatType.Numeric
                currentPivotGridField.CellFormat.FormatString = "0"
                currentPivotGridField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Format "##,0" adds group separators and drops decimals: under an en-US culture 1234567.8
    ''' displays as "1,234,568". It is recorded as ("Numeric", "NC").
    ''' </summary>
    Private Sub BtnNumeric2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNumeric2.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.Numeric
                    .Columns(SelectedColumnName).DisplayFormat.FormatString = "##,0"
                    .Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    RememberFormatting("Numeric", "NC")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                With CType(dvgSummary.MainView, GridView)
                    .Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.Numeric
                    .Columns(SelectedColumnName).DisplayFormat.FormatString = "##,0"
                    .Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    RememberFormatting("Numeric", "NC")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                ' The pivot branch formats the data field under the last hit and, as with the
                ' other format buttons, records nothing and does not call ChangesMade.
                Dim currentPivotGridField As PivotGridField = PivotHitInfo.CellInfo.DataField
                currentPivotGridField.CellFormat.FormatType = FormatType.Numeric
                currentPivotGridField.CellFormat.FormatString = "##,0"
                currentPivotGridField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
