' Exports the active view's data to SQL Server warehouse tables in two independent passes: first
' the filtered detail rows from DataManager.BindingTableFiltered, then the rows of SummaryTable.
' Each pass opens a connection that DataManager.SetDWConnection builds from the view's configured
' connection setting. It then adds an export-time column and a view-name column to a copy of the
' data and looks up the destination table through the connection schema. It creates that table
' when absent, or drops and recreates it when appending is off, then bulk-copies the rows. Every
' step reports through ShowUpdateNarrative, and one Catch turns any exception in either pass into
' a single narrative message.
Option Compare Text

Imports VDM.A.MainModule
Imports DevExpress.XtraBars.Ribbon
Imports System.IO
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Deployment.Application
Imports DevExpress.Utils
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports System.Data
Imports DevExpress.XtraTreeList
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Web
Imports DevExpress.Pdf
Imports NAudio.Wave
Imports DevExpress.XtraDialogs
Imports DevExpress.XtraPrinting
Imports DevExpress.CodeParser
Imports DevExpress.XtraLayout
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.DXperience.Demos
Imports DevExpress.XtraRichEdit.Model
Imports System.Security.Cryptography
Imports DevExpress.XtraEditors.TextEditController
Imports DevExpress.XtraRichEdit.API.Native
Imports CrystalDecisions.CrystalReports.Engine

