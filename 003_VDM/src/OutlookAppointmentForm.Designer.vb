<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OutlookAppointmentForm
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSubject = New DevExpress.XtraEditors.LabelControl()
        Me.txtSubject = New DevExpress.XtraEditors.TextEdit()
        Me.lblStart = New DevExpress.XtraEditors.LabelControl()
        Me.dteStart = New DevExpress.XtraEditors.DateEdit()
        Me.lblEnd = New DevExpress.XtraEditors.LabelControl()
        Me.dteEnd = New DevExpress.XtraEditors.DateEdit()
        Me.lblJobs = New DevExpress.XtraEditors.LabelControl()
        Me.lstJobs = New DevExpress.XtraEditors.ListBoxControl()
        Me.btnAddJob = New DevExpress.XtraEditors.SimpleButton()
        Me.btnRemoveJob = New DevExpress.XtraEditors.SimpleButton()
        Me.btnRecurrence = New DevExpress.XtraEditors.SimpleButton()
        Me.grpRecurrence = New DevExpress.XtraEditors.GroupControl()
        Me.cmbRecurrence = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.lblEvery = New DevExpress.XtraEditors.LabelControl()
        Me.spnInterval = New DevExpress.XtraEditors.SpinEdit()
        Me.btnOK = New DevExpress.XtraEditors.SimpleButton()
        Me.btnCancel = New DevExpress.XtraEditors.SimpleButton()
        Me.OpenFileDialogJobs = New System.Windows.Forms.OpenFileDialog()
        Me.grpRecurrence.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblSubject
        '
        Me.lblSubject.Location = New System.Drawing.Point(12, 15)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Text = "Subject"
        '
        'txtSubject
        '
        Me.txtSubject.Location = New System.Drawing.Point(80, 12)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(340, 20)
        Me.txtSubject.TabIndex = 0
        '
        'lblStart
        '
        Me.lblStart.Location = New System.Drawing.Point(12, 41)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Text = "Start"
        '
        'dteStart
        '
        Me.dteStart.Location = New System.Drawing.Point(80, 38)
        Me.dteStart.Name = "dteStart"
        Me.dteStart.Properties.Mask.EditMask = "g"
        Me.dteStart.Size = New System.Drawing.Size(160, 20)
        Me.dteStart.TabIndex = 1
        '
        'lblEnd
        '
        Me.lblEnd.Location = New System.Drawing.Point(12, 67)
        Me.lblEnd.Name = "lblEnd"
        Me.lblEnd.Text = "End"
        '
        'dteEnd
        '
        Me.dteEnd.Location = New System.Drawing.Point(80, 64)
        Me.dteEnd.Name = "dteEnd"
        Me.dteEnd.Properties.Mask.EditMask = "g"
        Me.dteEnd.Size = New System.Drawing.Size(160, 20)
        Me.dteEnd.TabIndex = 2
        '
        'lblJobs
        '
        Me.lblJobs.Location = New System.Drawing.Point(12, 93)
        Me.lblJobs.Name = "lblJobs"
        Me.lblJobs.Text = "Jobs"
        '
        'lstJobs
        '
        Me.lstJobs.Location = New System.Drawing.Point(80, 90)
        Me.lstJobs.Name = "lstJobs"
        Me.lstJobs.Size = New System.Drawing.Size(340, 80)
        Me.lstJobs.TabIndex = 3
        '
        'btnAddJob
        '
        Me.btnAddJob.Location = New System.Drawing.Point(80, 176)
        Me.btnAddJob.Name = "btnAddJob"
        Me.btnAddJob.Size = New System.Drawing.Size(90, 23)
        Me.btnAddJob.TabIndex = 4
        Me.btnAddJob.Text = "Add Job..."
        '
        'btnRemoveJob
        '
        Me.btnRemoveJob.Location = New System.Drawing.Point(176, 176)
        Me.btnRemoveJob.Name = "btnRemoveJob"
        Me.btnRemoveJob.Size = New System.Drawing.Size(90, 23)
        Me.btnRemoveJob.TabIndex = 5
        Me.btnRemoveJob.Text = "Remove Job"
        '
        'btnRecurrence
        '
        Me.btnRecurrence.Location = New System.Drawing.Point(330, 176)
        Me.btnRecurrence.Name = "btnRecurrence"
        Me.btnRecurrence.Size = New System.Drawing.Size(90, 23)
        Me.btnRecurrence.TabIndex = 6
        Me.btnRecurrence.Text = "Recurrence"
        '
        'grpRecurrence
        '
        Me.grpRecurrence.Controls.Add(Me.cmbRecurrence)
        Me.grpRecurrence.Controls.Add(Me.lblEvery)
        Me.grpRecurrence.Controls.Add(Me.spnInterval)
        Me.grpRecurrence.Location = New System.Drawing.Point(12, 207)
        Me.grpRecurrence.Name = "grpRecurrence"
        Me.grpRecurrence.Size = New System.Drawing.Size(408, 56)
        Me.grpRecurrence.TabIndex = 7
        Me.grpRecurrence.Text = "Recurrence"
        Me.grpRecurrence.Visible = False
        '
        'cmbRecurrence
        '
        Me.cmbRecurrence.Location = New System.Drawing.Point(10, 26)
        Me.cmbRecurrence.Name = "cmbRecurrence"
        Me.cmbRecurrence.Properties.Items.AddRange(New Object() {"None", "Daily", "Weekly", "Monthly"})
        Me.cmbRecurrence.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.cmbRecurrence.Size = New System.Drawing.Size(120, 20)
        Me.cmbRecurrence.TabIndex = 0
        '
        'lblEvery
        '
        Me.lblEvery.Location = New System.Drawing.Point(146, 29)
        Me.lblEvery.Name = "lblEvery"
        Me.lblEvery.Text = "Every (interval)"
        '
        'spnInterval
        '
        Me.spnInterval.Location = New System.Drawing.Point(240, 26)
        Me.spnInterval.Name = "spnInterval"
        Me.spnInterval.Properties.IsFloatValue = False
        Me.spnInterval.Properties.MaxValue = New Decimal(New Integer() {999, 0, 0, 0})
        Me.spnInterval.Properties.MinValue = New Decimal(New Integer() {1, 0, 0, 0})
        Me.spnInterval.Size = New System.Drawing.Size(60, 20)
        Me.spnInterval.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(264, 272)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(345, 272)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        '
        'OpenFileDialogJobs
        '
        Me.OpenFileDialogJobs.Multiselect = True
        '
        'OutlookAppointmentForm
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(432, 307)
        Me.Controls.Add(Me.lblSubject)
        Me.Controls.Add(Me.txtSubject)
        Me.Controls.Add(Me.lblStart)
        Me.Controls.Add(Me.dteStart)
        Me.Controls.Add(Me.lblEnd)
        Me.Controls.Add(Me.dteEnd)
        Me.Controls.Add(Me.lblJobs)
        Me.Controls.Add(Me.lstJobs)
        Me.Controls.Add(Me.btnAddJob)
        Me.Controls.Add(Me.btnRemoveJob)
        Me.Controls.Add(Me.btnRecurrence)
        Me.Controls.Add(Me.grpRecurrence)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "OutlookAppointmentForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Appointment"
        Me.grpRecurrence.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSubject As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtSubject As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblStart As DevExpress.XtraEditors.LabelControl
    Friend WithEvents dteStart As DevExpress.XtraEditors.DateEdit
    Friend WithEvents lblEnd As DevExpress.XtraEditors.LabelControl
    Friend WithEvents dteEnd As DevExpress.XtraEditors.DateEdit
    Friend WithEvents lblJobs As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lstJobs As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents btnAddJob As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnRemoveJob As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnRecurrence As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents grpRecurrence As DevExpress.XtraEditors.GroupControl
    Friend WithEvents cmbRecurrence As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents lblEvery As DevExpress.XtraEditors.LabelControl
    Friend WithEvents spnInterval As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents btnOK As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnCancel As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents OpenFileDialogJobs As System.Windows.Forms.OpenFileDialog

End Class
