' Handles ribbon commands for the table tree and canvases: expanding and collapsing the tree,
' adding and removing favorite tables, refreshing schemas, starting a new, opened or copied
' canvas, jumping to formulas, and exiting. Favorites are kept as one text file per connection,
' which is reloaded, edited in memory and then fully rewritten. The canvas commands share the
' NewCanvasName, CopyCanvasName and OpenVDMName fields: each command sets one and clears the other
' two before the tree or schema list is refilled. Option Compare Text makes the string "=" tests
' below, such as favorite matching and dialog responses, ignore case.
Option Compare Text

Imports VDM
Imports System.Data.OleDb
Imports DevExpress.XtraEditors
Imports System.IO
Imports System.Data.SqlClient
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit
Imports System.Globalization.CultureInfo
Imports DevExpress.XtraCharts
Imports System.Math
Imports Oracle.ManagedDataAccess.Client
Imports System.ComponentModel
Imports DevExpress.Xpo.DB
Imports DevExpress.XtraSpreadsheet.Commands
Imports System.Windows.Forms.ToolBarButton
Imports DevExpress.CodeParser
Imports System.Net.Http
Imports DevExpress.XtraSpreadsheet.Model.History
Imports System.Linq
Imports DevExpress.XtraSpellChecker.Parser
Imports DevExpress.Entity.Core.Common.CommandTrees.ExpressionBuilder
Imports System.Net.Mail
Imports Microsoft.SqlServer.Server
Imports DevExpress.Data.Internal.ClientFilter
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraBars
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraWizard
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraSplashScreen
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports DevExpress.XtraScheduler
Imports System.Web.Script.Serialization
Imports DevExpress.Utils
Imports CrystalDecisions.ReportAppServer.CommonObjectModel
Imports NAudio
Imports NAudio.Wave
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraLayout

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' The tree node the favorite and new-canvas commands act on: its level, its parent and its
    ''' children are read here, but it is assigned elsewhere.
    ''' </summary>
    Private SelectedTreeListNode As TreeListNode

#Region " Windows Form Designer generated code "

