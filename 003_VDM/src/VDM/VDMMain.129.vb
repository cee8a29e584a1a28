' Option Compare Text makes every string comparison in this file case-insensitive, including the
' Response checks against "Y". The ribbon handlers write a relative-date phrase into the third
' column of the focused filter tree node. The scheduler connection test first opens a server-only
' connection, and only if that succeeds does it reconnect with the database name and offer to
' create the database or its tables. Clearing all appointments is offered only in SQL scheduler
' mode and needs a Yes answer. UpdateXMLByAppointment reads an appointments XML file and copies
' custom fields from the matching stored appointment onto an edited one.
Option Compare Text

Imports System.IO
Imports System.Runtime.Remoting.Channels
Imports DevExpress.DataAccess.Sql.DataApi
Imports DevExpress.Office.History
Imports DevExpress.Utils.Menu
Imports DevExpress.Utils.Paint
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Layout
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports NAudio.Utils
Imports VDM.VDMMain

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub BtnAtXMonthsAgoStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXMonthsAgoStartDate.ItemClick
        Try
            ' Column index 2 is the third tree column. If no node is focused, FocusedNode is
            ' Nothing, the call throws and the catch swallows it, so the click does nothing.
            TLFilter.FocusedNode.SetValue(TLFilter.Columns.Item(2), "Monate zurück vom Startdatum:")
            ' Gives keyboard focus back to the tree list after the ribbon click.
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnAtXMonthsAgoEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXMonthsAgoEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns.Item(2), "Monate zurück vom Enddatum:")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The eight handlers differ only in the phrase, which combines back or forward, months or
    ''' years, and start date or end date.
    ''' </summary>
    Private Sub BtnAtXYearsAgoStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXYearsAgoStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns.Item(2), "Jahre zurück vom Startdatum:")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnAtXYearsAgoEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXYearsAgoEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns.Item(2), "Jahre zurück vom Enddatum:")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnAtXMonthsOutStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXMonthsOutStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns.Item(2), "Monate vorwärts vom Startdatum:")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnAtXMonthsOutEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXMonthsOutEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns.Item(2), "Monate vorwärts vom Enddatum:")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' This handler is wired to BtnAtYearsOutStartDate, whose name differs from the handler's name.
    ''' </summary>
    Private Sub BtnAtXYearsOutStartDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtYearsOutStartDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns.Item(2), "Jahre vorwärts vom Startdatum:")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BtnAtXYearsOutEndDate_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAtXYearsOutEndDate.ItemClick
        Try
            TLFilter.FocusedNode.SetValue(TLFilter.Columns.Item(2), "Jahre vorwärts vom Enddatum:")
            TLFilter.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub btnTestConnectionSQLScheduler_Click(sender As Object, e As EventArgs) Handles btnTestConnectionSQLScheduler.Click
        Dim SDBTools As New SchedulerModel
        Dim ExitFlag As Boolean = False
        Try
            '   Try connection without database
            Try
                ' The database argument is empty, so this step tests only the server and
                ' credentials, and a database that does not exist yet cannot fail it.
                SDBTools.SetCon(txtServerSQLScheduler.Text, "", chkTrustedScheduler.Checked, txtUsernameSQLScheduler.Text, txtPasswordSQLScheduler.Text, txtPortSQLScheduler.Text, ChkSSLTLSScheduler.Checked, ChkSQLEncryptConnectionScheduler.Checked, ChkTrustServerCertificateScheduler.Checked)
                SDBTools.SchedulerCon.Connection.Open
                SDBTools.SchedulerCon.Connection.Close
                ' ExitFlag is set only after both Open and Close succeed, and it gates the whole
                ' second phase.
                ExitFlag = True
                Dim Result As DialogResult = XtraMessageBox.Show("Verbindung erfolgreich!")
            Catch ex_conone As Exception
                Dim msg As String = ex_conone.Message
                ' An inner exception's message is appended on its own line, so the log and the
                ' dialog show both levels.
                If ex_conone.InnerException IsNot Nothing Then msg &= vbCrLf & ex_conone.InnerException.Message
                LogEvent(AppName, CurrentUser, "Verbindung fehlgeschlagen: " & msg, False, Me.Name & ".btnTestConnectionSQLScheduler_Click", "Exception", 14161, Connections.ReturnConnection(Connections.SelectedConnection))

                Dim Result As DialogResult = XtraMessageBox.Show("Verbindung fehlgeschlagen: " & msg)
            End Try
            '   create db if it doesn't exists and create the necessary tables
            If ExitFlag Then
                ' Rebuilds the connection, this time with the database name, for the existence and
                ' table checks.
                SDBTools.SetCon(txtServerSQLScheduler.Text, txtDatabaseSQLScheduler.Text, chkTrustedScheduler.Checked, txtUsernameSQLScheduler.Text, txtPasswordSQLScheduler.Text, txtPortSQLScheduler.Text, ChkSSLTLSScheduler.Checked, ChkSQLEncryptConnectionScheduler.Checked, ChkTrustServerCertificateScheduler.Checked)
                ' The prompt shown on True asks whether to create the database, so True from
                ' CheckForDB is handled as "database not found".
                If SDBTools.CheckForDB = True Then
                    Dim messageBox As New VDMYesNoMessageBox

                    messageBox.LabelControl1.Text = "Datenbank nicht gefunden. Soll die Datenbank und die Tabellen neu angelegt werden?"
                    messageBox.YesNoType = "JN"
                    messageBox.ShowDialog()
                    ' CreateDB runs before CreateTables so the tables have a database to go into.
                    ' Any answer other than "Y" leaves the server unchanged.
                    If messageBox.Response = "Y" Then
                        SDBTools.CreateDB()
                        SDBTools.CreateTables()
                    End If
                Else
                    ' For an existing database, missing tables are created without asking whenever
                    ' CheckForTables returns True.
                    If SDBTools.CheckForTables() = True Then SDBTools.CreateTables()
                End If
                ' CloseConnection is reached only on this path. An exception from CreateDB or
                ' CreateTables skips it and goes to the outer catch.
                SDBTools.CloseConnection()
            End If
        Catch ex As Exception
            Dim msg As String = ex.Message
            If ex.InnerException IsNot Nothing Then msg &= vbCrLf & ex.InnerException.Message
            LogEvent(AppName, CurrentUser, "Verbindung fehlgeschlagen: " & msg, False, Me.Name & ".btnTestConnectionSQLScheduler_Click", "Exception", 14161, Connections.ReturnConnection(Connections.SelectedConnection))

            Dim Result As DialogResult = XtraMessageBox.Show("Verbindung fehlgeschlagen: " & msg)
        End Try
    End Sub
    Private Sub BtnClearAllAppointments_ItemClick(sender As Object, e As EventArgs) Handles BtnClearAllAppointments.ItemClick
        ' Outside SQL mode the click does nothing.
        If Se.SchedulerUseSQL Then
            Dim messageBox As New VDMYesNoMessageBox

            messageBox.LabelControl1.Text = "SIE SIND DABEI, ALLE TERMINE ZU LÖSCHEN!              Sind Sie sicher?"
            messageBox.YesNoType = "JN!"
            messageBox.ShowDialog()
            ' The "N" case is empty, and any other response also falls through without deleting.
            Select Case messageBox.Response
                Case "Y"
                    SchedulerInfo.ClearAllAppointments()
                Case "N"
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Loads the file into a new, temporary SchedulerDataStorage, finds the stored counterpart of
    ''' origApp and copies seven custom fields onto App. The file itself is only read here.
    ''' </summary>
    Private Sub UpdateXMLByAppointment(filepath As String, App As Appointment, origApp As Appointment)
        Dim fs As FileStream = Nothing
        Dim Storage As SchedulerDataStorage
        Try
            ' FileShare.ReadWrite lets the file be opened while other handles to it are still
            ' open.
            fs = New FileStream(filepath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Storage = New SchedulerDataStorage
            Storage.Appointments.LoadFromXml(fs)
            ' The stream is closed right after loading, so the file is not held open during the
            ' search.
            fs.Close()
            fs.Dispose()

            For i = 0 To Storage.Appointments.Count - 1
                ' Recurring appointments are matched on six values instead of Id. And does not
                ' short-circuit, so all six comparisons run for every stored appointment.
                If origApp.IsRecurring Then
                    If origApp.AllDay = Storage.Appointments(i).AllDay _
                    And origApp.Start = Storage.Appointments(i).Start _
                    And origApp.End = Storage.Appointments(i).End _
                    And origApp.Subject = Storage.Appointments(i).Subject _
                    And origApp.Description = Storage.Appointments(i).Description _
                    And origApp.Duration = Storage.Appointments(i).Duration Then
                        ' Id and Angebot are copied as they are. The other five fields pass
                        ' through SchedulerInfo.SetCustomField first.
                        App.CustomFields("Id") = Storage.Appointments(i).CustomFields("Id")
                        App.CustomFields("Adresse") = SchedulerInfo.SetCustomField(Storage.Appointments(i).CustomFields("Adresse"))
                        App.CustomFields("Angebot") = Storage.Appointments(i).CustomFields("Angebot")
                        App.CustomFields("AOMatch") = SchedulerInfo.SetCustomField(Storage.Appointments(i).CustomFields("AOMatch"))
                        App.CustomFields("Auftrag") = SchedulerInfo.SetCustomField(Storage.Appointments(i).CustomFields("Auftrag"))
                        App.CustomFields("CustomField6") = SchedulerInfo.SetCustomField(Storage.Appointments(i).CustomFields("CustomField6"))
                        App.CustomFields("CustomField7") = SchedulerInfo.SetCustomField(Storage.Appointments(i).CustomFields("CustomField7"))
                        ' The first matching stored appointment wins. If two match, the later one
                        ' is ignored.
                        Exit For
                    End If
                Else
                    ' Non-recurring appointments are matched by their scheduler Id. If nothing
                    ' matches, App keeps its fields unchanged.
                    If Storage.Appointments(i).Id = origApp.Id Then
                        App.CustomFields("Id") = Storage.Appointments(i).CustomFields("Id")
                        App.CustomFields("Adresse") = SchedulerInfo.SetCustomField(Storage.Appointments(i).CustomFields("Adresse"))
                        App.CustomFields("Angebot") = Storage.Appointments(i).CustomFields("Angebot")
                        App.CustomFields("AOMatch") = SchedulerInfo.SetCustomField(Storage.Appointments(i).CustomFields("AOMatch"))
                        App.CustomFields("Auftrag") = SchedulerInfo.SetCustomField(Storage.Appointments(i).CustomFields("Auftrag"))
                        App.CustomFields("CustomField6") = SchedulerInfo.SetCustomField(Storage.Appointments(i).CustomFields("CustomField6"))
                        App.CustomFields("CustomField7") = SchedulerInfo.SetCustomField(Storage.Appointments(i).CustomFields("CustomField7"))
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            ' Disposes the stream if the failure came before it was closed. Fields already copied
            ' onto App stay set. The event is logged with an empty user name.
            If fs IsNot Nothing Then fs.Dispose()
            LogEvent(AppName, "", Me.Name & ".UpdateXMLByAppointment, " & ex.Message, False, "", "Exception", 15874, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub
End Class
End Namespace
