' Adds report helpers plus chart, list-export, search-abort, tray and connection-profile handlers
' to the main ribbon form. Option Compare Text makes every string comparison and Select Case match
' below case-insensitive. Two reflection helpers turn object lists into DataTables. The chart
' handlers keep XAngle and YAngle across timer ticks for a 3D spin, and they re-highlight the
' hovered point of the first series. CreateLocalList writes the focused grid column to a file.
' GetConnectionProfile reads a profile CSV row by row and passes each recognized connection row to
' ConnectionProfileDecoding, so a SECURITY row changes the prefix only for the rows after it.
Option Compare Text


Imports System.IO
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Runtime.CompilerServices
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports Microsoft.Win32
Imports NAudio.Wave
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Web.Services
Imports System.Data.Common
Imports DevExpress.XtraEditors.TextEdit, DevExpress.XtraEditors.ComboBoxEdit
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraCharts
Imports InterSystems.Data
Imports DevExpress.Spreadsheet


Imports System.Data.SqlClient
Imports Oracle.ManagedDataAccess
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraSpellChecker
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraCharts.Designer
Imports System.IO.Compression
Imports System.Text.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http.Headers
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.DataAccess.UI.Native
Imports DevExpress.XtraNavBar
Imports DevExpress.Skins
Imports DevExpress.DataAccess.ConnectionParameters
Imports DevExpress.DataAccess.Sql
Imports DevExpress.DataAccess
Imports DevExpress.XtraEditors.DXErrorProvider
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraEditors.Mask
Imports CrystalDecisions.CrystalReports.Engine
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraReports.Web
Imports DevExpress.XtraPivotGrid
Imports System.Web.UI
Imports DevExpress.Utils
Imports DevExpress.ClipboardSource.SpreadsheetML
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.Spreadsheet.Model
Imports DevExpress.XtraScheduler.Reporting
Imports DevExpress.XtraScheduler
Imports DevExpress.DataAccess.EntityFramework
Imports DevExpress.XtraCharts.Native
Imports CrystalDecisions.Shared
Imports DevExpress.Dashboard


Imports DevExpress.XtraWizard
Imports DevExpress.XtraGrid
Imports DevExpress.DataAccess.Native
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports Oracle.ManagedDataAccess.Types
Imports System.Runtime.Remoting.Messaging
Imports DevExpress.XtraCharts.Model
Imports DevExpress.DashboardWin
Imports DevExpress.DataProcessing
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraVerticalGrid
Imports CrystalDecisions.CrystalReports
Imports DevExpress.Spreadsheet.Commands
Imports DevExpress.Export
Imports System.Security.Principal
Imports InterSystems.Data.CacheClient
Imports InterSystems.Data.IRISClient
Imports U2.Data.Client
Imports Charting = System.Windows.Forms.DataVisualization.Charting

Namespace VDM
Partial Public Class VDMMain

    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Rotation and inclination are kept between animation ticks. As Integer fields they start at
    ''' 0, and tmrAnimation_Tick wraps them.
    ''' </summary>
    Dim XAngle As Integer
    Dim YAngle As Integer
    ''' <summary>
    ''' CreateLocalList reads this to decide which grid's focused column is written. When it matches
    ''' neither case, no file is written, but the completion message still shows.
    ''' </summary>
    Dim ReportExportType As String

