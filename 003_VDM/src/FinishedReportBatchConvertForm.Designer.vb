Partial Class FinishedReportBatchConvertForm
  Inherits DevExpress.XtraEditors.XtraForm

  Private ReadOnly lblFiles As DevExpress.XtraEditors.LabelControl
  Private ReadOnly lblOutput As DevExpress.XtraEditors.LabelControl
  Private ReadOnly lstFiles As DevExpress.XtraEditors.ListBoxControl
  Private ReadOnly txtOutputFolder As DevExpress.XtraEditors.ButtonEdit
  Private ReadOnly btnSelectFiles As DevExpress.XtraEditors.SimpleButton
  Private ReadOnly btnConvert As DevExpress.XtraEditors.SimpleButton
  Private ReadOnly btnCancel As DevExpress.XtraEditors.SimpleButton
  Private ReadOnly lblStatus As DevExpress.XtraEditors.LabelControl
  Private ReadOnly ofdViews As OpenFileDialog
  Private ReadOnly fbdOutput As FolderBrowserDialog

End Class
