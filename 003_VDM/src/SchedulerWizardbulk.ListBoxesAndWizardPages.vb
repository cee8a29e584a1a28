' Builds the bulk scheduler wizard's parameter prompt pages and turns what the user enters there
' into Report parameter values. CreateWizardPages inserts the pages, each with a left strip and a
' fill area named ScrollControl, and records each page in PageInfo. Button and double-click
' handlers reach their sibling controls through sender.Parent by name: a grid named ValueList, a
' list box named SelectedList, or a memo edit named after the button. UpdateParameterValues later
' walks every page's scroll area and writes each control's contents into the matching parameter,
' so those named controls must already exist. Under Option Compare Text, the = comparisons and
' Select Case string matches in this file ignore case.
Option Compare Text

Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Parameters Code"

    ''' <summary>
    ''' Copies the first-column value of each selected grid row into SelectedList, skipping DBNull
    ''' values and values already listed. It then moves focus one row down so repeated clicks step
    ''' through the grid. The body is identical to AddListBoxItem.
    ''' </summary>
    Private Sub AddListBoxItemBound(sender As Object, e As EventArgs)
        Try
            Dim SelectedList As DevExpress.XtraEditors.ListBoxControl = CType(sender.Parent.Controls("SelectedList"), DevExpress.XtraEditors.ListBoxControl)

            Dim gridControl As DevExpress.XtraGrid.GridControl = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl)
            Dim view As DevExpress.XtraGrid.Views.Base.ColumnView = CType(gridControl.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)

            Dim rowHandleArray As Integer() = view.GetSelectedRows()
            ' This is the handle after the first entry of GetSelectedRows, not after the last one,
            ' so selecting handles 3 and 4 moves focus to handle 4. With no selection, indexing
            ' (0) throws and the empty Catch ends the handler before anything is added.
            Dim nextrowhandle As Integer = view.GetSelectedRows()(0) + 1

            For count = 0 To (rowHandleArray.Count - 1)
                ' The DBNull test has to come before the cast, because CType of DBNull to String
                ' throws.
                If IsDBNull(view.GetRowCellValue(view.GetSelectedRows()(count), view.Columns(0))) Then Continue For
                Dim item As String = CType(view.GetRowCellValue(view.GetSelectedRows()(count), view.Columns(0)), String)
                If item IsNot Nothing AndAlso Not SelectedList.Items.Contains(item) Then
                    SelectedList.Items.Add(item)
                End If
            Next

            ' Clearing first means only the next row stays selected after the move, ready for the
            ' next add.
            view.ClearSelection()
            view.FocusedRowHandle = nextrowhandle
            view.SelectRow(nextrowhandle)

            ' This selects the last list entry. That entry is the newly added value only when this
            ' click added something.
            SelectedList.SelectedIndex = SelectedList.Items.Count - 1
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as AddListBoxItemBound: add the selected first-column values without duplicates,
    ''' then advance focus by one row from the first selected handle. An empty selection ends in the
    ''' empty Catch.
    ''' </summary>
    Private Sub AddListBoxItem(sender As Object, e As EventArgs)
        Try
            Dim SelectedList As DevExpress.XtraEditors.ListBoxControl = CType(sender.Parent.Controls("SelectedList"), DevExpress.XtraEditors.ListBoxControl)

            Dim gridControl As DevExpress.XtraGrid.GridControl = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl)
            Dim view As DevExpress.XtraGrid.Views.Base.ColumnView = CType(gridControl.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)

            Dim rowHandleArray As Integer() = view.GetSelectedRows()
            Dim nextrowhandle As Integer = view.GetSelectedRows()(0) + 1

            For count = 0 To (rowHandleArray.Count - 1)
                If IsDBNull(view.GetRowCellValue(view.GetSelectedRows()(count), view.Columns(0))) Then Continue For
                Dim item As String = CType(view.GetRowCellValue(view.GetSelectedRows()(count), view.Columns(0)), String)
                If item IsNot Nothing AndAlso Not SelectedList.Items.Contains(item) Then
                    SelectedList.Items.Add(item)
                End If
            Next

            view.ClearSelection()
            view.FocusedRowHandle = nextrowhandle
            view.SelectRow(nextrowhandle)

            SelectedList.SelectedIndex = SelectedList.Items.Count - 1
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds the first column of every data row in the grid to SelectedList by selecting all rows
    ''' and reading their DataRow objects. It therefore reads column 0 of the underlying row, not
    ''' the view's first visible column.
    ''' </summary>
    Private Sub AddAllListBoxItem(sender As Object, e As EventArgs)
        Try
            Dim SelectedList As DevExpress.XtraEditors.ListBoxControl = CType(sender.Parent.Controls("SelectedList"), DevExpress.XtraEditors.ListBoxControl)

            Dim gridControl As DevExpress.XtraGrid.GridControl = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl)
            Dim view As DevExpress.XtraGrid.Views.Base.ColumnView = CType(gridControl.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            view.SelectAll()

            Dim selectedRows As New ArrayList

            For i As Integer = 0 To view.SelectedRowsCount - 1
                ' Negative handles are group rows in the grid, which have no DataRow, so they are
                ' skipped.
                If view.GetSelectedRows(i) >= 0 Then
                    ' GetDataRow yields a row only when the grid is bound to a DataTable or
                    ' DataView. Otherwise the cast or item access fails and the outer Catch stops
                    ' the add.
                    selectedRows.Add(view.GetDataRow(view.GetSelectedRows(i)))
                End If
            Next

            Try

                ' The Finally guarantees that EndUpdate matches this BeginUpdate, even if adding
                ' an item throws.
                view.BeginUpdate()

                For i As Integer = 0 To selectedRows.Count - 1
                    Dim dr As DataRow = CType(selectedRows(i), DataRow)
                    If Not SelectedList.Items.Contains(dr.Item(0)) Then
                        SelectedList.Items.Add(dr.Item(0))
                    End If
                Next

            Finally

                view.EndUpdate()

            End Try

            ' This removes the select-all so the grid does not stay fully highlighted.
            view.ClearSelection()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as AddAllListBoxItem, including the skipping of group rows and the DataRow-based
    ''' read of column 0.
    ''' </summary>
    Private Sub AddAllListBoxItemBound(sender As Object, e As EventArgs)
        Try
            Dim SelectedList As DevExpress.XtraEditors.ListBoxControl = CType(sender.Parent.Controls("SelectedList"), DevExpress.XtraEditors.ListBoxControl)

            Dim gridControl As DevExpress.XtraGrid.GridControl = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl)
            Dim view As DevExpress.XtraGrid.Views.Base.ColumnView = CType(gridControl.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            view.SelectAll()

            Dim selectedRows As New ArrayList

            For i As Integer = 0 To view.SelectedRowsCount - 1
                If view.GetSelectedRows(i) >= 0 Then
                    selectedRows.Add(view.GetDataRow(view.GetSelectedRows(i)))
                End If
            Next

            Try

                view.BeginUpdate()

                For i As Integer = 0 To selectedRows.Count - 1
                    Dim dr As DataRow = CType(selectedRows(i), DataRow)
                    If Not SelectedList.Items.Contains(dr.Item(0)) Then
                        SelectedList.Items.Add(dr.Item(0))
                    End If
                Next

            Finally

                view.EndUpdate()

            End Try

            view.ClearSelection()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds only the first selected row's first-column value, if it is not already listed. With no
    ''' selection, First throws; a DBNull value fails the cast. In both cases the empty Catch leaves
    ''' the list unchanged.
    ''' </summary>
    Private Sub DynamicDoubleClickAddListBoxItem(sender As Object, e As EventArgs)
        Try
            Dim SelectedList As DevExpress.XtraEditors.ListBoxControl = CType(sender.Parent.Controls("SelectedList"), DevExpress.XtraEditors.ListBoxControl)

            Dim gridControl As DevExpress.XtraGrid.GridControl = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl)
            Dim view As DevExpress.XtraGrid.Views.Base.ColumnView = CType(gridControl.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)

            Dim item As String = CType(view.GetRowCellValue(view.GetSelectedRows.First, view.Columns(0)), String)
            If item IsNot Nothing Then
                If Not SelectedList.Items.Contains(item) Then
                    SelectedList.Items.Add(item)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds the parameter whose name without "?" equals the button name without "Btn". For
    ''' example, parameter "?Folder" matches button "BtnFolder". The handler then fills the sibling
    ''' memo edit named "Folder" according to the parameter's DialogType. Every branch leaves the
    ''' loop, so only the first match is handled.
    ''' </summary>
    Private Sub BtnClick(sender As Object, e As EventArgs)
        Try
            For Each param As ViewParameter In Report.Parameters
                If param.Name.Replace("?", "") = DirectCast(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "") Then
                    Select Case param.DialogType
                        Case "Single"
                            Dim OFD As New OpenFileDialog
                            ' ShowDialog's result is ignored. Resetting FileName to empty is what
                            ' lets a cancelled dialog leave the memo text as it was.
                            OFD.FileName = ""
                            OFD.ShowDialog()
                            If Not OFD.FileName = "" Then
                                DirectCast(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), DevExpress.XtraEditors.MemoEdit).Text = OFD.FileName
                            End If
                            Exit For
                        Case "Multi"
                            Dim OFD As New OpenFileDialog
                            OFD.FileName = ""
                            OFD.Multiselect = True
                            OFD.ShowDialog()
                            If Not OFD.FileName = "" Then
                                Dim OutPutString As String = ""
                                ' The chosen paths are joined with "|": files a, b and c give
                                ' "a|b|c".
                                For i = 0 To OFD.FileNames.Count - 1
                                    If i = 0 Then
                                        OutPutString = OFD.FileNames(i)
                                    Else
                                        OutPutString = OutPutString & "|" & OFD.FileNames(i)
                                    End If
                                Next
                                DirectCast(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), DevExpress.XtraEditors.MemoEdit).Text = OutPutString
                            End If
                            Exit For
                        Case "Directory"
                            Dim FBD As New FolderBrowserDialog
                            FBD.SelectedPath = ""
                            FBD.ShowDialog()
                            ' An empty SelectedPath means no folder was chosen, so the memo keeps
                            ' its old text.
                            If Not FBD.SelectedPath = "" Then
                                DirectCast(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), DevExpress.XtraEditors.MemoEdit).Text = FBD.SelectedPath
                            End If
                            Exit For
                        Case Else
                            Exit For
                    End Select
                End If
            Next
            ' This runs even when no parameter matched. It resizes the button's sibling memo edit
            ' to fit its text, and an InvalidCast is swallowed by the Catch.
            Dim Memo As DevExpress.XtraEditors.MemoEdit = DirectCast(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), DevExpress.XtraEditors.MemoEdit)
            Memo.Height = Memo.CalcAutoHeight
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes every selected entry. There is no Try here, so a missing SelectedList raises an
    ''' exception to the caller.
    ''' </summary>
    Private Sub RemoveListboxItem(sender As Object, e As EventArgs)
        Dim SelectedList As DevExpress.XtraEditors.ListBoxControl = sender.parent.Controls("SelectedList")
        'remove in reverse
        For i = SelectedList.SelectedItems.Count - 1 To 0 Step -1
            SelectedList.Items.Remove(SelectedList.SelectedItems(i))
        Next
    End Sub

    Private Sub RemoveAllListboxItem(sender As Object, e As EventArgs)
        ' This clears the list outright. It does not touch the grid.
        CType(sender.parent.Controls("SelectedList"), DevExpress.XtraEditors.ListBoxControl).Items.Clear()
    End Sub

    ''' <summary>
    ''' Same reverse-order removal as RemoveListboxItem, used for double-click.
    ''' </summary>
    Private Sub DoubleClickRemoveListboxItem(sender As Object, e As EventArgs)
        Dim SelectedList As DevExpress.XtraEditors.ListBoxControl = sender.parent.Controls("SelectedList")
        'remove in reverse
        For i = SelectedList.SelectedItems.Count - 1 To 0 Step -1
            SelectedList.Items.Remove(SelectedList.SelectedItems(i))
        Next
    End Sub

    ''' <summary>
    ''' Orders parameters by their Order value, where position i takes the first parameter whose
    ''' Order is i + 1. A parameter with a duplicate Order or an Order outside 1 to Count is
    ''' dropped, and a missing Order leaves no gap. For example, Orders 2, 1 and 5 give a two-item
    ''' list: Order 1, then Order 2.
    ''' </summary>
    Private Function SortParameters(Parameters As List(Of ViewParameter)) As List(Of ViewParameter)
        Dim SortedParameters As New List(Of ViewParameter)
        For i = 0 To Parameters.Count - 1
            For j = 0 To Parameters.Count - 1
                Dim ViewParameter = Parameters(j)
                If ViewParameter.Order = i + 1 Then
                    If ViewParameter.ResetOnSearch Then
                    End If
                    SortedParameters.Add(ViewParameter)
                    Exit For
                End If
            Next
        Next

        Return SortedParameters
    End Function
    ''' <summary>
    ''' Finds the PageInfo entry for a page by reference. If there is none, it returns a new
    ''' WizardPageInfo that is not in PageInfo, so callers never receive Nothing but changes to that
    ''' object are not kept.
    ''' </summary>
    Private Function GetWizardPageInfo(ParameterPage As DevExpress.XtraWizard.WizardPage) As WizardPageInfo
        For i = 0 To PageInfo.Count - 1
            Dim RP As WizardPageInfo = PageInfo(i)
            If RP.Page Is ParameterPage Then
                Return RP
            End If
        Next

        Return New WizardPageInfo
    End Function
    ''' <summary>
    ''' Returns the page's child control named ScrollControl. For a page without one, it returns a
    ''' new empty control attached to nothing, so loops over its Controls simply do nothing.
    ''' </summary>
    Private Function GetScrollableControl(ParameterPage As DevExpress.XtraWizard.WizardPage) As DevExpress.XtraEditors.XtraScrollableControl
        For Each RP As Control In ParameterPage.Controls
            If RP.Name = "ScrollControl" Then
                Return CType(RP, DevExpress.XtraEditors.XtraScrollableControl)
            End If
        Next
        Return New DevExpress.XtraEditors.XtraScrollableControl
    End Function