#Region "  Report Manager  "

    ''' <summary>
    ''' Builds one column per public field of T, typed as the field, then one row per list item,
    ''' reading each field's value by reflection. Columns come from T and not from the items, so
    ''' fields that only a derived type declares are left out.
    ''' </summary>
    Private Function GetDataTable(Of T)(ByVal listToConvert As IList) As DataTable
        Dim dt As New DataTable
        Dim infoArr As FieldInfo() = GetType(T).GetFields()
        Dim infoArrItem As FieldInfo
        For Each infoArrItem In infoArr
            dt.Columns.Add(infoArrItem.Name, infoArrItem.FieldType)
        Next
        For Each item As T In listToConvert
            Dim dr As DataRow = dt.NewRow
            For Each infoArrItem In infoArr
                dr(infoArrItem.Name) = infoArrItem.GetValue(DirectCast(item, Object))
            Next
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Unlike GetDataTable, this reads public properties and takes them from the runtime type of
    ''' the first item. A Nothing or empty input therefore yields a table with no columns and no
    ''' rows.
    ''' </summary>
    Private Function ToDataTable(Of T)(data As IEnumerable(Of T)) As DataTable
        Dim table As New DataTable()
        If data Is Nothing Then
            Return table
        End If
        Dim properties As PropertyInfo() = Nothing
        For Each obj As T In data
            ' The schema is built once, from the first item, and later items are read with the
            ' same PropertyInfo list.
            If properties Is Nothing Then
                properties = obj.GetType().GetProperties()

                For Each prop In properties
                    Dim colType As Type = prop.PropertyType
                    ' DataColumn does not accept Nullable types, so a property typed Integer?
                    ' becomes an Integer column. Its missing values are stored as DBNull below.
                    If colType.IsGenericType AndAlso colType.GetGenericTypeDefinition() = GetType(Nullable(Of )) Then
                        colType = colType.GetGenericArguments()(0)
                    End If
                    table.Columns.Add(New DataColumn(prop.Name, colType))
                Next prop
            End If
            Dim row As DataRow = table.NewRow()
            For Each prop In properties
                ' A DataRow cell takes DBNull.Value for a missing value, not Nothing, so Nothing
                ' from the getter is swapped before assignment.
                row(prop.Name) = If(prop.GetValue(obj, Nothing) Is Nothing, DBNull.Value, prop.GetValue(obj, Nothing))
            Next prop
            table.Rows.Add(row)
        Next
        Return table
    End Function


