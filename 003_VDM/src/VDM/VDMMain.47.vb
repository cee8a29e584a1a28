' Points every report field, linked field and report table of the report view at the selected
' login connection, but only when exactly one table name is found; errors are shown to the user
' instead of propagating.
Imports VDMCore
Imports VDM.Reports
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.Data.PivotGrid
Imports System.Windows.Forms
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraRichEdit
Imports DevExpress.Compression
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraSpellChecker.Native
Imports DevExpress.XtraRichEdit.API.Native
Imports VDM
Imports VDMMain.My.Resources

Namespace VDM
    Partial Public Class VDMMain
        Inherits DevExpress.XtraBars.Ribbon.RibbonForm


        Private Sub cbReportTable_SelectedIndexChanged()
            Try
                Dim FindTables As List(Of String) = GetTablesName()

                ' With zero or several names nothing is reassigned, so the existing connections
                ' stay as they were.
                If FindTables.Count = 1 Then
                    For Each ReportField As ReportField In CrystalReportsForm.View.ReportFields
                        ReportField.Connection = LoginInfo.SelectedConnection
                    Next
                    ' Linked fields are kept in a separate collection, so they get the same
                    ' connection in their own loop.
                    For Each ReportField As ReportField In CrystalReportsForm.View.MDSLinkedFields
                        ReportField.Connection = LoginInfo.SelectedConnection
                    Next
                    For Each ReportTable As VDMTable In CrystalReportsForm.View.ReportTables
                        ReportTable.Connection = LoginInfo.SelectedConnection
                    Next
                End If
            Catch ex As Exception
                ' Any failure shows its message with the form's title as caption, and assignments
                ' made before the failure are not undone.
                MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub
    End Class
End Namespace
