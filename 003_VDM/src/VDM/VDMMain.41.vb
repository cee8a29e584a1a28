' Option Compare Text makes every =, <> and Select Case string comparison below case-insensitive.
' FilterColumns builds one format entry: ReturnString and ReturnAction pick a prefix from
' StringTable, and _FormatValue ends the entry. The entry is added to the current view's
' FormattingViewSpecific list. That list is then rebuilt without the older entries that the rule
' for this ReturnString marks as replaced. If the user confirms, the same entry and rule are
' applied to a per-connection format file through a temporary file, and Globals.FormattingLines is
' reloaded from that file.
Option Compare Text

Imports U2.Data.Client
Imports InterSystems.Data.CacheClient
Imports DevExpress.XtraEditors
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.XtraCharts
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Commands
Imports DevExpress.XtraBars.Ribbon
Imports Newtonsoft.Json
Imports System.Web.Services
Imports System.Net.Http
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraGrid.Columns
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports InterSystems.Data.IRISClient
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.LookAndFeel
Imports DevExpress.Pdf.Native.BouncyCastle.Utilities
Imports DevExpress.Office.Model
Imports DevExpress.Utils.Drawing
Imports System.Drawing.Drawing2D
Imports DevExpress.XtraReports.Templates
Imports DevExpress.DashboardCommon.DataProcessing
Imports System.Security.Cryptography
Imports DevExpress.XtraRichEdit.Menu
Imports DevExpress.CodeParser
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit.Import.Html
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraEditors.ViewInfo
Imports System.CodeDom.Compiler
Imports System.Net.Http.Headers
Imports Oracle.ManagedDataAccess.Types
Imports DevExpress.XtraDiagram.Dialogs
Imports System.Messaging
Imports DevExpress.CodeParser.Diagnostics
Imports DevExpress.Office.Utils
Imports Oracle.ManagedDataAccess
Imports DevExpress.Utils
Imports DevExpress.Office

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Appended as the last part of every format string built below, and compared with field index
    ''' 6 of existing entries to decide which of them are dropped.
    ''' </summary>
    Private _FormatValue As String


    ''' <summary>
    ''' Changes only the shared current view and the format file, and returns nothing. Errors in the
    ''' in-memory part are swallowed, so the save prompt below still appears.
    ''' </summary>
    Private Sub FilterColumns(ReturnString As String, ReturnAction As String)
        ' Stays empty when ReturnString or ReturnAction matches no branch. The empty entry is
        ' still added to the list and, if saved, written to the file as a line.
        Dim myFormatString As String = ""
        Try
            Dim o As ArrayList
            Dim t As String()
            ' Each outer Case selects a group of actions. Within a group, only an exactly listed
            ' ReturnAction (ignoring case) produces a prefix.
            Select Case ReturnString
                Case StringTable.GetText(38233)
                    If ReturnAction = StringTable.GetText(38250) Then
                        myFormatString = StringTable.GetText(369766) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101710) Then
                        myFormatString = StringTable.GetText(369799) & _FormatValue
                    End If
                Case StringTable.GetText(100141)
                    If ReturnAction = StringTable.GetText(38377) Then
                        myFormatString = StringTable.GetText(369832) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101715) Then
                        myFormatString = StringTable.GetText(369863) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101373) Then
                        myFormatString = StringTable.GetText(369894) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101727) Then
                        myFormatString = StringTable.GetText(369925) & _FormatValue
                    End If
                Case StringTable.GetText(83597)
                    If ReturnAction = StringTable.GetText(101734) Then
                        myFormatString = StringTable.GetText(369958) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101739) Then
                        myFormatString = StringTable.GetText(369983) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101744) Then
                        myFormatString = StringTable.GetText(370008) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101772) Then
                        myFormatString = StringTable.GetText(370033) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101777) Then
                        myFormatString = StringTable.GetText(370058) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101782) Then
                        myFormatString = StringTable.GetText(370083) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101787) Then
                        myFormatString = StringTable.GetText(370108) & _FormatValue
                    End If
                Case StringTable.GetText(100794)
                    If ReturnAction = StringTable.GetText(101837) Then
                        myFormatString = StringTable.GetText(370133) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101842) Then
                        myFormatString = StringTable.GetText(370158) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101847) Then
                        myFormatString = StringTable.GetText(370183) & _FormatValue
                    End If
                Case StringTable.GetText(101852)
                    If ReturnAction = StringTable.GetText(101863) Then
                        myFormatString = StringTable.GetText(370208) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(5601) Then
                        myFormatString = StringTable.GetText(370233) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(8561) Then
                        myFormatString = StringTable.GetText(370258) & _FormatValue
                    End If
                Case StringTable.GetText(38382)
                    If ReturnAction = StringTable.GetText(101393) Then
                        myFormatString = StringTable.GetText(370283) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101398) Then
                        myFormatString = StringTable.GetText(370320) & _FormatValue
                    ElseIf ReturnAction = StringTable.GetText(101403) Then
                        myFormatString = StringTable.GetText(370357) & _FormatValue
                    End If
                Case StringTable.GetText(101866)
                    ' In this group and the last one, ReturnAction itself is embedded in the
                    ' entry, with the GetText(14727) separator between it and _FormatValue. Any
                    ' action value is accepted.
                    myFormatString = StringTable.GetText(370394) & ReturnAction & StringTable.GetText(14727) & _FormatValue
                Case StringTable.GetText(9070)
                    myFormatString = StringTable.GetText(370423) & _FormatValue
                Case StringTable.GetText(83606)
                    myFormatString = StringTable.GetText(370448) & ReturnAction & StringTable.GetText(14727) & _FormatValue
            End Select
            ' The new entry goes in before the rebuild, so it passes through the same keep-or-drop
            ' test as the older entries.
            Globals.CurrentView.View.FormattingViewSpecific.Add(myFormatString)
            ' The list is copied out and cleared so it can be refilled in place with only the
            ' entries that survive the test.
            o = New ArrayList
            Dim i As Integer
            For i = 0 To Globals.CurrentView.View.FormattingViewSpecific.Count - 1
                o.Add(Globals.CurrentView.View.FormattingViewSpecific(i))
            Next
            Globals.CurrentView.View.FormattingViewSpecific.Clear()
            For j As Integer = 0 To o.Count - 1
                ' CallByName calls the named member on the entry string with GetText(14727) as its
                ' argument, and the result is used as an array of fields. Because And evaluates
                ' all its comparisons, every entry must yield at least seven fields. Otherwise the
                ' exception ends the loop, and only the entries handled so far are re-added.
                t = CallByName(o(j), StringTable.GetText(159578), CallType.Get, StringTable.GetText(14727))
                Select Case ReturnString
                    Case StringTable.GetText(101866)
                        ' An entry is dropped when its field 2 is this group's key, its action in
                        ' field 4 differs from ReturnAction, and its field 6 equals _FormatValue.
                        ' Entries carrying the same action are kept.
                        If t(2) = StringTable.GetText(101866) And ReturnAction <> t(4) And _FormatValue = t(6) Then
                        Else
                            Globals.CurrentView.View.FormattingViewSpecific.Add(CStr(o(j)))
                        End If
                    Case StringTable.GetText(83606)
                        ' For this group, any entry whose field 6 equals _FormatValue is dropped,
                        ' whatever its action.
                        If _FormatValue = t(6) Then
                        Else
                            Globals.CurrentView.View.FormattingViewSpecific.Add(CStr(o(j)))
                        End If
                    Case Else
                        ' An entry is dropped only when it is outside the GetText(101866) group,
                        ' has a different action in field 4, and has the same _FormatValue in
                        ' field 6. For example, with ReturnAction "x" and _FormatValue "v", fields
                        ' "…!…!k!…!y!…!v" are dropped, but "…!…!k!…!x!…!v" are kept.
                        If t(2) <> StringTable.GetText(101866) And ReturnAction <> t(4) And _FormatValue = t(6) Then
                        Else
                            Globals.CurrentView.View.FormattingViewSpecific.Add(CStr(o(j)))
                        End If
                End Select
            Next
        Catch ex As Exception
        End Try

        Dim skipSave As Boolean = False
        If Not skipSave Then
            Try
                Dim yesNoBox As New VDMYesNoMessageBox
                ' The prompt text is built from two StringTable messages, each preceded by
                ' Globals.MessageSeparator.
                yesNoBox.LabelControl1.Text = Globals.MessageSeparator & StringTable.GetText(370465) & Globals.MessageSeparator & StringTable.GetText(370595)
                yesNoBox.YesNoType = StringTable.GetText(370678)
                yesNoBox.ShowDialog()
                ' Only this response touches the file. Any other answer leaves the change in the
                ' view's list alone.
                If yesNoBox.Response = StringTable.GetText(9300) Then
                    ' Any leftover temporary file is removed first, because tempWriter below opens
                    ' it in append mode and would otherwise add to stale content.
                    If File.Exists(Globals.UserSettings.DefaultFormatDirectory & Globals.ConnectionManager.SelectedConnection & StringTable.GetText(370709)) Then Kill(Globals.UserSettings.DefaultFormatDirectory & Globals.ConnectionManager.SelectedConnection & StringTable.GetText(370709))
                    Dim lines As String()
                    Dim parts As String()
                    ' Append mode adds the new entry after the existing lines, and creates the
                    ' per-connection file if it does not exist.
                    Dim writer As New StreamWriter(Globals.UserSettings.DefaultFormatDirectory & Globals.ConnectionManager.SelectedConnection & StringTable.GetText(101693), True)
                    Dim tempWriter As New StreamWriter(Globals.UserSettings.DefaultFormatDirectory & Globals.ConnectionManager.SelectedConnection & StringTable.GetText(370709), True)
                    Try
                        writer.Write(myFormatString & StringTable.GetText(12905))
                        writer.Close()
                        Try
                            ' The read-back includes the entry just written, so the file gets the
                            ' same filtering as the in-memory list.
                            lines = File.ReadAllLines(Globals.UserSettings.DefaultFormatDirectory & Globals.ConnectionManager.SelectedConnection & StringTable.GetText(101693))
                            For k As Integer = 0 To lines.Count - 1
                                ' Fields are zero-based, so "a!b!c!d!e!f!g" gives parts(2) = "c",
                                ' parts(4) = "e" and parts(6) = "g". A line with fewer than seven
                                ' fields raises an exception that lands in the ex3 handler, so the
                                ' copy below is skipped and the file keeps the appended line
                                ' unfiltered.
                                parts = lines(k).Split("!"c)
                                Select Case ReturnString
                                    Case StringTable.GetText(101866)
                                        If parts(2) = StringTable.GetText(101866) And ReturnAction <> parts(4) And _FormatValue = parts(6) Then
                                        Else
                                            tempWriter.Write(lines(k) & StringTable.GetText(12905))
                                        End If
                                    Case StringTable.GetText(83606)
                                        If _FormatValue = parts(6) Then
                                        Else
                                            tempWriter.Write(lines(k) & StringTable.GetText(12905))
                                        End If
                                    Case Else
                                        If parts(2) <> StringTable.GetText(101866) And ReturnAction <> parts(4) And _FormatValue = parts(6) Then
                                        Else
                                            tempWriter.Write(lines(k) & StringTable.GetText(12905))
                                        End If
                                End Select
                            Next
                            tempWriter.Close()
                            ' The filtered temporary file overwrites the main format file. The
                            ' main file is only replaced after every line has been processed.
                            File.Copy(Globals.UserSettings.DefaultFormatDirectory & Globals.ConnectionManager.SelectedConnection & StringTable.GetText(370709), Globals.UserSettings.DefaultFormatDirectory & Globals.ConnectionManager.SelectedConnection & StringTable.GetText(101693), True)
                        Catch ex3 As Exception
                            writer.Close()
                        End Try
                    Catch ex2 As Exception
                        writer.Close()
                        ' Logs the failure with a fixed code and the selected connection, then
                        ' shows the same message to the user.
                        Globals.WriteErrorLog(Globals.LogContext, Globals.CurrentView.View.ViewName, StringTable.GetText(370728) & ex2.Message, False, StringTable.GetText(370787), StringTable.GetText(15591), 3055, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
                        XtraMessageBox.Show(StringTable.GetText(370728) & ex2.Message, StringTable.GetText(370824))
                    End Try
                    writer.Close()
                    tempWriter.Close()
                    ' The shared formatting lines are refreshed from the file as it now stands,
                    ' whether or not the filtering step succeeded.
                    Globals.FormattingLines = File.ReadAllLines(Globals.UserSettings.DefaultFormatDirectory & Globals.ConnectionManager.SelectedConnection & StringTable.GetText(101693))
                End If
                ' Runs for every response, so the temporary file never remains after a successful
                ' pass.
                If File.Exists(Globals.UserSettings.DefaultFormatDirectory & Globals.ConnectionManager.SelectedConnection & StringTable.GetText(370709)) Then Kill(Globals.UserSettings.DefaultFormatDirectory & Globals.ConnectionManager.SelectedConnection & StringTable.GetText(370709))
            Catch ex1 As Exception
                ' Failures in the prompt or file handling are only logged here, with a different
                ' fixed code than the inner handler uses.
                Globals.WriteErrorLog(Globals.LogContext, Globals.CurrentView.View.ViewName, StringTable.GetText(370728) & ex1.Message, False, StringTable.GetText(370787), StringTable.GetText(15591), 3066, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
            End Try
        End If
    End Sub

End Class
End Namespace