#End Region

    ''' <summary>
    ''' Mirrors the text box into the chart title on every change. If the title lookup fails, the
    ''' exception is swallowed and the chart keeps its old title.
    ''' </summary>
    Private Sub txtChartTitle_TextChanged(sender As Object, e As EventArgs) Handles txtChartTitle.TextChanged
        Try
            chtVDM1.Titles("").Text = txtChartTitle.Text
        Catch ex As Exception
        End Try
    End Sub

    Private Sub chtVDM1_MouseMove(sender As Object, e As MouseEventArgs) Handles chtVDM1.MouseMove
        Dim result As Charting.HitTestResult
        Dim dataPt As Charting.DataPoint
        Try
            ' Hover highlighting runs only when both chart type boxes hold text; otherwise the
            ' cursor and point styles are left as they are.
            If cmbChartType.Text <> "" And cmbChartType2.Text <> "" Then
                result = chtVDM1.HitTest(e.X, e.Y)
                ' Every point in the first series is reset before the hit test result is used, so
                ' at most one point carries the white hatch after each move.
                For Each dataPt In chtVDM1.Series(0).Points
                    dataPt.BackSecondaryColor = Color.Black
                    dataPt.BackHatchStyle = Charting.ChartHatchStyle.None
                Next
                If result.ChartElementType = Charting.ChartElementType.DataPoint Or result.ChartElementType = Charting.ChartElementType.LegendItem Then
                    Me.Cursor = Cursors.Hand
                    ' The hit's PointIndex always indexes series 0. An out-of-range index throws,
                    ' and the empty Catch leaves all points reset.
                    dataPt = chtVDM1.Series(0).Points(result.PointIndex)
                    dataPt.BackSecondaryColor = Color.White
                    dataPt.BackHatchStyle = Charting.ChartHatchStyle.Percent25
                Else
                    Me.Cursor = Cursors.Default
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CreateLocalListToolStripMenuItem_ItemClick(sender As Object, e As EventArgs) Handles CreateLocalListToolStripMenuItem.ItemClick
        CreateLocalList()
    End Sub

    Private Sub CreateLocalList()
        Try
            Dim sfd As New SaveFileDialog
            sfd.Filter = ""
            sfd.InitialDirectory = VDMParams.ListsDirectory
            sfd.FileName = ""
            ' Cancelling the dialog returns before LocalListFileName or either grid view field is
            ' touched.
            If sfd.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
            ' Stored in a form field, so the chosen export path outlives this call.
            LocalListFileName = sfd.FileName
            ' The summary view is cached before the Select Case, so it is set whichever branch
            ' runs.
            DvgSummaryView = CType(dvgSummary.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
            Select Case ReportExportType
                Case ""
                    Using reportWriter As New StreamWriter(LocalListFileName)
                        DvgReportResultsColumnView = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Base.ColumnView)
                        ' DataRowCount counts data rows only, not group rows. Only the focused
                        ' column's value is written for each row. If no column is focused, the
                        ' file is closed and the error is logged with code 1552.
                        For i = 0 To DvgReportResultsColumnView.DataRowCount - 1
                            reportWriter.Write(DvgReportResultsColumnView.GetRowCellValue(i, DvgReportResultsColumnView.Columns(DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex)) & "")
                        Next
                    End Using
                Case ""
                    Using summaryWriter As New StreamWriter(LocalListFileName)
                        ' Mirrors the report branch, but reads the cached summary view instead of
                        ' the report results view.
                        For i = 0 To DvgSummaryView.DataRowCount - 1
                            summaryWriter.Write(DvgSummaryView.GetRowCellValue(i, DvgSummaryView.Columns(DvgSummaryView.FocusedColumn.AbsoluteIndex)) & "")
                        Next
                    End Using
            End Select
            DevExpress.XtraEditors.XtraMessageBox.Show("")
        Catch ex As Exception
            ' Logs against the current view's name and the selected connection, then still shows a
            ' message, so the failure reaches the user as well as the log.
            WriteToErrorLogFile(VDMCriticalErrors, CurrentView.View.ViewName, "" & ex.Message, False, "", True, 1552, ConnMgr.ReturnConnection(ConnMgr.SelectedConnection))
            DevExpress.XtraEditors.XtraMessageBox.Show("")
        End Try
    End Sub

    Private Sub btnAbortSearch_ItemClick(sender As Object, e As EventArgs) Handles btnAbortSearch.ItemClick
        Dim yesNoBox As New VDMYesNoMessageBox
        yesNoBox.LabelControl1.Text = ""
        yesNoBox.YesNoType = ""
        ' The confirmation box is modal, and the command is only cancelled when its Response
        ' matches the expected answer.
        yesNoBox.ShowDialog()
        If yesNoBox.Response = "" Then
            Try
                ' When multiple databases are in use, nothing is cancelled; only the single
                ' selected connection's fill command is reached.
                If VDMParams.MultipleDatabase Then
                Else
                    Dim conn As ConnectionSchema = ConnMgr.ReturnConnection(ConnMgr.SelectedConnection)
                    ' Invokes a method on the connection's fill command, late-bound by name, so
                    ' nothing is checked against CmdFill's type at compile time; any failure is
                    ' swallowed.
                    CallByName(conn.CmdFill, "", CallType.Method)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub tmrAnimation_Tick(sender As Object, e As EventArgs) Handles tmrAnimation.Tick
        If chkAnimate.Checked Then
            ' The wrap checks run before the angles are applied, so applied values stay within
            ' -180..180 and -90..90. Starting from 0, the 91st tick applies inclination 90 and
            ' leaves YAngle at 91, which the next tick turns into -90.
            If XAngle > 180 Then XAngle = -180
            If XAngle < -180 Then XAngle = 180
            If YAngle > 90 Then YAngle = -90
            If YAngle < -90 Then YAngle = 90
            chtVDM1.ChartAreas("").Area3DStyle.Rotation = XAngle
            chtVDM1.ChartAreas("").Area3DStyle.Inclination = YAngle
            XAngle += 1
            YAngle += 1
        Else
            ' The timer switches itself off once the box is cleared, so ticks stop until the timer
            ' is enabled again.
            tmrAnimation.Enabled = False
        End If
    End Sub

    Private Sub VDMNotifyIcon_MouseClick(sender As Object, e As MouseEventArgs) Handles VDMNotifyIcon.MouseClick
        ' Restores the form from the tray and maximizes it, whatever size it had before.
        MyBase.Show()
        MyBase.WindowState = FormWindowState.Maximized
    End Sub


