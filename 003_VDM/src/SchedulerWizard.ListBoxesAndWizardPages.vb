' Drives the parameter-prompt part of the scheduling wizard: it builds the prompt pages, checks
' the first page before the user moves on, and supplies event handlers for the controls placed on
' those pages. The list handlers find their controls by name through the sender's parent, so a
' button, a grid named "ValueList" and a list box named "SelectedList" must share one container.
' They copy first-column grid values into the list box and skip duplicates. File and folder
' buttons fill a sibling memo edit whose name is the button name without "Btn". Pages are tracked
' in the shared PageInfo list, and sizes come from the shared widthscale and heightscale factors.
' Option Compare Text makes the = and <> string comparisons in this file case-insensitive.
Option Compare Text

Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Localization
Imports DevExpress.XtraEditors.Mask
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraRichEdit.Fields
Imports DevExpress.XtraTreeList.Columns
Imports Microsoft.Identity.Client
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Paints a double left-pointing chevron ("&lt;&lt;") on the remove-all button. It draws two V
    ''' shapes on a grid about 24 units square, with tips at x=10 and x=4, scaled by widthscale and
    ''' heightscale so the glyph grows with the form.
    ''' </summary>
    Private Sub RemoveAllButtonPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        ' The pen width follows the vertical scale, so a heightscale of 1.5 gives a 3-pixel
        ' stroke. The pen is created on every paint and disposed at the end.
        Dim pn As Pen = New Pen(Brushes.Black, 2 * heightscale)


        ' Antialiasing keeps the diagonal strokes from looking jagged at small sizes.
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

        e.Graphics.DrawLine(pn, New Point(10 * widthscale, 12 * heightscale), New Point(20 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(pn, New Point(10 * widthscale, 12 * heightscale), New Point(20 * widthscale, 20 * heightscale))
        e.Graphics.DrawLine(pn, New Point(4 * widthscale, 12 * heightscale), New Point(14 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(pn, New Point(4 * widthscale, 12 * heightscale), New Point(14 * widthscale, 20 * heightscale))
        pn.Dispose()

    End Sub
    ''' <summary>
    ''' Turns a stored value such as "(A,B)" into list entries. It strips the parentheses and the
    ''' object identifier, then splits on commas. If A has the description "Alpha", the entries are
    ''' "A  -  Alpha" and "B". Empty pieces are skipped, and any error is shown and leaves the list
    ''' as filled so far.
    ''' </summary>
    Private Sub AddCurrentValuesToSelectedList(ByVal cSelectedList As DevExpress.XtraEditors.ListBoxControl, ByVal ViewParam As ViewParameter, ByVal Value As String)
        Try

            Value = Value.Replace("(", "")
            Value = Value.Replace(")", "")
            If ViewParam.ObjectIdentifier <> "" Then
                ' Replace removes every occurrence of the identifier, not only a leading one, and
                ' it stays case-sensitive whatever Option Compare says.
                Value = Value.Replace(ViewParam.ObjectIdentifier, "")
            End If
            ' Only commas split the text, so spaces are kept. "(A, B)" yields "A" and " B", and "
            ' B" will not match a ValueList entry "B".
            Dim sParams() As String = Value.Split(",")

            For i As Integer = 0 To sParams.Count - 1
                If sParams(i) <> "" Then
                    Dim sDesc As String = ReturnDescription(ViewParam, sParams(i))
                    If sDesc = "" Then

                        cSelectedList.Items.Add(sParams(i))
                    Else

                        cSelectedList.Items.Add(sParams(i) + "  -  " + sDesc)
                    End If
                End If
            Next

        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Linear search that returns the Description of the first ValueList entry whose Value matches.
    ''' String values match case-insensitively because of Option Compare Text. It returns "" when
    ''' nothing matches, and AddCurrentValuesToSelectedList reads that as "no description".
    ''' </summary>
    Private Function ReturnDescription(ByVal ViewParam As ViewParameter, ByVal Value As String) As String
        For i As Integer = 0 To ViewParam.ValueList.Count - 1

            If ViewParam.ValueList(i).Value = Value Then
                Return ViewParam.ValueList(i).Description

            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Copies the first-column value of each selected grid row into the list box. It skips DBNull
    ''' cells and values already listed, then moves the selection to the row after the first
    ''' selected one, so repeated clicks walk down the grid. This body is the same as
    ''' AddListBoxItem.
    ''' </summary>
    Private Sub AddListBoxItemBound(ByVal sender As Object, ByVal e As EventArgs)
        Try


            Dim lstbox As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim grdQueryGrid = CType(DirectCast(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            Dim lRows() As Integer = grdQueryGrid.GetSelectedRows()
            ' With rows 3 and 5 selected, this gives 4, and row 4 becomes focused and selected
            ' after the copy. With nothing selected, indexing (0) throws, and the empty Catch
            ' leaves the list unchanged.
            Dim iCurSelectedRow = grdQueryGrid.GetSelectedRows()(0) + 1

            For i As Integer = 0 To lRows.Count - 1

                ' The selection does not change inside the loop, so GetSelectedRows()(i) is the
                ' same handle as lRows(i).
                If IsDBNull(grdQueryGrid.GetRowCellValue(grdQueryGrid.GetSelectedRows()(i), grdQueryGrid.Columns(0))) Then Continue For
                Dim value As String = grdQueryGrid.GetRowCellValue(grdQueryGrid.GetSelectedRows()(i), grdQueryGrid.Columns(0))

                If lstbox.Items.Contains(value) = False Then

                    lstbox.Items.Add(value)
                End If
            Next

            grdQueryGrid.ClearSelection()

            grdQueryGrid.FocusedRowHandle = iCurSelectedRow
            grdQueryGrid.SelectRow(iCurSelectedRow)
            ' Selecting the last list entry keeps the most recently added value highlighted.
            lstbox.SelectedIndex = lstbox.Items.Count - 1
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same steps as AddListBoxItemBound: it copies non-null first-column values of the selected
    ''' rows without duplicates, then selects the row after the first selected one.
    ''' </summary>
    Private Sub AddListBoxItem(ByVal sender As Object, ByVal e As EventArgs)
        Try


            Dim lstbox As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim grdQueryGrid = CType(DirectCast(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            Dim lRows() As Integer = grdQueryGrid.GetSelectedRows()
            Dim iCurSelectedRow = grdQueryGrid.GetSelectedRows()(0) + 1

            For i As Integer = 0 To lRows.Count - 1

                If IsDBNull(grdQueryGrid.GetRowCellValue(grdQueryGrid.GetSelectedRows()(i), grdQueryGrid.Columns(0))) Then Continue For
                Dim value As String = grdQueryGrid.GetRowCellValue(grdQueryGrid.GetSelectedRows()(i), grdQueryGrid.Columns(0))

                If lstbox.Items.Contains(value) = False Then

                    lstbox.Items.Add(value)
                End If
            Next

            grdQueryGrid.ClearSelection()

            grdQueryGrid.FocusedRowHandle = iCurSelectedRow
            grdQueryGrid.SelectRow(iCurSelectedRow)
            lstbox.SelectedIndex = lstbox.Items.Count - 1
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Adds every grid row to the list box. It selects all rows, keeps only non-negative handles
    ''' (negative handles are group rows in the DevExpress grid), reads column 0 of each underlying
    ''' DataRow, and finally clears the selection it made. This body is the same as
    ''' AddAllListBoxItemBound.
    ''' </summary>
    Private Sub AddAllListBoxItem(ByVal sender As Object, ByVal e As EventArgs)

        Try
            Dim lstbox As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim grdQueryGrid = CType(DirectCast(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            grdQueryGrid.SelectAll()

            Dim selectedDataRows As System.Collections.ArrayList = New System.Collections.ArrayList()
            For i As Integer = 0 To grdQueryGrid.SelectedRowsCount - 1

                If grdQueryGrid.GetSelectedRows()(i) < 0 Then

                Else

                    ' GetDataRow reads the bound DataTable or DataView. Its column 0 is the first
                    ' data column, which need not be the grid's first visible column used by the
                    ' single-add handlers.
                    selectedDataRows.Add(grdQueryGrid.GetDataRow(grdQueryGrid.GetSelectedRows()(i)))
                End If
            Next
            Try
                ' The Finally block pairs EndUpdate with this BeginUpdate even when adding an item
                ' throws.
                grdQueryGrid.BeginUpdate()

                For i As Integer = 0 To selectedDataRows.Count - 1

                    Dim tempDataRow As DataRow = selectedDataRows(i)

                    If lstbox.Items.Contains(tempDataRow.Item(0)) = False Then

                        lstbox.Items.Add(tempDataRow.Item(0))
                    End If
                Next
            Finally
                grdQueryGrid.EndUpdate()
            End Try
            ' Clearing undoes the SelectAll above, so the grid does not stay fully highlighted.
            grdQueryGrid.ClearSelection()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same steps as AddAllListBoxItem: it selects all rows, copies column 0 of each data row
    ''' without duplicates, and clears the selection.
    ''' </summary>
    Private Sub AddAllListBoxItemBound(ByVal sender As Object, ByVal e As EventArgs)

        Try
            Dim lstbox As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim grdQueryGrid = CType(DirectCast(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            grdQueryGrid.SelectAll()
            Dim selectedDataRows As System.Collections.ArrayList = New System.Collections.ArrayList()
            For i As Integer = 0 To grdQueryGrid.SelectedRowsCount - 1

                If grdQueryGrid.GetSelectedRows()(i) < 0 Then

                Else

                    selectedDataRows.Add(grdQueryGrid.GetDataRow(grdQueryGrid.GetSelectedRows()(i)))
                End If
            Next
            Try
                grdQueryGrid.BeginUpdate()

                For i As Integer = 0 To selectedDataRows.Count - 1

                    Dim tempDataRow As DataRow = selectedDataRows(i)

                    If lstbox.Items.Contains(tempDataRow.Item(0)) = False Then

                        lstbox.Items.Add(tempDataRow.Item(0))
                    End If
                Next
            Finally
                grdQueryGrid.EndUpdate()
            End Try
            grdQueryGrid.ClearSelection()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Adds the first-column value of the first selected row, without duplicates. If no row is
    ''' selected, First throws and the empty Catch makes the double-click do nothing.
    ''' </summary>
    Private Sub DynamicDoubleClickAddListBoxItem(ByVal sender As Object, ByVal e As EventArgs)
        Try


            Dim lstbox As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim grdQueryGrid = CType(DirectCast(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView, DevExpress.XtraGrid.Views.Base.ColumnView)


            Dim value As String = grdQueryGrid.GetRowCellValue(grdQueryGrid.GetSelectedRows().First, grdQueryGrid.Columns(0))
            If value Is Nothing Then

            Else
                If lstbox.Items.Contains(value) = False Then

                    lstbox.Items.Add(value)
                End If


            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Finds the report parameter that belongs to the clicked button and opens the dialog its
    ''' DialogType names. A parameter "?InputFile?" and a button "BtnInputFile" both reduce to
    ''' "InputFile", and the chosen path goes into the memo edit named "InputFile" in the same
    ''' container.
    ''' </summary>
    Private Sub BtnClick(ByVal sender As Object, ByVal e As EventArgs)


        Try

            For Each viewParam In Report.Parameters
                ' The "?" and "Btn" removal strips every occurrence, case-sensitively. The =
                ' comparison of the two results ignores case.
                If viewParam.Name.Replace("?", "") = CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "") Then

                    Dim dialogtype As String = viewParam.DialogType


                    If dialogtype = "Single" Then

                        Using Filedialog As New DevExpress.XtraEditors.XtraOpenFileDialog()
                            ' Clearing FileName first means a cancelled dialog leaves it "", and
                            ' the Exit For then keeps the memo's existing text.
                            Filedialog.FileName = ""
                            Filedialog.ShowDialog()

                            If Filedialog.FileName = "" Then
                                Exit For
                            End If

                            DirectCast(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), DevExpress.XtraEditors.MemoEdit).Text = Filedialog.FileName
                        End Using
                    ElseIf dialogtype = "Multi" Then
                        Using Filedialog As New DevExpress.XtraEditors.XtraOpenFileDialog()
                            Filedialog.FileName = ""
                            Filedialog.Multiselect = True

                            Filedialog.ShowDialog()
                            ' With Multiselect on, FileName holds the first chosen file and is ""
                            ' only when the dialog was cancelled.
                            If Filedialog.FileName = "" Then
                                Exit For
                            End If

                            ' Joins the chosen paths with "|", so two files give
                            ' "C:\a.txt|C:\b.txt" and one file gives just its path.
                            Dim FileNames As String = ""
                            For i As Integer = 0 To Filedialog.FileNames.Count - 1
                                If i = 0 Then
                                    FileNames = Filedialog.FileNames(i)
                                Else
                                    FileNames = FileNames + "|" + Filedialog.FileNames(i)
                                End If

                            Next
                            DirectCast(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), DevExpress.XtraEditors.MemoEdit).Text = FileNames
                        End Using
                    ElseIf dialogtype = "Directory" Then

                        Using FolderDialog As New FolderBrowserDialog()
                            ' SelectedPath starts empty, so it stays "" on cancel and the memo is
                            ' left unchanged.
                            FolderDialog.SelectedPath = ""
                            FolderDialog.ShowDialog()

                            If FolderDialog.SelectedPath = "" Then
                                Exit For
                            End If

                            DirectCast(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), DevExpress.XtraEditors.MemoEdit).Text = FolderDialog.SelectedPath
                        End Using
                    End If
                    ' Only the first matching parameter is handled. A DialogType other than the
                    ' three handled above opens no dialog.
                    Exit For
                End If
            Next

            ' The button sits beside the memo edit that it fills, so the memo's height is
            ' recalculated to fit the new text. This also runs when a dialog was cancelled and the
            ' text is unchanged.
            Dim Memo As DevExpress.XtraEditors.MemoEdit = DirectCast(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), DevExpress.XtraEditors.MemoEdit)
            Memo.Height = Memo.CalcAutoHeight()

        Catch ex As Exception

        End Try

    End Sub
    Private Sub RemoveListboxItem(ByVal sender As Object, ByVal e As EventArgs)
        ' The list box is found by name in the sender's parent, the same way the add handlers find
        ' it.
        Dim lstbox As DevExpress.XtraEditors.ListBoxControl = sender.parent.Controls("SelectedList")

        ' Loop backwards because you could 
        ' remove multiple items.
        For i As Integer = lstbox.SelectedItems.Count - 1 To 0 Step -1
            lstbox.Items.Remove(lstbox.SelectedItems(i))
        Next i
    End Sub
    ''' <summary>
    ''' Empties the SelectedList beside the sender in one step, whatever is selected.
    ''' </summary>
    Private Sub RemoveAllListboxItem(ByVal sender As Object, ByVal e As EventArgs)
        Dim lstbox As DevExpress.XtraEditors.ListBoxControl = sender.parent.Controls("SelectedList")
        lstbox.Items.Clear()
    End Sub
    ''' <summary>
    ''' Same steps as RemoveListboxItem. Items are removed by value, so each selected entry is taken
    ''' out by matching its content.
    ''' </summary>
    Private Sub DoubleClickRemoveListboxItem(ByVal sender As Object, ByVal e As EventArgs)
        Dim lstbox As DevExpress.XtraEditors.ListBoxControl = sender.parent.Controls("SelectedList")

        ' Loop backwards because you could 
        ' remove multiple items.
        For i As Integer = lstbox.SelectedItems.Count - 1 To 0 Step -1
            lstbox.Items.Remove(lstbox.SelectedItems(i))
        Next i

    End Sub
    ''' <summary>
    ''' Rebuilds the list in ascending Order, 1 through Count. For each position it takes the first
    ''' parameter whose Order equals that position. Orders 2,1,3 give [1,2,3], and orders 1,1,3 give
    ''' only two entries, because position 2 finds nothing. Values outside 1..Count and later
    ''' duplicates are dropped.
    ''' </summary>
    Private Function SortParameters(ByVal Parameters As List(Of ViewParameter)) As List(Of ViewParameter)
        Dim NewList As New List(Of ViewParameter)
        For i As Integer = 0 To Parameters.Count - 1
            For j As Integer = 0 To Parameters.Count - 1
                Dim Param As ViewParameter = Parameters(j)
                If Param.Order = i + 1 Then
                    Dim reset = Param.ResetOnSearch
                    NewList.Add(Param)
                    Exit For

                End If
            Next
        Next
        Return NewList

    End Function
    ''' <summary>
    ''' Matches by reference against the pages recorded in CreateWizardPages. An unknown page gets a
    ''' new WizardPageInfo that is not added to PageInfo, so changes to it are not kept.
    ''' </summary>
    Private Function GetWizardPageInfo(ByVal ParameterPage As DevExpress.XtraWizard.WizardPage) As WizardPageInfo
        For i As Integer = 0 To PageInfo.Count - 1
            Dim PageInf As WizardPageInfo = PageInfo(i)
            If PageInf.Page Is ParameterPage Then
                Return PageInf

            End If
        Next
        Return New WizardPageInfo

    End Function
    ''' <summary>
    ''' Returns the direct child named "ScrollControl" that CreateWizardPages adds to each prompt
    ''' page. Otherwise it returns a new control attached to no page, so anything added to it is not
    ''' shown.
    ''' </summary>
    Private Function GetScrollableControl(ByVal ParameterPage As DevExpress.XtraWizard.WizardPage) As DevExpress.XtraEditors.XtraScrollableControl
        For Each ctl As Control In ParameterPage.Controls
            If ctl.Name = "ScrollControl" Then
                Return CType(ctl, DevExpress.XtraEditors.XtraScrollableControl)
            End If
        Next
        Return New DevExpress.XtraEditors.XtraScrollableControl
    End Function
#Region " Fields, Properties "


#End Region

    ''' <summary>
    ''' Adds Report.NumberOfParameterPages prompt pages before the wizard's last page. Each page has
    ''' a skin-coloured strip on the left and a scrolling area that fills the rest, and each is
    ''' registered in PageInfo with no controls counted yet.
    ''' </summary>
    Private Sub CreateWizardPages()


        ' The flag is set before any page exists.
        ParametersCreated = True


        For i = 1 To Report.NumberOfParameterPages


            Dim newpage As New DevExpress.XtraWizard.WizardPage
            ' Names continue from "Page10", so the first prompt page is "Page10" and the third is
            ' "Page12".
            newpage.Name = "Page" + CStr(i + 9)

            ' Automatic scaling is off because sizes here are scaled by hand with widthscale.
            newpage.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            ' Each insert goes just before the current last page, so the prompt pages stay in
            ' creation order. From [X, Last], i=1 gives [X, P1, Last], and i=2 gives [X, P1, P2,
            ' Last].
            WizardControl1.Pages.Insert(WizardControl1.Pages.Count - 1, newpage)
            newpage.Text = "Prompt Page " + CStr(i)
            newpage.DescriptionText = "Please enter or select your parameter value(s)."

            Dim skin As DevExpress.Skins.SkinElement = DevExpress.Skins.RibbonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default)(DevExpress.Skins.RibbonSkins.SkinStatusBarBackground)
            Dim VisualPanel As New DevExpress.XtraEditors.PanelControl With {.Name = "VisualPanel", .Width = 70 * widthscale}

            Dim ApplicationPanel As New DevExpress.XtraEditors.XtraScrollableControl With {.Name = "ScrollControl", .Dock = DockStyle.Fill, .AutoScroll = True}
            ' The fill panel is added before the left-docked panel. WinForms docks earlier-added
            ' controls last, so the fill panel takes only the space the left strip leaves.
            newpage.Controls.Add(ApplicationPanel)
            newpage.Controls.Add(VisualPanel)

            VisualPanel.Dock = System.Windows.Forms.DockStyle.Left
            VisualPanel.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
            VisualPanel.LookAndFeel.UseDefaultLookAndFeel = False
            VisualPanel.LookAndFeel.UseWindowsXPTheme = False
            VisualPanel.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
            VisualPanel.BackColor = skin.Color.BackColor

            Dim wizInf = New WizardPageInfo With {.Page = newpage, .ControlsAdded = 0}
            PageInfo.Add(wizInf)
            newpage.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None

            ' Finish stays disabled on prompt pages. The user can only go forward or back, or
            ' cancel.
            newpage.AllowFinish = False
            newpage.AllowNext = True
            newpage.AllowBack = True
            newpage.AllowCancel = True


        Next


    End Sub
    ''' <summary>
    ''' Checks the first page only when moving forward from it: an execution name, a connection
    ''' profile, and at least one of the seven export options. A failed check cancels the page
    ''' change and shows a message. Moving back is never blocked.
    ''' </summary>
    Private Sub WizardControl1_SelectedPageChanging(sender As Object, e As DevExpress.XtraWizard.WizardPageChangingEventArgs) Handles WizardControl1.SelectedPageChanging


        If e.Direction = DevExpress.XtraWizard.Direction.Forward Then

            If e.PrevPage Is WelcomePage Then

                If TxtJobName.Text = "" Then

                    e.Cancel = True
                    DevExpress.XtraEditors.XtraMessageBox.Show("Please Provide an Execution name")
                    Exit Sub

                ElseIf CmbConnection.EditValue = "" Then

                    e.Cancel = True
                    DevExpress.XtraEditors.XtraMessageBox.Show("Please Provide a connection profile")
                    Exit Sub

                ElseIf ChkExportDetails.Checked = False AndAlso ChkExportSummary.Checked = False AndAlso ChkExportChart.Checked = False AndAlso ChkExportPivot.Checked = False AndAlso ChkExportFinishedReport.Checked = False AndAlso ChkInsights.Checked = False AndAlso ChkExportDataStorage.Checked = False Then

                    e.Cancel = True
                    DevExpress.XtraEditors.XtraMessageBox.Show("Please select an export method")
                    Exit Sub

                End If
            End If
        End If

    End Sub
    Private Sub BtnAddParameterSet_Click(sender As Object, e As EventArgs)

        ' The report view is loaded again from ASJob.View each time, and the new ParameterWizard
        ' receives it before InitializeWizard runs.
        Dim SelectedReport As ViewInfo = CustomView.LoadView(ASJob.View, False, True, Nothing)
        Dim NewWizard As New ParameterWizard()

        NewWizard.CurrentReport = SelectedReport
        NewWizard.InitializeWizard()

        ' The wizard is shown only when ClosedNoParameters is False. In every case it is disposed
        ' afterwards.
        If NewWizard.ClosedNoParameters = False Then
            NewWizard.ShowDialog()
        End If
        NewWizard.Dispose()

    End Sub

End Class
