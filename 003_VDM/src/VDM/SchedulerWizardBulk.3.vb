' Builds the parameter pages of a bulk scheduling wizard at run time and turns what the user picks
' on those pages into parameter values. CreateParameterPages inserts one page per parameter page
' of SelectedView, each holding a left panel and a scroll container that GetPageScroll can find
' again by name. Button handlers find their sibling controls by name within the same parent: the
' grid "AGV", the list box "LBX", or the MemoEdit named after the parameter. ChangeParameter then
' joins a list box's items into one value string and sets bErrorOnNext when a required parameter
' is left empty. Option Compare Text makes every = and Select Case string test in this file
' case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraWizard

Namespace VDM
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Global Variables"
    ''' <summary>
    ''' The view whose Parameters drive page creation, the browse buttons and ChangeParameter; it
    ''' must be set before any of them run.
    ''' </summary>
    Private SelectedView As ViewInfo
    ''' <summary>
    ''' Set to True by ChangeParameter when a required parameter ends up empty.
    ''' </summary>
    Private bErrorOnNext As Boolean
    ''' <summary>
    ''' Set to True when CreateParameterPages starts adding pages.
    ''' </summary>
    Private bCreatingNewPage As Boolean
#End Region
#Region "ListBox Code"

    ''' <summary>
    ''' Copies the first column of every grid row into the list box, skipping values it already
    ''' holds. The grid selection is used only to collect the rows and is cleared again at the end.
    ''' Any exception is swallowed, so a missing "LBX" or "AGV" sibling just leaves the list
    ''' unchanged.
    ''' </summary>
    Private Sub bSelectAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim LbxAll As ListBoxControl = DirectCast(sender.Parent.Controls("LBX"), ListBoxControl)
            Dim AGV As ColumnView = DirectCast(DirectCast(sender.Parent.Controls("AGV"), DevExpress.XtraGrid.GridControl).MainView, ColumnView)
            AGV.SelectAll()
            Dim DataRowList As New ArrayList
            For i = 0 To AGV.SelectedRowsCount - 1
                ' Selected row handles below zero are not data rows, so GetDataRow is only asked
                ' for handles of zero or more.
                If AGV.GetSelectedRows()(i) >= 0 Then
                    DataRowList.Add(AGV.GetDataRow(AGV.GetSelectedRows()(i)))
                End If
            Next
            Try
                AGV.BeginUpdate()
                For i = 0 To DataRowList.Count - 1
                    Dim Row As DataRow = DirectCast(DataRowList.Item(i), DataRow)
                    ' Contains stops duplicates, both within the grid and against items added
                    ' earlier, so pressing the button twice adds nothing new.
                    If LbxAll.Items.Contains(Row(0)) Then
                        Continue For
                    End If
                    LbxAll.Items.Add(Row(0))
                Next
            Finally
                AGV.EndUpdate()
            End Try


            AGV.ClearSelection()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds the first-column value of the first selected grid row to the list box. With no row
    ''' selected, First throws and the empty Catch ends the handler.
    ''' </summary>
    Private Sub bSelectBox_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim LbxAll As ListBoxControl = DirectCast(sender.Parent.Controls("LBX"), ListBoxControl)
            Dim AGV As ColumnView = DirectCast(DirectCast(sender.Parent.Controls("AGV"), DevExpress.XtraGrid.GridControl).MainView, ColumnView)
            Dim DataRow As String = CStr(AGV.GetRowCellValue(AGV.GetSelectedRows().First(), AGV.Columns(0)))
            If DataRow Is Nothing Then
                Exit Sub
            End If
            If LbxAll.Items.Contains(DataRow) Then
                Exit Sub
            End If
            LbxAll.Items.Add(DataRow)
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Functions"
    Private Sub bSelectMulty_Click(sender As Object, e As EventArgs)
        Try
            For Each p As ViewParameter In SelectedView.Parameters
                If (p.Name.Replace("@", "") = DirectCast(sender, SimpleButton).Name.Replace("bSelectMulty_", "")) Then
                    Select Case p.DialogType
                        Case "File"
                            Dim d As New OpenFileDialog
                            d.FileName = ""
                            Dim r As DialogResult = d.ShowDialog
                            If d.FileName <> "" Then
                                DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(DirectCast(sender, SimpleButton).Name.Replace("bSelectMulty_", "")), MemoEdit).Text = d.FileName
                            End If
                        Case "Files"
                            Dim d As New OpenFileDialog
                            Dim MultipleF As String
                            Dim i As Integer
                            d.FileName = ""
                            d.Multiselect = True
                            d.ShowDialog()
                            If d.FileName <> "" Then
                                MultipleF = ""
                                ' Paths are joined with ";" and no trailing separator: picking
                                ' a.txt then b.txt gives "a.txt;b.txt" with full paths.
                                For i = 0 To d.FileNames.Count - 1
                                    If i = 0 Then
                                        MultipleF = d.FileNames(i)
                                    Else
                                        MultipleF = MultipleF & ";" & d.FileNames(i)
                                    End If
                                Next
                                DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(DirectCast(sender, SimpleButton).Name.Replace("bSelectMulty_", "")), MemoEdit).Text = MultipleF
                            End If
                        Case "Folder"
                            Dim d As New FolderBrowserDialog
                            d.SelectedPath = ""
                            d.ShowDialog()
                            If d.SelectedPath <> "" Then
                                DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(DirectCast(sender, SimpleButton).Name.Replace("bSelectMulty_", "")), MemoEdit).Text = d.SelectedPath
                            End If
                    End Select
                    ' Only the first parameter whose name matches is handled.
                    Exit For
                End If
            Next
            ' The MemoEdit beside the button, in the same parent, is resized to fit the new text.
            DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(DirectCast(sender, SimpleButton).Name.Replace("bSelectMulty_", "")), MemoEdit).Height = DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(DirectCast(sender, SimpleButton).Name.Replace("bSelectMulty_", "")), MemoEdit).CalcAutoHeight()
        Catch ex As Exception

        End Try
    End Sub