Namespace VDM
Partial Public Class VDMMain
    Inherits RibbonForm

    ''' <summary>
    ''' Runs against whatever ActiveDocument holds at call time, so the view settings and the bound
    ''' data must already belong to the same document.
    ''' </summary>
    Private Sub ExportDataWarehouse()

        Try

            ' The detail pass and the summary pass below are gated by separate flags, so either
            ' one, both or neither can run.
            If ActiveDocument.View.DataWarehouseDetails Then

                ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, "", False, "", "", 31340, DataManager.ReturnConnection(DataManager.SelectedConnection))

                ' An empty connection setting skips straight to the message in the Else branch
                ' without touching any database.
                If ActiveDocument.View.DataWarehouseDetailsConnection <> "" Then

                    ' The Using block releases the connection even when a later step throws into
                    ' the Catch.
                    Using detailsConnection As SqlConnection = DataManager.SetDWConnection(ActiveDocument.View.DataWarehouseDetailsConnection)

                    ' With no destination table configured, the connection is created but never
                    ' opened, and only a message is shown.
                    If ActiveDocument.View.DataWarehouseDetailsTable <> "" Then

                        detailsConnection.Open()

                        ' Copy takes both the schema and the rows, so the columns added and
                        ' renamed below do not alter the table the grid is bound to.
                        Dim detailsData As DataTable = DataManager.BindingTableFiltered.Copy()

                        ' Adding a column with a DefaultValue fills every existing row with that
                        ' value; DateTime.Now is read once here, so all rows of one export share
                        ' the same timestamp.
                        Dim exportDateColumn As New DataColumn("", GetType(DateTime))
                        exportDateColumn.DefaultValue = DateTime.Now
                        Dim viewNameColumn As New DataColumn("", GetType(String))
                        ' Strips folder and extension from the view name, so a view saved as
                        ' Reports\Sales.xml is stamped as Sales.
                        viewNameColumn.DefaultValue = Path.GetFileNameWithoutExtension(ActiveDocument.View.ViewName)

                        detailsData.Columns.Add(exportDateColumn)
                        detailsData.Columns.Add(viewNameColumn)

                        ' Runs after the two extra columns are added, so their names pass through
                        ' the same rename as the data columns.
                        For Each detailsColumn As DataColumn In detailsData.Columns
                            detailsColumn.ColumnName = detailsColumn.ColumnName.Replace("", "")
                        Next

                        ' The third restriction slot carries the destination table name, so an
                        ' empty result means no table of that name exists yet.
                        Dim detailsSchema As DataTable = detailsConnection.GetSchema("", New String() {Nothing, Nothing, ActiveDocument.View.DataWarehouseDetailsTable})

                        If detailsSchema.Rows.Count = 0 Then

                            ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", ActiveDocument.View.DataWarehouseDetailsTable), False, "", "", 31341, DataManager.ReturnConnection(DataManager.SelectedConnection))
                            ' Clone copies the column structure without rows; the table is created
                            ' empty and filled by the bulk copy further down.
                            CreateTable(detailsData.Clone(), detailsConnection, ActiveDocument.View.DataWarehouseDetailsTable)

                        Else

                            ' When appending is on, the existing table is kept and this export's
                            ' rows are added after earlier ones; otherwise it is rebuilt to match
                            ' the current columns.
                            If Not ActiveDocument.View.DataWarehouseDetailsAppend Then

                                ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, "", False, "", "", 31342, DataManager.ReturnConnection(DataManager.SelectedConnection))
                                ' The drop has to come before the create, since the old table
                                ' still holds the name until it is removed.
                                Dim dropResult As Object = DropTable(detailsConnection, ActiveDocument.View.DataWarehouseDetailsTable)
                                ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", ActiveDocument.View.DataWarehouseDetailsTable), False, "", "", 31347, DataManager.ReturnConnection(DataManager.SelectedConnection))
                                Dim createResult As Object = CreateTable(detailsData.Clone(), detailsConnection, ActiveDocument.View.DataWarehouseDetailsTable)

                            End If

                        End If

                        Using detailsBulkCopy As New SqlBulkCopy(detailsConnection)
                        ' A timeout of zero lets SqlBulkCopy wait without limit, so large exports
                        ' are not cut off partway.
                        detailsBulkCopy.BulkCopyTimeout = 0
                        detailsBulkCopy.DestinationTableName = ActiveDocument.View.DataWarehouseDetailsTable

                        ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", detailsConnection.Database, ActiveDocument.View.DataWarehouseDetailsTable), False, "", "", 31343, DataManager.ReturnConnection(DataManager.SelectedConnection))

                        ' Any failure here goes to the Catch below; the Using blocks still
                        ' release the bulk copy and the connection.
                        detailsBulkCopy.WriteToServer(detailsData)
                        End Using

                        ' The connection is closed and disposed here, before the closing message;
                        ' the enclosing Using then disposes it again on exit.
                        detailsConnection.Close()
                        detailsConnection.Dispose()

                        ' The reported count is the number of rows in the copy that was sent to
                        ' the server.
                        ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", detailsConnection.Database, ActiveDocument.View.DataWarehouseDetailsTable, detailsData.Rows.Count), False, "", "", 31356, DataManager.ReturnConnection(DataManager.SelectedConnection))

                    Else

                        ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", ActiveDocument.View.DataWarehouseDetailsTable), False, "", "", 31345, DataManager.ReturnConnection(DataManager.SelectedConnection))

                    End If
                    End Using

                Else

                    ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, "", False, "", "", 31344, DataManager.ReturnConnection(DataManager.SelectedConnection))

                End If

            End If

            ' Mirrors the detail pass step for step, but uses the summary flags, connection, table
            ' and append setting and copies SummaryTable instead.
            If ActiveDocument.View.DataWarehouseSummary Then

                ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, "", False, "", "", 31348, DataManager.ReturnConnection(DataManager.SelectedConnection))

                If ActiveDocument.View.DataWarehouseSummaryConnection <> "" Then

                    Using summaryConnection As SqlConnection = DataManager.SetDWConnection(ActiveDocument.View.DataWarehouseSummaryConnection)

                    If ActiveDocument.View.DataWarehouseSummaryTable <> "" Then

                        summaryConnection.Open()

                        ' Copy keeps SummaryTable itself free of the stamp columns and renames
                        ' applied below.
                        Dim summaryData As DataTable = SummaryTable.Copy()

                        Dim exportDateColumn As New DataColumn("", GetType(DateTime))
                        exportDateColumn.DefaultValue = DateTime.Now
                        Dim viewNameColumn As New DataColumn("", GetType(String))
                        viewNameColumn.DefaultValue = Path.GetFileNameWithoutExtension(ActiveDocument.View.ViewName)

                        summaryData.Columns.Add(exportDateColumn)
                        summaryData.Columns.Add(viewNameColumn)

                        For Each summaryColumn As DataColumn In summaryData.Columns
                            summaryColumn.ColumnName = summaryColumn.ColumnName.Replace("", "")
                        Next

                        ' Same lookup as the detail pass; zero rows means the summary table has to
                        ' be created.
                        Dim summarySchema As DataTable = summaryConnection.GetSchema("", New String() {Nothing, Nothing, ActiveDocument.View.DataWarehouseSummaryTable})

                        If summarySchema.Rows.Count = 0 Then

                            ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", ActiveDocument.View.DataWarehouseSummaryTable), False, "", "", 31349, DataManager.ReturnConnection(DataManager.SelectedConnection))
                            Dim newTableResult As Object = CreateTable(summaryData.Clone(), summaryConnection, ActiveDocument.View.DataWarehouseSummaryTable)

                        Else

                            ' As in the detail pass, appending keeps earlier summary exports and
                            ' any other setting replaces the table.
                            If Not ActiveDocument.View.DataWarehouseSummaryAppend Then

                                ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, "", False, "", "", 31342, DataManager.ReturnConnection(DataManager.SelectedConnection))
                                Dim dropResult As Object = DropTable(summaryConnection, ActiveDocument.View.DataWarehouseSummaryTable)
                                ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", ActiveDocument.View.DataWarehouseSummaryTable), False, "", "", 31350, DataManager.ReturnConnection(DataManager.SelectedConnection))
                                Dim createResult As Object = CreateTable(summaryData.Clone(), summaryConnection, ActiveDocument.View.DataWarehouseSummaryTable)

                            End If

                        End If

                        ' Disposing the bulk copy at End Using happens before the connection is
                        ' closed below.
                        Using summaryBulkCopy As New SqlBulkCopy(summaryConnection)
                        summaryBulkCopy.DestinationTableName = ActiveDocument.View.DataWarehouseSummaryTable
                        summaryBulkCopy.BulkCopyTimeout = 0

                        ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", summaryConnection.Database, ActiveDocument.View.DataWarehouseSummaryTable), False, "", "", 31351, DataManager.ReturnConnection(DataManager.SelectedConnection))

                        summaryBulkCopy.WriteToServer(summaryData)
                        End Using

                        summaryConnection.Close()
                        summaryConnection.Dispose()

                        ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", summaryConnection.Database, ActiveDocument.View.DataWarehouseSummaryTable, summaryData.Rows.Count), False, "", "", 31357, DataManager.ReturnConnection(DataManager.SelectedConnection))

                    Else

                        ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", ActiveDocument.View.DataWarehouseSummaryTable), False, "", "", 31352, DataManager.ReturnConnection(DataManager.SelectedConnection))

                    End If
                    End Using

                Else

                    ' Reached when summary export is on but no summary connection is configured.
                    ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, "", False, "", "", 31353, DataManager.ReturnConnection(DataManager.SelectedConnection))

                End If

            End If

        Catch ex As Exception
            ' One handler covers both passes, so a failure in the detail pass means the summary
            ' pass never runs for this call.
            ShowUpdateNarrative(NarrativeOwner, ActiveDocument.View.ViewName, String.Format("", ex.Message), False, "", "", 31354, DataManager.ReturnConnection(DataManager.SelectedConnection))
        End Try

    End Sub

End Class

End Namespace
