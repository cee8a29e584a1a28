' Handles ribbon commands on the main form that restyle a column of the details grid, the summary
' grid or the pivot grid. It also renames the active grid view and adds a chosen view file as a
' linked view. The formatting handlers only read PropName for grid columns and MyhitInfo for the
' pivot data field. Adding a view checks its version and database use, finds a name not already in
' gDesignViewCol.VoVJobs through GridViewNameExists, works out its path, then stores it and saves
' settings. Option Compare Text makes every = and <> string comparison here case-insensitive.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Utils
Imports DevExpress.XtraPivotGrid

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Pivot hit-test result; the pivot branches take their target field from CellInfo.DataField,
    ''' so it must describe a data cell when a pivot command runs.
    ''' </summary>
    Dim MyhitInfo As DevExpress.XtraPivotGrid.PivotGridHitInfo
    ''' <summary>
    ''' Field name of the details or summary column that the formatting commands change.
    ''' </summary>
    Dim PropName As String
    ''' <summary>
    ''' Receives the final name of each view added through BtnAddVoVView_Click.
    ''' </summary>
    Dim ColProperties As ArrayList
    Dim MainFormLoading As Boolean

    ''' <summary>
    ''' Turns the target column back into plain text by clearing the format type and format string
    ''' and left-aligning the cells. The grid branches also update the ribbon style images through
    ''' SetColumnStyles, but the pivot branch does not. Any exception, such as an unknown PropName,
    ''' is caught and dropped, so the column can stay unchanged or only partly changed.
    ''' </summary>
    Private Sub BtnText_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnText.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim DetailsView As DevExpress.XtraGrid.Views.Grid.GridView = CType(dvgReportResults.MainView, GridView)
                DetailsView.Columns(PropName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.None
                DetailsView.Columns(PropName).DisplayFormat.FormatString = Nothing
                DetailsView.Columns(PropName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                SetColumnStyles(My.Resources.TextAlignLeft, My.Resources.LeftJust)
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim SummaryView As GridView
                SummaryView = dvgSummary.MainView
                SummaryView.Columns(PropName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.None
                SummaryView.Columns(PropName).DisplayFormat.FormatString = Nothing
                SummaryView.Columns(PropName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                SetColumnStyles(My.Resources.TextAlignLeft, My.Resources.LeftJust)
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                ' On the pivot page the field comes from the last hit test, not from PropName.
                Dim fld As PivotGridField = MyhitInfo.CellInfo.DataField

                fld.CellFormat.FormatType = DevExpress.Utils.FormatType.None
                fld.CellFormat.FormatString = Nothing
                fld.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Near
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Centers the target column or pivot data field without touching its display format;
    ''' exceptions are dropped as in BtnText_ItemClick.
    ''' </summary>
    Private Sub BtnAlignCenter_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAlignCenter.ItemClick

        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim DetailsView As DevExpress.XtraGrid.Views.Grid.GridView = CType(dvgReportResults.MainView, GridView)
                DetailsView.Columns(PropName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center
                SetColumnStyles(My.Resources.TextAlign1, My.Resources.RightJust)
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim SummaryView As DevExpress.XtraGrid.Views.Grid.GridView
                SummaryView = dvgSummary.MainView
                SummaryView.Columns(PropName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center
                SetColumnStyles(My.Resources.TextAlign1, My.Resources.RightJust)
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                Dim fld As PivotGridField = MyhitInfo.CellInfo.DataField
                fld.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Center
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Does the same as BtnAlignCenter_ItemClick but with near alignment, and it also keeps the
    ''' existing display format.
    ''' </summary>
    Private Sub BtnAlignLeft_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAlignLeft.ItemClick

        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim DetailsView As DevExpress.XtraGrid.Views.Grid.GridView = CType(dvgReportResults.MainView, GridView)
                DetailsView.Columns(PropName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                SetColumnStyles(My.Resources.TextAlign1, My.Resources.LeftJust)
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim SummaryView As DevExpress.XtraGrid.Views.Grid.GridView
                SummaryView = dvgSummary.MainView
                SummaryView.Columns(PropName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                SetColumnStyles(My.Resources.TextAlign1, My.Resources.LeftJust)
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                Dim fld As PivotGridField = MyhitInfo.CellInfo.DataField
                fld.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Near
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Renames the current main view of the details or summary grid and keeps the CmbGrids list and
    ''' the ribbon combo in step. Nothing is renamed when the combo shows the View or PivotTableView
    ''' entries, when the dialog is canceled or left empty, or on the pivot page. Errors are shown
    ''' to the user, unlike in the formatting handlers.
    ''' </summary>
    Private Sub BtnRenameGrid_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnRenameGrid.ItemClick
        Try
            ' Under Option Compare Text, any casing of the two reserved entries blocks the rename.
            If CBool(BarEditItemCmbGrid.EditValue <> My.Resources.View And BarEditItemCmbGrid.EditValue <> My.Resources.PivotTableView) Then
                Dim NewPanelName As String = ""
                Dim InputDialog As New VDMInputBox
                InputDialog.InputQuestion = My.Resources.EnterNewName
                InputDialog.InputType = My.Resources.NoChoiceBox
                InputDialog.ShowDialog()
                NewPanelName = InputDialog.InputValue
                If Not InputDialog.Canceled Then
                    If InputDialog.InputValue <> "" Then
                        If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                            For ctr As Integer = 0 To dvgReportResults.ViewCollection.Count - 1
                                If dvgReportResults.ViewCollection.Item(ctr).Name = dvgReportResults.MainView.Name Then
                                    ' When the GridViewNameExists overload taking the grid and
                                    ' name returns True, the view count plus one is appended: with
                                    ' three views, 'Main' becomes 'Main4'.
                                    If CBool(GridViewNameExists(dvgReportResults, NewPanelName)) Then
                                        NewPanelName = NewPanelName & CStr(dvgReportResults.ViewCollection.Count + 1)
                                    End If
                                    ' The combo entry is found by the old MainView name, so this
                                    ' must run before the view is renamed below.
                                    For i = 0 To CmbGrids.Items.Count - 1
                                        If CmbGrids.Items(i).ToString = dvgReportResults.MainView.Name Then
                                            CmbGrids.Items(i) = NewPanelName
                                            BarEditItemCmbGrid.EditValue = CStr(NewPanelName)
                                            Exit For
                                        End If
                                    Next
                                    dvgReportResults.ViewCollection.Item(ctr).Name = NewPanelName
                                    dvgReportResults.MainView.Name = NewPanelName
                                    Exit For
                                End If
                            Next
                        ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                            For ctr As Integer = 0 To dvgSummary.ViewCollection.Count - 1
                                If dvgSummary.ViewCollection.Item(ctr).Name = dvgSummary.MainView.Name Then
                                    If CBool(GridViewNameExists(dvgSummary, NewPanelName)) Then
                                        NewPanelName = NewPanelName & CStr(dvgSummary.ViewCollection.Count + 1)
                                    End If
                                    For i = 0 To CmbGrids.Items.Count - 1
                                        If CmbGrids.Items(i).ToString = dvgSummary.MainView.Name Then
                                            CmbGrids.Items(i) = NewPanelName
                                            BarEditItemCmbGrid.EditValue = NewPanelName
                                            Exit For
                                        End If
                                    Next
                                    dvgSummary.ViewCollection.Item(ctr).Name = NewPanelName
                                    dvgSummary.MainView.Name = NewPanelName
                                    Exit For
                                End If
                            Next
                        ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                        End If
                    End If
                End If
            End If
            ' Runs whether or not anything was renamed.
            SaveSettingsFile()
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message, My.Resources.MessageCaption)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the candidate name is free and False when it is taken, and it checks only
    ''' gDesignViewCol.VoVJobs. With IntForm 0 it tests VI.ViewName as it is. Otherwise it tests the
    ''' name plus Slash plus IntForm and, when that name is free, writes it into VI.ViewName.
    ''' Callers try 0, 1, 2 and so on until True: if 'Sales' and 'Sales' Slash '1' both exist, the
    ''' call with 2 succeeds.
    ''' </summary>
    Private Function GridViewNameExists(ByVal VI As ViewInfo, ByVal IntForm As Integer) As Boolean
        GridViewNameExists = True
        If IntForm = 0 Then
            For CtrView As Integer = 0 To gDesignViewCol.VoVJobs.Count - 1
                If gDesignViewCol.VoVJobs(CtrView).ViewName = VI.ViewName Then
                    GridViewNameExists = False
                End If
            Next
            Return GridViewNameExists
        Else
            For CtrView As Integer = 0 To gDesignViewCol.VoVJobs.Count - 1
                If gDesignViewCol.VoVJobs(CtrView).ViewName = VI.ViewName & My.Resources.Slash & IntForm Then
                    GridViewNameExists = False
                End If
            Next
            If GridViewNameExists Then
                VI.ViewName = VI.ViewName & My.Resources.Slash & CStr(IntForm)
            End If
            Return GridViewNameExists
        End If
    End Function

    Private Sub BtnAddVoVView_Click(sender As Object, e As EventArgs) Handles BtnAddVoVView.Click
        Try
            Me.BtnClearVoVLinks.Visible = True
            Me.BtnRebuildVoV.Visible = True
            Me.BtnAddVoVView.Visible = True
            OpenFileDialog1.Filter = VDMViews.VewFilter & My.Resources.AllFiles
            OpenFileDialog1.InitialDirectory = gSettings.DefaultViewDirectory
            OpenFileDialog1.FileName = ""
            Dim ViewResult As DialogResult = Me.OpenFileDialog1.ShowDialog

            ' Canceling returns before anything changes, including MainFormLoading.
            If ViewResult = Windows.Forms.DialogResult.Cancel Then Exit Sub
            MainFormLoading = False
            Dim ViewVersion As Version = GetViewVersion(OpenFileDialog1.FileName)
            Dim MinimumVersion As New Version(7, 1, 0, 0)
            If ViewVersion < MinimumVersion Then
                Log(gDate, gCurrentJob.View.ViewName, My.Resources.ViewVersionTooOld, False, "", My.Resources.LogWarning, 6150, gConnections.ReturnConnection(gConnections.SelectedConnection))
                XtraMessageBox.Show(My.Resources.ViewVersionTooOld, My.Resources.MessageCaption)
            Else
                Dim NewView As ViewInfo = LoadApprovedView(OpenFileDialog1.FileName, False, False, Nothing)

                If Not NewView.EmbedExpressions AndAlso MultipleDatabase(NewView) AndAlso gSettings.MultipleDatabase Then
                    Log(gDate, gCurrentJob.View.ViewName, My.Resources.MultipleDatabaseView, False, "", My.Resources.LogWarning, 12354, gConnections.ReturnConnection(gConnections.SelectedConnection))
                    XtraMessageBox.Show(My.Resources.MultipleDatabaseView, My.Resources.MessageCaption)
                Else
                    ' RealName keeps the loaded name before the loop below can add a suffix.
                    If NewView.RealName = "" Then NewView.RealName = NewView.ViewName

                    Dim NameCtr As Integer = 0
                    While Not GridViewNameExists(NewView, NameCtr)
                        NameCtr += 1
                    End While
                    ' String.EndsWith ignores Option Compare Text, so the name is uppercased
                    ' before the test.
                    If NewView.ViewName.ToUpper.EndsWith(My.Resources.ViewFiles) Then
                        NewView.VoVViewSettings.ViewPath = NewView.ViewName
                    Else
                        ' Otherwise the path is everything before the last Slash, and a suffix
                        ' added by the loop sits right after that separator. A name with no Slash
                        ' gives -1, so Substring throws and the Catch logs it as 6151.
                        Dim LastSlash As Integer = NewView.ViewName.LastIndexOf(My.Resources.Slash)
                        NewView.VoVViewSettings.ViewPath = NewView.ViewName.Substring(0, LastSlash)
                    End If

                    NewView.VoVViewSettings.ViewName = NewView.ViewName
                    CreateVoVView(NewView)

                    gDesignViewCol.VoVOption = gDesignViewCol.VoVSettings.VoVOption
                    Dim i As Integer = ColProperties.Add(NewView.ViewName)
                    ' In XML mode the view goes to a file rather than into VoVJobs, so later
                    ' GridViewNameExists calls, which scan only VoVJobs, do not see it.
                    If gDesignViewCol.VoVSettings.VoVOption = My.Resources.XMLOption Then
                        CreateVoVXMLFile(NewView)
                    Else
                        NewView.VoVViewSettings.Type = My.Resources.DesignerView
                        gDesignViewCol.VoVJobs.Add(NewView)
                    End If
                    Me.PropertyGridView.SelectedObject = NewView.VoVViewSettings
                    DisplayFieldOptions()
                    SaveSettingsFile()
                End If
            End If
        Catch ex As Exception
            ' Restores the same buttons as at entry before logging the failure.
            Me.BtnClearVoVLinks.Visible = True
            Me.BtnRebuildVoV.Visible = True
            Me.BtnAddVoVView.Visible = True
            Log(gDate, gCurrentJob.View.ViewName, My.Resources.VoV & ex.Message, False, "", My.Resources.LogError, 6151, gConnections.ReturnConnection(gConnections.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as any report field's Table equals ElementLabel, compared
    ''' case-insensitively. No match, or a swallowed exception, falls through to the function's
    ''' default value False.
    ''' </summary>
    Private Function MultipleDatabase(VI As ViewInfo) As Boolean
        Try
            For ctr As Integer = 0 To VI.ReportFields.Count - 1
                If VI.ReportFields.Item(ctr).Table = My.Resources.ElementLabel Then
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try
    End Function

End Class
End Namespace
