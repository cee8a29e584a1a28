' This partial of VDMMain handles four jobs. Ribbon buttons write a relative-date placeholder
' token into the focused row of the TLFilter tree. A two-stage SQL connection test for the
' scheduler can offer to create the scheduler database and its tables. A confirmed action clears
' all appointments when the scheduler uses SQL. A helper copies run-tracking custom fields from an
' appointment stored in an XML file onto an edited appointment. Option Compare Text makes every
' string "=" in the file case-insensitive, including the dialog responses and the appointment
' Subject and Description matching.
Option Compare Text

Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraBars
Imports DevExpress.Spreadsheet
Imports System.Drawing.Printing
Imports DevExpress.Utils.Menu
Imports DevExpress.LookAndFeel
Imports Microsoft.Build.Utilities
Imports VDM.Material
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Localization

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Declarations"

#End Region
#Region "Menu Events"


    ''' <summary>
    ''' Each placeholder handler works the same way: it writes its token into Columns(2), the third
    ''' column, of the focused node, then refocuses the tree. If there is no focused node, SetValue
    ''' throws and the empty Catch swallows the error, so the click silently does nothing.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsOutEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXQuarterYYearsOutEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XQuarterYYearsOutEndDate")
            ' Returning focus to the tree lets the user keep editing the row right after picking a
            ' token from the ribbon.
            TLFilter.Focus()
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Start-date counterpart of the handler above, writing the token for the start of the period.
    ''' </summary>
    Private Sub BtnAtXQuarterYYearsOutStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXQuarterYYearsOutStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XQuarterYYearsOutStartDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnAtXWeeksAgoEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXWeeksAgoEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XWeeksAgoEndDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnAtXWeeksAgoStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXWeeksAgoStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XWeeksAgoStartDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnAtXWeeksOutEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXWeeksOutEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XWeeksOutEndDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXWeeksOutStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXWeeksOutStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XWeeksOutStartDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXMonthsAgoEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXMonthsAgoEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XMonthsAgoEndDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXMonthsAgoStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXMonthsAgoStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XMonthsAgoStartDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXYearsAgoEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXYearsAgoEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XYearsAgoEndDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXYearsAgoStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXYearsAgoStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XYearsAgoStartDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXMonthsOutEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXMonthsOutEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XMonthsOutEndDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXMonthsOutStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXMonthsOutStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XMonthsOutStartDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtXYearsOutEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXYearsOutEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XYearsOutEndDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnAtYearsOutStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtYearsOutStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "@XYearsOutStartDate")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub

#End Region
#Region "Scheduler Connection"

    ''' <summary>
    ''' The test runs in two stages. First it connects to the server alone, with an empty database
    ''' name, to prove the credentials and network settings. Only if that succeeds does it reconnect
    ''' to the named database and create the database or tables as needed. Both stages read all
    ''' their settings straight from the scheduler connection controls on the form.
    ''' </summary>
    Private Sub btnTestConnectionSQLScheduler_Click(sender As Object, e As EventArgs) Handles btnTestConnectionSQLScheduler.Click
        Dim Scon As New SchedulerModel
        Dim TestCom As Boolean = False
        Try
            Try
                Scon.SetCon(Me.txtServerSQLScheduler.Text, "", chkTrustedScheduler.Checked, Me.txtUsernameSQLScheduler.Text, Me.txtPasswordSQLScheduler.Text, Me.txtPortSQLScheduler.Text, Me.ChkSSLTLSScheduler.Checked, ChkSQLEncryptConnectionScheduler.Checked, ChkTrustServerCertificateScheduler.Checked)
                ' Opening and closing at once proves the server is reachable without holding the
                ' connection open.
                Scon.SchedulerCon.Connection.Open()
                Scon.SchedulerCon.Connection.Close()
                ' TestCom becomes True only after Open succeeds. The inner Catch leaves it False,
                ' so a failed server login skips the database stage entirely.
                TestCom = True
                DevExpress.XtraEditors.XtraMessageBox.Show("Success")
            Catch ex As Exception
                ' The inner exception's message is appended so that the log entry and the dialog
                ' show the underlying cause as well as the outer message.
                Dim ErrMessage As String = ex.Message
                If ex.InnerException IsNot Nothing Then
                    ErrMessage = ErrMessage & " " & ex.InnerException.Message
                End If
                WriteLog(ProcessID, CQVFileName, "Error: " & ErrMessage, False, "OpenConnection", "Error", 14161, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                XtraMessageBox.Show("Error: " & ErrMessage)
            End Try

            If TestCom Then
                ' The same settings are applied again, now with the database name from
                ' txtDatabaseSQLScheduler, for the existence checks.
                Scon.SetCon(Me.txtServerSQLScheduler.Text, Me.txtDatabaseSQLScheduler.Text, chkTrustedScheduler.Checked, Me.txtUsernameSQLScheduler.Text, Me.txtPasswordSQLScheduler.Text, Me.txtPortSQLScheduler.Text, Me.ChkSSLTLSScheduler.Checked, ChkSQLEncryptConnectionScheduler.Checked, ChkTrustServerCertificateScheduler.Checked)
                ' A True result from CheckForDB leads to the "database not detected" prompt, so
                ' True is treated here as the database being missing.
                If Scon.CheckForDB Then
                    Dim YNMsgBox As New VDMYesNoMessageBox
                    YNMsgBox.LabelControl1.Text = "Scheduler Database not detected, would you like to create it now?"
                    YNMsgBox.YesNoType = "Scheduler Connection"
                    YNMsgBox.ShowDialog()
                    ' Because of Option Compare Text, "yes" also matches. Any other answer creates
                    ' nothing and falls through to CloseConnection.
                    If YNMsgBox.Response = "Yes" Then
                        ' The database must exist before CreateTables can build the tables inside
                        ' it, hence this order.
                        Scon.CreateDB()
                        Scon.CreateTables()
                    End If
                Else
                    ' When the database exists, a True result from CheckForTables leads to
                    ' creating the tables, without asking the user.
                    If Scon.CheckForTables Then
                        Scon.CreateTables()
                    End If
                End If
                ' This line is reached only when no exception occurs in the second stage. An
                ' exception goes to the outer Catch without calling CloseConnection.
                Scon.CloseConnection()
            End If

        Catch ex As Exception
            ' The outer Catch covers failures in the database stage and reports them the same way
            ' as the server stage, with the same log code.
            Dim ErrMessage As String = ex.Message
            If ex.InnerException IsNot Nothing Then
                ErrMessage = ErrMessage & " " & ex.InnerException.Message
            End If
            WriteLog(ProcessID, CQVFileName, "Error: " & ErrMessage, False, "OpenConnection", "Error", 14161, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error: " & ErrMessage)
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' The handler acts only when VDMSettings.SchedulerUseSQL is set; otherwise the click does
    ''' nothing. The delete runs only on a "Yes" response. "No" and any other response leave the
    ''' appointments as they are.
    ''' </summary>
    Private Sub BtnClearAllAppointments_Click(sender As Object, e As EventArgs) Handles BtnClearAllAppointments.ItemClick
        If VDMSettings.SchedulerUseSQL Then
            Dim YNMsgbox As New VDMYesNoMessageBox
            YNMsgbox.LabelControl1.Text = "Are you sure you want to delete ALL of your appointments?  This is not reversable unless you have a backup of your database available."
            YNMsgbox.YesNoType = "Delete"
            YNMsgbox.ShowDialog()
            Dim response As String = YNMsgbox.Response

            Select Case response
                Case "Yes"
                    SchedulerInfo.ClearAllAppointments()
                Case "No"

            End Select
        End If
    End Sub

    ''' <summary>
    ''' The method loads every appointment in the XML file into a throwaway SchedulerDataStorage and
    ''' looks for the one matching originalApmt. It copies seven custom fields from that match onto
    ''' apmt. If nothing matches, apmt keeps its current custom fields. Any failure, such as a
    ''' missing file or unreadable XML, is logged and swallowed, so the caller carries on.
    ''' </summary>
    Private Sub UpdateCustomFields(FileName As String, ByVal apmt As Appointment, ByVal originalApmt As Appointment)

        Try
            Dim xmlStream As System.IO.FileStream
            ' FileShare.ReadWrite lets other processes keep the file open for reading or writing
            ' while it is loaded here.
            xmlStream = New System.IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            Dim TempScheduler As DevExpress.XtraScheduler.SchedulerDataStorage
            TempScheduler = New DevExpress.XtraScheduler.SchedulerDataStorage()
            ' The Using block disposes the stream once loading finishes, so the file is released
            ' before the matching loop runs.
            Using xmlStream
                TempScheduler.Appointments.LoadFromXml(xmlStream)
            End Using
            For Appnum As Integer = 0 To TempScheduler.Appointments.Count - 1
                ' Recurring appointments are matched on their content. All others are matched on
                ' Id.
                If originalApmt.IsRecurring Then
                    ' "And" evaluates all six comparisons, and Subject and Description compare
                    ' case-insensitively, so subjects "Backup" and "BACKUP" count as equal. Two
                    ' stored appointments with identical values cannot be told apart, and the
                    ' first one found wins.
                    If originalApmt.AllDay = TempScheduler.Appointments(Appnum).AllDay And originalApmt.Start = TempScheduler.Appointments(Appnum).Start And originalApmt.End = TempScheduler.Appointments(Appnum).End And originalApmt.Subject = TempScheduler.Appointments(Appnum).Subject And originalApmt.Description = TempScheduler.Appointments(Appnum).Description And originalApmt.Duration = TempScheduler.Appointments(Appnum).Duration Then
                        ' Jobs and LastRun are copied as stored. The other five fields pass
                        ' through SchedulerInfo.SetCustomField first.
                        apmt.CustomFields("Jobs") = TempScheduler.Appointments(Appnum).CustomFields("Jobs")
                        apmt.CustomFields("Failed") = SchedulerInfo.SetCustomField(TempScheduler.Appointments(Appnum).CustomFields("Failed"))
                        apmt.CustomFields("LastRun") = TempScheduler.Appointments(Appnum).CustomFields("LastRun")
                        apmt.CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(TempScheduler.Appointments(Appnum).CustomFields("FailedExecutions"))
                        apmt.CustomFields("RunningFromService") = SchedulerInfo.SetCustomField(TempScheduler.Appointments(Appnum).CustomFields("RunningFromService"))
                        apmt.CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(TempScheduler.Appointments(Appnum).CustomFields("CompletedTimes"))
                        apmt.CustomFields("CompletedStartTimes") = SchedulerInfo.SetCustomField(TempScheduler.Appointments(Appnum).CustomFields("CompletedStartTimes"))


                        ' The loop stops at the first match, so later appointments that also match
                        ' are never read.
                        Exit For

                    End If
                Else
                    ' For non-recurring appointments, only the Id has to be equal for the fields
                    ' to be copied.
                    If TempScheduler.Appointments(Appnum).Id = originalApmt.Id Then
                        apmt.CustomFields("Jobs") = TempScheduler.Appointments(Appnum).CustomFields("Jobs")
                        apmt.CustomFields("Failed") = SchedulerInfo.SetCustomField(TempScheduler.Appointments(Appnum).CustomFields("Failed"))
                        apmt.CustomFields("LastRun") = TempScheduler.Appointments(Appnum).CustomFields("LastRun")
                        apmt.CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(TempScheduler.Appointments(Appnum).CustomFields("FailedExecutions"))
                        apmt.CustomFields("RunningFromService") = SchedulerInfo.SetCustomField(TempScheduler.Appointments(Appnum).CustomFields("RunningFromService"))
                        apmt.CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(TempScheduler.Appointments(Appnum).CustomFields("CompletedTimes"))
                        apmt.CustomFields("CompletedStartTimes") = SchedulerInfo.SetCustomField(TempScheduler.Appointments(Appnum).CustomFields("CompletedStartTimes"))

                        Exit For

                    End If
                End If

            Next


        Catch ex As Exception
            ' Only the exception message is logged, with an empty file name and method name, under
            ' the import-matching code.
            WriteLog(ProcessID, "", "Error Matching Appointment during import. " & ex.Message, False, "", "Error", 15874, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub


End Class