#End Region

    ''' <summary>
    ''' Adds Report.NumberOfParameterPages prompt pages and flags ParametersCreated before building
    ''' them.
    ''' </summary>
    Private Sub CreateWizardPages()
        ParametersCreated = True
        For i = 1 To Report.NumberOfParameterPages

            Dim Page As New DevExpress.XtraWizard.WizardPage
            ' The names start at "Page10" for i = 1.
            Page.Name = "Page" & (i + 9)
            Page.AutoScaleMode = AutoScaleMode.None
            ' Each page goes in just before the current last page, so pages 1, 2 and 3 end up in
            ' order ahead of the final page.
            WizardControl1.Pages.Insert(WizardControl1.Pages.Count - 1, Page)
            Page.Text = "Prompt Page " & i
            Page.DescriptionText = "Please enter or select your parameter value(s)."

            Dim SkinInfo As DevExpress.Skins.SkinElement = DevExpress.Skins.RibbonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default)(DevExpress.Skins.RibbonSkins.SkinStatusBarBackground)

            Dim VisualPanel As New DevExpress.XtraEditors.PanelControl() With {.Name = "VisualPanel"}
            ' The left strip's width scales with widthscale, for example 70 * 1.5 = 105.
            VisualPanel.Width = 70 * widthscale

            Dim ScrollControl As New DevExpress.XtraEditors.XtraScrollableControl() With {.Name = "ScrollControl"}
            ScrollControl.Dock = DockStyle.Fill
            ScrollControl.AutoScroll = True

            ' The fill control is added before the left-docked panel. WinForms docks controls
            ' starting from the end of the collection, so the fill only gets the space the panel
            ' leaves.
            Page.Controls.Add(ScrollControl)
            Page.Controls.Add(VisualPanel)

            VisualPanel.Dock = DockStyle.Left
            VisualPanel.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
            VisualPanel.LookAndFeel.UseDefaultLookAndFeel = False
            VisualPanel.LookAndFeel.UseWindowsXPTheme = False
            VisualPanel.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
            ' The strip takes its colour from the ribbon skin's status bar element, so it follows
            ' the default look and feel.
            VisualPanel.BackColor = SkinInfo.Color.BackColor

            ' ControlsAdded starts at zero for the new page, and the PageInfo entry is what
            ' GetWizardPageInfo searches later.
            Dim NewWizardPageInfo As New WizardPageInfo With {.Page = Page}
            NewWizardPageInfo.ControlsAdded = 0
            PageInfo.Add(NewWizardPageInfo)
            With Page
                .AutoScaleMode = AutoScaleMode.None
                .AllowFinish = False
                .AllowNext = True
                .AllowBack = True
                .AllowCancel = True
            End With

        Next
    End Sub

    Private Sub WizardControl1_SelectedPageChanging(sender As Object, e As DevExpress.XtraWizard.WizardPageChangingEventArgs) Handles WizardControl1.SelectedPageChanging
        If e.Direction = DevExpress.XtraWizard.Direction.Forward Then
            Dim NewCurrentPage As DevExpress.XtraWizard.BaseWizardPage = e.Page
            If NewCurrentPage Is PageEmailAndAlerts Then
            End If
        End If
    End Sub

    Private Sub BtnAddParameterSet_Click(sender As Object, e As EventArgs)
        ' Loads the job's view and passes it to a ParameterWizard. The wizard is shown modally
        ' only when InitializeWizard did not set ClosedNoParameters, and it is disposed on both
        ' paths.
        Dim TargetReport As ViewInfo = CustomView.LoadView(ASJob.View, False, True, Nothing)
        Dim AddParameterSetWizard As New ParameterWizard
        AddParameterSetWizard.CurrentReport = TargetReport
        AddParameterSetWizard.InitializeWizard()
        If Not AddParameterSetWizard.ClosedNoParameters = True Then
            AddParameterSetWizard.ShowDialog()
        End If
        AddParameterSetWizard.Dispose()
    End Sub

    ''' <summary>
    ''' Builds the value of the parameter named like the group control, after removing "?", from the
    ''' entries of its SelectedList. Only the first matching parameter is set.
    ''' </summary>
    Private Sub SetGroupControlParameterValue(Contrl As Control)
        For i = 0 To Report.Parameters.Count - 1
            Dim P As ViewParameter = Report.Parameters(i)
            If P.Name.Replace("?", "") = Contrl.Name Then
                Dim SelectedList As DevExpress.XtraEditors.ListBoxControl = CType(Contrl.Controls("SelectedList"), DevExpress.XtraEditors.ListBoxControl)
                ' Lists start with "(" and close with ")" after the last entry. The "IN No
                ' Parenthesis" type uses neither.
                Dim Value As String = "("
                If P.Type = "IN No Parenthesis" Then
                    Value = ""
                End If
                For d = 0 To SelectedList.Items.Count - 1
                    Dim ItemString As String = ""
                    ' Only the text before the first "  -  " is used, so an entry "12  -  North"
                    ' contributes "12".
                    ItemString = Split(CType(SelectedList.Items(d), String), "  -  ")(0)
                    ' A quote character inside a String or DateTime value is doubled. With
                    ' ObjectIdentifier ', entries O'Neil and Ann build ('O''Neil','Ann'), or
                    ' 'O''Neil','Ann' for "IN No Parenthesis".
                    If (P.DataType = "String" Or P.DataType = "DateTime") AndAlso Not String.IsNullOrEmpty(P.ObjectIdentifier) AndAlso ItemString IsNot Nothing Then
                        ItemString = ItemString.Replace(P.ObjectIdentifier, P.ObjectIdentifier & P.ObjectIdentifier)
                    End If
                    If P.Type = "IN No Parenthesis" Then
                        ' Every non-String, non-DateTime data type, "None" included, is written
                        ' bare. For example, 1 and 2 build (1,2).
                        Select Case P.DataType
                            Case "None"
                                If d = SelectedList.Items.Count - 1 Then
                                    Value = Value & ItemString
                                Else
                                    Value = Value & ItemString & ","
                                End If
                            Case "String"
                                If d = SelectedList.Items.Count - 1 Then
                                    Value = Value & P.ObjectIdentifier & ItemString & P.ObjectIdentifier
                                Else
                                    Value = Value & P.ObjectIdentifier & ItemString & P.ObjectIdentifier & ","
                                End If
                            Case "DateTime"
                                If d = SelectedList.Items.Count - 1 Then
                                    Value = Value & P.ObjectIdentifier & ItemString & P.ObjectIdentifier
                                Else
                                    Value = Value & P.ObjectIdentifier & ItemString & P.ObjectIdentifier & ","
                                End If
                            Case Else
                                If d = SelectedList.Items.Count - 1 Then
                                    Value = Value & ItemString
                                Else
                                    Value = Value & ItemString & ","
                                End If
                        End Select
                    Else
                        Select Case P.DataType
                            Case "None"
                                If d = SelectedList.Items.Count - 1 Then
                                    Value = Value & ItemString & ")"
                                Else
                                    Value = Value & ItemString & ","
                                End If
                            Case "String"
                                If d = SelectedList.Items.Count - 1 Then
                                    Value = Value & P.ObjectIdentifier & ItemString & P.ObjectIdentifier & ")"
                                Else
                                    Value = Value & P.ObjectIdentifier & ItemString & P.ObjectIdentifier & ","
                                End If
                            Case "DateTime"
                                If d = SelectedList.Items.Count - 1 Then
                                    Value = Value & P.ObjectIdentifier & ItemString & P.ObjectIdentifier & ")"
                                Else
                                    Value = Value & P.ObjectIdentifier & ItemString & P.ObjectIdentifier & ","
                                End If
                            Case Else
                                If d = SelectedList.Items.Count - 1 Then
                                    Value = Value & ItemString & ")"
                                Else
                                    Value = Value & ItemString & ","
                                End If
                        End Select
                    End If
                Next
                ' An empty list leaves Value as "(" or "", and the parameter then falls back to
                ' DefaultQueryValue.
                If Value = "(" Or Value = "" Then
                    P.Value = P.DefaultQueryValue
                Else
                    P.Value = Value
                End If
                If P.Required = True Then
                    ' An empty value, or a pair of bare identifiers such as '' from a blank entry,
                    ' counts as missing. This only ever sets RequiredParameterMissing to True;
                    ' nothing here clears it.
                    If P.Value = "" Or P.Value = P.ObjectIdentifier & P.ObjectIdentifier Then
                        RequiredParameterMissing = True
                    End If
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Refreshes every parameter from the prompt pages. Only WizardPage instances are scanned;
    ''' other page types are skipped. Text and memo edits go to SetTextEditParameterValue, and group
    ''' controls holding a SelectedList go to SetGroupControlParameterValue.
    ''' </summary>
    Private Sub UpdateParameterValues()
        For i = 0 To WizardControl1.Pages.Count - 1
            If TypeOf WizardControl1.Pages(i) Is DevExpress.XtraWizard.WizardPage Then
                Dim ParameterPage As DevExpress.XtraWizard.WizardPage = CType(WizardControl1.Pages(i), DevExpress.XtraWizard.WizardPage)
                ' Pages without a ScrollControl yield an empty control from GetScrollableControl,
                ' so they contribute nothing.
                For Each CTRL As Control In GetScrollableControl(ParameterPage).Controls
                    If TypeOf CTRL Is DevExpress.XtraEditors.TextEdit Or TypeOf CTRL Is DevExpress.XtraEditors.MemoEdit Then
                        SetTextEditParameterValue(CTRL)
                    End If
                    If TypeOf CTRL Is DevExpress.XtraEditors.GroupControl Then
                        SetGroupControlParameterValue(CTRL)
                    End If
                Next
            End If
        Next
    End Sub

End Class
