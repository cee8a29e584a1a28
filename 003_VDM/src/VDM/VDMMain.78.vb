' Handles three actions on the main ribbon form: opening the visualizer for the current view,
' cleaning up parameter edits in the property grid, and filling a parameter's text box from file
' or folder dialogs. All three read and write shared state on AppGlobals.Session, and each gets
' its display text from AppGlobals.StringStore. Option Compare Text makes every string comparison
' with = here case-insensitive, including the checks on file extension, dialog response, cell
' value and parameter name.
Option Compare Text

Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports System.IO
Imports System.Linq.Dynamic
Imports DevExpress.DataAccess.ConnectionParameters
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.DataAccess.Sql
Imports DevExpress.DataAccess
Imports DevExpress.XtraPrinting
Imports DevExpress.Utils.Menu
Imports System.Drawing.Printing
Imports System.Data
Imports DevExpress.XtraCharts
Imports System.Windows.Forms.DataVisualization.Charting
Imports DevExpress.DataAccess.Excel
Imports DevExpress.XtraEditors
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraReports.UserDesigner
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Put back into the selected parameter when an edit leaves its name empty, and cleared after
    ''' each name or prompt edit.
    ''' </summary>
    Private PreviousParameterName As String

    ''' <summary>
    ''' Opens the visualizer when the session has any result data; a view with no file path is saved
    ''' first.
    ''' </summary>
    Private Sub btnVisualizeDesigner_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnVisualizeDesigner.ItemClick
        Dim ThisView As ViewInfo = AppGlobals.Session.ViewDesigner.ReturnView
        ' Or evaluates all three counts, and any one that is above zero is enough to continue.
        If AppGlobals.Session.DataBinding.BindingTableFiltered.Rows.Count > 0 Or AppGlobals.Session.ResultTable.Rows.Count > 0 Or AppGlobals.Session.ResultDataSet.Tables.Count > 0 Then
            ' An existing view path needs no save, so the visualizer opens at once.
            If AppGlobals.Session.ViewFilePath <> "" Then
                AppGlobals.Project.Forms.Visualize.Show()
                Exit Sub
            End If

            SaveFileDialog1.Filter = AppGlobals.Session.ViewFileFilter & AppGlobals.StringStore.GetString(84184)
            SaveFileDialog1.InitialDirectory = AppGlobals.Session.Options.DefaultViewDirectory
            SaveFileDialog1.DefaultExt = AppGlobals.StringStore.GetString(84259)

            ' ViewFilePath is empty at this point, because a non-empty path returned above.
            AppGlobals.Session.LayoutFilePath = AppGlobals.Session.ViewFilePath 'this is the file path string we will use to save the view
            SaveFileDialog1.FileName = AppGlobals.Session.ViewFilePath
            Dim myDialogResult As DialogResult = SaveFileDialog1.ShowDialog
            ' The chosen name is stored before the cancel check, and on cancel the method stops
            ' before anything is written.
            AppGlobals.Session.ViewFilePath = SaveFileDialog1.FileName

            If myDialogResult = DialogResult.Cancel Then
                AppGlobals.Session.Cancelled = True
                Exit Sub
            End If

            ThisView.Version = New Version(Application.ProductVersion)

            If ThisView.ViewName = "" Then ThisView.ViewName = AppGlobals.Session.ViewFilePath

            ' The extension picks the XML writer; an extension that matches neither writes no
            ' file, though the steps below still run.
            If IO.Path.GetExtension(AppGlobals.Session.ViewFilePath).ToUpper = AppGlobals.StringStore.GetString(34148) Then
                AppGlobals.ViewFiles.WriteXMLView(AppGlobals.Session.ViewDesigner.View)
            ElseIf IO.Path.GetExtension(AppGlobals.Session.ViewFilePath).ToUpper = AppGlobals.StringStore.GetString(83557) Then
                AppGlobals.ViewFiles.WriteXMLReportLayout(AppGlobals.Session.ViewDesigner.ReturnView, False)
            End If
            ' Clearing Modified and retitling the form show that the view now matches its file.
            AppGlobals.Session.Modified = False

            Me.Text = GetFormText(AppGlobals.Session.ViewFilePath)

            AppGlobals.Session.Usage.ViewsSaved += 1
            AppGlobals.Project.Forms.Visualize.Show()
        Else
            ' Without any result data the user is asked whether to start a search.
            Dim YesNoDialog As New VDMYesNoMessageBox
            YesNoDialog.LabelControl1.Text = AppGlobals.StringStore.GetString(380349)
            YesNoDialog.YesNoType = AppGlobals.StringStore.GetString(380667)
            YesNoDialog.ShowDialog()
            ' The response is read before Dispose so it remains available afterwards.
            Dim YesNoResponse = YesNoDialog.Response
            YesNoDialog.Dispose()
            If YesNoResponse = AppGlobals.StringStore.GetString(9300) Then
                VDMInitiateSearch()
            End If
            ' The navigation moves to the view page whatever the answer was.
            NavBarMain.SelectedItem = NavBarItemView
        End If
    End Sub

    Private Sub ParameterGrid_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles ParameterGrid.CellValueChanged
        Try
            ' CellValueChangedEventArgs derives from RowEventArgs, and the cast exposes the edited
            ' row's name.
            If CType(e, DevExpress.XtraVerticalGrid.Events.RowEventArgs).Row.Name = AppGlobals.StringStore.GetString(388577) Or CType(e, DevExpress.XtraVerticalGrid.Events.RowEventArgs).Row.Name = AppGlobals.StringStore.GetString(388592) Then 'This is either parametername or parameterpromptname
                Dim ThisView As ViewInfo = AppGlobals.Session.ViewDesigner.ReturnView
                Me.ParameterScrollableControl.Controls.Clear()
                Dim ParameterObject As ViewParameter = ParameterGrid.SelectedObject
                ' A blank name falls back to the remembered one, so the parameter never ends up
                ' unnamed.
                If ParameterObject.Name = "" Then ParameterObject.Name = PreviousParameterName 'this is so that we don't allow blank parameter names
                PreviousParameterName = ""
                ' Characters that match the stored pattern are removed from the name.
                ParameterObject.Name = System.Text.RegularExpressions.Regex.Replace(ParameterObject.Name, AppGlobals.StringStore.GetString(388607), "")
                ' Every copy of the marker string is removed and then one is added at each end, so
                ' a name that already had markers, even inside it, ends up with exactly one at
                ' each end and never stacks them.
                ParameterObject.Name = AppGlobals.StringStore.GetString(14732) & ParameterObject.Name.Replace(AppGlobals.StringStore.GetString(14732), "") & AppGlobals.StringStore.GetString(14732)
                ' The list shows the name without markers; it needs a valid SelectedIndex,
                ' otherwise the Catch below ends the handler.
                ViewParameterListbox.Items(ViewParameterListbox.SelectedIndex) = ParameterObject.Name.Replace(AppGlobals.StringStore.GetString(14732), "")
                ' Setting the same object again and refreshing makes the grid show the cleaned
                ' name.
                ParameterGrid.SelectedObject = ParameterObject
                ParameterGrid.Refresh()
                ' Input-control criteria are rebuilt across the session because they depend on
                ' parameter names.
                AppGlobals.Session.UpdateInputControlCriteriaAll()
            ElseIf CType(e, DevExpress.XtraVerticalGrid.Events.RowEventArgs).Row.Name = AppGlobals.StringStore.GetString(388634) Then
                Dim ParameterObject As ViewParameter = ParameterGrid.SelectedObject
                ' The comparison is late-bound on e.Value and ignores case. With NLSDates on, both
                ' branches set the same format. With it off, a match gives the format from string
                ' 101282 and any other value gives 156667.
                If e.Value = AppGlobals.StringStore.GetString(157983) Then
                    If AppGlobals.Session.Options.NLSDates Then
                        ParameterObject.DateFormat = AppGlobals.StringStore.GetString(15350)
                    Else
                        ParameterObject.DateFormat = AppGlobals.StringStore.GetString(101282)
                    End If
                Else
                    If AppGlobals.Session.Options.NLSDates Then
                        ParameterObject.DateFormat = AppGlobals.StringStore.GetString(15350)
                    Else
                        ParameterObject.DateFormat = AppGlobals.StringStore.GetString(156667)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills a parameter's MemoEdit from a dialog. The button's name, once the suffix string is
    ''' removed, is both the parameter name without markers and the key of the MemoEdit inside the
    ''' same parent.
    ''' </summary>
    Private Sub ParameterBrowseButton_Click(sender As Object, e As EventArgs)
        Try
            Dim ThisView As ViewInfo = AppGlobals.Session.ViewDesigner.ReturnView

            For Each myParameter As ViewParameter In ThisView.Parameters
                ' The view's parameters are matched on their name with markers removed.
                If myParameter.Name.Replace(AppGlobals.StringStore.GetString(14732), "") = CType(sender, SimpleButton).Name.Replace(AppGlobals.StringStore.GetString(158896), "") Then
                    ' DialogType decides between a single file, several files or a folder.
                    Select Case myParameter.DialogType
                        Case AppGlobals.StringStore.GetString(119103)
                            Dim objOpenFileDialog As New OpenFileDialog
                            objOpenFileDialog.FileName = ""
                            Dim myDialogResult As DialogResult = objOpenFileDialog.ShowDialog
                            ' An empty FileName after the dialog leaves the MemoEdit unchanged.
                            If objOpenFileDialog.FileName <> "" Then
                                ' The MemoEdit is looked up by name in the button's parent
                                ' Controls collection.
                                Dim mymemoedit As MemoEdit = CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace(AppGlobals.StringStore.GetString(158896), ""))
                                mymemoedit.Text = objOpenFileDialog.FileName
                            End If
                        Case AppGlobals.StringStore.GetString(77373)
                            Dim objOpenFileDialog As New OpenFileDialog
                            objOpenFileDialog.FileName = ""
                            objOpenFileDialog.Multiselect = True
                            Dim myDialogResult As DialogResult = objOpenFileDialog.ShowDialog
                            If objOpenFileDialog.FileName <> "" Then
                                Dim myStr As String = ""
                                ' Selected files are joined with the stored separator; for three
                                ' files A, B and C the text becomes A, separator, B, separator, C.
                                For i = 0 To objOpenFileDialog.FileNames.Count - 1
                                    If i = 0 Then
                                        myStr = objOpenFileDialog.FileNames(i)
                                    Else
                                        myStr += AppGlobals.StringStore.GetString(25539) & objOpenFileDialog.FileNames(i)
                                    End If
                                Next
                                Dim mymemoedit As MemoEdit = CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace(AppGlobals.StringStore.GetString(158896), ""))
                                mymemoedit.Text = myStr
                            End If
                        Case AppGlobals.StringStore.GetString(119084)
                            Dim objFolderBrowser As New FolderBrowserDialog
                            objFolderBrowser.SelectedPath = ""
                            objFolderBrowser.ShowDialog()
                            ' An empty SelectedPath after the dialog leaves the text unchanged.
                            If objFolderBrowser.SelectedPath <> "" Then
                                Dim mymemoedit As MemoEdit = CType(sender, SimpleButton).Parent.Controls(CType(sender, SimpleButton).Name.Replace(AppGlobals.StringStore.GetString(158896), ""))
                                mymemoedit.Text = objFolderBrowser.SelectedPath
                            End If
                    End Select
                    ' Only the first matching parameter is handled.
                    Exit For
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
