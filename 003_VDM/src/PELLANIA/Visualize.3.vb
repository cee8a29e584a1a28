' Handles saving, closing and data supply for the dashboard designer form. The Save button and the
' close prompt both settle on a target file, either the existing MasterFile or a path picked in
' SaveFileDialog1, then choose SaveDashboard or SaveDashboardBinary by the file's extension, clear
' ViewIsModified and refresh the window titles. The _NavigatedStack flag is set when the designer
' finishes loading a dashboard and controls whether item-control events refresh the title and
' navigation buttons. AsyncDataLoading gives each dashboard data source a copy of a table from the
' form's shared view data. Option Compare Text makes the string = and Select Case comparisons here
' case-insensitive, including the extension and data-source name checks.
Option Compare Text

Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports Oracle.ManagedDataAccess.Client
Imports System.Drawing.Printing
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Net.NetworkInformation
Imports CrystalDecisions.Shared
Imports Microsoft.Win32
Imports System.Math
Imports NAudio
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.UI
Imports DevExpress.Office.Utils
Imports DevExpress.Office.Model
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraReports
Imports DevExpress.XtraCharts.Printing
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Drawing
Imports Newtonsoft.Json
Imports System.Net.Http
Imports DevExpress.XtraRichEdit.Export
Imports DevExpress.XtraScheduler.XtraScheduling
Imports DevExpress.XtraRichEdit
Imports DevExpress.Utils.Frames
Imports DevExpress.Spreadsheet
Imports DevExpress.Dashboard
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports DevExpress.DataProcessing
Imports DevExpress.XtraReports.Expressions
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraTreeList.Menu
Imports DevExpress.XtraPrinting.Native.ExportOptionsPropertiesNames
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Container
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.DashboardCommon.ViewModel
Imports DevExpress.Office.Interfaces
Imports DevExpress.DashboardCommon.DataAccess
Imports DevExpress.DashboardCommon.Data
Imports DevExpress.DashboardCommon.Widgets
Imports DevExpress.XtraCharts.Model
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraRichEdit.Internal
Imports DevExpress.XtraPivotGrid.Printing
Imports System.Net.Mime.MediaTypeNames
Imports DevExpress.XtraPivotGrid.Customization