#End Region
    ''' <summary>
    ''' In multiple-database mode only the subtree of the first selected node is expanded, otherwise
    ''' the whole tree; any exception is swallowed.
    ''' </summary>
    Public Sub ExpandAllNodes()
        Try
            If VDMMasterPrefs.MultipleDatabase Then
                tvFiles.Selection(0).ExpandAll()
            Else
                tvFiles.ExpandAll()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' In multiple-database mode the tree collapses to level 1, so top-level nodes stay open;
    ''' otherwise every node collapses. Any exception is swallowed.
    ''' </summary>
    Public Sub CollapseAllNodes()
        Try
            If VDMMasterPrefs.MultipleDatabase Then
                tvFiles.CollapseToLevel(1)
            Else
                tvFiles.CollapseAll()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds the same key that adding a favorite stores, drops it from the reloaded list, rewrites
    ''' the file and refills the tree so the removed table disappears.
    ''' </summary>
    Private Sub iRemoveFromFavorites_ItemClick()
        Try
            Dim SelectedLevel As Integer = NodeLevel(SelectedTreeListNode, 0)
            Dim SelectedNode As String = tvFiles.Selection(0).GetValue(0).ToString

            ' When the connection prefixes schemas, the parent node's text and the separator text
            ' are put before the table name for a level-1 node, or a level-2 node in
            ' multiple-database mode. For example, parent SALES and table ORDERS become SALES,
            ' separator, ORDERS. Other levels keep the bare name.
            If ConnectionManager.PrefixSchema(ConnectionManager.SelectedConnection) And SelectedLevel = 1 Then
                SelectedNode = SelectedTreeListNode.ParentNode.GetValue(0).ToString() & glb_CulturalContext.GetText(16185) & SelectedNode
            ElseIf ConnectionManager.PrefixSchema(ConnectionManager.SelectedConnection) And SelectedLevel = 2 And VDMMasterPrefs.MultipleDatabase Then
                SelectedNode = SelectedTreeListNode.ParentNode.GetValue(0).ToString & glb_CulturalContext.GetText(16185) & SelectedNode
            End If

            ' Reloads the favorites for the selected connection before editing them.
            GetFavoriteTables(ConnectionManager.SelectedConnection)

            FavoriteTables.Remove(SelectedNode)
            FavoriteTables.Sort()
            ' The file path is the favorites directory, then the connection name, then a suffix
            ' text. False opens it for overwrite, so the file ends up holding exactly the sorted
            ' list.
            Dim FavoriteFile As New StreamWriter(VDMMasterPrefs.FavoriteTablesDirectory & ConnectionManager.SelectedConnection & glb_CulturalContext.GetText(116629), False)
            For count = 0 To FavoriteTables.Count - 1
                FavoriteFile.WriteLine(FavoriteTables.Item(count))
            Next
            FavoriteFile.Close()
            ' In multiple-database mode only the parent node's branch is refilled; otherwise the
            ' whole table list is rebuilt.
            If VDMMasterPrefs.MultipleDatabase Then
                FillTableList(ConnectionManager.SelectedConnection, SelectedTreeListNode.ParentNode)
            Else
                FillTableList(ConnectionManager.SelectedConnection, Nothing)
            End If
        Catch E As Exception
            LogMessage(LogSource, ActiveGrid.View.ViewName, glb_CulturalContext.GetText(371748) & E.Message, False, glb_CulturalContext.GetText(371823), glb_CulturalContext.GetText(15591), 6155, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Adds the selected table to the connection's favorites. It skips adding when the key is
    ''' already there and always rewrites the file in sorted order.
    ''' </summary>
    Private Sub iAddToFavorites_ItemClick()
        Try
            Dim SelectedLevel As Integer = NodeLevel(SelectedTreeListNode, 0)
            Dim SelectedNode As String = tvFiles.Selection(0).GetValue(0).ToString

            ' The key is built exactly as in removal, so an entry added here can later be matched
            ' and removed.
            If ConnectionManager.PrefixSchema(ConnectionManager.SelectedConnection) And SelectedLevel = 1 Then
                SelectedNode = SelectedTreeListNode.ParentNode.GetValue(0).ToString() & glb_CulturalContext.GetText(16185) & SelectedNode
            ElseIf ConnectionManager.PrefixSchema(ConnectionManager.SelectedConnection) And SelectedLevel = 2 And VDMMasterPrefs.MultipleDatabase Then
                SelectedNode = SelectedTreeListNode.ParentNode.GetValue(0).ToString & glb_CulturalContext.GetText(16185) & SelectedNode
            End If
            Dim FavoriteFound As Boolean = False
            FavoriteTables = GetFavoriteTables(ConnectionManager.SelectedConnection)

            ' The duplicate check uses text comparison, so "orders" and "ORDERS" count as the same
            ' favorite.
            For count = 0 To FavoriteTables.Count - 1
                If SelectedNode = FavoriteTables.Item(count) Then
                    FavoriteFound = True
                    Exit For
                End If
            Next

            If Not (FavoriteFound) Then
                FavoriteTables.Add(SelectedNode)
            End If
            FavoriteTables.Sort()
            Dim FavoriteFile As New StreamWriter(VDMMasterPrefs.FavoriteTablesDirectory & ConnectionManager.SelectedConnection & glb_CulturalContext.GetText(116629), False)
            For count = 0 To FavoriteTables.Count - 1
                FavoriteFile.WriteLine(FavoriteTables.Item(count))
            Next
            FavoriteFile.Close()
            ' The tree is refilled only while FavoritesShown is set. Otherwise only the file
            ' changes.
            If FavoritesShown Then
                If VDMMasterPrefs.MultipleDatabase Then
                    FillTableList(ConnectionManager.SelectedConnection, SelectedTreeListNode.ParentNode)
                Else
                    FillTableList(ConnectionManager.SelectedConnection, Nothing)
                End If
            End If
        Catch E As Exception
            LogMessage(LogSource, ActiveGrid.View.ViewName, glb_CulturalContext.GetText(371862) & E.Message, False, glb_CulturalContext.GetText(371929), glb_CulturalContext.GetText(15591), 6154, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Asks for confirmation and reloads the schema list only when the response equals the Yes
    ''' text. Any other answer leaves everything untouched.
    ''' </summary>
    Private Sub iRefreshSchemas_ItemClick()

        Dim frmYN As New VDMYesNoMessageBox
        frmYN.LabelControl1.Text = glb_CulturalContext.GetText(371958)
        frmYN.YesNoType = glb_CulturalContext.GetText(324098)

        Dim frmYNResult As DialogResult = frmYN.ShowDialog()

        Dim frmYNResponse As String
        frmYNResponse = frmYN.Response
        If frmYNResponse = glb_CulturalContext.GetText(9300) Then
            Try
                ' Clears the loaded flag and all three canvas names, so FillSchemaList runs with
                ' no canvas pending.
                SchemasLoaded = False
                NewCanvasName = ""
                CopyCanvasName = ""
                OpenVDMName = ""
                Dim ProgressHandle As IOverlaySplashScreenHandle = Nothing
                ' The inner Finally closes the progress panel even when FillSchemaList throws. The
                ' outer Catch then shows the error text.
                Try
                    ProgressHandle = ShowProgressPanel()
                    FillSchemaList()
                Finally
                    CloseProgressPanel(ProgressHandle)
                End Try
            Catch E As Exception
                XtraMessageBox.Show(E.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Asks for a canvas name; an empty name does nothing beyond clearing the copy and open names.
    ''' </summary>
    Private Sub cNewCanvas_ItemClick()
        Try
            Dim InputBoxFrm As New VDMInputBox
            With InputBoxFrm
                .InputQuestion = glb_CulturalContext.GetText(372188)
                .InputType = glb_CulturalContext.GetText(372380)
            End With
            Dim InputBoxFrmResult As DialogResult = InputBoxFrm.ShowDialog()
            ' The name is taken whatever the dialog result, so the length test below alone decides
            ' whether the tree is rebuilt.
            NewCanvasName = InputBoxFrm.InputValue
            CopyCanvasName = ""
            OpenVDMName = ""

            If NewCanvasName.Length > 0 Then
                ' In multiple-database mode the selected node's children are cleared first,
                ' because FillTableNodes adds them again under that node. In single mode the whole
                ' tree is filled and True is passed.
                If VDMMasterPrefs.MultipleDatabase Then
                    SelectedTreeListNode.Nodes.Clear()
                    FillTableNodes(SelectedTreeListNode, ConnectionManager.SelectedConnection, False)
                Else
                    FillTableNodes(Nothing, ConnectionManager.SelectedConnection, True)
                End If
            End If
        Catch E As Exception
            XtraMessageBox.Show(E.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The VB InputBox returns an empty string on Cancel, so cancelling skips the reload but still
    ''' clears the other two canvas names.
    ''' </summary>
    Private Sub iOpenVDM_ItemClick()

        OpenVDMName = InputBox(glb_CulturalContext.GetText(372431), glb_CulturalContext.GetText(372625), "", -1, -1)
        CopyCanvasName = ""
        NewCanvasName = ""

        ' Only a non-empty name triggers the reload, which runs under a progress panel that is
        ' always closed.
        If OpenVDMName.Length > 0 Then
            Dim ProgressHandle As IOverlaySplashScreenHandle = Nothing
            Try
                ProgressHandle = ShowProgressPanel()
                FillSchemaList()
            Finally
                CloseProgressPanel(ProgressHandle)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the open command but sets CopyCanvasName, leaving the other two names empty for
    ''' FillSchemaList.
    ''' </summary>
    Private Sub iCopyCanvas_ItemClick()

        CopyCanvasName = InputBox(glb_CulturalContext.GetText(372676), glb_CulturalContext.GetText(372864), "", -1, -1)
        NewCanvasName = ""
        OpenVDMName = ""

        If CopyCanvasName.Length > 0 Then
            Dim ProgressHandle As IOverlaySplashScreenHandle = Nothing
            Try
                ProgressHandle = ShowProgressPanel()
                FillSchemaList()
            Finally
                CloseProgressPanel(ProgressHandle)
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Switches the main navigation frame to the formulas page, then shows the currently selected
    ''' formula node there.
    ''' </summary>
    Private Sub iGotoVDMForm_ItemClick()

        NavigationFrameMain.SelectedPage = Me.NavPageFormulas
        VDMFormulaManager.VDMFormulasDisplay(Me.SelectedVDMFormulaNode, glb_CulturalContext.GetText(15928))

    End Sub

    ''' <summary>
    ''' Exits straight away when nothing has changed. Otherwise it asks Yes, No or Cancel, naming
    ''' the file only when CurrentFileName is set.
    ''' </summary>
    Private Sub iExit_ItemClick()
        If DocumentChanged Then
            Dim frmYNQ As New VDMYesNoCancel
            If CurrentFileName = "" Then
                frmYNQ.LabelControl1.Text = glb_CulturalContext.GetText(83413)
            Else
                frmYNQ.LabelControl1.Text = glb_CulturalContext.GetText(83498) & Path.GetFileName(CurrentFileName) & glb_CulturalContext.GetText(14732)
            End If
            frmYNQ.YesNoType = glb_CulturalContext.GetText(9275)
            Dim frmYNQResult As DialogResult = frmYNQ.ShowDialog()

            ' Yes runs the Save button's click and exits only if that save was not cancelled. No
            ' exits without saving. Cancel, or any response matching none of the three texts,
            ' keeps the application open.
            Select Case frmYNQ.Response
                Case glb_CulturalContext.GetText(9300)
                    iSave.PerformClick()
                    If Not SaveCancelled Then
                        ExitApplication()
                    End If
                Case glb_CulturalContext.GetText(9307)
                    ExitApplication()
                Case glb_CulturalContext.GetText(9312)
                    Exit Sub
            End Select
        Else
            ExitApplication()
        End If

    End Sub

End Class
End Namespace
