' Event handlers for the main ribbon form. Choosing an entry in the VoV combo binds the matching
' Details or Summary table from myDataSet to the grids. It then rebuilds the SQL for the matching
' VoV job and reapplies the filters. Other handlers do four things: nudge the filter list's
' focused column, rebuild the statement when the filter checkbox loses focus, reopen a connection
' chosen in a dialog, and recolour alternating grid rows from two colour pickers. Option Compare
' Text makes the = string tests below case-insensitive, while EndsWith and Contains keep their own
' .NET comparison rules.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " Private Events "

    Private Sub chkFilterEnabled_CheckStateChanged(sender As Object, e As EventArgs) Handles chkFilterEnabled.CheckStateChanged

        ' Focus is set in two separate selection blocks, first column 0 and then column 5, so the
        ' focused column really changes even when column 5 was already focused. TLFilter must have
        ' at least six columns or Columns(5) fails.
        TLFilter.BeginSelection()
        TLFilter.FocusedColumn = TLFilter.Columns(0)
        TLFilter.EndSelection()

        TLFilter.BeginSelection()
        TLFilter.FocusedColumn = TLFilter.Columns(5)
        TLFilter.EndSelection()

    End Sub

    Private Sub chkFilterEnabled_Leave(sender As Object, e As EventArgs) Handles chkFilterEnabled.Leave
        ' The statement is rebuilt when the checkbox loses focus, not on every check change.
        SetAndCreateStatement()
    End Sub

    Private Sub CmbVoVViews_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbVoVViews.SelectedIndexChanged

        ' Nothing below runs for a union-all VoV, so selecting an entry then leaves the grids and
        ' SQL untouched.
        Dim currentView As ViewInfo = Controller.ReturnView()

        If currentView.VoVSettings.UnionAll = False Then

            Dim chosenview As String = ""
            Dim chosenview2 As String = ""

            ' Both grids are unbound and their columns cleared first, so the PopulateColumns calls
            ' further down rebuild columns from whichever tables get bound. A grid whose branch
            ' binds nothing stays empty.
            dvgSummary.DataSource = Nothing

            dvgReportResults.DataSource = Nothing

            CType(GridView1, ColumnView).Columns.Clear()
            CType(GridView2, ColumnView).Columns.Clear()

            ' Each combo entry is a view name, a line break and a suffix naming the kind of entry.
            ' The suffix picks the branch, and the name before it, with the suffix cut off, builds
            ' the table key.
            If CmbVoVViews.SelectedItem.ToString.EndsWith(Environment.NewLine & "VoV JOB") Then

                chosenview = CmbVoVViews.SelectedItem.ToString.Substring(0, CmbVoVViews.SelectedItem.ToString.Length - 8)
                chosenview2 = chosenview

                If chosenview.ToUpper.Contains("VOW") Then

                    ' GetExtension keeps the leading dot, so Substring(5) skips the dot and the
                    ' next four characters, and the rest must be an integer or CInt throws.
                    Dim viewVersion As Integer = CInt(Path.GetExtension(Controller.View.ViewName).Substring(5))
                    ' The table key is the file name without extension, with underscores turned
                    ' into spaces. For a name containing VOW the view version is appended, so
                    ' "Sales_VOW.x" with version 3 gives "Sales VOW 3". A " Details" or " Summary"
                    ' suffix is added later.
                    chosenview = Path.GetFileNameWithoutExtension(chosenview).Replace("_", " ") & " " & viewVersion

                Else

                    chosenview = Path.GetFileNameWithoutExtension(chosenview).Replace("_", " ")

                End If

                ' DataTableCollection returns Nothing for an unknown name, so a key that does not
                ' match leaves this grid empty.
                dvgReportResults.DataSource = myDataSet.Tables(chosenview & " Details")
                dvgReportResults.MainView.RefreshData()

                NavigationFrameMain.SelectedPage = NavPageDetails
                NavBarMain.SelectedItem = NavBarItemView

                NavBarControlGotFocus()
                lblSelectedPage.Text = " " & Strings.Language.VoVDetails

                nbiDetails.Caption = Strings.Language.ViewDetailsPages
                NavBarItemDetailProperties()
                nbiDetails.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)

                tssRowCount.Caption = "Rows: " & CType(dvgReportResults.MainView, ColumnView).DataRowCount

            ElseIf CmbVoVViews.SelectedItem.ToString.EndsWith(Environment.NewLine & "VoV JOB GROUPED") Then

                chosenview = CmbVoVViews.SelectedItem.ToString.Substring(0, CmbVoVViews.SelectedItem.ToString.Length - 18)
                chosenview2 = chosenview

                If chosenview.ToUpper.Contains("VOW") Then

                    Dim viewVersion As Integer = CInt(Path.GetExtension(Controller.View.ViewName).Substring(5))
                    chosenview = Path.GetFileNameWithoutExtension(chosenview).Replace("_", " ") & " " & viewVersion

                Else

                    chosenview = Path.GetFileNameWithoutExtension(chosenview).Replace("_", " ")

                End If

                ' The grouped entry binds both the details and summary grids, but unlike the other
                ' two branches it does not switch pages or refresh the view.
                dvgReportResults.DataSource = myDataSet.Tables(chosenview & " Details")

                dvgSummary.DataSource = myDataSet.Tables(chosenview & " Summary")

                nbiDetails.Caption = Strings.Language.ViewDetailsPages
                nbiSummary.Caption = Strings.Language.Summary

                tssRowCount.Caption = "Rows: " & CType(dvgReportResults.MainView, ColumnView).DataRowCount

            ElseIf CmbVoVViews.SelectedItem.ToString.EndsWith(Environment.NewLine & "SUMMARY") Then

                chosenview = CmbVoVViews.SelectedItem.ToString.Substring(0, CmbVoVViews.SelectedItem.ToString.Length - 8)
                chosenview2 = chosenview

                If chosenview.ToUpper.Contains("VOW") Then

                    Dim viewVersion As Integer = CInt(Path.GetExtension(Controller.View.ViewName).Substring(5))
                    chosenview = Path.GetFileNameWithoutExtension(chosenview).Replace("_", " ") & " " & viewVersion

                Else

                    chosenview = Path.GetFileNameWithoutExtension(chosenview).Replace("_", " ")

                End If

                ' A summary entry binds only the summary grid. The details grid stays unbound
                ' after the clearing above.
                dvgSummary.DataSource = myDataSet.Tables(chosenview & " Summary")
                dvgSummary.MainView.RefreshData()

                NavigationFrameMain.SelectedPage = NavPageSummary

                NavBarControlGotFocus()
                lblSelectedPage.Text = " " & Strings.Language.VoVSummary

                nbiSummary.Caption = Strings.Language.Summary
                NavBarItemDetailProperties()
                ' The bold font is derived from nbiDetails' font, not nbiSummary's own.
                nbiSummary.Appearance.Font = New Font(nbiDetails.Appearance.Font, FontStyle.Bold)

                tssRowCount.Caption = "Rows: " & CType(dvgSummary.MainView, ColumnView).DataRowCount

            End If

            CmbVoVViews.BringToFront()
            CmbVoVViews.Visible = True

            CType(dvgReportResults.MainView, ColumnView).PopulateColumns()
            CType(dvgSummary.MainView, ColumnView).PopulateColumns()
            CType(dvgSumDetail.MainView, ColumnView).PopulateColumns()

            ' An empty chosenview means no suffix matched. In that case the first VoV job, if any,
            ' has its SQL rebuilt.
            If chosenview = "" Then

                If Controller.VoV.VoVJobs.Count > 0 Then

                    ViewMaintenance.SetSQLStatementNewDesign(Controller.VoV.VoVJobs(0), True)

                End If

            Else

                ' Every job whose file name matches, compared case-insensitively under Option
                ' Compare Text, has its SQL rebuilt. The comparison uses chosenview2, the name
                ' before spaces and the version were applied.
                For i = 0 To Controller.VoV.VoVJobs.Count - 1

                    If Path.GetFileNameWithoutExtension(chosenview2) = Path.GetFileNameWithoutExtension(Controller.VoV.VoVJobs(i).ViewName) Then

                        ViewMaintenance.SetSQLStatementNewDesign(Controller.VoV.VoVJobs(i), True)

                    End If

                Next

            End If

            ' Filters are applied only after the SQL for the chosen job is rebuilt.
            FilterMaintenance.ApplyFilters(Controller.View)

            ' Switching views discards any advanced query text and turns the advanced query option
            ' off.
            txtSQLAdvancedDetails.Text = ""
            chkUseAdvancedQuery.Checked = False

         End If

    End Sub

    Private Sub BtnEditExistingConnection_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnEditExistingConnection.ItemClick

        Dim FrmConnection As New OpenConnection

        ' The dialog result is not checked. Only the Connection string decides whether anything
        ' happens, and it is read before the form is disposed.
        Dim Result As DialogResult = FrmConnection.ShowDialog()

        Dim Connection As String = FrmConnection.Connection

        FrmConnection.Dispose()

        ' An empty string means no connection was chosen, so nothing is altered.
        If Connection <> "" Then

            Try

                Dim DBC As DatabaseConnection = MySession.ReturnDBConnection(Connection)

                AlterConnection(DBC, Connection, True)

            Catch ex As Exception

                ' The error report names the failed connection string and passes the currently
                ' selected session connection along with code 50888.
                ShowError(MainAppName, "", Strings.Language.UnableToAlterConnection & Connection & ": " & ex.Message, False, Strings.Language.AlterConnection, "Connection", 50888, MySession.ReturnConnection(MySession.SelectedConnection))

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Despite its name, this runs when the even-row colour picker changes. It restyles only the
    ''' grid on the page currently shown.
    ''' </summary>
    Private Sub NavPageDetails_LostFocus(sender As Object, e As EventArgs) Handles CpEvenRows.EditValueChanged

        ' Any exception, such as an EditValue that is not a usable colour, is swallowed, so the
        ' picker change simply has no effect.
        Try

        If NavigationFrameMain.SelectedPage Is NavPageDetails Then

            ' Cast the GridView
            Dim view As GridView = CType(dvgReportResults.MainView, GridView)

            ' With alternate colours off, both row appearances are disabled and the picked colours
            ' are ignored.
            If ChkAlternateRowColors.Checked = True Then

                    view.OptionsView.EnableAppearanceEvenRow = True
                    view.OptionsView.EnableAppearanceOddRow = True

                    view.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    view.Appearance.OddRow.BackColor = CpOddRows.EditValue

            Else

                view.OptionsView.EnableAppearanceEvenRow = False
                view.OptionsView.EnableAppearanceOddRow = False

            End If

        ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Cast the GridView
                Dim view As GridView = CType(dvgSummary.MainView, GridView)

                If ChkAlternateRowColors.Checked = True Then

                    view.OptionsView.EnableAppearanceEvenRow = True
                    view.OptionsView.EnableAppearanceOddRow = True

                    view.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    view.Appearance.OddRow.BackColor = CpOddRows.EditValue

                Else

                    view.OptionsView.EnableAppearanceEvenRow = False
                    view.OptionsView.EnableAppearanceOddRow = False

                End If

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The odd-row picker's counterpart to the handler above, with the same per-page logic. Both
    ''' pickers' current values are applied each time, whichever one changed.
    ''' </summary>
    Private Sub NavPageDetails_LostFocus_1(sender As Object, e As EventArgs) Handles CpOddRows.EditValueChanged

        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Cast the GridView
                Dim view As GridView = CType(dvgReportResults.MainView, GridView)

                If ChkAlternateRowColors.Checked = True Then

                    view.OptionsView.EnableAppearanceEvenRow = True
                    view.OptionsView.EnableAppearanceOddRow = True

                    view.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    view.Appearance.OddRow.BackColor = CpOddRows.EditValue

                Else

                    view.OptionsView.EnableAppearanceEvenRow = False
                    view.OptionsView.EnableAppearanceOddRow = False

                End If

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                Dim view As GridView = CType(dvgSummary.MainView, GridView)

                If ChkAlternateRowColors.Checked = True Then

                    view.OptionsView.EnableAppearanceEvenRow = True
                    view.OptionsView.EnableAppearanceOddRow = True

                    view.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    view.Appearance.OddRow.BackColor = CpOddRows.EditValue

                Else

                    view.OptionsView.EnableAppearanceEvenRow = False
                    view.OptionsView.EnableAppearanceOddRow = False

                End If

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub VDMMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Shown fires after the form is first displayed, which is when MySession.MainLoading is
        ' cleared.
        MySession.MainLoading = False
    End Sub

#End Region

End Class
End Namespace