#Region "  Ribbon  "

    Sub GetConnectionProfile(ProfileName As String)

        Try
            ' Each profile name maps to a CSV in the profiles directory. A missing file throws
            ' here and is logged by the Catch with code 3000.
            ProfileName = ProfileName & "_Connections.csv"
            ProfilesOn = False
            Dim ProfilesText() As String = System.IO.File.ReadAllLines(VDMParams.ProfilesDirectory & "\" & ProfileName)
            Dim ValueData As String
            Dim Parameters() As String
            Dim Profile As System.Security.Principal.WindowsIdentity
            Dim User As String
            ' The machine name is the default prefix for decoded connections; a domain user
            ' switches it to the account's domain SID.
            Dim ProfileID As String = Environment.MachineName

            If isDomainUser(ProfilesText) Then
                Profile = System.Security.Principal.WindowsIdentity.GetCurrent()
                User = Profile.User.AccountDomainSid.ToString()

                ProfileID = User
            End If
            For i = 0 To ProfilesText.Count - 1
                ' Each line is split on commas: field 1 names the row type and field 2 carries the
                ' encoded connection data. A line with fewer fields throws and ends the whole loop
                ' through the outer Catch.
                Parameters = Split(ProfilesText(i), ",")
                ValueData = Parameters(1)
                ' Under Option Compare Text these matches ignore case, so sql server matches the
                ' SQL Server case. Rows with any other type are skipped.
                Select Case ValueData
                    Case "SECURITY"
                        ' Without authorization the warning is shown and reading stops, but
                        ' connections from earlier rows stay decoded.
                        If Not ProfileAuthorized And Not VisualDataModelEnabled Then
                            DevExpress.XtraEditors.XtraMessageBox.Show("This software is not currently authorized under this user profile.  Please contact customer service for additional information and support.  " & vbNewLine & "  Standard functions are disabled.  ", "Connection Profile Waring")
                            Exit For
                        Else
                            ' Only rows after the SECURITY row get this new prefix, so its
                            ' position in the file decides which prefix each connection uses.
                            ProfileID = Environment.UserDomainName & VDMParams.CompanyID
                        End If
                    Case "SQL Server"
                        ConnectionProfileDecoding(Parameters(2), ProfileID & "_", "SQL Server")
                    Case "SQL SERVER SL"
                        ConnectionProfileDecoding(Parameters(2), ProfileID & "_", "SQL SERVER SL")
                    Case "MySQL"
                        ConnectionProfileDecoding(Parameters(2), ProfileID & "_", "MySQL")
                    Case "ODBC Spreadsheet"
                        ConnectionProfileDecoding(Parameters(2), ProfileID & "_", "ODBC Spreadsheet")
                    Case "AccessODBC"
                        ConnectionProfileDecoding(Parameters(2), ProfileID & "_", "AccessODBC")
                    Case "Oracle"
                        ConnectionProfileDecoding(Parameters(2), ProfileID & "_", "Oracle")
                    Case "SQLite"
                        ConnectionProfileDecoding(Parameters(2), ProfileID & "_", "SQLite")
                    Case "PostgreSQL"
                        ConnectionProfileDecoding(Parameters(2), ProfileID & "_", "PostgreSQL")
                    Case "MariaDB"
                        ConnectionProfileDecoding(Parameters(2), ProfileID & "_", "MariaDB")
                    Case "Firebird"
                        ConnectionProfileDecoding(Parameters(2), ProfileID & "_", "Firebird")
                End Select
            Next
        Catch ex As Exception
            ' Any failure, from reading the file to decoding a row, is logged with code 3000, and
            ' the remaining rows are not processed.
            WriteToErrorLogFile(VDMCriticalErrors, CurrentView.View.ViewName, "Message: Error getting connection profiles.  Detailed Message: " & ex.Message, False, "Access Profile", True, 3000, ConnMgr.ReturnConnection(ConnMgr.SelectedConnection))
        End Try

    End Sub

#End Region

End Class
End Namespace
