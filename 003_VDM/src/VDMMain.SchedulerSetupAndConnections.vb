' Loads the scheduler's appointment data from the configured scheduler connection, binds it to the
' scheduler storage, then rewrites legacy binary custom-field payloads in place and logs how many
' appointments changed. The same partial form also handles database connections: opening one
' connection picked in a dialog, switching to multi-database mode, disconnecting the selected
' connection and rebuilding the table and field trees. Opening and load-all both clear the shared
' connection collection and every tree before repopulating them through
' PrepareToPopulateTablesAndFields. Most steps catch their own exceptions and write a log entry
' rather than raising them to the caller.
Option Compare Text

Imports System.IO
Imports VDM.Classes
Imports Microsoft.AspNetCore.Components
Imports VDM.Services
Imports VDM.Models
Imports VDM.Models.Scheduler
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Utils
Imports DevExpress.Utils.Drawing

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Hidden, together with TLMDXFields, whenever load-all switches the form into multi-database
    ''' mode.
    ''' </summary>
    Friend WithEvents SplitContainerDeepSee As DevExpress.XtraEditors.SplitContainerControl
    ''' <summary>
    ''' Field tree cleared together with tvFiles and the advanced-query trees whenever the
    ''' connection set is rebuilt, so it never keeps fields from a connection that was removed.
    ''' </summary>
    Friend WithEvents TLMDXFields As DevExpress.XtraTreeList.TreeList

    ''' <summary>
    ''' Order matters: the storage must be bound to SchedulerInfo.SchedulerData before
    ''' MigrateLegacyCustomFields runs, because the migration walks the storage's
    ''' Appointments.Items. If any step throws, the rest are skipped and only a log entry is
    ''' written. The event handlers are attached each time this method runs.
    ''' </summary>
    Private Sub UpdateSchedulerSQL()
        Try
            SchedulerDataStorage1.Appointments.ResourceSharing = True
            SchedulerDataStorage1.Appointments.AutoReload = True

            AddHandler SchedulerDataStorage1.AppointmentsInserted, AddressOf OnApptChangedInserted
            AddHandler SchedulerDataStorage1.AppointmentsChanged, AddressOf OnApptChangedInserted
            AddHandler SchedulerDataStorage1.AppointmentsDeleted, AddressOf OnApptChangedDeleted

            SchedulerInfo.LoadConnection(GlobalVars.VDMSettings.SchedulerConnection, False)

            ASScheduler.OptionsCustomization.RecurrenceFormEditors = CType(63, RecurrenceFormEditors)
            ' The connection is loaded twice, first with False and then with True, and closed
            ' right after the second load, before the appointment mapping and data load.
            SchedulerInfo.LoadConnection(GlobalVars.VDMSettings.SchedulerConnection, True)
            SchedulerInfo.SchedulerCon.Connection.Close()
            MapAppointmentData()
            SchedulerInfo.LoadData(True)

            SchedulerInfo.BuildCommands()
            SchedulerDataStorage1.Appointments.DataSource = SchedulerInfo.SchedulerData
            SchedulerDataStorage1.Appointments.DataMember = "Appointments"
            ' Runs after DisableScheduleEdit would be too late to matter only if editing blocked
            ' writes; here it runs first, while the newly bound appointments are already present.
            MigrateLegacyCustomFields()
            DisableScheduleEdit()
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", $"Error Updating Calendar SQL. {ex.Message}", False, "", "Error", 15264, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Counts appointments, not fields: one with three converted fields adds 1. A field that fails
    ''' to convert is skipped inside its normalizer, so the outer catch only sees errors raised
    ''' while walking the item list, and then no completion entry is logged.
    ''' </summary>
    Private Sub MigrateLegacyCustomFields()
        Try
            Dim updatedCount As Integer = 0
            For i = 0 To SchedulerDataStorage1.Appointments.Items.Count - 1
                Dim appt As Appointment = SchedulerDataStorage1.Appointments.Items(i)
                If NormalizeAppointmentCustomFields(appt) Then
                    updatedCount += 1
                End If
            Next

            GlobalVars.WriteLog(GlobalVars.ProcessID, "", $"Custom field migration complete. Updated {updatedCount} appointments.", False, "", "Info", 15265, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", $"Error migrating custom fields. {ex.Message}", False, "", "Error", 15266, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Each normalizer call is written before OrElse so that it runs every time. If this were
    ''' written as updated OrElse Normalize...(), the first True would short-circuit and the
    ''' remaining fields would stay in the legacy format. Example: FailedExecutions converts and
    ''' sets updated to True; RunningFromService is still evaluated and converted.
    ''' </summary>
    Private Function NormalizeAppointmentCustomFields(appt As Appointment) As Boolean
        Dim updated As Boolean = False

        updated = NormalizeStringListField(appt, "FailedExecutions") OrElse updated
        updated = NormalizeDateListField(appt, "RunningFromService") OrElse updated
        updated = NormalizeDateListField(appt, "CompletedTimes") OrElse updated
        updated = NormalizeDateListField(appt, "CompletedStartTimes") OrElse updated

        Return updated
    End Function

    ''' <summary>
    ''' Returns True only when the field held a Byte() that SchedulerCustomFieldReader flags as a
    ''' legacy payload, decoded to a non-null list and was written back. A missing field, any other
    ''' value type, a non-legacy payload, a null decode or any exception all return False and leave
    ''' the field untouched.
    ''' </summary>
    Private Function NormalizeStringListField(appt As Appointment, fieldName As String) As Boolean
        Try
            Dim raw = TryCast(appt.CustomFields(fieldName), Byte())
            If raw Is Nothing OrElse Not SchedulerCustomFieldReader.IsLegacyBinaryPayload(raw) Then
                Return False
            End If

            ' The original field value is passed on to the reader, not the local raw array;
            ' TryCast has already proven that it is the same Byte() instance.
            Dim values = SchedulerCustomFieldReader.ReadCustomField(Of List(Of String))(appt.CustomFields(fieldName))
            If values Is Nothing Then
                Return False
            End If

            appt.CustomFields(fieldName) = SchedulerCustomFieldWriter.WriteCustomField(Of List(Of String))(values)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same contract as NormalizeStringListField, but the payload is decoded and re-encoded as a
    ''' List(Of Date).
    ''' </summary>
    Private Function NormalizeDateListField(appt As Appointment, fieldName As String) As Boolean
        Try
            Dim raw = TryCast(appt.CustomFields(fieldName), Byte())
            If raw Is Nothing OrElse Not SchedulerCustomFieldReader.IsLegacyBinaryPayload(raw) Then
                Return False
            End If

            Dim values = SchedulerCustomFieldReader.ReadCustomField(Of List(Of Date))(appt.CustomFields(fieldName))
            If values Is Nothing Then
                Return False
            End If

            appt.CustomFields(fieldName) = SchedulerCustomFieldWriter.WriteCustomField(Of List(Of Date))(values)
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Single-value counterpart of the list normalizers: ReadDateTime yields a nullable Date, and
    ''' an empty result counts as no change, so the field is not overwritten.
    ''' </summary>
    Private Function NormalizeDateField(appt As Appointment, fieldName As String) As Boolean
        Try
            Dim raw = TryCast(appt.CustomFields(fieldName), Byte())
            If raw Is Nothing OrElse Not SchedulerCustomFieldReader.IsLegacyBinaryPayload(raw) Then
                Return False
            End If

            Dim legacyDate = SchedulerCustomFieldReader.ReadDateTime(appt.CustomFields(fieldName))
            If Not legacyDate.HasValue Then
                Return False
            End If

            appt.CustomFields(fieldName) = SchedulerCustomFieldWriter.WriteCustomField(Of Date)(legacyDate.Value)
            Return True
        Catch
            Return False
        End Try
    End Function

#Region "TREE LIST"
    ''' <summary>
    ''' Nothing is cleared when the dialog returns an empty connection string, so cancelling keeps
    ''' the current connections and trees. Otherwise the chosen file's name without its extension
    ''' becomes the connection key, for example "Sales.vdc" becomes "Sales", and is used to add,
    ''' open, record as first and select that connection.
    ''' </summary>
    Private Sub OpenConnection()
        GlobalVars.UseFavoriteTables = False
        GlobalVars.AppConnections.OpenedByOpenConnection = True
        Dim ConnectionForm As New OpenConnection
        ConnectionForm.ShowDialog()
        Dim connectLoad As String = ConnectionForm.Connection
        ' GlobalVars.UseFavoriteTables and OpenedByOpenConnection have already been changed at
        ' this point, even when the dialog is cancelled.
        If connectLoad = "" Then Exit Sub

        Try
            GlobalVars.VDMSettings.MultipleDatabase = False
            GlobalVars.AppConnections.Clear()
            tvFiles.Nodes.Clear()
            TLMDXFields.Nodes.Clear()
            tvAdvQueryFiles.Nodes.Clear()
            tvAdvQueryFields.Nodes.Clear()
            GlobalVars.AppConnections.AddConnection(Path.GetFileNameWithoutExtension(connectLoad))
            GlobalVars.AppConnections.OpenConnection(Path.GetFileNameWithoutExtension(connectLoad))
            GlobalVars.AppConnections.FirstConnection = Path.GetFileNameWithoutExtension(connectLoad)
            GlobalVars.AppConnections.SetConnection(Path.GetFileNameWithoutExtension(connectLoad))

            Try
                ' In the ADO.NET DataSourceInformation schema, column 1 is the product name and
                ' column 2 the product version. They form the displayed ConnectionVersion, and the
                ' upper-cased name marks the connection as PostgreSQL. Failures are swallowed so
                ' that a provider without this schema can still finish opening.
                Dim dt As DataTable = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Connection.GetSchema("DataSourceInformation")
                Dim providerName As String = dt.Rows(0)(1)
                Dim providerVersion As String = dt.Rows(0)(2)
                GlobalVars.ConnectionVersion = "(" & providerName & " - " & providerVersion & ")"
                If providerName.ToUpper().Contains("POSTGRESQL") Then
                    GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.PostgreSQL = True
                End If
            Catch ex As Exception

            End Try

            GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.SelectedConnection)
            PrepareToPopulateTablesAndFields()
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            ResetToolStripMenuItem.Enabled = True
            l.SelectedPage = homeRibbonPage
            RibbonPageGroupTablesAndFields.Visible = False
            Me.Text = GetFormText(GlobalVars.RunInfo.ReturnView.ViewName)
        Catch ex As Exception
            ' By the time this runs, connections and trees may already be cleared, so the form can
            ' be left with no connection loaded.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error opening connection: " & ex.Message, False, "", "Warning", 1110, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            Exit Sub
        End Try
    End Sub

    Private Sub BtnOpenConnection_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnOpenConnection.ItemClick
        ' Resets the form before opening so that the previous view state does not carry over onto
        ' the new connection.
        ResetToolStripMenuItem.PerformClick()
        OpenConnection()
    End Sub

    Private Sub BtnNewConnection_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNewConnection.ItemClick
        ' The wizard is opened with the save-as-profile option hidden and schema selection shown.
        ' This handler does nothing with its result after the dialog closes.
        Dim LogonWizard As New LogonWizard
        LogonWizard.chkSaveAsConnectionProfile.Visible = False
        LogonWizard.CmbSchemas.Visible = True
        LogonWizard.LblSelectedSchemas.Visible = True
        LogonWizard.ShowDialog()
    End Sub

    ''' <summary>
    ''' All three paths run the same reset into multi-database mode: unsaved changes are offered for
    ''' saving, Cancel leaves everything as it was, and choosing Yes stops early when the save
    ''' dialog is cancelled. The reset clears the connection collection and all trees, hides the
    ''' three connection-status labels and the DeepSee panels, restores the report field list and
    ''' navigation items, and repopulates the trees.
    ''' </summary>
    Private Sub BtnLoadAllConnections_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnLoadAllConnections.ItemClick
        If GlobalVars.ViewChangesMade Then
            Dim MsgBoxPromptResults As DialogResult
            MsgBoxPromptResults = ShowSaveChangesPrompt(False)
            Select Case MsgBoxPromptResults
                Case MsgBoxResult.Cancel
                Case MsgBoxResult.Yes
                    iSave.PerformClick()
                    ' Checked right after the save click so that a cancelled save does not discard
                    ' the unsaved view through the reset below.
                    If GlobalVars.SaveFileDialogCanceled Then Exit Sub
                    ResetFormAll("report_form_reset")
                    GlobalVars.AppConnections.LoadSelection = False
                    GlobalVars.AppConnections.LoadSelected = New List(Of String)
                    GlobalVars.UseFavoriteTables = False
                    GlobalVars.AppConnections.DeepSeeEngaged = False
                    lstReportFields.Visible = True
                    nbiLinking.Enabled = True
                    nbiFSGS.Enabled = True
                    SplitContainerDeepSee.Visible = False
                    TLMDXFields.Visible = False

                    GlobalVars.VDMSettings.MultipleDatabase = True
                    lblConnected.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    lblConnecting.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    lblDisconnected.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    GlobalVars.AppConnections.Clear()
                    tvFiles.Nodes.Clear()
                    tvAdvQueryFiles.Nodes.Clear()
                    tvAdvQueryFields.Nodes.Clear()
                    PrepareToPopulateTablesAndFields()
                    l.SelectedPage = homeRibbonPage
                    RibbonPageGroupTablesAndFields.Visible = False
                    Me.Text = GetFormText(GlobalVars.RunInfo.ReturnView.ViewName)
                    GlobalVars.AppConnections.DeepSeeEngaged = False
                    TLMDXFields.Nodes.Clear()
                    HideButtons()
                    Exit Sub
                Case MsgBoxResult.No
                    ResetFormAll("report_form_reset")
                    GlobalVars.AppConnections.LoadSelection = False
                    GlobalVars.AppConnections.LoadSelected = New List(Of String)
                    GlobalVars.UseFavoriteTables = False
                    GlobalVars.AppConnections.DeepSeeEngaged = False

                    lstReportFields.Visible = True
                    nbiLinking.Enabled = True
                    nbiFSGS.Enabled = True
                    SplitContainerDeepSee.Visible = False
                    TLMDXFields.Visible = False

                    GlobalVars.VDMSettings.MultipleDatabase = True
                    lblConnected.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    lblConnecting.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    lblDisconnected.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    GlobalVars.AppConnections.Clear()
                    tvFiles.Nodes.Clear()
                    tvAdvQueryFiles.Nodes.Clear()
                    tvAdvQueryFields.Nodes.Clear()
                    PrepareToPopulateTablesAndFields()
                    l.SelectedPage = homeRibbonPage
                    RibbonPageGroupTablesAndFields.Visible = False
                    Me.Text = GetFormText(GlobalVars.RunInfo.ReturnView.ViewName)
                    GlobalVars.AppConnections.DeepSeeEngaged = False
                    TLMDXFields.Nodes.Clear()
                    HideButtons()
                    Exit Sub
            End Select
        Else
            ResetFormAll("report_form_reset")
            GlobalVars.AppConnections.LoadSelection = False
            GlobalVars.AppConnections.LoadSelected = New List(Of String)
            GlobalVars.UseFavoriteTables = False
            GlobalVars.AppConnections.DeepSeeEngaged = False

            lstReportFields.Visible = True
            nbiLinking.Enabled = True
            nbiFSGS.Enabled = True
            SplitContainerDeepSee.Visible = False
            TLMDXFields.Visible = False

            GlobalVars.VDMSettings.MultipleDatabase = True
            lblConnected.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            lblConnecting.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            lblDisconnected.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            GlobalVars.AppConnections.Clear()
            tvFiles.Nodes.Clear()
            tvAdvQueryFiles.Nodes.Clear()
            tvAdvQueryFields.Nodes.Clear()
            PrepareToPopulateTablesAndFields()
            l.SelectedPage = homeRibbonPage
            RibbonPageGroupTablesAndFields.Visible = False
            Me.Text = GetFormText(GlobalVars.RunInfo.ReturnView.ViewName)
            GlobalVars.AppConnections.DeepSeeEngaged = False
            TLMDXFields.Nodes.Clear()
            HideButtons()
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' Applies only to the grid on the page currently shown, details or summary. The pivot page
    ''' gets no change, and any exception is ignored. When checked, the even and odd row colours
    ''' come from the two colour pickers' current EditValue; unchecking only turns the row
    ''' appearances off and leaves the stored colours as they were.
    ''' </summary>
    Private Sub ChkAlternateRowColors_CheckedChanged(sender As Object, e As EventArgs) Handles ChkAlternateRowColors.CheckedChanged
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim ReportView As GridView = dvgReportResults.MainView
                If ChkAlternateRowColors.Checked Then
                    ReportView.OptionsView.EnableAppearanceEvenRow = True
                    ReportView.OptionsView.EnableAppearanceOddRow = True
                    ReportView.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    ReportView.Appearance.OddRow.BackColor = CpOddRows.EditValue
                Else
                    ReportView.OptionsView.EnableAppearanceEvenRow = False
                    ReportView.OptionsView.EnableAppearanceOddRow = False
                End If
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim ReportView As GridView = dvgSummary.MainView
                If ChkAlternateRowColors.Checked Then
                    ReportView.OptionsView.EnableAppearanceEvenRow = True
                    ReportView.OptionsView.EnableAppearanceOddRow = True
                    ReportView.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    ReportView.Appearance.OddRow.BackColor = CpOddRows.EditValue
                Else
                    ReportView.OptionsView.EnableAppearanceEvenRow = False
                    ReportView.OptionsView.EnableAppearanceOddRow = False
                End If
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The connection name is the first column's value of the first selected tvFiles node. The
    ''' clicked node's icon index is set to 40 even when closing throws, for example when nothing is
    ''' selected and Selection(0) fails. The remaining images are reset only on success, and the
    ''' current SelectedConnection is then applied again.
    ''' </summary>
    Private Sub BtnDisconnect_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDisconnect.ItemClick
        Try
            GlobalVars.AppConnections.CloseConnection(tvFiles.Selection(0).GetValue(0))
            NodeClicked.ImageIndex = 40
            NodeClicked.SelectImageIndex = 40
            ResetTVFilesImages()
            GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
        Catch ex As Exception
            NodeClicked.ImageIndex = 40
            NodeClicked.SelectImageIndex = 40
        End Try
    End Sub

    Private Sub BtnAddFavorite_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddFavorite.ItemClick
        AddToFavorites()
    End Sub

    Private Sub BtnRemoveFromFavorites_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRemoveFromFavorites.ItemClick
        RemoveFromFavorites()
    End Sub

    Private Sub BtnFindTable_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFindTable.ItemClick
        FindTables()
    End Sub

    Private Sub BtnHideTables_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        HideTables()
    End Sub

    Private Sub BtnShowAllTables_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnShowAllTables.ItemClick
        ShowAllTables()
    End Sub

    ''' <summary>
    ''' Clears the table name filter and favourites mode first, so repopulation shows every table.
    ''' In multi-database mode only the clicked node's children are rebuilt from its "Tables"
    ''' display text; in single-database mode all file and advanced-query trees are cleared and
    ''' rebuilt.
    ''' </summary>
    Public Sub ShowAllTables()
        GlobalVars.TableFilterLocate = ""
        GlobalVars.UseFavoriteTables = False
        If GlobalVars.VDMSettings.MultipleDatabase Then
            ' The nodes are cleared first so that PopulateTVTable does not add the tables beside
            ' the ones already listed.
            If NodeClicked.Nodes IsNot Nothing Then NodeClicked.Nodes.Clear()
            PopulateTables.PopulateTVTable(NodeClicked, NodeClicked.GetDisplayText("Tables"), False)
            Exit Sub
        End If
        tvFiles.Nodes.Clear()
        tvAdvQueryFiles.Nodes.Clear()
        tvAdvQueryFields.Nodes.Clear()
        PrepareToPopulateTablesAndFields()
    End Sub

    Private Sub BtnGetAllFields_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)

    End Sub

    ''' <summary>
    ''' The expand, collapse and schema buttons each hand straight off to the form's shared tree
    ''' helpers.
    ''' </summary>
    Private Sub BtnExpandAllTables_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnExpandAllTables.ItemClick
        ExpandAllNodes()
    End Sub

    Private Sub BtnCollapseAllTables_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCollapseAllTables.ItemClick
        CollapseAllNodes()
    End Sub
    Private Sub BtnViewSchema_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnViewSchema.ItemClick
        ViewTableSchema()
    End Sub

#End Region

End Class
