' Handles the list boxes and page navigation of a parameter wizard. Grid double-clicks and buttons
' copy values from a grid named "ValueList" into a list box named "SelectedList" on the sender's
' parent, other buttons remove them, and file or folder buttons fill a matching memo. Moving
' forward refreshes parameter values, empties the target page's "ScrollControl" and rebuilds it
' from the parameters whose PromptPage is that page and whose enable rules pass. A page that gets
' no control is skipped by recursing to the next one, while moving back skips pages whose scroll
' container is empty. Page numbers come from page names of the form "PageN", and Option Compare
' Text makes every "=" and "<>" string test here, such as the DialogType cases, ignore case.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraWizard

Partial Public Class ParameterWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Pairs a WizardPage with a count of controls added to it; both navigation methods set the
    ''' count back to zero before a page is rebuilt or checked.
    ''' </summary>
    Public Class WizardPageInfo
        Public Property Page() As WizardPage
            Get
                Return m_Page
            End Get
            Set(ByVal Value As WizardPage)
                m_Page = Value
            End Set
        End Property
        Public Property ControlsAdded() As Integer
            Get
                Return m_ControlsAdded
            End Get
            Set(ByVal Value As Integer)
                m_ControlsAdded = Value
            End Set
        End Property
        Private m_Page As WizardPage
        Private m_ControlsAdded As Integer = 0
    End Class

    ''' <summary>
    ''' Copies the first-column value of each selected grid row into the list box, skipping DBNull
    ''' and values already listed, then moves the grid selection to the row after the first selected
    ''' one. Example: with rows 3 and 5 selected, both values are added if absent and row 4 becomes
    ''' focused and selected. With nothing selected the (0) index throws and the empty Catch
    ''' swallows it.
    ''' </summary>
    Private Sub AddListBoxItemBound(ByVal sender As Object, ByVal e As EventArgs)
        'User double clicked an item in grid, add to multi list box
        Try

            Dim CurrentList As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim CurrentGridView As DevExpress.XtraGrid.Views.Base.ColumnView
            CurrentGridView = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView
            Dim SelectedIndexes As Integer() = CurrentGridView.GetSelectedRows()

            ' Taken before the loop because ClearSelection below empties the selection this is
            ' read from.
            Dim NewIndex As Integer = CurrentGridView.GetSelectedRows()(0) + 1
            For i As Integer = 0 To SelectedIndexes.Count - 1
                ' GetSelectedRows is read again on each pass, so the loop depends on the selection
                ' not changing while items are added.
                Dim CellValue As Object = CurrentGridView.GetRowCellValue(CurrentGridView.GetSelectedRows()(i), CurrentGridView.Columns(0))
                If IsDBNull(CellValue) Then Continue For
                ' The cell is converted to String, so a numeric value is stored and compared as
                ' its text.
                Dim NewString As String = CellValue
                'check existence
                If Not CurrentList.Items.Contains(NewString) Then CurrentList.Items.Add(NewString)
            Next
            CurrentGridView.ClearSelection()
            CurrentGridView.FocusedRowHandle = NewIndex
            CurrentGridView.SelectRow(NewIndex)
            ' Highlights the last list item, which is the newest one unless every value was
            ' already present.
            CurrentList.SelectedIndex = CurrentList.Items.Count() - 1
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Performs the same steps as AddListBoxItemBound: adds each selected non-null first-column
    ''' value once, then selects the grid row after the first selected one.
    ''' </summary>
    Private Sub AddListBoxItem(ByVal sender As Object, ByVal e As EventArgs)
        'User double clicked an item in grid, add to multi list box
        Try

            Dim CurrentList As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim CurrentGridView As DevExpress.XtraGrid.Views.Base.ColumnView
            CurrentGridView = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView
            Dim SelectedIndexes As Integer() = CurrentGridView.GetSelectedRows()

            Dim NewIndex As Integer = CurrentGridView.GetSelectedRows()(0) + 1
            For i As Integer = 0 To SelectedIndexes.Count - 1
                Dim CellValue As Object = CurrentGridView.GetRowCellValue(CurrentGridView.GetSelectedRows()(i), CurrentGridView.Columns(0))
                If IsDBNull(CellValue) Then Continue For
                Dim NewString As String = CellValue
                'check existence
                If Not CurrentList.Items.Contains(NewString) Then CurrentList.Items.Add(NewString)
            Next
            CurrentGridView.ClearSelection()
            CurrentGridView.FocusedRowHandle = NewIndex
            CurrentGridView.SelectRow(NewIndex)
            CurrentList.SelectedIndex = CurrentList.Items.Count() - 1
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Selects every grid row, collects the DataRow behind each non-negative row handle, then adds
    ''' each row's first column to the list box if not already there. The grid must be bound to a
    ''' DataRow source; otherwise GetDataRow yields Nothing, row(0) throws and the empty Catch ends
    ''' the method silently.
    ''' </summary>
    Private Sub AddAllListBoxItem(ByVal sender As Object, ByVal e As EventArgs)
        'User double clicked an item in grid, add to multi list box
        Try

            Dim CurrentList As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim CurrentGridView As DevExpress.XtraGrid.Views.Base.ColumnView
            CurrentGridView = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView
            CurrentGridView.SelectAll()

            ' Rows are gathered first so the adding loop below no longer reads the grid selection.
            Dim ads As New ArrayList
            For i = 0 To CurrentGridView.SelectedRowsCount - 1
                If CurrentGridView.GetSelectedRows()(i) >= 0 Then ads.Add((CurrentGridView.GetDataRow(CurrentGridView.GetSelectedRows()(i))))
            Next
            Try
                ' The Finally guarantees EndUpdate runs even if adding an item throws, so the grid
                ' is not left frozen.
                CurrentGridView.BeginUpdate()
                For i = 0 To ads.Count - 1
                    Dim row As System.Data.DataRow = (CType(ads.Item(i), System.Data.DataRow))
                    ' The raw cell object is stored here, not its String form, so Contains
                    ' compares values of the column's own type.
                    If Not CurrentList.Items.Contains(row(0)) Then CurrentList.Items.Add(row(0))
                Next
            Finally
                CurrentGridView.EndUpdate()
            End Try

            ' Drops the select-all made above so the grid shows no selection afterwards.
            CurrentGridView.ClearSelection()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Identical to AddAllListBoxItem: selects all grid rows and adds each row's first column to
    ''' the list once.
    ''' </summary>
    Private Sub AddAllListBoxItemBound(ByVal sender As Object, ByVal e As EventArgs)
        'User double clicked an item in grid, add to multi list box
        Try

            Dim CurrentList As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim CurrentGridView As DevExpress.XtraGrid.Views.Base.ColumnView
            CurrentGridView = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView
            CurrentGridView.SelectAll()

            Dim ads As New ArrayList
            For i = 0 To CurrentGridView.SelectedRowsCount - 1
                If CurrentGridView.GetSelectedRows()(i) >= 0 Then ads.Add((CurrentGridView.GetDataRow(CurrentGridView.GetSelectedRows()(i))))
            Next
            Try
                CurrentGridView.BeginUpdate()
                For i = 0 To ads.Count - 1
                    Dim row As System.Data.DataRow = (CType(ads.Item(i), System.Data.DataRow))
                    If Not CurrentList.Items.Contains(row(0)) Then CurrentList.Items.Add(row(0))
                Next
            Finally
                CurrentGridView.EndUpdate()
            End Try

            CurrentGridView.ClearSelection()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds only the first selected row's first-column value, once. An empty selection makes First
    ''' throw, and a value that cannot become a String also throws; both are swallowed by the empty
    ''' Catch.
    ''' </summary>
    Private Sub DynamicDoubleClickAddListBoxItem(ByVal sender As Object, ByVal e As EventArgs)
        'User double clicked an item in grid, add to multi list box
        Try

            Dim CurrentList As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim CurrentGridView As DevExpress.XtraGrid.Views.Base.ColumnView

            CurrentGridView = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView

            Dim NewString As String = CurrentGridView.GetRowCellValue(CurrentGridView.GetSelectedRows().First, CurrentGridView.Columns(0))

            If Not NewString Is Nothing Then
                If Not CurrentList.Items.Contains(NewString) Then CurrentList.Items.Add(NewString)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Pairs the button with a parameter by name: parameter "?Path" matches button "BtnPath", whose
    ''' memo is the sibling control named "Path". DialogType picks the dialog: "Single" stores one
    ''' file path, "Multi" joins several, "Directory" stores a folder. A cancelled dialog leaves the
    ''' memo unchanged, and the first matching parameter ends the search.
    ''' </summary>
    Private Sub BtnClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' We need to Set the name of button Based On ParamterName 
            For Each p As ViewParameter In CurrentReport.Parameters
                If p.Name.Replace("?", "") = CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "") Then
                    Select Case p.DialogType
                        Case "Single"
                            Dim oFile As New OpenFileDialog
                            ' Cleared so a cancelled dialog can be told apart by its empty
                            ' FileName.
                            oFile.FileName = ""
                            oFile.ShowDialog()
                            If oFile.FileName = "" Then Exit For
                            CType(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), MemoEdit).Text = oFile.FileName
                            Exit For
                        Case "Multi"
                            Dim oFile As New OpenFileDialog
                            oFile.FileName = ""
                            oFile.Multiselect = True
                            oFile.ShowDialog()
                            If oFile.FileName = "" Then Exit For
                            Dim ConcatList As String = ""

                            ' Example: choosing two files a.txt and b.txt gives their full paths
                            ' joined as "a.txt|b.txt".
                            For i = 0 To oFile.FileNames.Count - 1
                                If i = 0 Then
                                    ConcatList = oFile.FileNames(i)
                                Else
                                    ConcatList = ConcatList & "|" & oFile.FileNames(i)
                                End If
                            Next
                            CType(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), MemoEdit).Text = ConcatList
                            Exit For
                        Case "Directory"
                            Dim Dialog As New FolderBrowserDialog
                            Dialog.SelectedPath = ""
                            Dialog.ShowDialog()
                            If Dialog.SelectedPath = "" Then Exit For
                            CType(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), MemoEdit).Text = Dialog.SelectedPath
                            Exit For
                        ' An unknown DialogType stops the search without touching the memo.
                        Case Else
                            Exit For
                    End Select
                End If
            Next
            ' The MemoEdit is found by name on the button's parent. Its height is recalculated even when no
            ' parameter matched.
            Dim Memo As MemoEdit = CType(CType(sender, DevExpress.XtraEditors.SimpleButton).Parent.Controls(CType(sender, DevExpress.XtraEditors.SimpleButton).Name.Replace("Btn", "")), MemoEdit)
            Memo.Height = Memo.CalcAutoHeight()
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Walks the selected items from last to first so each removal does not shift the indexes still
    ''' to be visited.
    ''' </summary>
    Private Sub RemoveListboxItem(ByVal sender As Object, ByVal e As EventArgs)
        Dim CurrentList As DevExpress.XtraEditors.ListBoxControl = sender.parent.Controls("SelectedList")

        For i As Integer = CurrentList.SelectedItems.Count - 1 To 0 Step -1
            CurrentList.Items.Remove(CurrentList.SelectedItems(i))
        Next
    End Sub

    ''' <summary>
    ''' Empties the selected list in one step, whatever is selected.
    ''' </summary>
    Private Sub RemoveAllListboxItem(ByVal sender As Object, ByVal e As EventArgs)
        Dim CurrentList As DevExpress.XtraEditors.ListBoxControl = sender.parent.Controls("SelectedList")
        CurrentList.Items.Clear()
    End Sub

    ''' <summary>
    ''' Same backward removal of every selected item as RemoveListboxItem.
    ''' </summary>
    Private Sub DoubleClickRemoveListboxItem(ByVal sender As Object, ByVal e As EventArgs)
        Dim CurrentList As DevExpress.XtraEditors.ListBoxControl = sender.parent.Controls("SelectedList")
        For i As Integer = CurrentList.SelectedItems.Count - 1 To 0 Step -1
            CurrentList.Items.Remove(CurrentList.SelectedItems(i))
        Next
    End Sub
    Private Sub ParameterWizard_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    End Sub

    ''' <summary>
    ''' Page "Page3" focuses FirstControl(2), as FirstControl is indexed from zero; a name that is
    ''' not "PageN" or a missing entry throws and is ignored.
    ''' </summary>
    Private Sub WizardControl1_SelectedPageChanged(ByVal sender As Object, ByVal e As DevExpress.XtraWizard.WizardPageChangedEventArgs) Handles WizardControl1.SelectedPageChanged
        Try
            Dim PageNum As Integer = CType(e.Page.Name.Replace("Page", ""), Integer)
            FirstControl(PageNum - 1).Focus()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' PageNum is the page being left; the page after it is rebuilt from scratch each time it is
    ''' entered, so controls reflect the current parameter values and enable rules.
    ''' </summary>
    Private Sub WizardNext(ByVal PageNum As Integer)
        Try
            ' Runs before any enable rule for the next page is evaluated below.
            UpdateParameterValues()
            Dim SortedParameters As List(Of ViewParameter) = SortParameters(CurrentReport.Parameters, False)
            Dim NextPageNum As Integer = PageNum + 1
            Dim pg As WizardPage = GetWizardPage(NextPageNum)

            ' This is required because of the creation of a new page
            Dim temp As ParameterWizard.WizardPageInfo = GetWizardPageInfo(pg)
            ' The count starts again at zero because every control on the page is about to be
            ' recreated.
            temp.ControlsAdded = 0

            ' Only the first "ScrollControl" found is emptied. Its children are disposed from last
            ' to first, since disposing a WinForms control also removes it from its parent's
            ' collection; Clear then removes anything left.
            For l As Integer = pg.Controls.Count - 1 To 0 Step -1
                If pg.Controls(l).Name = "ScrollControl" Then
                    For d As Integer = pg.Controls(l).Controls.Count - 1 To 0 Step -1
                        pg.Controls(l).Controls(d).Dispose()
                    Next
                    pg.Controls(l).Controls.Clear()
                    Exit For
                End If
            Next
            Dim ControlCreated As Boolean = False

            For i As Integer = 0 To SortedParameters.Count - 1
                Dim aParam As ViewParameter = SortedParameters(i)
                ' An empty entry becomes a nameless parameter on page 1, so it only takes part
                ' when page 1 is built.
                If aParam Is Nothing Then
                    aParam = New ViewParameter With { _
                        .Name = "", _
                        .PromptPage = 1 _
                        }
                End If
                ' A parameter tied to EnabledByParameter is shown only when that parameter's value
                ' equals this one's ParameterValue; otherwise Enabled must be True. Either way a
                ' non-empty EnabledByExpression must also pass. Example: EnabledByParameter "Mode"
                ' with ParameterValue "Full" shows only while ?Mode's value is "Full".
                If aParam.PromptPage = NextPageNum Then
                    If aParam.EnabledByParameter <> "" Then
                        If CheckForEnabled(SortedParameters, aParam.EnabledByParameter, aParam.ParameterValue) Then
                            If aParam.EnabledByExpression <> "" Then
                                If EnabledByExpression(aParam) Then
                                    CreateParameter(aParam, pg)
                                    ControlCreated = True
                                End If
                            Else
                                CreateParameter(aParam, pg)
                                ControlCreated = True
                            End If
                        End If
                    Else
                        If aParam.Enabled = True Then
                            If aParam.EnabledByExpression <> "" Then
                                If EnabledByExpression(aParam) Then
                                    CreateParameter(aParam, pg)
                                    ControlCreated = True
                                End If
                            Else
                                CreateParameter(aParam, pg)
                                ControlCreated = True
                            End If
                        End If
                    End If

                    ' When page 1 is built it is selected directly and Back is disabled; this
                    ' repeats for each page-1 parameter.
                    If pg.Name = "Page1" Then
                        WizardControl1.SelectedPage = pg
                        pg.AllowBack = False
                    End If
                End If
            Next

            ' With no control created the page is skipped: the selected index moves one further
            ' and the next page is built. Example: leaving page 1 with page 2 empty recurses into
            ' WizardNext(2), which builds page 3. Recursion stops at the first page that gets a
            ' control or whose AllowNext is False.
            If Not ControlCreated Then
                If pg.AllowNext Then
                    WizardControl1.SelectedPageIndex = WizardControl1.SelectedPageIndex + 1
                    WizardNext(NextPageNum)
                End If
            End If
        Catch ex As Exception
            ' Any failure while building pages is logged as a warning instead of being raised.
            WriteLog(ProcessID, "", "Error creating Parameter Pages.", False, "", "Warning", 13173, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    Private Sub WizardControl1_NextClick(ByVal sender As Object, ByVal e As DevExpress.XtraWizard.WizardCommandButtonClickEventArgs) Handles WizardControl1.NextClick
        ' The page being left is passed by number, so "Page2" gives 2 and page 3 is built.
        WizardNext(CType(e.Page.Name.Replace("Page", ""), Integer))
    End Sub

    ''' <summary>
    ''' Returns True when a parameter named ParameterName (ignoring "?") has a Value equal to
    ''' ParameterValue. A non-empty ObjectIdentifier is removed from the Value first unless DataType
    ''' is "None". Option Compare Text makes the match case-insensitive. Returns False when nothing
    ''' matches or an error occurs.
    ''' </summary>
    Private Function CheckForEnabled(ByVal SortedParameters As List(Of ViewParameter), ByVal ParameterName As String, ByVal ParameterValue As String) As Boolean
        Try
            ' A Nothing entry makes aParam.Value throw, and the Catch then returns False even if a
            ' later parameter would match.
            For i As Integer = 0 To SortedParameters.Count - 1
                Dim aParam As ViewParameter = SortedParameters(i)
                Dim TempText As String
                TempText = aParam.Value
                If aParam.DataType <> "None" AndAlso aParam.ObjectIdentifier <> "" Then
                    TempText = TempText.Replace(aParam.ObjectIdentifier, "")
                End If
                ' And, not AndAlso, so both comparisons run for every parameter; the first full
                ' match returns at once.
                If aParam.Name.Replace("?", "") = ParameterName And TempText = ParameterValue Then Return True
            Next
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub WizardControl1_PrevClick(ByVal sender As Object, ByVal e As DevExpress.XtraWizard.WizardCommandButtonClickEventArgs) Handles WizardControl1.PrevClick
        WizardPrev(CType(e.Page.Name.Replace("Page", ""), Integer))
    End Sub

    ''' <summary>
    ''' Unlike WizardNext nothing is rebuilt here: the previous page is only checked for controls.
    ''' If its "ScrollControl" is empty and AllowBack is True, the selection moves back one more
    ''' page and the check repeats on the page before it.
    ''' </summary>
    Private Sub WizardPrev(PageNum As Integer)
        Try
            Dim PrevPageNum = PageNum - 1
            Dim pg As WizardPage = GetWizardPage(PrevPageNum)

            ' This is require because of the creation of a new page
            Dim temp As ParameterWizard.WizardPageInfo = GetWizardPageInfo(pg)
            ' Reset even though no controls are recreated on the way back.
            temp.ControlsAdded = 0

            Dim ControlCreated As Boolean = False

            For l As Integer = pg.Controls.Count - 1 To 0 Step -1
                If pg.Controls(l).Name = "ScrollControl" Then
                    If pg.Controls(l).Controls.Count > 0 Then
                        ControlCreated = True
                        Exit For
                    End If
                End If
            Next

            If Not ControlCreated Then
                If pg.AllowBack Then
                    WizardControl1.SelectedPageIndex = WizardControl1.SelectedPageIndex - 1
                    WizardPrev(PrevPageNum)
                End If
            End If

        Catch ex As Exception
            ' Failures while moving back are logged the same way as in WizardNext, as a warning.
            WriteLog(ProcessID, "", "Error creating Parameter Pages.", False, "", "Warning", 13173, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

End Class
