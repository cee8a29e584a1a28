' Rebuilds the parameter editor when a view parameter is picked from the list, resets navigation
' bar item fonts to a regular style at the current scale, and hides a fixed set of
' context-specific buttons and inputs. The selection handler looks up the current view's
' parameters, shows the first one whose name matches the chosen entry in the property grid, and
' creates its editor. Option Compare Text makes the string comparisons below case-insensitive.
Option Compare Text

Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraTreeList.Nodes

Partial Public Class VDMMain
    Inherits RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' While True, selection changes in ViewParameterListbox are ignored, so the parameter panel is
    ''' not cleared and rebuilt.
    ''' </summary>
    Private updatingBridgitParameterSettings As Boolean

    Friend WithEvents TxtLogDays As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblDays As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' Clears the library node selection and any existing parameter controls before building the
    ''' editor for the newly selected parameter.
    ''' </summary>
    Private Sub ViewParameterListbox_SelectedValueChanged(sender As Object, e As EventArgs) Handles ViewParameterListbox.SelectedValueChanged
        If Not updatingBridgitParameterSettings Then
            selectedParameterLibraryNode = Nothing
            ClearParameters()
            ParameterScrollableControl.Controls.Clear()
            ParameterScrollableControl.Update()

            Dim V As ViewInfo = GlobalVars.RunInfo.ReturnView()
            For i As Integer = 0 To V.Parameters.Count - 1
                Dim p As ViewParameter = V.Parameters(i)
                ' Question marks are stripped from the stored name, and the comparison ignores
                ' case, so "?StartDate" matches a list entry "startdate"; only the first match is
                ' used because of Exit For.
                If p.Name.Replace("?", "") = ViewParameterListbox.SelectedItem Then
                    p.Type = p.Type
                    ParameterGrid.SelectedObject = p
                    CreateParameter(p)
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub ResetNavBarItems()
        Try
            For i As Integer = 0 To NavBarControlMain.Items.Count - 1
                Dim NavItem As DevExpress.XtraNavBar.NavBarItem = NavBarControlMain.Items(i)
                If NavItem.Caption = "View Errors" Then
                    If GlobalVars.DTViewErrors.Rows.Count = 0 Then
                        NavItem.Appearance.FontSizeDelta = 0
                        ' FontSizeDelta is zeroed before the Regular font is built, so the new
                        ' font starts from the unscaled size, and the scale delta is then applied
                        ' once from heightscale.
                        NavItem.Appearance.Font = New System.Drawing.Font(NavItem.Appearance.Font, System.Drawing.FontStyle.Regular)
                        NavItem.Appearance.FontSizeDelta = GetFontSizeDelta(CDbl(GlobalVars.heightscale))
                    Else
                        NavItem.Appearance.FontSizeDelta = 0
                        NavItem.Appearance.Font = New System.Drawing.Font(NavItem.Appearance.Font, System.Drawing.FontStyle.Regular)
                        NavItem.Appearance.FontSizeDelta = GetFontSizeDelta(CDbl(GlobalVars.heightscale))
                    End If
                Else
                    NavItem.Appearance.FontSizeDelta = 0
                    NavItem.Appearance.Font = New System.Drawing.Font(NavItem.Appearance.Font, System.Drawing.FontStyle.Regular)
                    NavItem.Appearance.FontSizeDelta = GetFontSizeDelta(CDbl(GlobalVars.heightscale))
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets every listed control invisible, including the linking auto-arrange controls through
    ''' SetLinkingAutoArrangeVisible, and the log-days label and text box declared in this class.
    ''' </summary>
    Private Sub HideButtons()
        chkAdvFiltering.Visible = False
        btnApplyFilterGroup.Visible = False
        btnChartDesigner.Visible = False
        btnResetChart.Visible = False
        btnRefreshGauge.Visible = False
        chkUseAdvancedQuery.Visible = False
        BtnClearVoVLinks.Visible = False
        BtnRebuildVoV.Visible = False
        btnRefreshMap.Visible = False
        btnCheckEmailConfig.Visible = False
        btnAddItems.Visible = False
        DTPLogStartDate.Visible = False
        DTPLogEndDate.Visible = False
        LblLogsTo.Visible = False
        btnAddParameter.Visible = False
        btnRemoveParameter.Visible = False
        btnAddTable.Visible = False
        SetLinkingAutoArrangeVisible(False)
        btnResetTables.Visible = False
        BtnAddVoVView.Visible = False
        CmbVoVViews.Visible = False
        BtnRefreshLogs.Visible = False
        LblDays.Visible = False
        TxtLogDays.Visible = False
        BtnSendToPivotTab.Visible = False
        TxtNullValueText.Visible = False
        LblNullValueText.Visible = False
        BtnCreateGlobalOptions.Visible = False
        BtnCreateServiceOptions.Visible = False
        CmbTransposedDetails.Visible = False
        CmbTransposedSummary.Visible = False
        CmbMultiQuery.Visible = False
    End Sub
End Class