Namespace PELLANIA
Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents SaveFileDialog1 As SaveFileDialog

    ''' <summary>
    ''' Becomes True once DashboardLoaded fires and is never reset in this class, so every
    ''' item-control event after the first load refreshes the title and navigation buttons.
    ''' </summary>
    Private _NavigatedStack As Boolean


    Private Sub btnSaveView_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSave.ItemClick
        Try


            Dim MyViewInfo As ViewInfo
            MyViewInfo = CurrentDashboard.ReturnView
            ' With a known file the view is overwritten in place and no dialog is shown.
            If MasterFile <> "" Then
                FromSaveAs = True
                SuggestedFile = MasterFile
                ' The current file is backed up before either save routine writes over it.
                PELLANIAMain.CreateViewBackup(MasterFile)
                ' The extension picks the format: the standard extension goes to SaveDashboard,
                ' the compressed one to SaveDashboardBinary with False. Because of Option Compare
                ' Text, the equality would match regardless of case even without ToUpper.
                If Path.GetExtension(MasterFile).ToUpper = My.Resources.View_File_Extension_Standard Then
                    SaveDashboard(MyViewInfo)
                ElseIf Path.GetExtension(MasterFile).ToUpper = My.Resources.View_File_Extension_Compressed Then
                    SaveDashboardBinary(MyViewInfo, False)
                End If
                ViewIsModified = False
                Me.Text = My.Resources.Visualize
                PELLANIA.PELLANIAMain.Text = PELLANIAMain.GetFormText(MasterFile)

            Else
                ' Untitled view: the dialog opens in the default view directory with only the
                ' all-files filter, unless the view's own name changes the filter below.
                SaveFileDialog1.Filter = FileFilter & My.Resources.All_files_all_files
                SaveFileDialog1.InitialDirectory = SysParam.DefaultViewDirectory
                SuggestedFile = MasterFile
                SaveFileDialog1.FileName = MasterFile
                MasterFile = SaveFileDialog1.FileName
                Dim res As DialogResult
                Dim blnSetDefExt As Boolean = False
                ' A view that already has a name seeds the dialog. For example, a ViewName ending
                ' in the compressed extension sets the compressed default extension and puts the
                ' compressed filter ahead of all files. Any other extension leaves the filter from
                ' above.
                If MyViewInfo.ViewName <> "" Then
                    Select Case Path.GetExtension(MyViewInfo.ViewName).ToUpper
                        Case My.Resources.View_File_Extension_Standard
                            SaveFileDialog1.DefaultExt = My.Resources.View_File_Extension_Standard_Alone
                        Case My.Resources.View_File_Extension_Compressed
                            SaveFileDialog1.DefaultExt = My.Resources.View_File_Extension_Compressed_Alone
                            SaveFileDialog1.Filter = FileFilter & My.Resources.XtraFileDialog_Filter_Compressed & FileFilter & My.Resources.All_files_all_files
                    End Select
                    SaveFileDialog1.FileName = MyViewInfo.ViewName
                    SuggestedFile = MyViewInfo.ViewName
                End If

                res = SaveFileDialog1.ShowDialog
                If res = Windows.Forms.DialogResult.Cancel Then
                    ' Cancel is a form-level flag. Nothing is written, and ViewIsModified keeps
                    ' its value.
                    Cancel = True
                Else
                    ' The chosen path becomes MasterFile, so the next Save takes the direct
                    ' overwrite branch above.
                    MasterFile = SaveFileDialog1.FileName
                    FromSaveAs = True
                    If Path.GetExtension(MasterFile).ToUpper = My.Resources.View_File_Extension_Standard Then
                        SaveDashboard(MyViewInfo)
                    ElseIf Path.GetExtension(MasterFile).ToUpper = My.Resources.View_File_Extension_Compressed Then
                        If blnSetDefExt = True Then
                            CurrentDashboard.View.ViewName = MasterFile
                        End If
                        SaveDashboardBinary(MyViewInfo, False)


                    End If
                    ViewIsModified = False
                    ' Saves are counted only on this dialog path, not when an existing file is
                    ' overwritten.
                    LicenseUsage.ViewsSaved += 1
                    ViewIsModified = False
                    Me.Text = My.Resources.Visualize
                    PELLANIA.PELLANIAMain.Text = PELLANIAMain.GetFormText(MasterFile)

                End If


            End If

        Catch ex As Exception
            ' Any exception from the backup, dialog or save routines is shown as a message box
            ' instead of propagating out of the click handler.
            MessageBox.Show(ex.Message)

        End Try
    End Sub

    Private Sub DashboardDesigner1_DashboardClosing(sender As Object, e As DevExpress.DashboardWin.DashboardClosingEventArgs) Handles DashboardDesigner1.DashboardClosing
        ' Telling the designer that nothing is modified suppresses its own unsaved-changes
        ' handling. The save prompt is driven by ViewIsModified in FormClosing instead.
        e.IsDashboardModified = False
    End Sub

    Private Sub DashboardDesigner1_DashboardItemControlUpdated(sender As Object, e As DevExpress.DashboardWin.DashboardItemControlEventArgs) Handles DashboardDesigner1.DashboardItemControlUpdated
        ' Before the first DashboardLoaded, item controls being built do not touch the title or
        ' navigation buttons.
        If _NavigatedStack = True Then
            Me.Text = My.Resources.Dashboard

            UpdateNavigationButtons()
        End If
    End Sub

    ''' <summary>
    ''' Same gating as the Updated handler, so newly created item controls also refresh the title
    ''' and buttons after a load.
    ''' </summary>
    Private Sub DashboardDesigner1_DashboardItemControlCreated(sender As Object, e As DevExpress.DashboardWin.DashboardItemControlEventArgs) Handles DashboardDesigner1.DashboardItemControlCreated
        If _NavigatedStack = True Then
            Me.Text = My.Resources.Dashboard

            UpdateNavigationButtons()
        End If

    End Sub

    Private Sub DashboardDesigner1_DashboardLoaded(sender As Object, e As DevExpress.DashboardWin.DashboardLoadedEventArgs) Handles DashboardDesigner1.DashboardLoaded
        ' Opens the gate checked by the item-control handlers.
        _NavigatedStack = True
    End Sub

    Private Sub Visualize_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim result As String
        ' The prompt appears only when there are unsaved changes. Otherwise the close goes ahead
        ' untouched.
        If ViewIsModified = True Then
            Dim msgbox As New PELLANIAYesNoCancel
            If MasterFile = "" Then
                msgbox.LabelControl1.Text = My.Resources.Save_Untitled
            Else
                msgbox.LabelControl1.Text = My.Resources.Save_Question & Path.GetFileName(MasterFile) & My.Resources.Questionmark
            End If
            Dim MyViewInfo As ViewInfo

            ' The view is captured before the prompt, so the same ViewInfo is saved whichever path
            ' is taken.
            MyViewInfo = CurrentDashboard.ReturnView()
            msgbox.YesNoType = My.Resources.YesNoTypeTruelbe
            msgbox.ShowDialog()
            result = msgbox.Response
            Select Case result
                Case My.Resources.Response_Yes
                    ' Same in-place save as the Save button, but without CreateViewBackup, so the
                    ' existing file is overwritten directly.
                    If MasterFile <> "" Then
                        FromSaveAs = True
                        SuggestedFile = MasterFile
                        If Path.GetExtension(MasterFile).ToUpper = My.Resources.View_File_Extension_Standard Then
                            SaveDashboard(MyViewInfo)
                        ElseIf Path.GetExtension(MasterFile).ToUpper = My.Resources.View_File_Extension_Compressed Then
                            SaveDashboardBinary(MyViewInfo, False)
                        End If
                        ViewIsModified = False
                        Me.Text = My.Resources.Visualize
                        PELLANIA.PELLANIAMain.Text = PELLANIAMain.GetFormText(MasterFile)
                    Else
                        SaveFileDialog1.Filter = FileFilter & My.Resources.All_files_all_files
                        SaveFileDialog1.InitialDirectory = SysParam.DefaultViewDirectory
                        SuggestedFile = MasterFile
                        SaveFileDialog1.FileName = MasterFile
                        SaveFileDialog1.FileName = MasterFile

                        Dim res As DialogResult
                        Dim blnSetDefExt As Boolean = False
                        ' As in the Save button, a named view sets the dialog's default extension
                        ' and filter from its own extension.
                        If MyViewInfo.ViewName <> "" Then
                            Select Case Path.GetExtension(MyViewInfo.ViewName).ToUpper
                                Case My.Resources.View_File_Extension_Standard
                                    SaveFileDialog1.DefaultExt = My.Resources.View_File_Extension_Standard_Alone
                                Case My.Resources.View_File_Extension_Compressed
                                    SaveFileDialog1.DefaultExt = My.Resources.View_File_Extension_Compressed_Alone
                                    SaveFileDialog1.Filter = FileFilter & My.Resources.XtraFileDialog_Filter_Compressed & FileFilter & My.Resources.All_files_all_files
                                    blnSetDefExt = True
                            End Select
                            SaveFileDialog1.FileName = MyViewInfo.ViewName
                            SuggestedFile = MyViewInfo.ViewName
                        End If

                        res = SaveFileDialog1.ShowDialog
                        ' This sets the form-level Cancel flag and also cancels the close, so
                        ' the form stays open when the dialog is dismissed.
                        If res = Windows.Forms.DialogResult.Cancel Then
                            Cancel = True
                            e.Cancel = True
                        Else
                            ' The chosen path becomes MasterFile before saving, and the extension
                            ' of the typed name then picks the format.
                            MasterFile = SaveFileDialog1.FileName
                            FromSaveAs = True
                            If Path.GetExtension(MasterFile).ToUpper = My.Resources.View_File_Extension_Standard Then
                                SaveDashboard(MyViewInfo)
                            ElseIf Path.GetExtension(MasterFile).ToUpper = My.Resources.View_File_Extension_Compressed Then
                                SaveDashboardBinary(MyViewInfo, False)
                            End If
                            ViewIsModified = False
                            ' Counted here only for the dialog path, matching the Save button.
                            LicenseUsage.ViewsSaved += 1

                            ViewIsModified = False
                            Me.Text = My.Resources.Visualize
                            PELLANIA.PELLANIAMain.Text = PELLANIAMain.GetFormText(MasterFile)

                        End If
                    End If
                ' No: the empty case lets the form close and discards the changes.
                Case My.Resources.Response_No
                Case My.Resources.Response_Cancel
                    ' Cancel on the prompt keeps the form open with ViewIsModified still True.
                    e.Cancel = True
            End Select
        End If

    End Sub

    Private Sub DashboardDesigner1_AsyncDataLoading(sender As Object, e As DevExpress.DashboardCommon.DataLoadingEventArgs) Handles DashboardDesigner1.AsyncDataLoading
        ' Event and Location are both served from the same filtered binding table, each receiving
        ' its own copy, and the handler returns at once.
        If e.DataSourceName = "Event" Or e.DataSourceName = "Location" Then
            e.Data = CurrentView.BindingTableFiltered.Copy
            Exit Sub
        End If

        ' Scope gets a copy of ScopeTable and skips the table search below.
        If e.DataSourceName = "Scope" Then
            e.Data = ScopeTable.Copy
            Exit Sub
        End If
        ' Any other source name is matched against the view data set's tables. The loop has no
        ' early exit, so under case-insensitive comparison the last matching table wins. A name
        ' with no match leaves e.Data unset.
        For i As Integer = 0 To ViewDataSet.Tables.Count - 1
            If ViewDataSet.Tables(i).TableName = e.DataSourceName Then
                ' DataTable.Copy gives the designer its own structure and rows, so the tables in
                ' ViewDataSet are not shared with it.
                e.Data = ViewDataSet.Tables(i).Copy()
            End If
        Next
    End Sub

    Private Sub Visualize_Shown(sender As Object, e As EventArgs) Handles Me.Shown

    End Sub
End Class
End Namespace
