' Reconfigures the main ribbon form whenever the navigation frame switches page, setting save
' buttons, hints, ribbon pages and category visibility for the page that becomes selected. One
' If/ElseIf chain picks the branch by comparing the selected page's reference with each known
' page. Many branches first call UpdateGridButtons to restore the home defaults and then override
' what their page needs, so that call must come before the page-specific lines or it would hide
' them again. Several branches also bump counters on VDMView.Usage each time their page is
' entered. Option Compare Text makes the string = tests here case-insensitive.
Option Compare Text

Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Button
Imports A = VDM.VDMBusinessConstants
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraSpellChecker
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraBars.Alerter
Imports DevExpress.XtraTreeList
Imports System.Runtime.Serialization.Formatters.Binary
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraScheduler
Imports VDM.VDMSubroutines
Imports System.Net.Mail
Imports U2
Imports InterSystems.Data.CacheClient
Imports System.Text.RegularExpressions.Regex
Imports VDM.Business.Controllers
Imports DevExpress.XtraCharts.Localization
Imports DevExpress.XtraCharts



Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Each branch matches a page object by reference with Is, so a page not listed falls into the
    ''' final Else, which only enables Execute Query and resets the ribbon.
    ''' </summary>
    Private Sub NavigationFrameMain_SelectedPageChanged(sender As Object, e As SelectedPageChangedEventArgs) Handles NavigationFrameMain.SelectedPageChanged
        If NavigationFrameMain.SelectedPage Is NavPageLinking Then
            PropertyGridTable.SelectedObject = Nothing
            iSave.Enabled = True
            iSaveAs.Enabled = True
            ' Save-with-data needs result rows and a plain single view. For example, 10 rows with
            ' IsVoV False and MultiQuery False enables it, while 10 rows in a multi-query view, or
            ' 0 rows, disables it. UpdateGridButtons applies the same test.
            If VDMView.QueryData.BindingTable.Rows.Count > 0 And Not VDMView.ReturnView.IsVoV And Not VDMView.ReturnView.MultiQuery Then
                iSaveWithData.Enabled = True
            Else
                iSaveWithData.Enabled = False
            End If
            iOpen.Hint = "Open View (CTRL+O)"
            iSave.Hint = "Save View (CTRL+S)"
            iSaveAs.Hint = "Save View As (CTRL+H)"
            ' LabelView is appended straight after the shortcut text with no separator added here.
            ResetToolStripMenuItem.Hint = "Reset View (CTRL+T)" & VDMView.LabelView
            btnSearch.Caption = "Execute Query"
            Me.btnSearch.Enabled = True
            ' The reload runs only while the progress bar is hidden and the view is not free. The
            ' database layer is read for the view first, then VDMView reads the returned view, and
            ' both calls get False flags.
            If ProgressBar1.Visibility = BarItemVisibility.Never And VDMView.IsFree = False Then
                VDMDatabase.ReadFromDatabase(VDMView.ReturnView.View, False, False)
                VDMView.ReadFromDatabase(VDMView.ReturnView.ReturnView(), False)
            End If

            ' The linking page hides the grid and charting categories and returns the ribbon to
            ' its home page.
            GridCategory.Visible = False
            categoryCharting.Visible = False
            RibbonControl1.SelectedPage = homeRibbonPage
        ElseIf NavigationFrameMain.SelectedPage Is NavPageStandardChart Then
            iSave.Enabled = True
            iSaveAs.Enabled = True
            If VDMView.QueryData.BindingTable.Rows.Count > 0 And Not VDMView.ReturnView.IsVoV And Not VDMView.ReturnView.MultiQuery Then
                iSaveWithData.Enabled = True
            Else
                iSaveWithData.Enabled = False
            End If
            iOpen.Hint = "Open View (CTRL+O)"
            iSave.Hint = "Save View (CTRL+S)"
            iSaveAs.Hint = "Save View As (CTRL+H)"
            ResetToolStripMenuItem.Hint = "Reset View (CTRL+T)" & VDMView.LabelView
            btnSearch.Caption = "Execute Query"
            Me.btnSearch.Enabled = True
            RibbonControl1.SelectedPage = homeRibbonPage
            categoryCharting.Visible = False
            GridCategory.Visible = False
            tcCharting.Visible = True
        ElseIf NavigationFrameMain.SelectedPage Is NavPageAdvChart Then
            iSave.Enabled = True
            iSaveAs.Enabled = True
            If VDMView.QueryData.BindingTable.Rows.Count > 0 And Not VDMView.ReturnView.IsVoV And Not VDMView.ReturnView.MultiQuery Then
                iSaveWithData.Enabled = True
            Else
                iSaveWithData.Enabled = False
            End If
            iOpen.Hint = "Open View (CTRL+O)"
            iSave.Hint = "Save View (CTRL+S)"
            iSaveAs.Hint = "Save View As (CTRL+H)"
            ResetToolStripMenuItem.Hint = "Reset View (CTRL+T)" & VDMView.LabelView
            btnSearch.Caption = "Execute Query"
            Me.btnSearch.Enabled = True
            RibbonControl1.SelectedPage = homeRibbonPage
            tcCharting.Visible = False
            ChartControl1.Visible = True
            VDMView.Usage.Chart += 1
            GridCategory.Visible = False
        ElseIf NavigationFrameMain.SelectedPage Is NavPageViewOfViews Then
            iSaveWithData.Enabled = False
            categoryCharting.Visible = False
            GridCategory.Visible = False
            iOpen.Hint = "Open View Collection (CTRL+O)"
            iSave.Hint = "Save View Collection (CTRL+S)"
            iSaveAs.Hint = "Save View Collection As (CTRL+H)"
            ResetToolStripMenuItem.Hint = "Reset View Collection (CTRL+T)"
            btnSearch.Caption = "Execute Query"
            Me.btnSearch.Enabled = False
        ElseIf NavigationFrameMain.SelectedPage Is NavPageFormulas Then
            iSave.Enabled = True
            iSaveAs.Enabled = True
            iSaveWithData.Enabled = False
            categoryCharting.Visible = False
            GridCategory.Visible = False
            iOpen.Hint = "Open Formula (CTRL+O)"
            iSave.Hint = "Save Formula (CTRL+S)"
            iSaveAs.Hint = "Save Formula As (CTRL+H)"
            ResetToolStripMenuItem.Hint = "Reset Formula (CTRL+T)"
            btnSearch.Caption = "Execute Query"
            Me.btnSearch.Enabled = True
            Try
                ' The tree is rebuilt from scratch on every visit, with root node 0 labelled
                ' "Formulas" and root node 1 labelled "Fields". BeginUpdate and EndUpdate hold
                ' back redraws while nodes are added.
                tvFormulas.Nodes.Clear()
                With tvFormulas
                    .BeginUpdate()
                    Dim Formulas As TreeNode = .Nodes.Add("Formulas")
                    Dim Fields As TreeNode = .Nodes.Add("Fields")
                    For i As Integer = 0 To lstReportFields.Items.Count - 1
                        ' A node's text is the last space-separated token of the item value, so
                        ' "NUMBER ORDER_ID" yields "ORDER_ID". RemoveEmptyEntries keeps runs of
                        ' spaces from producing empty tokens.
                        Dim name As String() = lstReportFields.Items(i).Value.Split({" "}, StringSplitOptions.RemoveEmptyEntries)
                        Dim fieldtn As TreeNode = .Nodes(0).Nodes.Add(name(name.Count - 1))
                    Next

                    ' This loop runs FormulaFields.Count times, takes the names by the same
                    ' last-token rule, and adds them under root node 1.
                    For i As Integer = 0 To VDMView.FormulaFields.Count - 1
                        Dim name As String() = lstReportFields.Items(i).Value.Split({" "}, StringSplitOptions.RemoveEmptyEntries)
                        Dim fieldtn As TreeNode = .Nodes(1).Nodes.Add(name(name.Count - 1))
                    Next

                    .EndUpdate()
                End With


            Catch ex As Exception

            End Try


        ElseIf NavigationFrameMain.SelectedPage Is NavPageDetails Then
            VDMView.Usage.Detail += 1
            ' UpdateGridButtons runs first because it hides GridCategory and selects the home
            ' ribbon page. The lines that follow show the grid category again and switch to the
            ' grid options page.
            UpdateGridButtons()
            GridCategory.Visible = True
            RibbonControl1.SelectedPage = RbnPageGridOptions
            RbnPageGroupGrid.Visible = True
            RbnPageGridGrouping.Visible = True
            RbnPageGridColumns.Visible = True
            Me.btnSearch.Enabled = True
            If VDMView.ReturnView.IsVoV Then
                ' The view picker appears only for a same-column view collection with no source
                ' tables and without union-all. An empty selection falls back to index 0 so the
                ' picker always shows a view.
                If VDMView.ReturnView.VoV.VoVOption = A.VoV_Contains_Same_Column And VDMView.ReturnView.VoV.VDMSourceTables.Count = 0 And Not VDMView.ReturnView.VoV.VoVSettings.UnionAll Then
                    ' When nothing is selected, the first entry is chosen.
                    If CmbVoVViews.SelectedIndex = -1 Then
                        CmbVoVViews.SelectedIndex = 0
                    End If
                    CmbVoVViews.BringToFront()
                    CmbVoVViews.Visible = True
                End If

            End If
            If VDMView.ReturnView.View.TransposeDetail Then
                CmbTransposedDetails.Visible = True
            Else
                CmbTransposedDetails.Visible = False
            End If
            If VDMView.ReturnView.MultiQuery Then
                CmbMultiQuery.Visible = True
            Else
                CmbMultiQuery.Visible = False
            End If
            ' CmbGrids lists the name of every view in the grid's ViewCollection. When that
            ' collection is empty it lists only the main view, and either way the bar editor is
            ' set to the main view's name.
            CmbGrids.Items.Clear()

            For i = 0 To dvgReportResults.ViewCollection.Count - 1
                Dim j As Integer = CmbGrids.Items.Add(dvgReportResults.ViewCollection(i).Name)
            Next
            If dvgReportResults.ViewCollection.Count = 0 Then
                Dim j As Integer = CmbGrids.Items.Add(dvgReportResults.MainView.Name)
            End If
            BarEditItemCmbGrid.EditValue = dvgReportResults.MainView.Name
        ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
            VDMView.Usage.Summary += 1
            UpdateGridButtons()
            GridCategory.Visible = True
            RibbonControl1.SelectedPage = RbnPageGridOptions
            RbnPageGroupGrid.Visible = True
            RbnPageGridGrouping.Visible = True
            RbnPageGridColumns.Visible = True
            Me.btnSearch.Enabled = True
            If VDMView.ReturnView.IsVoV Then
                If VDMView.ReturnView.VoV.VoVOption = A.VoV_Contains_Same_Column And VDMView.ReturnView.VoV.VDMSourceTables.Count = 0 And Not VDMView.ReturnView.VoV.VoVSettings.UnionAll Then
                    If CmbVoVViews.SelectedIndex = -1 Then
                        CmbVoVViews.SelectedIndex = 0
                    End If
                    CmbVoVViews.BringToFront()
                    CmbVoVViews.Visible = True
                End If
            End If

            If VDMView.ReturnView.View.TransposeSummary Then
                CmbTransposedSummary.Visible = True
            Else
                CmbTransposedSummary.Visible = False
            End If
            If VDMView.ReturnView.MultiQuery Then
                CmbMultiQuery.Visible = True
            Else
                CmbMultiQuery.Visible = False
            End If

            CmbGrids.Items.Clear()

            For i = 0 To dvgSummary.ViewCollection.Count - 1
                CmbGrids.Items.Add(dvgSummary.ViewCollection(i).Name)
            Next
            If dvgSummary.ViewCollection.Count = 0 Then
                Dim j As Integer = CmbGrids.Items.Add(dvgSummary.MainView.Name)
            End If
            BarEditItemCmbGrid.EditValue = dvgSummary.MainView.Name

        ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
            VDMView.Usage.PivotGrid += 1
            UpdateGridButtons()
            GridCategory.Visible = True
            RbnPageGroupGrid.Visible = False
            RbnPageGridGrouping.Visible = False
            RbnPageGridColumns.Visible = False
            CmbGrids.Items.Clear()
            Me.btnSearch.Enabled = True
        ElseIf NavigationFrameMain.SelectedPage Is NavPageNotes Then
            ' The notes category is shown after UpdateGridButtons has hidden it, then its ribbon
            ' page is selected.
            VDMView.Usage.Notes += 1
            UpdateGridButtons()
            RbnPageCatNotes.Visible = True
            Me.btnSearch.Enabled = True
            RibbonControl1.SelectedPage = RbnPageNotes
        ElseIf NavigationFrameMain.SelectedPage Is NavPageTotals Then
            Me.btnSearch.Enabled = True
            UpdateGridButtons()
        ElseIf NavigationFrameMain.SelectedPage Is NavPageAdvQuery Then
            ' The home page is selected and then replaced by the advanced query options page, so
            ' that page is the one left showing.
            VDMView.Usage.AdvQuery += 1
            iSave.Enabled = True
            iSaveAs.Enabled = True
            If VDMView.QueryData.BindingTable.Rows.Count > 0 And Not VDMView.ReturnView.IsVoV And Not VDMView.ReturnView.MultiQuery Then
                iSaveWithData.Enabled = True
            Else
                iSaveWithData.Enabled = False
            End If
            iOpen.Hint = "Open View (CTRL+O)"
            iSave.Hint = "Save View (CTRL+S)"
            iSaveAs.Hint = "Save View As (CTRL+H)"
            ResetToolStripMenuItem.Hint = "Reset View (CTRL+T)" & VDMView.LabelView
            btnSearch.Caption = "Execute Query"
            Me.btnSearch.Enabled = True
            RibbonControl1.SelectedPage = homeRibbonPage
            categoryCharting.Visible = False
            GridCategory.Visible = False
            rbnPageAdvQueryOptions.Visible = True
            RibbonControl1.SelectedPage = rbnPageAdvQueryOptions
        ElseIf NavigationFrameMain.SelectedPage Is NavPageAddOns Then
            UpdateGridButtons()
            Me.btnSearch.Enabled = True
        ElseIf NavigationFrameMain.SelectedPage Is NavPageViewParameters Then
            Me.btnSearch.Enabled = True
            Dim View As ViewInfo = VDMView.ReturnView.ReturnView()
            ' The list is refilled only when its count differs from the parameter count. For each
            ' position i, the inner loop finds the parameter with Order i+1 whose name, without "
            ' Parameter", is not yet listed. For example, "Region Parameter" with Order 1 and
            ' "Date Parameter" with Order 2 give "Region" then "Date". Existing items are kept,
            ' and a parameter whose Order matches no position is never added.
            If ViewParameterListbox.Items.Count <> View.Parameters.Count Then
                For i = 0 To View.Parameters.Count - 1
                    For j = 0 To View.Parameters.Count - 1
                        Dim VPar As ViewParameter = View.Parameters.Item(j)
                        If Not ViewParameterListbox.Items.Contains(VPar.Name.Replace(" Parameter", "")) AndAlso i + 1 = VPar.Order Then
                            Dim item As String = VPar.Name.Replace(" Parameter", "")
                            If VPar Is Nothing Then
                                VPar = New ViewParameter With {.Name = VPar.Name, .Order = i + 1}
                            End If
                            ViewParameterListbox.Items.Add(item)
                            Exit For
                        End If
                    Next
                Next
            End If

            For i = 0 To View.Parameters.Count - 1
                Dim VPar As ViewParameter = View.Parameters.Item(i)
                If VPar Is Nothing Then
                    VPar = New ViewParameter With {.Name = VPar.Name, .Order = i + 1}
                End If
            Next


            ' A stored page count of 0 is shown as 1 page.
            If View.NumberOfParameterPages = 0 Then
                txtNumberOfParameterPages.EditValue = 1
            Else
                txtNumberOfParameterPages.EditValue = View.NumberOfParameterPages
            End If

            UpdateGridButtons()

            ' The editor is built only when no parameter is selected yet. It picks the parameter
            ' whose stripped name equals the listbox selection; with no selection or no match, the
            ' scroll area stays empty.
            If ParameterGrid.SelectedObject Is Nothing Then
                ParameterScrollableControl.Controls.Clear()
                For i = 0 To View.Parameters.Count - 1
                    Dim VPar As ViewParameter = View.Parameters.Item(i)
                    If VPar.Name.Replace(" Parameter", "") = ViewParameterListbox.SelectedItem Then
                        ParameterGrid.SelectedObject = VPar
                        CreateParameterUI(VPar)
                        Exit For
                    End If
                Next
            End If
        Else

            Me.btnSearch.Enabled = True
            UpdateGridButtons()
        End If
    End Sub

    ''' <summary>
    ''' Restores the home-page defaults: save buttons enabled, view hints, home ribbon page, and the
    ''' grid, charting, advanced query and notes ribbon sections hidden. Callers that need any of
    ''' these re-enable them after calling. Save-with-data follows the same rows, not-collection and
    ''' not-multi-query rule as the page branches.
    ''' </summary>
    Private Sub UpdateGridButtons()

        iSave.Enabled = True
        iSaveAs.Enabled = True
        If VDMView.QueryData.BindingTable.Rows.Count > 0 And Not VDMView.ReturnView.IsVoV And Not VDMView.ReturnView.MultiQuery Then
            iSaveWithData.Enabled = True
        Else
            iSaveWithData.Enabled = False
        End If
        iOpen.Hint = "Open View (CTRL+O)"
        iSave.Hint = "Save View (CTRL+S)"
        iSaveAs.Hint = "Save View As (CTRL+H)"
        ResetToolStripMenuItem.Hint = "Reset View (CTRL+T)" & VDMView.LabelView
        btnSearch.Caption = "Execute Query"
        RibbonControl1.SelectedPage = homeRibbonPage
        categoryCharting.Visible = False
        GridCategory.Visible = False
        rbnPageAdvQueryOptions.Visible = False
        RbnPageCatNotes.Visible = False
    End Sub

End Class
End Namespace
