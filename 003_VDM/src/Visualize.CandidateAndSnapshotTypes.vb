' Supplies data tables to the dashboard designer when it loads data asynchronously, and declares
' private holder types for designer candidates, data source schemas, bindings and dashboard
' snapshots. Option Compare Text makes every string comparison with = in this file
' case-insensitive, so data source names match regardless of case. The holder types only carry
' values between other members of Visualize.
Option Compare Text

Imports Bridgit
Imports System.IO.Compression
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Xml.Serialization
Imports BRATAREX.BridgitVoiceHelper
Imports BRATAREX.BridgitVoiceTools
Imports BRATAREX.BridgitVoiceWorkflow

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerBridgitHost

    Private Sub DashboardDesigner1_AsyncDataLoading(sender As Object, e As DataLoadingEventArgs) Handles DashboardDesigner1.AsyncDataLoading
        ' "Details" and "Detail" both get the filtered binding table; Copy hands the designer a
        ' separate table, so changes it makes to e.Data do not reach the shared source table.
        If e.DataSourceName = "Details" Or e.DataSourceName = "Detail" Then
            e.Data = AppConnections.BindingTableFiltered.Copy
        ElseIf e.DataSourceName = "Summary" Then
            e.Data = dtSummaryFiltered.Copy
        Else
            ' The loop does not stop at a match, so if several tables share the name the last one
            ' wins; with no match e.Data is left as it was.
            For j = 0 To dsVoV.Tables.Count - 1 Step 1
                If dsVoV.Tables.Item(j).TableName = e.DataSourceName Then e.Data = dsVoV.Tables.Item(j).Copy
            Next
        End If
    End Sub

    Private Sub Visualize_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Exit Sub
    End Sub

    Private ReadOnly Property IsVisualizeDesignerFormAvailable As Boolean
        Get
            ' True only while the form is neither disposed nor in the middle of disposing.
            Return Not IsDisposed AndAlso Not Disposing
        End Get
    End Property

    Private NotInheritable Class VisualizeDesignerCandidate
        Public Property Baseline As VisualizeDesignerDashboardSnapshot

        Public Property Layout As Byte()

        Public Property Contract As VisualizeDesignerAssistantContract

        Public Property Result As VisualizeDesignerApplyResult

        Public Property PreviewBindings As New List(Of VisualizeDesignerDataSourceBinding)

        Public Property RuntimeState As XDocument

    End Class

    Private NotInheritable Class VisualizeDesignerDataSourceSchema
        Public Property DataSource As IDashboardDataSource

        Public Property Name As String = ""

        Public Property RowCount As Integer = -1

        ''' <summary>
        ''' Field names are keyed ignoring case, so two names differing only in case would take the
        ''' same entry.
        ''' </summary>
        Public Property Fields As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)

    End Class

    Private NotInheritable Class VisualizeDesignerDataSourceBinding
        Public Property Name As String = ""

        Public Property Value As Object

        Public Property SerializedDataSourceXml As String = ""

    End Class

    Private NotInheritable Class VisualizeDesignerDashboardSnapshot
        Public Property Xml As Byte() = Array.Empty(Of Byte)()

        Public Property DataSourceBindings As New List(Of VisualizeDesignerDataSourceBinding)

        Public Property Revision As String = ""

        Public Property ExpectedContentRevision As String = ""

        Public Property DashboardReference As Dashboard

        Public Property SelectedItemName As String = ""

        ''' <summary>
        ''' Tab page lookups ignore the case of the key.
        ''' </summary>
        Public Property SelectedTabPages As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Property RuntimeState As XDocument

    End Class

End Class
