' Opens a saved view file into this ribbon form and exports the report results grid to PDF.
' load_designer stops early when there is no connection or when either the finished-reporting or
' the visualize panel is visible. Otherwise it offers to save unsaved changes and then shows the
' open dialog. Files with one particular extension go through a converter, an optional external
' program and ReadViewLoadArray, and every other file goes to OpenView. ReadViewLoadArray appends
' the lines of a per-login file under AppData to ViewInfo.View.FinishedReport. Option Compare Text
' makes the string equality checks here case-insensitive, including the extension test and the
' Select Case on dialog responses.
Option Compare Text

Imports System.Data.OracleClient
Imports System.Text
Imports System.ComponentModel
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraReports.UserDesigner
Imports System.IO
Imports DevExpress.XtraCharts
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraReports.UI
Imports System.Linq.Dynamic
Imports DevExpress.XtraGrid
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraReports.Import
Imports DevExpress.XtraRichEdit.API.Native
Imports System.Net.Http
Imports Newtonsoft.Json
Imports DevExpress.XtraVerticalGrid
Imports VDM.VDMLicensingService
Imports System.Web.Services.Protocols
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraPrinting
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " Windows Form Designer generated code "

#End Region

#Region " Event Handlers "

    Private Sub load_designer()
        Dim response As DialogResult

        ' Each guard shows a message and returns before any dialog opens, so the current view and
        ' the refresh steps at the end are untouched when there is no connection or a blocking
        ' panel is visible.
        If DatabaseInfo.Connections.Count = 0 Then
            response = XtraMessageBox.Show(Language.vdmTran(367892))
            Exit Sub
        End If

        If FinishedReporting.Visible Then
            response = XtraMessageBox.Show(Language.vdmTran(376274))
            Exit Sub
        End If
        If Visualize.Visible Then
            response = XtraMessageBox.Show(Language.vdmTran(368193))
            Exit Sub
        End If

        Dim iResult As System.Windows.Forms.DialogResult

        ' Unsaved changes lead to a three-way prompt. The Case values are translated strings, so a
        ' branch runs only when Response holds one of those same translated texts.
        If myConnectInfo.CurrentView_IsChanged Then
            Dim rptSQLEditor As New VDMYesNoCancel

            ' An empty name means the view has no file yet, so a generic message is shown.
            ' Otherwise only the file name, without its folder, is placed between two translated
            ' fragments.
            If CurrentViewFileName = "" Then
                rptSQLEditor.LabelControl1.Text = Language.vdmTran(83413)
            Else
                rptSQLEditor.LabelControl1.Text = Language.vdmTran(83498) & Path.GetFileName(CurrentViewFileName) & Language.vdmTran(14732)
            End If

            rptSQLEditor.YesNoType = Language.vdmTran(9275)
            iResult = rptSQLEditor.ShowDialog()
            Select Case rptSQLEditor.Response
                Case Language.vdmTran(9300)
                    ' Raises the save item's click first. The open dialog follows only if
                    ' OverWriteMode reads False after that save; otherwise this branch ends with
                    ' nothing opened.
                    iSave.PerformClick()
                    If myConnectInfo.OverWriteMode = False Then

                        PrepareViewDialog()
                        OpenFileDialog1.Filter = ViewFileFilter & Language.vdmTran(376391)
                        ' The default view directory is applied only the first time this form
                        ' shows the dialog. Later opens start in the folder of the last chosen
                        ' file, because InitialDirectory is reset to it after each non-cancelled
                        ' open.
                        If Not ViewDirectoryInitialized Then
                            OpenFileDialog1.InitialDirectory = m.DefaultViewDirectory
                            ViewDirectoryInitialized = True
                        End If
                        ' Clearing FileName means a cancelled dialog leaves CurrentViewFileName
                        ' empty, since the name is assigned before the dialog result is checked.
                        OpenFileDialog1.FileName = ""

                        iResult = OpenFileDialog1.ShowDialog
                        CurrentViewFileName = OpenFileDialog1.FileName

                        If iResult <> Windows.Forms.DialogResult.Cancel Then
                            OpenFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)

                            ' Under text comparison the extension test ignores case. Matching
                            ' files take the conversion path, and all others are opened directly.
                            If Path.GetExtension(CurrentViewFileName) = Language.vdmTran(376563) Then
                                Dim converter = New CrystalConverter()
                                ' Convert runs before the user is asked anything and sits outside
                                ' the Try, so an exception from it leaves this method instead of
                                ' reaching the Catch below.
                                Dim result As ConversionResult = converter.Convert(OpenFileDialog1.FileName)
                                Dim converted As Boolean = True
                                Try
                                    Dim rptSQLEditor1 As New VDMYesNoMessageBox
                                    rptSQLEditor1.LabelControl1.Text = Language.vdmTran(376572)

                                    rptSQLEditor1.YesNoType = Language.vdmTran(18750)
                                    iResult = rptSQLEditor1.ShowDialog()

                                    Select Case rptSQLEditor1.Response
                                        Case Language.vdmTran(9300)
                                            ' The working folder under AppData is created on
                                            ' demand. The Exists check only decides whether
                                            ' CreateDirectory is called.
                                            If Directory.Exists(m.AppData & Language.vdmTran(376663)) = False Then
                                                Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(m.AppData & Language.vdmTran(376663))
                                            End If

                                            ' WaitForExit blocks this thread until the external
                                            ' program ends, so ReadViewLoadArray runs only after
                                            ' it has exited. Using then releases the Process
                                            ' object.
                                            Using launchPoint As New Process
                                            ' The executable is located from the application's
                                            ' startup folder. The arguments embed the chosen file
                                            ' and a path under AppData that includes the current
                                            ' login ID, so each login gets its own file name.
                                            launchPoint.StartInfo.FileName = Language.vdmTran(16194) & Application.StartupPath & Language.vdmTran(376694)
                                            launchPoint.StartInfo.Arguments = Language.vdmTran(376733) & CurrentViewFileName & Language.vdmTran(376744) & m.AppData & Language.vdmTran(376761) & CStr(myConnectInfo.CurrentLoginID) & Language.vdmTran(376800)
                                            Dim x As Boolean = (launchPoint.Start())
                                            launchPoint.WaitForExit()
                                            End Using
                                            ReadViewLoadArray()
                                            ' Deletes a file under the same per-login path once
                                            ' loading is done. If that file is missing, Kill
                                            ' throws and the Catch below reports it.
                                            Kill(m.AppData & Language.vdmTran(376761) & CStr(myConnectInfo.CurrentLoginID) & Language.vdmTran(96570))
                                    End Select
                                Catch ex As Exception
                                    converted = False
                                    XtraMessageBox.Show(ex.Message)
                                End Try
                                ' This runs whether the user confirmed or declined, unless the
                                ' conversion threw. CurrentViewFileName then takes the tool's
                                ' own extension before LoadView.
                                If converted Then
                                    CurrentViewFileName = System.IO.Path.ChangeExtension(CurrentViewFileName, Language.vdmTran(84259))
                                    LoadView()
                                End If
                            Else
                                ' Files that skip conversion are opened by OpenView with False as
                                ' its second argument. The opened-views counter rises only on this
                                ' path, not after LoadView.
                                OpenView(CurrentViewFileName, False)
                                VDMUsageInfo.ViewsOpened += 1
                            End If
                        End If
                    End If
                ' This choice skips saving and runs the same open-and-load sequence as the save
                ' branch, without consulting OverWriteMode.
                Case Language.vdmTran(9307)
                    PrepareViewDialog()
                    OpenFileDialog1.Filter = ViewFileFilter & Language.vdmTran(376391)
                    If Not ViewDirectoryInitialized Then
                        OpenFileDialog1.InitialDirectory = m.DefaultViewDirectory
                        ViewDirectoryInitialized = True
                    End If
                    OpenFileDialog1.FileName = ""
                    iResult = OpenFileDialog1.ShowDialog
                    CurrentViewFileName = OpenFileDialog1.FileName

                    If iResult <> Windows.Forms.DialogResult.Cancel Then

                        OpenFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)

                        If Path.GetExtension(CurrentViewFileName) = Language.vdmTran(376563) Then
                            Dim converter = New CrystalConverter()
                            Dim result As ConversionResult = converter.Convert(OpenFileDialog1.FileName)
                            Dim converted As Boolean = True
                            Try
                                Dim rptSQLEditor1 As New VDMYesNoMessageBox
                                rptSQLEditor1.LabelControl1.Text = Language.vdmTran(376572)
                                rptSQLEditor1.YesNoType = Language.vdmTran(18750)
                                iResult = rptSQLEditor1.ShowDialog()
                                Select Case rptSQLEditor1.Response
                                    Case Language.vdmTran(9300)
                                        If Directory.Exists(m.AppData & Language.vdmTran(376663)) = False Then
                                            Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(m.AppData & Language.vdmTran(376663))
                                        End If

                                        Using launchPoint As New Process
                                        launchPoint.StartInfo.FileName = Language.vdmTran(16194) & Application.StartupPath & Language.vdmTran(376694)
                                        launchPoint.StartInfo.Arguments = Language.vdmTran(376733) & CurrentViewFileName & Language.vdmTran(376744) & m.AppData & Language.vdmTran(376761) & CStr(myConnectInfo.CurrentLoginID) & Language.vdmTran(376800)
                                        Dim x As Boolean = (launchPoint.Start())
                                        launchPoint.WaitForExit()
                                        End Using
                                        ReadViewLoadArray()
                                        Kill(m.AppData & Language.vdmTran(376761) & CStr(myConnectInfo.CurrentLoginID) & Language.vdmTran(96570))
                                End Select
                            Catch ex As Exception
                                converted = False
                                XtraMessageBox.Show(ex.Message)
                            End Try
                            If converted Then
                                CurrentViewFileName = System.IO.Path.ChangeExtension(CurrentViewFileName, Language.vdmTran(84259))
                                LoadView()
                            End If
                        Else
                            OpenView(CurrentViewFileName, False)
                            VDMUsageInfo.ViewsOpened += 1
                        End If
                    End If

                ' This choice has no statements, so control falls through to the refresh steps at
                ' the end with no view opened.
                Case Language.vdmTran(9312)
            End Select
        Else
            ' With no unsaved changes the open sequence runs at once. It matches the other two
            ' copies, except that the confirmation dialog's result is not stored in iResult.
            PrepareViewDialog()
            OpenFileDialog1.Filter = ViewFileFilter & Language.vdmTran(376391)
            If Not ViewDirectoryInitialized Then
                OpenFileDialog1.InitialDirectory = m.DefaultViewDirectory
                ViewDirectoryInitialized = True
            End If
            OpenFileDialog1.FileName = ""
            iResult = OpenFileDialog1.ShowDialog
            CurrentViewFileName = OpenFileDialog1.FileName

            If iResult <> Windows.Forms.DialogResult.Cancel Then

                OpenFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)

                If Path.GetExtension(CurrentViewFileName) = Language.vdmTran(376563) Then
                    Dim converter = New CrystalConverter()
                    Dim result As ConversionResult = converter.Convert(OpenFileDialog1.FileName)
                    Dim converted As Boolean = True
                    Try
                        Dim rptSQLEditor1 As New VDMYesNoMessageBox
                        rptSQLEditor1.LabelControl1.Text = Language.vdmTran(376572)
                        rptSQLEditor1.YesNoType = Language.vdmTran(18750)
                        rptSQLEditor1.ShowDialog()
                        Select Case rptSQLEditor1.Response
                            Case Language.vdmTran(9300)
                                If Directory.Exists(m.AppData & Language.vdmTran(376663)) = False Then
                                    Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(m.AppData & Language.vdmTran(376663))
                                End If

                                Using launchPoint As New Process
                                launchPoint.StartInfo.FileName = Language.vdmTran(16194) & Application.StartupPath & Language.vdmTran(376694)
                                launchPoint.StartInfo.Arguments = Language.vdmTran(376733) & CurrentViewFileName & Language.vdmTran(376744) & m.AppData & Language.vdmTran(376761) & CStr(myConnectInfo.CurrentLoginID) & Language.vdmTran(376800)
                                Dim x As Boolean = (launchPoint.Start())
                                launchPoint.WaitForExit()
                                End Using

                                ReadViewLoadArray()
                                Kill(m.AppData & Language.vdmTran(376761) & CStr(myConnectInfo.CurrentLoginID) & Language.vdmTran(96570))
                        End Select
                    Catch ex As Exception
                        converted = False
                        XtraMessageBox.Show(ex.Message)
                    End Try


                    If converted Then
                        CurrentViewFileName = System.IO.Path.ChangeExtension(CurrentViewFileName, Language.vdmTran(84259))
                        LoadView()
                    End If
                Else

                    OpenView(CurrentViewFileName, False)
                    VDMUsageInfo.ViewsOpened += 1

                End If
            End If
        End If

        ' Every path that gets past the initial guards reaches these steps, including cancels and
        ' the empty third choice. ResetTVFilesImages runs only when MultipleDatabase is set.
        If m.MultipleDatabase Then ResetTVFilesImages()
        SetReportTemplateGalleryEditButton()

    End Sub

    ''' <summary>
    ''' Copies every line of a per-login file into ViewInfo.View.FinishedReport in file order. Lines
    ''' are first buffered in an ArrayList and then appended by index from zero to the line count
    ''' minus one, so an empty file adds nothing.
    ''' </summary>
    Private Sub ReadViewLoadArray()
        Dim i As Integer = 0
        Dim id As Integer = 0
        Dim newLoadArray() As String


        Try
            ' The path uses the same AppData prefix and login ID as the external program's
            ' arguments, with a different suffix. If reading fails, for example because the file
            ' is absent, the outer Catch ends the method without a message and FinishedReport is
            ' left as it was.
            newLoadArray = System.IO.File.ReadAllLines(m.AppData & Language.vdmTran(376761) & CStr(myConnectInfo.CurrentLoginID) & Language.vdmTran(376811))

            Dim lst As New ArrayList

            Dim iCount As Integer
            iCount = newLoadArray.Length
            Dim ArrayDelim As String
            For Each ArrayLine As String In newLoadArray
                ArrayDelim = ArrayLine
                Dim iResult1 = lst.Add(ArrayDelim)
            Next

            ' Select Case 1 always takes its only case, so the inner Try runs exactly once.
            Select Case 1
                Case 1
                    Try
                        While i < iCount
                            ' A failure while adding stops at the current line, and earlier lines
                            ' stay in FinishedReport. The error is logged through
                            ' BuildErrorMessage with code 3103 and the selected connection, and
                            ' the method returns.
                            Dim retItem = ViewInfo.View.FinishedReport.Add((lst.Item(i)))
                            i += 1
                        End While
                    Catch ex As Exception
                        myConnectInfo.BuildErrorMessage(myConnectInfo.CurrentLoginID, ViewInfo.View.ViewName, Language.vdmTran(28431) & ex.Message, False, Language.vdmTran(376820), Language.vdmTran(1749), 3103, DatabaseInfo.ReturnConnection(DatabaseInfo.SelectedConnection))
                        Exit Sub
                    End Try
            End Select

        Catch ex As Exception
            ' do nothing

        End Try

    End Sub

    ''' <summary>
    ''' Exports the results grid's main view to a file chosen in the save dialog and counts each
    ''' export.
    ''' </summary>
    Private Sub btnExportDetailsPDF_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnExportDetailsPDF.ItemClick
        Try
            ' DirectCast throws if MainView is not a ColumnView. That exception, like any save or
            ' export failure, goes to the Catch and is logged with code 3104.
            DvgReportResultsColumnView = DirectCast(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            Dim Filename As String = ""

            SaveFileDialog1.Filter = Language.vdmTran(376871)
            ' The file name is reset to empty before each dialog, so a cancel yields an empty name
            ' and the Filename check skips the export. The dialog result itself is never
            ' consulted.
            SaveFileDialog1.FileName = Filename
            Dim iResult As System.Windows.Forms.DialogResult = SaveFileDialog1.ShowDialog()

            Filename = SaveFileDialog1.FileName

            If Filename <> "" Then
                DvgReportResultsColumnView.ExportToPdf(Filename)
                ' The export counter rises only after ExportToPdf returns without throwing.
                VDMUsageInfo.ExportNoPreview += 1
            End If
        Catch ex As Exception
            myConnectInfo.BuildErrorMessage(myConnectInfo.CurrentLoginID, ViewInfo.View.ViewName, Language.vdmTran(376918) & ex.Message, False, Language.vdmTran(376997), Language.vdmTran(1749), 3104, DatabaseInfo.ReturnConnection(DatabaseInfo.SelectedConnection))
            Exit Sub
        End Try
    End Sub

#End Region
End Class
End Namespace
