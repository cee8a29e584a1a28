' Ribbon handlers that set the display format and horizontal alignment of one chosen column on
' whichever navigation page is showing: the Details grid, the Summary grid, or the pivot data
' field from the last pivot hit test. For the two grids, each change is also passed to
' RememberFormatting as a category and a code. Pivot changes are applied but not recorded. The
' format handlers depend on SelectedColumnName and PivotHitInfo being set before a button is
' clicked, and they swallow any exception, so a failed lookup leaves the display unchanged without
' a message. The file also renames the active grid view together with its entry in the grid combo
' box, and checks view names against the jobs held by GlobalVars.CurrentVoVBuilder, where Option
' Compare Text makes every string equality test ignore case.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPivotGrid

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Applies the MMddyyyy pattern with no separators, so month 3 and day 5 show as 0305 followed
    ''' by the four-digit year. The three branches repeat the same settings, one per page, so a
    ''' change to the pattern has to be made in all three.
    ''' </summary>
    Private Sub BtnDate6_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate6.ItemClick
        ' Any failure, such as a column name with no match or a pivot hit that carries no data
        ' field, lands in the empty Catch below, which leaves the display as it was and shows no
        ' message.
        Try

            ' Exactly one branch can run, chosen by comparing the page object currently selected
            ' in the frame. If some other page is showing, nothing changes and nothing is
            ' recorded.
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim View As GridView
                View = dvgReportResults.MainView
                ' SelectedColumnName must identify a column of the main view. With FormatType set
                ' to DateTime, the pattern on the next line is applied to the column's date values
                ' for display only, and the underlying values stay as they are.
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = "MMddyyyy"
                ' Far alignment puts the text at the right edge in a left-to-right layout. Every
                ' date and time button here uses it, so formatted values line up.
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                ' Records the choice as category Date with code D6. Only the grid branches make
                ' this call, so the pivot branch below changes the field without recording
                ' anything.
                RememberFormatting("Date", "D6")
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                Dim View As GridView
                View = dvgSummary.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = "MMddyyyy"
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                RememberFormatting("Date", "D6")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotField As PivotGridField
                ' The field comes from the last pivot hit test. If CellInfo or DataField is
                ' Nothing, for example because that hit was not on a data cell, the property
                ' access fails and the Catch hides it.
                PivotField = PivotHitInfo.CellInfo.DataField
                PivotField.CellFormat.FormatType = FormatType.DateTime
                PivotField.CellFormat.FormatString = "MMddyyyy"
                PivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the full date followed by a 12-hour time with seconds, using the same three page
    ''' branches as D6, and records the choice under Date with code D7.
    ''' </summary>
    Private Sub BtnDate7_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate7.ItemClick
        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim View As GridView
                View = dvgReportResults.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
                ' hh is the 12-hour clock, so 14:05:09 shows as 02:05:09 PM.
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                RememberFormatting("Date", "D7")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                Dim View As GridView
                View = dvgSummary.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                RememberFormatting("Date", "D7")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotField As PivotGridField
                PivotField = PivotHitInfo.CellInfo.DataField
                PivotField.CellFormat.FormatType = FormatType.DateTime
                PivotField.CellFormat.FormatString = "MM/dd/yyyy hh:mm:ss tt"
                PivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Formats the column as a time only. HH is the 24-hour clock, so 14:05 shows as 14:05 and
    ''' 09:30 as 09:30. The date part and the seconds are hidden from the display but kept in the
    ''' value. The choice is recorded as Time with code T1.
    ''' </summary>
    Private Sub BtnTime1_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnTime1.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim View As GridView
                View = dvgReportResults.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = "HH:mm"
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                RememberFormatting("Time", "T1")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                Dim View As GridView
                View = dvgSummary.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = "HH:mm"
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                RememberFormatting("Time", "T1")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotField As PivotGridField
                PivotField = PivotHitInfo.CellInfo.DataField
                PivotField.CellFormat.FormatType = FormatType.DateTime
                PivotField.CellFormat.FormatString = "HH:mm"
                PivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Gives a 12-hour time without seconds and records it as Time with code T2. It differs from T1
    ''' only in the clock and the AM/PM marker.
    ''' </summary>
    Private Sub BtnTime2_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnTime2.ItemClick
        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim View As GridView
                View = dvgReportResults.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
                ' With hh plus tt, 14:05 shows as 02:05 PM.
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = "hh:mm tt"
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                RememberFormatting("Time", "T2")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                Dim View As GridView
                View = dvgSummary.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = "hh:mm tt"
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                RememberFormatting("Time", "T2")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotField As PivotGridField
                PivotField = PivotHitInfo.CellInfo.DataField
                PivotField.CellFormat.FormatType = FormatType.DateTime
                PivotField.CellFormat.FormatString = "hh:mm tt"
                PivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The 12-hour time with seconds, recorded as Time with code T3. The pivot branch sets the same
    ''' pattern on the hit data field.
    ''' </summary>
    Private Sub BtnTime3_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnTime3.ItemClick
        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim View As GridView
                View = dvgReportResults.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
                ' This is the same as T2 with seconds added, so 14:05:09 shows as 02:05:09 PM.
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = "hh:mm:ss tt"
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                RememberFormatting("Time", "T3")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                Dim View As GridView
                View = dvgSummary.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.DateTime
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = "hh:mm:ss tt"
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                RememberFormatting("Time", "T3")


            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotField As PivotGridField
                PivotField = PivotHitInfo.CellInfo.DataField
                PivotField.CellFormat.FormatType = FormatType.DateTime
                PivotField.CellFormat.FormatString = "hh:mm:ss tt"
                PivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears both the format type and the pattern, so the column shows its raw values with the
    ''' grid's default formatting. Alignment goes back to Default rather than to a fixed side. The
    ''' choice is recorded as None with code None.
    ''' </summary>
    Private Sub BtnNone_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnNone.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim View As GridView
                View = dvgReportResults.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.None
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = Nothing
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Default
                RememberFormatting("None", "None")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                Dim View As GridView = dvgSummary.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.None
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = Nothing
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Default
                RememberFormatting("None", "None")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                ' The pivot data field is reset the same way, with no record kept.
                Dim PivotField As PivotGridField = PivotHitInfo.CellInfo.DataField
                PivotField.CellFormat.FormatType = FormatType.None
                PivotField.CellFormat.FormatString = Nothing
                PivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Default

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Does the same format reset as BtnNone, but pins alignment to Near, which is left in a
    ''' left-to-right layout. The choice is recorded as Text with code TX, so the two buttons differ
    ''' only in alignment and in the recorded code.
    ''' </summary>
    Private Sub BtnText_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnText.ItemClick
        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim View As GridView
                View = dvgReportResults.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.None
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = Nothing
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                RememberFormatting("Text", "TX")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                Dim View As GridView
                View = dvgSummary.MainView
                View.Columns(SelectedColumnName).DisplayFormat.FormatType = FormatType.None
                View.Columns(SelectedColumnName).DisplayFormat.FormatString = Nothing
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                RememberFormatting("Text", "TX")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotField As PivotGridField = PivotHitInfo.CellInfo.DataField
                PivotField.CellFormat.FormatType = FormatType.None
                PivotField.CellFormat.FormatString = Nothing
                PivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Near

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Changes only the alignment to centered. Any format type and pattern already on the column
    ''' stay in place. On the grid pages the choice is recorded as Align with code M.
    ''' </summary>
    Private Sub BtnAlignCenter_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAlignCenter.ItemClick
        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim View As GridView
                View = dvgReportResults.MainView
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center
                RememberFormatting("Align", "M")
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim View As GridView
                View = dvgSummary.MainView
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center
                RememberFormatting("Align", "M")
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotField As PivotGridField
                PivotField = PivotHitInfo.CellInfo.DataField
                PivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Center
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Changes only the alignment to Near and leaves the existing format untouched. The choice is
    ''' recorded as Align with code L. The pivot branch aligns the hit data field the same way.
    ''' </summary>
    Private Sub BtnAlignLeft_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAlignLeft.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim View As GridView
                View = dvgReportResults.MainView
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                RememberFormatting("Align", "L")
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim View As GridView
                View = dvgSummary.MainView
                View.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Near
                RememberFormatting("Align", "L")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotField As PivotGridField
                PivotField = PivotHitInfo.CellInfo.DataField
                PivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Near
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Renames the active view of the Details or Summary grid to a name the user types, and keeps
    ''' the grid combo box in step with it. On the pivot page the dialog still appears, but no name
    ''' changes.
    ''' </summary>
    Private Sub BtnRenameGrid_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnRenameGrid.ItemClick
        ' Allow the user to change the name only if the unrestricted permission is selected
        Try


            ' When this check returns False, no dialog is shown and nothing is renamed, but
            ' ChangesMade at the end still runs.
            If CanRenameSelectedGrid() Then
                Dim NewName As String = ""
                ' The Using block disposes the dialog once its values have been read.
                Using Dlg As New VDMInputBox
                Dlg.InputQuestion = "Please enter a new name for the grid."
                Dlg.InputType = "Change Grid Name"
                ' ShowDialog is modal, so InputValue and Canceled hold their final values when
                ' they are read on the following lines.
                Dlg.ShowDialog()
                NewName = Dlg.InputValue
                ' Both Cancel and an empty entry leave every name unchanged.
                If Dlg.Canceled = False Then
                    If Dlg.InputValue <> "" Then
                        If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                            ' Looks for the index of the collection entry whose Name equals the
                            ' main view's Name. Under Option Compare Text the match ignores case,
                            ' and Exit For means only the first match is renamed.
                            For i As Integer = 0 To dvgReportResults.ViewCollection.Count - 1
                                ' find view in Details grid
                                If dvgReportResults.ViewCollection(i).Name = dvgReportResults.MainView.Name Then
                                    ' Name found
                                    ' Check if name has been duplicated
                                    If CheckIfViewExists(dvgReportResults, NewName) = True Then
                                        ' When the typed name is already taken, the view count
                                        ' plus one is appended to it as text. For example, Sales
                                        ' with three views in the collection becomes Sales4.
                                        NewName &= dvgReportResults.ViewCollection.Count + 1
                                    End If
                                    'rename the view also in the grid combo box
                                    For j As Integer = 0 To CmbGrids.Items.Count - 1
                                        ' The combo entry is found by the main view's old name, so
                                        ' this loop has to run before the view is renamed below.
                                        ' If no entry matches, neither the combo box nor
                                        ' BarEditItemCmbGrid changes.
                                        If CmbGrids.Items(j).ToString = dvgReportResults.MainView.Name Then
                                            CmbGrids.Items(j) = NewName
                                            ' Setting EditValue makes the ribbon's combo editor
                                            ' show the renamed entry, so the editor and the list
                                            ' agree.
                                            BarEditItemCmbGrid.EditValue = NewName
                                            Exit For
                                        End If
                                    Next

                                    ' Both the collection entry and MainView are given the new
                                    ' name, so later lookups by name, including the combo match
                                    ' above, find the renamed view.
                                    dvgReportResults.ViewCollection.Item(i).Name = NewName
                                    dvgReportResults.MainView.Name = NewName
                                    Exit For
                                End If
                            Next

                        ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                            ' Runs the same steps as the Details branch against dvgSummary: find
                            ' the main view's entry, add a suffix to a taken name, update the
                            ' combo entry, then rename the view.
                            For i As Integer = 0 To dvgSummary.ViewCollection.Count - 1
                                ' find view in Summary grid
                                If dvgSummary.ViewCollection(i).Name = dvgSummary.MainView.Name Then
                                    ' Name found
                                    ' Check if name has been duplicated
                                    If CheckIfViewExists(dvgSummary, NewName) = True Then
                                        NewName &= dvgSummary.ViewCollection.Count + 1
                                    End If

                                    'rename view also in combo box
                                    For j As Integer = 0 To CmbGrids.Items.Count - 1
                                        If CmbGrids.Items(j).ToString = dvgSummary.MainView.Name Then
                                            CmbGrids.Items(j) = NewName
                                            BarEditItemCmbGrid.EditValue = NewName
                                            Exit For
                                        End If
                                    Next

                                    dvgSummary.ViewCollection.Item(i).Name = NewName
                                    dvgSummary.MainView.Name = NewName
                                    Exit For
                                End If
                            Next
                        ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                            'Pivot no change needed


                        End If


                    End If
                End If
                End Using

            End If
            ' This runs whether or not a rename happened, including after Cancel or when the
            ' rename check fails.
            GlobalVars.ChangesMade()
        Catch ex As Exception
            ' Unlike the format handlers, this handler reports a failure to the user with the
            ' exception text.
            XtraMessageBox.Show("Error renaming the grid. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the candidate name is free among GlobalVars.CurrentVoVBuilder.VoVJobs and
    ''' False when any job already uses it. A Counter of 0 tests View.ViewName as it stands. Any
    ''' other Counter tests ViewName_Counter, and if that name is free, writes it back into
    ''' View.ViewName, so the call changes its argument.
    ''' </summary>
    Private Function CheckIfViewExists(View As ViewInfo, Counter As Integer) As Boolean
        Dim Ok As Boolean = True
        If Counter = 0 Then
            ' Every job is scanned with no early exit. A single match is enough to make the result
            ' False, and an empty job list gives True.
            For i As Integer = 0 To GlobalVars.CurrentVoVBuilder.VoVJobs.Count - 1
                ' Option Compare Text makes this comparison ignore case, so SALES and Sales count
                ' as the same name.
                If GlobalVars.CurrentVoVBuilder.VoVJobs(i).ViewName = View.ViewName Then
                    Ok = False
                End If
            Next

            Return Ok
        Else
            For i As Integer = 0 To GlobalVars.CurrentVoVBuilder.VoVJobs.Count - 1
                ' With a ViewName of Sales and a Counter of 2, the candidate tested here is
                ' Sales_2.
                If GlobalVars.CurrentVoVBuilder.VoVJobs(i).ViewName = View.ViewName & "_" & Counter Then
                    Ok = False
                End If
            Next
            If Ok Then
                ' After a True result, View.ViewName holds the suffixed name, for example Sales_2.
                ' After a False result, the name is left as it was.
                View.ViewName = View.ViewName & "_" & Counter
            End If

            Return Ok
        End If
    End Function

End Class
