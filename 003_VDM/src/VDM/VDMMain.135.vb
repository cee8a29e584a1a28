' Handlers on the main ribbon form that edit data-warehouse settings and run a few ribbon and
' editor actions. Check items, connection combos and table text boxes copy their values into the
' ViewInfo returned by Label_Controls.ReturnView, while their ItemClick and Enter events call
' SetViewChanged. Other handlers open the job email dialog, delete a formula .dbf file for the
' selected tree node after a Yes/No prompt, clear the Shift flag and stop listening. Option
' Compare Text makes every string comparison here case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Net.Http
Imports System.Windows.Forms.BindingSource
Imports DevExpress.Data.Linq.Helpers
Imports DevExpress.XtraEditors
Imports System.Threading.SynchronizationContext
Imports NAudio.Wave
Imports Newtonsoft.Json
Imports VDM.Tables
Imports DevExpress.Utils.Drawing.Helpers
Imports DevExpress.XtraBars
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Cleared when Shift is released in RichEditNQL.
    ''' </summary>
    Private ShiftHold As Boolean
    ''' <summary>
    ''' Tree node the delete acts on: its column 0 is the file name, and its grandparent's column 0
    ''' is the connection name.
    ''' </summary>
    Private NewTVI As DevExpress.XtraTreeList.Nodes.TreeListNode
    ''' <summary>
    ''' Set to False by the stop-listening button.
    ''' </summary>
    Private Listening As Boolean

    Friend WithEvents ChkDatawarehouseAppendSummary As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents BtnListen As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnStopListening As DevExpress.XtraEditors.SimpleButton

    Private Sub BtnJobEmail_Click(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnJobEmail.ItemClick
        Dim TmpAdvancedJobEmailForm As New ASJobEmailForm
        Dim D1 = TmpAdvancedJobEmailForm.ShowDialog
        ' Whether to refresh is decided by the form's Saved flag, not by the dialog result in D1.
        If TmpAdvancedJobEmailForm.Saved = True Then
            JobTabRefresh()
        End If
        TmpAdvancedJobEmailForm.Dispose()
        ' Setting the grid to Nothing before reassigning makes it reload even when CurrentASJob is
        ' the same object as before.
        Me.PropertyGridASJob.SelectedObject = Nothing
        Me.PropertyGridASJob.SelectedObject = TmpSystemVariables.CurrentASJob
    End Sub

    Private Sub RichEditNQL_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles RichEditNQL.KeyUp
        If e.KeyCode = Keys.ShiftKey Then ShiftHold = False
    End Sub

    Private Sub BtnDeleteDBF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDeleteDBF.ItemClick
        Dim YesNoCancel As New VDMYesNoCancel
        YesNoCancel.LabelControl1.Text = "Are you sure you want to delete " & NewTVI.GetValue(0) & "'?"
        YesNoCancel.YesNoType = "YESNO"
        YesNoCancel.btnYes.Text = "Yes"
        YesNoCancel.btnNo.Text = "No"

        ' Response is read before Dispose, and the Select below works only on that string.
        Dim result = YesNoCancel.ShowDialog()
        Dim s As String = YesNoCancel.Response
        YesNoCancel.Dispose()

        ' With Option Compare Text, "yes" also matches. Any other response, including Nothing,
        ' deletes nothing.
        Select Case s
            Case "Yes"
                Try
                    ' The connection's database name picks the formula subfolder. For database
                    ' Sales and node Orders, the path is DefaultFormulasDirectory &
                    ' "VDM.Formula.Sales\Orders.dbf". The directory is joined without a separator,
                    ' so it must end with one.
                    Dim DeleteTable As String = (TmpSystemVariables.ReturnConnection(CStr(NewTVI.ParentNode.ParentNode.GetValue(0)).ToString)).DConnection.Database
                    System.IO.File.Delete($"{TmpSystemSettings.DefaultFormulasDirectory}VDM.Formula.{DeleteTable}\{NewTVI.GetValue(0)}.dbf")

                    ' Reloads the parent node from the same connection so the deleted entry no
                    ' longer appears.
                    PopulateNode(TmpSystemVariables.ReturnConnection(CStr(NewTVI.ParentNode.ParentNode.GetValue(0)).ToString), NewTVI.ParentNode)

                Catch ex As Exception
                    ' Any failure, such as a missing connection or a file error, only shows the
                    ' message. The tree is not reloaded then.
                    XtraMessageBox.Show(ex.Message)
                End Try
        End Select
    End Sub

    Private Sub ChkDataWarehouseDetails_CheckedChanged(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkDataWarehouseDetails.CheckedChanged
        ' These handlers write straight into the current view but don't mark it changed.
        ' SetViewChanged is called from the ItemClick and Enter handlers below.
        Dim TmpViewInfo As ViewInfo = Label_Controls.ReturnView()
        TmpViewInfo.DataWarehouseDetails = ChkDataWarehouseDetails.Checked
    End Sub

    Private Sub ChkDatawarehouseSummary_CheckedChanged(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkDatawarehouseSummary.CheckedChanged
        Dim TmpViewInfo As ViewInfo = Label_Controls.ReturnView()
        TmpViewInfo.DataWarehouseSummary = ChkDatawarehouseSummary.Checked
    End Sub

    Private Sub ChkDataWarehouseAppendDetails_CheckedChanged(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkDataWarehouseAppendDetails.CheckedChanged
        Dim TmpViewInfo As ViewInfo = Label_Controls.ReturnView()
        TmpViewInfo.DataWarehouseDetailsAppend = ChkDataWarehouseAppendDetails.Checked
    End Sub

    Private Sub ChkDatawarehouseAppendSummary_CheckedChanged(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkDatawarehouseAppendSummary.CheckedChanged
        Dim TmpViewInfo As ViewInfo = Label_Controls.ReturnView()
        TmpViewInfo.DataWarehouseSummaryAppend = ChkDatawarehouseAppendSummary.Checked
    End Sub

    Private Sub CmbDatawarehouseDetailsConnection_EditValueChanged(sender As System.Object, e As System.EventArgs) Handles CmbDatawarehouseDetailsConnection.EditValueChanged
        Dim TmpViewInfo As ViewInfo = Label_Controls.ReturnView()
        ' EditValue is cast with CStr, so the connection setting holds the combo's value as text.
        TmpViewInfo.DataWarehouseDetailsConnection = CStr(CmbDatawarehouseDetailsConnection.EditValue)
    End Sub

    Private Sub CmbDatawarehouseSummaryConnection_EditValueChanged(sender As System.Object, e As System.EventArgs) Handles CmbDatawarehouseSummaryConnection.EditValueChanged
        Dim TmpViewInfo As ViewInfo = Label_Controls.ReturnView()
        TmpViewInfo.DataWarehouseSummaryConnection = CStr(CmbDatawarehouseSummaryConnection.EditValue)
    End Sub

    Private Sub TxtDatawarehouseDetailsTable_EditValueChanged(sender As System.Object, e As System.EventArgs) Handles TxtDatawarehouseDetailsTable.EditValueChanged
        Dim TmpViewInfo As ViewInfo = Label_Controls.ReturnView()
        TmpViewInfo.DataWarehouseDetailsTable = CStr(TxtDatawarehouseDetailsTable.EditValue)
    End Sub

    Private Sub TxtDatawarehouseSummaryTable_EditValueChanged(sender As System.Object, e As System.EventArgs) Handles TxtDatawarehouseSummaryTable.EditValueChanged
        Dim TmpViewInfo As ViewInfo = Label_Controls.ReturnView()
        TmpViewInfo.DataWarehouseSummaryTable = CStr(TxtDatawarehouseSummaryTable.EditValue)
    End Sub

    Private Sub ChkDataWarehouseDetails_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkDataWarehouseDetails.ItemClick
        ' ItemClick on a BarCheckItem comes from a user click, so only a user's click flags the
        ' view as changed, not a Checked value set in code.
        SetViewChanged()
    End Sub

    Private Sub ChkDatawarehouseSummary_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkDatawarehouseSummary.ItemClick
        SetViewChanged()
    End Sub

    Private Sub ChkDataWarehouseAppendDetails_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkDataWarehouseAppendDetails.ItemClick
        SetViewChanged()
    End Sub

    Private Sub ChkDatawarehouseAppendSummary_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkDatawarehouseAppendSummary.ItemClick
        SetViewChanged()
    End Sub

    Private Sub TxtDatawarehouseDetailsTable_Enter(sender As System.Object, e As System.EventArgs) Handles TxtDatawarehouseDetailsTable.Enter
        ' Runs on focus, before any edit, so just entering the box flags the view as changed.
        SetViewChanged()
    End Sub

    Private Sub CmbDatawarehouseDetails_Enter(sender As System.Object, e As System.EventArgs) Handles CmbDatawarehouseDetailsConnection.Enter
        SetViewChanged()
    End Sub

    Private Sub CmbDatawarehouseSummary_Enter(sender As System.Object, e As System.EventArgs) Handles CmbDatawarehouseSummaryConnection.Enter
        SetViewChanged()
    End Sub

    Private Sub BtnStopListening_Click(sender As Object, e As EventArgs) Handles BtnStopListening.Click
        ' Toggle buttons
        BtnListen.Visible = True ' Ensure visibility first
        BtnStopListening.Visible = False ' Hide "Stop" button
        ' Keeps BtnListen on top where the two buttons overlap.
        BtnStopListening.SendToBack() ' Send BtnStopListening to the back below BtnListen

        ' Stop listening
        Listening = False
        ' After stopping, the NLQ query option is turned back on. It is assigned only when
        ' unchecked, so an already-checked box isn't set again.
        If Not ChkUseNLQQuery.Checked = True Then
            ChkUseNLQQuery.Checked = True
        End If
    End Sub

    Private Sub TxtDatawarehouseSummaryTable_Enter(sender As System.Object, e As System.EventArgs) Handles TxtDatawarehouseSummaryTable.Enter
        ' Same as the details table: focusing the box marks the view changed.
        SetViewChanged()
    End Sub

End Class

End Namespace
