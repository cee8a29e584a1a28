' Builds the wizard's report-parameter pages on demand and skips empty pages in both directions.
' On Next, the following page's TableLayoutPanel1 is cleared and refilled with controls for
' parameters whose PromptPage matches and whose enabling conditions pass. A page that ends up with
' no such parameters is skipped by recursing to the next one. On Back, a page whose panel holds no
' controls is skipped the same way. Page numbers come from page names of the form "WizardPage<n>".
' Option Compare Text makes the "=" and Select Case string comparisons below case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base

Namespace VDM
Partial Public Class ParameterWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Pairs a wizard page with a count of controls added to it; both navigation routines reset the
    ''' count to 0 before a page is rebuilt or revisited.
    ''' </summary>
    Public Class WizardPageInfo
        Public Property Page As DevExpress.XtraWizard.WizardPage
        Public Property ControlsAdded As Integer = 0

    End Class

    ''' <summary>
    ''' Indexed by page number minus one, so entering "WizardPage3" focuses element 2.
    ''' </summary>
    Private WizardPageList As List(Of System.Windows.Forms.Control)

    Private Sub ParameterWizard_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try

        Catch ex As Exception

        End Try
    End Sub

#Region "Events"

    Private Sub AddItemsFromGrid_Click(sender As Object, e As EventArgs)
        Try
            ' The clicked control's Tag must be a container holding controls named "SourceListBox"
            ' and "SourceGrid"; the lookup is late-bound.
            Dim SourceListBox As ListBoxControl = CType(sender.Tag.Controls("SourceListBox"), ListBoxControl)
            Dim SourceGrid As GridControl = CType(sender.Tag.Controls("SourceGrid"), GridControl)
            Dim gridView As ColumnView = CType(SourceGrid.MainView, ColumnView)

            ' Takes the first column of the first selected row; with no selection First throws,
            ' the Catch swallows it and nothing is added.
            Dim rowValue As String = CStr(gridView.GetRowCellValue(gridView.GetSelectedRows().First, gridView.Columns(0)))

            If rowValue IsNot Nothing Then
                ' An existing entry is left as is, so the list never gains duplicates from this
                ' button.
                If SourceListBox.Items.Contains(rowValue) Then
                    'Don't nag the user.
                Else
                    SourceListBox.Items.Add(rowValue)
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub BUILD_Click(sender As Object, e As EventArgs)
        Try
            For Each Parameter In CurrentReport.Parameters
                ' A button named "Browse_X" matches parameter "@X" or "X"; the value is written to
                ' the MemoEdit named X in the button's parent.
                If Parameter.Name.Replace("@", "") = CType(sender, SimpleButton).Name.Replace("Browse_", "") Then
                    Select Case Parameter.DialogType
                        Case "File"
                            Dim dlg As New OpenFileDialog
                            dlg.FileName = ""
                            Dim dlgresult = dlg.ShowDialog
                            ' Cancelling leaves FileName empty, so the target text is kept.
                            If dlg.FileName <> "" Then
                                CType(CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace("Browse_", "")), MemoEdit).Text = dlg.FileName
                            End If
                        Case "Files"
                            Dim dlg As New OpenFileDialog
                            dlg.FileName = ""
                            dlg.Multiselect = True
                            Dim dlgresult = dlg.ShowDialog
                            If dlg.FileName <> "" Then
                                Dim myString As String = ""
                                ' Joins the chosen paths with ";", e.g. a.txt and b.txt become
                                ' "a.txt;b.txt".
                                For tel = 0 To dlg.FileNames.Count - 1
                                    If tel = 0 Then
                                        myString = dlg.FileNames(tel)
                                    Else
                                        myString = myString & ";" & dlg.FileNames(tel)
                                    End If
                                Next
                                CType(CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace("Browse_", "")), MemoEdit).Text = myString
                            End If
                        Case "Folder"
                            Dim dlg As New FolderBrowserDialog
                            dlg.SelectedPath = ""
                            Dim dlgresult = dlg.ShowDialog
                            If dlg.SelectedPath <> "" Then
                                CType(CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace("Browse_", "")), MemoEdit).Text = dlg.SelectedPath
                            End If
                    End Select
                    ' Only the first matching parameter opens a dialog.
                    Exit For
                End If
            Next
            ' Runs even when no parameter matched; the MemoEdit is resized to fit its new text,
            ' and a missing target throws into the silent Catch.
            CType(CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace("Browse_", "")), MemoEdit).Height = CType(CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace("Browse_", "")), MemoEdit).CalcAutoHeight
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DeleteSelectedColumns_Click(sender As Object, e As EventArgs)
        Dim SourceListBox As ListBoxControl = CType(sender.Tag.Controls("SourceListBox"), ListBoxControl)

        ' Walks backwards because each removal shrinks SelectedItems.
        For q As Integer = SourceListBox.SelectedItems.Count - 1 To 0 Step -1
            SourceListBox.Items.Remove(SourceListBox.SelectedItems(q))
        Next
    End Sub

    Private Sub ClearListBox_Click(sender As Object, e As EventArgs)
        Dim SourceListBox As ListBoxControl = CType(sender.Tag.Controls("SourceListBox"), ListBoxControl)

        SourceListBox.Items.Clear()
    End Sub

    Private Sub RemoveSelectedColumns_Click(sender As Object, e As EventArgs)
        Dim SourceListBox As ListBoxControl = CType(sender.Tag.Controls("SourceListBox"), ListBoxControl)

        ' Same backward removal as DeleteSelectedColumns_Click.
        For q As Integer = SourceListBox.SelectedItems.Count - 1 To 0 Step -1
            SourceListBox.Items.Remove(SourceListBox.SelectedItems(q))
        Next
    End Sub

    Private Sub WizardControl1_SelectedPageChanged(sender As Object, e As DevExpress.XtraWizard.WizardPageChangedEventArgs) Handles WizardControl1.SelectedPageChanged
        Try
            ' "WizardPage4" gives 4; names without a number, such as "Wizard_FinishPage", fail
            ' conversion and are ignored.
            Dim pageNumber = CType(e.Page.Name.Replace("WizardPage", ""), Integer)
            Dim pageFocused As Boolean = WizardPageList(pageNumber - 1).Focus
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ' Call this method for every 'Click Next' on page
    ' Determine when to show 'Finish Page'
    Private Sub ShowNextPage(ByVal PageNumber As Integer)
        Try
            ' Clears disabled-parameter controls before any page is rebuilt.
            ClearDisabledParameterControl()

            Dim ParameterList As List(Of ViewParameter) = MergeGroupLookupParameters(CurrentReport.Parameters, False)
            Dim NextPageNumber = PageNumber + 1
            Dim NextPage As DevExpress.XtraWizard.WizardPage = GetWizardPage(NextPageNumber)
            Dim NextPageInfo As WizardPageInfo = GetWizardPageInfo(NextPage)
            ' The page's controls are rebuilt from scratch on every Next, so the count restarts.
            NextPageInfo.ControlsAdded = 0

            ' Only the first TableLayoutPanel1 found, searching from the end, is emptied.
            For c = NextPage.Controls.Count - 1 To 0 Step -1
                If NextPage.Controls(c).Name = "TableLayoutPanel1" Then
                    NextPage.Controls(c).Controls.Clear()
                    Exit For
                End If
            Next

            Dim PageHasParameters As Boolean = False
            For p = 0 To ParameterList.Count - 1
                Dim Parameter As ViewParameter = ParameterList(p)
                ' A Nothing entry becomes an unnamed placeholder on page 1, so the checks below
                ' don't hit a null reference.
                If Parameter Is Nothing Then
                    Parameter = New ViewParameter With {
                        .Name = "",
                        .PromptPage = 1
                    }
                End If
                If Parameter.PromptPage = NextPageNumber Then
                    ' With EnabledByParameter set, the control is shown only when the named
                    ' parameter has the required value, regardless of the Enabled flag; otherwise
                    ' Enabled must be true. In both cases a non-empty EnabledByExpression must
                    ' also evaluate true.
                    If Parameter.EnabledByParameter <> "" Then
                        If EnabledByParameter(ParameterList, Parameter.EnabledByParameter, Parameter.ParameterValue) Then
                            If Parameter.EnabledByExpression <> "" Then
                                If IsEnabledByExpression(Parameter) Then
                                    Call AddParameterControl(Parameter, NextPage)
                                    PageHasParameters = True
                                End If
                            Else
                                Call AddParameterControl(Parameter, NextPage)
                                PageHasParameters = True
                            End If
                        End If
                    ElseIf Parameter.Enabled Then
                        If Parameter.EnabledByExpression <> "" Then
                            If IsEnabledByExpression(Parameter) Then
                                Call AddParameterControl(Parameter, NextPage)
                                PageHasParameters = True
                            End If
                        Else
                            Call AddParameterControl(Parameter, NextPage)
                            PageHasParameters = True
                        End If
                    End If

                    ' When the page being filled is the finish page, it is selected directly and
                    ' Back is disabled.
                    If NextPage.Name = "Wizard_FinishPage" Then
                        WizardControl1.SelectedPage = NextPage
                        NextPage.AllowBack = False
                    End If
                End If
            Next

            ' Skips empty pages: Next on page 2 with nothing for page 3 advances the index and
            ' calls ShowNextPage(3), which fills page 4. The recursion stops at a page with
            ' parameters or one whose AllowNext is false.
            If PageHasParameters = False Then
                If NextPage.AllowNext Then
                    WizardControl1.SelectedPageIndex += 1
                    ShowNextPage(NextPageNumber)
                End If
            End If
        Catch ex As Exception
            ' Any failure while building a page is logged with code 13173 and the wizard stays
            ' where it is.
            VDMLog(LogTarget, "", "ParameterWizard", False, "", "Error", 13173, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' The page number is parsed from the name of the page being left.
    ''' </summary>
    Private Sub GoToNextPage(sender As Object, e As DevExpress.XtraWizard.WizardCommandButtonClickEventArgs) Handles WizardControl1.NextClick
        ShowNextPage(CType(e.Page.Name.Replace("WizardPage", ""), Integer))
    End Sub

    Private Function EnabledByParameter(ByVal Parameters As List(Of ViewParameter), ByVal ParameterName As String, ByVal ParameterValue As String) As Boolean
        Try
            For p = 0 To Parameters.Count - 1
                Dim Parameter As ViewParameter = Parameters(p)
                ' Value has ObjectIdentifier stripped when one is set, e.g. "ID:5" with identifier
                ' "ID:" compares as "5". Both name and value comparisons are case-insensitive.
                If Parameter.Name.Replace("@", "") = ParameterName And If(String.IsNullOrEmpty(Parameter.ObjectIdentifier), Parameter.Value, Parameter.Value.Replace(Parameter.ObjectIdentifier, "")) = ParameterValue Then
                    ' The first matching parameter decides; if none match the function falls
                    ' through and returns False.
                    Return True
                End If
            Next

        Catch ex As Exception
            ' Any exception during the scan, such as a null Value, counts as not enabled.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles the Back button despite its name.
    ''' </summary>
    Private Sub PageCancelClick(sender As Object, e As DevExpress.XtraWizard.WizardCommandButtonClickEventArgs) Handles WizardControl1.PrevClick
        GoToPreviousPage(CType(e.Page.Name.Replace("WizardPage", ""), Integer))
    End Sub

    Private Sub GoToPreviousPage(ByVal PageNumber As Integer)
        Try
            Dim PreviousPageNumber = PageNumber - 1
            Dim previousPage As DevExpress.XtraWizard.WizardPage = GetWizardPage(PreviousPageNumber)

            Dim WizardPageInfo As WizardPageInfo = GetWizardPageInfo(previousPage)
            ' Resets the control count of the page being returned to.
            WizardPageInfo.ControlsAdded = 0

            Dim FirstScreenHasControl As Boolean = False
            ' The panel is not cleared going back, so controls left by an earlier forward fill are
            ' what mark the page as having content.
            For c = previousPage.Controls.Count - 1 To 0 Step -1
                If previousPage.Controls(c).Name = "TableLayoutPanel1" Then
                    If previousPage.Controls(c).Controls.Count > 0 Then
                        FirstScreenHasControl = True
                        Exit For
                    End If
                End If
            Next

            ' An empty previous page is skipped by stepping back once more, as long as that page
            ' allows Back.
            If Not FirstScreenHasControl Then
                If previousPage.AllowBack Then
                    WizardControl1.SelectedPageIndex -= 1
                    GoToPreviousPage(PreviousPageNumber)
                End If
            End If

        Catch ex As Exception
            ' Logged with the same code as forward navigation.
            VDMLog(LogTarget, "", "ParameterWizard", False, "", "Error", 13173, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

End Class
End Namespace
