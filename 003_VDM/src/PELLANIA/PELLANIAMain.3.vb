' Handles the main form's ribbon commands for connections: opening one connection, adding one
' through the logon wizard, loading all connections, disconnecting, plus scheduler setup,
' alternate row colours and table-tree commands. Every connection change follows the same order:
' reset the shared oGre store and gConns mode, clear the tree lists, register and select the
' connection, then rebuild the trees with PrepareToPopulateTablesAndFields. The bConstruct, bDirty
' and bCancel flags and CurrentConnectionNode are read and written across these handlers. Option
' Compare Text makes every string comparison here case-insensitive, including the empty-name test
' and the "Yes"/"No"/"Cancel" dialog responses.
Option Compare Text

Imports System.Data.OleDb
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraTreeList
Imports InterSystems.Data.CacheClient
Imports Oracle.ManagedDataAccess.Client
Imports U2.Data.Client

Imports System.Windows.Forms.DataVisualization.Charting
Imports System.IO

Imports Newtonsoft.Json

Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Layout
Imports InterSystems.Data
Imports System.Drawing.Printing

Namespace PELLANIA
Partial Public Class PELLANIAMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Must be assigned before InitializeScheduler runs; if it is Nothing, the first use throws and
    ''' the whole setup ends in the Catch.
    ''' </summary>
    Public SchedulerInfo As SchedulerModel
    ''' <summary>
    ''' Tree node of the connection being worked on. BtnDisconnect and ShowAllTables (in
    ''' multiple-database mode) dereference it, so it must be set before those commands run.
    ''' </summary>
    Private CurrentConnectionNode As DevExpress.XtraTreeList.Nodes.TreeListNode

    Friend WithEvents l As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents iOpen As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents iSave As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RecentToolStripMenuItem As DevExpress.XtraBars.BarListItem
    Friend WithEvents ResetToolStripMenuItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents homeRibbonPage As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents nbiFSGS As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents nbiLinking As DevExpress.XtraNavBar.NavBarItem
    Friend WithEvents NavigationFrameMain As DevExpress.XtraBars.Navigation.NavigationFrame
    Friend WithEvents lstReportFields As DevExpress.XtraEditors.ImageListBoxControl
    Friend WithEvents NavPageDetails As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents NavPageSummary As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents dvgSummary As DevExpress.XtraGrid.GridControl
    Friend WithEvents NavPagePivot As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents tvAdvQueryFiles As DevExpress.XtraTreeList.TreeList
    Friend WithEvents tvAdvQueryFields As DevExpress.XtraTreeList.TreeList
    Friend WithEvents btnViewSqlQuery As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents tvFiles As DevExpress.XtraTreeList.TreeList
    Friend WithEvents ChkAlternateRowColors As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents CpEvenRows As DevExpress.XtraBars.BarEditItem
    Friend WithEvents CpOddRows As DevExpress.XtraBars.BarEditItem
    Friend WithEvents RibbonPageGroupTablesAndFields As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents lblConnected As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents lblConnecting As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents lblDisconnected As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents SplitContainerDeepSee As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents TLMDXFields As DevExpress.XtraTreeList.TreeList
    Friend WithEvents ASScheduler As DevExpress.XtraScheduler.SchedulerControl
    Friend WithEvents SchedulerDataStorage1 As DevExpress.XtraScheduler.SchedulerDataStorage
    Friend WithEvents dvgReportResults As DevExpress.XtraGrid.GridControl

    ''' <summary>
    ''' The order matters: set up the storage, attach the change handlers, load the connection and
    ''' data, build the commands, and only then bind Appointments to SchedulerData. The grid storage
    ''' therefore sees a filled table. An exception at any step skips the remaining steps, including
    ''' LoadLabels.
    ''' </summary>
    Private Sub InitializeScheduler()

        Try

            ' ResourceSharing lets one appointment belong to several resources, and AutoReload
            ' makes the storage reload when its data source reports list changes.
            Me.SchedulerDataStorage1.Appointments.ResourceSharing = True
            Me.SchedulerDataStorage1.Appointments.AutoReload = True

            AddHandler SchedulerDataStorage1.AppointmentsInserted, AddressOf Scheduler_Changed
            AddHandler SchedulerDataStorage1.AppointmentsChanged, AddressOf Scheduler_Changed
            AddHandler SchedulerDataStorage1.AppointmentsDeleted, AddressOf Scheduler_Deleted

            ' The connection is loaded twice, first with False and then with True after the
            ' recurrence editors are set, before any data is read.
            SchedulerInfo.LoadConnection(gConns.SchedulerConnection, False)

            ASScheduler.OptionsCustomization.RecurrenceFormEditors = CType(63, DevExpress.XtraScheduler.RecurrenceFormEditors)
            SchedulerInfo.LoadConnection(gConns.SchedulerConnection, True)
            ' The hash code is discarded. The call only dereferences Connection, so a missing
            ' connection throws here, before LoadData.
            SchedulerInfo.SchedulerCon.Connection.GetHashCode()
            SchedulerInfo.LoadData(True)

            SchedulerInfo.BuildCommands()

            OptimizeScheduler()

            SchedulerDataStorage1.Appointments.DataSource = SchedulerInfo.SchedulerData
            ' Appointments are mapped from the "Create" member of SchedulerData, so that member
            ' name must exist in the bound source.
            SchedulerDataStorage1.Appointments.DataMember = "Create"

            LoadLabels()

        Catch ex As Exception
            ' Passing False to CatchException reports the error without stopping the form. The
            ' scheduler is then left partly initialised.
            CatchException(MsgSubject, "", "PELLANIAMain - Initialize Scheduler" & ex.Message, False, , , , oGre.ReturnConnection(oGre.SelectedConnection))
        End Try

    End Sub


    ''' <summary>
    ''' Runs the OpenConnection dialog and switches to single-database mode with only the chosen
    ''' connection. The connection key is the file name without extension, so a pick of "Sales.udl"
    ''' registers, opens, marks as first and selects "Sales". An empty name, as after a cancelled
    ''' dialog, changes nothing.
    ''' </summary>
    Private Sub ResetAdvancedQueryFunctions()
        bConstruct = False
        ' Set before ShowDialog so that it is in effect while the dialog runs.
        oGre.OpenedByOpenConnection = True ' True for AddConnection or ISC Names...Open in new window
        Dim OpenCon As New OpenConnection
        Dim DR As DialogResult

        DR = OpenCon.ShowDialog()
        Dim shortName As String = OpenCon.Connection
        ' The DialogResult is not consulted; only a non-empty Connection value starts the switch.
        If shortName <> "" Then

            Try

                gConns.MultipleDatabase = False

                'reset files before adding

                oGre.Clear()
                tvFiles.Nodes.Clear()
                TLMDXFields.Nodes.Clear()
                tvAdvQueryFiles.Nodes.Clear()
                tvAdvQueryFields.Nodes.Clear()

                oGre.AddConnection(IO.Path.GetFileNameWithoutExtension(shortName))
                Dim X As Boolean = oGre.OpenConnection(IO.Path.GetFileNameWithoutExtension(shortName))
                oGre.FirstConnection = IO.Path.GetFileNameWithoutExtension(shortName)
                oGre.SetConnection(IO.Path.GetFileNameWithoutExtension(shortName))

                'V5.7 Add Postgres functionality
                Try
                    ' Probes the DBMS from the first row of the "SYSTEM TABLE" schema: column 1 is
                    ' read as provider and column 2 as DBMS name. Any failure, such as no rows, is
                    ' swallowed so the open still goes ahead, leaving sCurrentProperties and the
                    ' PostgreSQL flag untouched.
                    Dim DTDBType As DataTable = oGre.ReturnConnection(oGre.SelectedConnection).DConnection.Connection.GetOleDbSchemaTable("SYSTEM TABLE")
                    Dim sVer As String = DTDBType.Rows(0).Item(1)
                    Dim sName As String = DTDBType.Rows(0).Item(2)

                    sCurrentProperties = " - Provider:" & sVer & ", DBMS: " & sName & ")"

                    ' A provider text such as "PostgreSQL Unicode" upper-cases to contain
                    ' "POSTGRES", so the selected connection is flagged as PostgreSQL.
                    If sVer.ToUpper.Contains("POSTGRES") Then
                        oGre.ReturnConnection(oGre.SelectedConnection).DConnection.PostgreSQL = True
                    End If
                Catch ex As Exception
                End Try

                ' The file list is filled for the selected connection before the table and field
                ' trees are prepared from it.
                PopulateFiles(oGre.SelectedConnection)

                PrepareToPopulateTablesAndFields()

                '=============================================================================================

                btnSearch.Enabled = True
                ' The commands are enabled only after population succeeds; an exception above
                ' skips straight to the Catch and leaves them unchanged.
                btnViewSqlQuery.Enabled = True
                iOpen.Enabled = True
                RecentToolStripMenuItem.Enabled = True
                ResetToolStripMenuItem.Enabled = True

                '===========================================================

                l.SelectedPage = homeRibbonPage

                ' The tables-and-fields group is hidden again after every switch, and the title is
                ' rebuilt from the current view name.
                RibbonPageGroupTablesAndFields.Visible = False

                Text = GetFormText(oView.ReturnView.ViewName)

            Catch ex As Exception
                CatchException(MsgSubject, oView.View.ViewName, "Open Files: " & ex.Message, False, , , , oGre.ReturnConnection(oGre.SelectedConnection))
            End Try

        End If

    End Sub
    ''' <summary>
    ''' PerformClick runs the reset command's handler synchronously, so the old state is cleared
    ''' before the open dialog appears.
    ''' </summary>
    Private Sub BtnOpenConnection_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnOpenConnection.ItemClick
        ResetToolStripMenuItem.PerformClick()

        ResetAdvancedQueryFunctions()

    End Sub

    ''' <summary>
    ''' The counter is incremented on every click, before the wizard opens and whatever the wizard's
    ''' result.
    ''' </summary>
    Private Sub BtnNewConnection_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnNewConnection.ItemClick

        PELLANIALic.DBConnectionAdd += 1

        'NEW V4.5 Open Logon Wizard Form
        Dim oLogon As New LogonWizard

        ' In this entry point the wizard hides the save-as-profile option and shows the schema
        ' picker.
        oLogon.chkSaveAsConnectionProfile.Visible = False
        oLogon.CmbSchemas.Visible = True
        oLogon.LblSelectedSchemas.Visible = True

        Dim DR As DialogResult

        DR = oLogon.ShowDialog()

    End Sub

    ''' <summary>
    ''' When the query is unsaved (bDirty), asks Yes/No/Cancel first. Yes saves and continues only
    ''' if the save left bCancel False. No continues without saving. Cancel returns with nothing
    ''' changed. All three continuing paths run identical reset sequences, so a change to one must
    ''' be copied to the others.
    ''' </summary>
    Private Sub BtnLoadAllConnections_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnLoadAllConnections.ItemClick 'Load / Load All Connections

        If bDirty Then  'PELLANIA Conn  'NEW V4.3

            Dim FS As New PELLANIAYesNoCancel
            ' With sViewToOpenName "Reports\Q1.vdq", the prompt names only 'Q1.vdq'. An empty name
            ' gives the generic wording.
            If sViewToOpenName = "" Then
                FS.LabelControl1.Text = "The current query has been modified but not saved apriori.  Should changes be saved before proceeding?"
            Else
                FS.LabelControl1.Text = "The current query has been modified ( '" & IO.Path.GetFileName(sViewToOpenName) & "' ).  Should changes be saved before proceeding?"
            End If
            FS.YesNoType = "LoadAll"
            FS.ShowDialog()

            ' A response other than the three cases falls through and leaves everything as it was.
            Select Case FS.Response
                Case "Yes"
                    iSave.PerformClick()
                    ' If the save set bCancel, nothing is reset and the modified query stays
                    ' loaded.
                    If bCancel = False Then
                        DeleteDownloaded()
                        oGre.LoadSelection = False
                        oGre.LoadSelected = New List(Of String)
                        bConstruct = False
                        oGre.DeepSeeEngaged = False
                        lstReportFields.Visible = True
                        nbiLinking.Enabled = True
                        nbiFSGS.Enabled = True
                        SplitContainerDeepSee.Visible = False
                        TLMDXFields.Visible = False
                        ' Multiple-database mode is the opposite of ResetAdvancedQueryFunctions,
                        ' which sets it False.
                        gConns.MultipleDatabase = True

                        ' All three connection-status labels are hidden together, because no
                        ' single connection is current after this reset.
                        lblConnected.Visibility = BarItemVisibility.Never
                        lblConnecting.Visibility = BarItemVisibility.Never
                        lblDisconnected.Visibility = BarItemVisibility.Never
                        oGre.Clear()
                        tvFiles.Nodes.Clear()
                        tvAdvQueryFiles.Nodes.Clear()
                        tvAdvQueryFields.Nodes.Clear()
                        PrepareToPopulateTablesAndFields()
                        l.SelectedPage = homeRibbonPage
                        RibbonPageGroupTablesAndFields.Visible = False

                        Text = GetFormText(oView.ReturnView.ViewName)
                        oGre.DeepSeeEngaged = False
                        ' Here the DeepSee field tree is cleared after the trees are rebuilt,
                        ' whereas the single-connection path clears it before.
                        TLMDXFields.Nodes.Clear()

                        ' Runs last, after oGre and the trees have been reset and rebuilt.
                        FinishLoadAllConnections() 'V5.9
                    End If
                ' Same reset as the Yes branch, without saving first.
                Case "No"
                    DeleteDownloaded()
                    oGre.LoadSelection = False
                    oGre.LoadSelected = New List(Of String)
                    bConstruct = False
                    oGre.DeepSeeEngaged = False
                    lstReportFields.Visible = True
                    nbiLinking.Enabled = True
                    nbiFSGS.Enabled = True
                    SplitContainerDeepSee.Visible = False
                    TLMDXFields.Visible = False
                    gConns.MultipleDatabase = True

                    lblConnected.Visibility = BarItemVisibility.Never
                    lblConnecting.Visibility = BarItemVisibility.Never
                    lblDisconnected.Visibility = BarItemVisibility.Never
                    oGre.Clear()
                    tvFiles.Nodes.Clear()
                    tvAdvQueryFiles.Nodes.Clear()
                    tvAdvQueryFields.Nodes.Clear()
                    PrepareToPopulateTablesAndFields()
                    l.SelectedPage = homeRibbonPage
                    RibbonPageGroupTablesAndFields.Visible = False

                    Text = GetFormText(oView.ReturnView.ViewName)
                    oGre.DeepSeeEngaged = False
                    TLMDXFields.Nodes.Clear()

                    FinishLoadAllConnections() 'V5.9

                Case "Cancel"
                    Return
            End Select

        Else

            ' Without unsaved changes, the same reset runs with no prompt.
            DeleteDownloaded()
            oGre.LoadSelection = False
            oGre.LoadSelected = New List(Of String)
            bConstruct = False
            oGre.DeepSeeEngaged = False
            lstReportFields.Visible = True
            nbiLinking.Enabled = True
            nbiFSGS.Enabled = True
            SplitContainerDeepSee.Visible = False
            TLMDXFields.Visible = False
            gConns.MultipleDatabase = True

            lblConnected.Visibility = BarItemVisibility.Never
            lblConnecting.Visibility = BarItemVisibility.Never
            lblDisconnected.Visibility = BarItemVisibility.Never
            oGre.Clear()
            tvFiles.Nodes.Clear()
            tvAdvQueryFiles.Nodes.Clear()
            tvAdvQueryFields.Nodes.Clear()
            PrepareToPopulateTablesAndFields()
            l.SelectedPage = homeRibbonPage
            RibbonPageGroupTablesAndFields.Visible = False

            Text = GetFormText(oView.ReturnView.ViewName)
            oGre.DeepSeeEngaged = False
            TLMDXFields.Nodes.Clear()

            FinishLoadAllConnections() 'V5.9

        End If

    End Sub

    ''' <summary>
    ''' Applies only to the grid on the page showing now; the other grid keeps its setting until the
    ''' check changes while its page is shown. Unchecking only disables the even/odd appearances and
    ''' keeps the chosen BackColors for the next check. A colour picker value that does not convert
    ''' to a Color throws, and the empty Catch silently leaves the grid as it was.
    ''' </summary>
    Private Sub ChkAlternateRowColors_CheckedChanged(sender As Object, e As EventArgs) Handles ChkAlternateRowColors.CheckedChanged
        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                Dim rv As DevExpress.XtraGrid.Views.Grid.GridView = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Grid.GridView)

                If ChkAlternateRowColors.Checked Then

                    rv.OptionsView.EnableAppearanceEvenRow = True 'DX20_1
                    rv.OptionsView.EnableAppearanceOddRow = True 'DX20_1

                    rv.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    rv.Appearance.OddRow.BackColor = CpOddRows.EditValue

                Else

                    rv.OptionsView.EnableAppearanceEvenRow = False 'DX20_1
                    rv.OptionsView.EnableAppearanceOddRow = False 'DX20_1

                End If

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                Dim rv As DevExpress.XtraGrid.Views.Grid.GridView = CType(dvgSummary.MainView, DevExpress.XtraGrid.Views.Grid.GridView)

                If ChkAlternateRowColors.Checked Then

                    rv.OptionsView.EnableAppearanceEvenRow = True 'DX20_1
                    rv.OptionsView.EnableAppearanceOddRow = True 'DX20_1
                    rv.Appearance.EvenRow.BackColor = CpEvenRows.EditValue
                    rv.Appearance.OddRow.BackColor = CpOddRows.EditValue

                Else

                    rv.OptionsView.EnableAppearanceEvenRow = False 'DX20_1
                    rv.OptionsView.EnableAppearanceOddRow = False 'DX20_1

                End If

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                'Not_Used_Yet

            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Closes the connection named in column 0 of the first selected file node. Both ImageIndex and
    ''' SelectImageIndex of CurrentConnectionNode are set to 40 whether the close succeeds or
    ''' throws, for example when nothing is selected and Selection(0) fails. SetConnection then
    ''' re-applies oGre's selected connection.
    ''' </summary>
    Private Sub BtnDisconnect_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDisconnect.ItemClick

        Try

            oGre.CloseConnection(tvFiles.Selection(0).GetValue(0))
            CurrentConnectionNode.ImageIndex = 40
            CurrentConnectionNode.SelectImageIndex = 40
            ResetTVFilesImages()

            oGre.SetConnection(oGre.SelectedConnection)

        Catch ex As Exception
            CurrentConnectionNode.ImageIndex = 40
            CurrentConnectionNode.SelectImageIndex = 40
        End Try

    End Sub

    Private Sub btnAddFavorite_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddFavorite.ItemClick
        AddFavorite()

    End Sub

    Private Sub btnRemoveFromFavorites_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnRemoveFromFavorites.ItemClick
        RemoveFromFavorites()

    End Sub

    Private Sub btnFindTable_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFindTable.ItemClick
        FindTable()

    End Sub

    Private Sub btnEditSelectedTable_ItemClick(sender As Object, e As ItemClickEventArgs)
        EditSelectedTable()

    End Sub

    Private Sub BtnShowAllTables_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnShowAllTables.ItemClick
        ShowAllTables()

    End Sub

    ''' <summary>
    ''' Clears the table search and bConstruct, then rebuilds. In multiple-database mode, only the
    ''' current connection node's children are rebuilt, using Refresh_Node_Dummy with that node's
    ''' "Find a table" column text. Otherwise every tree is cleared and repopulated.
    ''' </summary>
    Public Sub ShowAllTables()

        'remove search
        sFindTable = ""
        bConstruct = False

        If gConns.MultipleDatabase = True Then
            ' The Nothing check guards Nodes only; CurrentConnectionNode itself must already be
            ' set.
            If CurrentConnectionNode.Nodes IsNot Nothing Then CurrentConnectionNode.Nodes.Clear()
            Refresh_Node_Dummy(CurrentConnectionNode, CurrentConnectionNode.GetDisplayText("Find a table"), False)
        Else
            tvFiles.Nodes.Clear()
            tvAdvQueryFiles.Nodes.Clear()
            tvAdvQueryFields.Nodes.Clear()

            PrepareToPopulateTablesAndFields()

        End If

    End Sub

    Private Sub btnEditJoins_ItemClick(sender As Object, e As ItemClickEventArgs)

    End Sub

    Private Sub BtnExpandAllTables_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnExpandAllTables.ItemClick
        ExpandAllNodes()

    End Sub

    Private Sub BtnCollapseAllTables_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCollapseAllTables.ItemClick
        CollapseAllNodes()

    End Sub


    Private Sub BtnViewSchema_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnViewSchema.ItemClick
        ViewODBCSchema()


    End Sub


End Class
End Namespace