#Region "helpers"

    ''' <summary>
    ''' Removes the selected list box items, walking from the last selected entry back to the first.
    ''' Each Remove shrinks SelectedItems, so a forward walk would skip entries or run past the end.
    ''' </summary>
    Private Sub bSeparateTo_ItemClick(sender As Object, e As EventArgs)
        Dim listbox As ListBoxControl
        listbox = DirectCast(sender.Parent.Controls("LBX"), ListBoxControl)
        Dim currentindex As Integer = listbox.SelectedItems.Count - 1
        For i As Integer = currentindex To 0 Step -1
            listbox.Items.Remove(listbox.SelectedItems(i))
        Next
    End Sub
    ''' <summary>
    ''' Empties the sibling "LBX" list box in one step.
    ''' </summary>
    Private Sub bSeparateAll_ItemClick(sender As Object, e As EventArgs)
        Dim listbox As ListBoxControl
        listbox = DirectCast(sender.Parent.Controls("LBX"), ListBoxControl)
        listbox.Items.Clear()
    End Sub
    ''' <summary>
    ''' Same backward removal as bSeparateTo_ItemClick, so both handlers behave the same.
    ''' </summary>
    Private Sub bSeparate_Click(sender As Object, e As EventArgs)
        Dim listbox As ListBoxControl
        listbox = DirectCast(sender.Parent.Controls("LBX"), ListBoxControl)
        Dim currentindex As Integer = listbox.SelectedItems.Count - 1
        For i As Integer = currentindex To 0 Step -1
            listbox.Items.Remove(listbox.SelectedItems(i))
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Returns the parameters sorted by Order, which is expected to run from 1 to Count. For each
    ''' slot i it keeps the first parameter with Order i+1, so duplicates after the first and orders
    ''' outside that range are dropped. Example: orders 2,1,1 give the second parameter, then the
    ''' first, and slot 3 stays empty. The nested loop makes the cost grow with the square of the
    ''' count.
    ''' </summary>
    Private Function GetParameters(ByVal lParameters As List(Of ViewParameter)) As List(Of ViewParameter)
        Dim ParamList As New List(Of ViewParameter)

        For i = 0 To lParameters.Count - 1
            For ii = 0 To lParameters.Count - 1
                Dim p As ViewParameter = lParameters.Item(ii)
                If p.Order = i + 1 Then
                    If p.ResetOnSearch = True Then
                    End If
                    ParamList.Add(p)
                    Exit For
                End If
            Next
        Next

        Return ParamList
    End Function

    ''' <summary>
    ''' Finds the WizardPageInfo that holds this page, compared by reference. When none matches it
    ''' returns a new, empty WizardPageInfo instead of Nothing, so callers never get a null.
    ''' </summary>
    Private Function GetPage(ByVal p As WizardPage) As WizardPageInfo
        For i = 0 To WizardPages.Count - 1
            Dim Pg As WizardPageInfo = WizardPages.Item(i)
            If Pg.Page Is p Then
                Return Pg
            End If
        Next
        Return New WizardPageInfo
    End Function

    ''' <summary>
    ''' Looks only at the page's direct children for the container created in CreateParameterPages.
    ''' If none is found it returns a new control that is not on the page, so anything added to it
    ''' never appears.
    ''' </summary>
    Private Function GetPageScroll(ByVal WPage As WizardPage) As XtraScrollableControl
        For Each RControl As Control In WPage.Controls
            If RControl.Name = ("XSC_ScrollContainer") Then
                Return DirectCast(RControl, XtraScrollableControl)
            End If
        Next
        Return New XtraScrollableControl
    End Function

    ''' <summary>
    ''' Adds one page per parameter page of SelectedView and records each page in WizardPages with
    ''' ControlsAdded at 0. Every page goes in at Count - 1, just before the last page. That keeps
    ''' the new pages in order and leaves the existing last page at the end.
    ''' </summary>
    Private Sub CreateParameterPages()
        ''add new pages
        bCreatingNewPage = True
        For i = 1 To SelectedView.NumberOfParameterPages 'loop trought the pages
            Dim NewControl As New WizardPage
            ' The index is offset by 9, so the first added page is named "PN_WizardPage10".
            NewControl.Name = "PN_WizardPage" & (i + 9)
            Dim resp As Boolean = Me.WizardControl1.Pages.Insert(Me.WizardControl1.Pages.Count - 1, NewControl)

            NewControl.Text = "Search Pg" & i
            NewControl.DescriptionText = "The options you selected for creating a new task will appear in this wizard"

            ' The side panel takes its back colour from the status bar background of the current
            ' ribbon skin. Default look and feel is turned off below so this colour is used.
            Dim sk = DevExpress.Skins.RibbonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default)
            Dim backColor = sk(DevExpress.Skins.RibbonSkins.SkinStatusBarBackground).Color.BackColor

            Dim PBPanel As New PanelControl With {
                    .Name = "PN_SearchParameters"}
            PBPanel.Width = 70 * Controlchars.DPI

            NewControl.Controls.Add(PBPanel)
            PBPanel.Dock = DockStyle.Left
            PBPanel.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
            PBPanel.LookAndFeel.UseDefaultLookAndFeel = False
            PBPanel.LookAndFeel.UseWindowsXPTheme = False
            PBPanel.BorderStyle = BorderStyles.NoBorder
            PBPanel.BackColor = backColor

            ' GetPageScroll finds this container by its name, so the name must not change.
            ' AutoScroll lets long parameter lists scroll.
            Dim PbPage As New XtraScrollableControl With {
                    .Name = "XSC_ScrollContainer",
                    .Dock = DockStyle.Fill,
                    .AutoScroll = True
                }
            NewControl.Controls.Add(PbPage)

            Dim NewPageInfo As New WizardPageInfo With {
                    .Page = NewControl,
                    .ControlsAdded = 0
                }

            WizardPages.Add(NewPageInfo)
            NewControl.AllowFinish = False
            NewControl.AllowNext = True
            NewControl.AllowBack = True
            NewControl.AllowCancel = True

        Next
    End Sub

    Private Sub cWizardfile_SelectedPageChanging(ByVal sender As Object, ByVal e As WizardPageChangingEventArgs) Handles WizardControl1.SelectedPageChanging
        ' Moves back skip this handler; only forward moves reach the page check.
        If e.Direction = DevExpress.XtraWizard.Direction.Backward Then Exit Sub
        If e.Page Is PageEmailAndAlerts Then

        End If
    End Sub

    ''' <summary>
    ''' Opens the view of ASJob into a local that hides the SelectedView field, so the field is left
    ''' unchanged. It shows a ParameterWizard for that view. When InitializeWizard reports
    ''' ClosedNoParameters, the wizard is disposed without being shown.
    ''' </summary>
    Private Sub lnkOpenTestWizzard_Click(sender As Object, e As EventArgs)
        Dim SelectedView As ViewInfo = mdlGeneral.OpenView(ASJob.View, False, True, Nothing)
        Dim Wizard As New ParameterWizard
        Wizard.CurrentReport = SelectedView
        Wizard.InitializeWizard()
        If Wizard.ClosedNoParameters = True Then
            Wizard.Dispose()
            Exit Sub
        End If
        Dim Result As DialogResult = Wizard.ShowDialog()
        Wizard.Dispose()

    End Sub
    ''' <summary>
    ''' Button is the parameter's container: its Name equals the parameter name without "@", and its
    ''' child "LBX" holds the chosen values. The items are joined with commas into p.Value. A "View
    ''' Based Column" gets a bare list, while other types are wrapped in one pair of single quotes.
    ''' An empty list falls back to DefaultQueryValue.
    ''' </summary>
    Private Sub ChangeParameter(ByVal Button As Control)
        '// we need to find the parameter button affected
        For i = 0 To SelectedView.Parameters.Count - 1
            Dim p As ViewParameter = SelectedView.Parameters.Item(i)
            If p.Name.Replace("@", "") = Button.Name Then
                Dim LbxValues As ListBoxControl = DirectCast(Button.Controls.Item("LBX"), ListBoxControl) 'find the parameter LISTBOX
                ' Starting with "'" opens the quoted list; a "View Based Column" starts empty
                ' instead.
                Dim FormatString As String = "'"
                If p.Type = "View Based Column" Then FormatString = ""


                For ii = 0 To LbxValues.Items.Count - 1
                    Dim IndSearchString As String = ""
                    ' Only the text before the first " [" is used, so the item "North [12]"
                    ' becomes "North".
                    Dim parts() As String = Split(LbxValues.Items.Item(ii), " [", , vbTextCompare)
                    IndSearchString = parts(0)
                    ' For Varchar2 and Char, each ObjectIdentifier inside the value is doubled
                    ' before the value is wrapped in that same identifier.
                    If p.DataType = "Varchar2" Or p.DataType = "Char" Then IndSearchString = Replace(IndSearchString, p.ObjectIdentifier, p.ObjectIdentifier & p.ObjectIdentifier)

                    If p.Type = "View Based Column" Then
                        Select Case p.DataType

                            Case "Varchar"
                                If ii = (LbxValues.Items.Count - 1) Then
                                    FormatString = FormatString & IndSearchString
                                Else
                                    FormatString = FormatString & IndSearchString & ","
                                End If

                            Case "Varchar2"
                                If ii = (LbxValues.Items.Count - 1) Then
                                    FormatString = FormatString & p.ObjectIdentifier & IndSearchString & p.ObjectIdentifier
                                Else
                                    FormatString = FormatString & p.ObjectIdentifier & IndSearchString & p.ObjectIdentifier & ","
                                End If

                            Case "Char"
                                If ii = (LbxValues.Items.Count - 1) Then
                                    FormatString = FormatString & p.ObjectIdentifier & IndSearchString & p.ObjectIdentifier
                                Else
                                    FormatString = FormatString & p.ObjectIdentifier & IndSearchString & p.ObjectIdentifier & ","
                                End If
                            Case Else
                                If ii = (LbxValues.Items.Count - 1) Then
                                    FormatString = FormatString & IndSearchString
                                Else
                                    FormatString = FormatString & IndSearchString & ","
                                End If
                        End Select
                    Else
                        Select Case p.DataType
                            Case "Varchar"
                                If ii = (LbxValues.Items.Count - 1) Then
                                    ' For a type that is not view based, the last item closes the
                                    ' quote. With items A and B of type Varchar, FormatString is
                                    ' "'A,B'", while the view-based form would be "A,B".
                                    FormatString = FormatString & IndSearchString & "'"
                                Else
                                    FormatString = FormatString & IndSearchString & ","
                                End If
                            Case "Varchar2"
                                If ii = (LbxValues.Items.Count - 1) Then
                                    ' For Varchar2 and Char, each item is wrapped in
                                    ' ObjectIdentifier. With identifier q, items A and B give
                                    ' "'qAq,qBq'".
                                    FormatString = FormatString & p.ObjectIdentifier & IndSearchString & p.ObjectIdentifier & "'"
                                Else
                                    FormatString = FormatString & p.ObjectIdentifier & IndSearchString & p.ObjectIdentifier & ","
                                End If
                            Case "Char"
                                If ii = (LbxValues.Items.Count - 1) Then
                                    FormatString = FormatString & p.ObjectIdentifier & IndSearchString & p.ObjectIdentifier & "'"
                                Else
                                    FormatString = FormatString & p.ObjectIdentifier & IndSearchString & p.ObjectIdentifier & ","
                                End If
                            Case Else
                                If ii = (LbxValues.Items.Count - 1) Then
                                    FormatString = FormatString & IndSearchString & "'"
                                Else
                                    FormatString = FormatString & IndSearchString & ","
                                End If
                        End Select
                    End If

                Next

                ' "'" or "" means no item was appended, so the default value is used.
                If FormatString = "'" Or FormatString = "" Then
                    p.Value = p.DefaultQueryValue
                Else
                    p.Value = FormatString
                End If

                If p.Required = True Then
                    ' A required parameter counts as empty when its value is "" or only two
                    ' identifiers with nothing between them.
                    If p.Value = "" Or p.Value = p.ObjectIdentifier & p.ObjectIdentifier Then
                        bErrorOnNext = True
                    End If

                End If
                ' Only the first parameter whose name matches the button is updated.
                Exit For
            End If
        Next
    End Sub
#End Region

End Class
End Namespace
