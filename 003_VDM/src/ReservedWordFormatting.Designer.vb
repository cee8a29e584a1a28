<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ReservedWordFormatting
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.PanelControl1 = New DevExpress.XtraEditors.PanelControl()
        Me.grpVariables = New DevExpress.XtraEditors.GroupControl()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.txtX = New DevExpress.XtraEditors.TextEdit()
        Me.lblX = New DevExpress.XtraEditors.LabelControl()
        Me.txtY = New DevExpress.XtraEditors.TextEdit()
        Me.grpSample = New DevExpress.XtraEditors.GroupControl()
        Me.lblSample = New DevExpress.XtraEditors.LabelControl()
        Me.grpReservedWords = New DevExpress.XtraEditors.GroupControl()
        Me.lstReservedWords = New DevExpress.XtraEditors.ListBoxControl()
        Me.XtraTabControl1 = New DevExpress.XtraTab.XtraTabControl()
        Me.tbStandardFormats = New DevExpress.XtraTab.XtraTabPage()
        Me.lstStandardFormats = New DevExpress.XtraEditors.ListBoxControl()
        Me.tbCustom = New DevExpress.XtraTab.XtraTabPage()
        Me.lstCustomFormats = New DevExpress.XtraEditors.ListBoxControl()
        Me.btnCancel = New DevExpress.XtraEditors.SimpleButton()
        Me.btnOK = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl1.SuspendLayout()
        CType(Me.grpVariables, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpVariables.SuspendLayout()
        CType(Me.txtX.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtY.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grpSample, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSample.SuspendLayout()
        CType(Me.grpReservedWords, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpReservedWords.SuspendLayout()
        CType(Me.lstReservedWords, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.XtraTabControl1.SuspendLayout()
        Me.tbStandardFormats.SuspendLayout()
        CType(Me.lstStandardFormats, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbCustom.SuspendLayout()
        CType(Me.lstCustomFormats, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelControl1
        '
        Me.PanelControl1.Controls.Add(Me.grpVariables)
        Me.PanelControl1.Controls.Add(Me.grpSample)
        Me.PanelControl1.Controls.Add(Me.grpReservedWords)
        Me.PanelControl1.Controls.Add(Me.XtraTabControl1)
        Me.PanelControl1.Controls.Add(Me.btnCancel)
        Me.PanelControl1.Controls.Add(Me.btnOK)
        Me.PanelControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelControl1.Location = New System.Drawing.Point(0, 0)
        Me.PanelControl1.Name = "PanelControl1"
        Me.PanelControl1.Size = New System.Drawing.Size(494, 364)
        Me.PanelControl1.TabIndex = 0
        '
        'grpVariables
        '
        Me.grpVariables.Controls.Add(Me.LabelControl1)
        Me.grpVariables.Controls.Add(Me.txtX)
        Me.grpVariables.Controls.Add(Me.lblX)
        Me.grpVariables.Controls.Add(Me.txtY)
        Me.grpVariables.Location = New System.Drawing.Point(208, 73)
        Me.grpVariables.Name = "grpVariables"
        Me.grpVariables.Size = New System.Drawing.Size(279, 48)
        Me.grpVariables.TabIndex = 1
        Me.grpVariables.Text = "Variables"
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(86, 26)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(6, 13)
        Me.LabelControl1.TabIndex = 8
        Me.LabelControl1.Text = "Y"
        '
        'txtX
        '
        Me.txtX.EditValue = "1"
        Me.txtX.Location = New System.Drawing.Point(30, 23)
        Me.txtX.Name = "txtX"
        Me.txtX.Size = New System.Drawing.Size(32, 20)
        Me.txtX.TabIndex = 0
        '
        'lblX
        '
        Me.lblX.Location = New System.Drawing.Point(18, 26)
        Me.lblX.Name = "lblX"
        Me.lblX.Size = New System.Drawing.Size(6, 13)
        Me.lblX.TabIndex = 7
        Me.lblX.Text = "X"
        '
        'txtY
        '
        Me.txtY.EditValue = "1"
        Me.txtY.Location = New System.Drawing.Point(98, 23)
        Me.txtY.Name = "txtY"
        Me.txtY.Size = New System.Drawing.Size(32, 20)
        Me.txtY.TabIndex = 1
        '
        'grpSample
        '
        Me.grpSample.Controls.Add(Me.lblSample)
        Me.grpSample.Location = New System.Drawing.Point(207, 12)
        Me.grpSample.Name = "grpSample"
        Me.grpSample.Size = New System.Drawing.Size(279, 55)
        Me.grpSample.TabIndex = 1
        Me.grpSample.Text = "Sample"
        '
        'lblSample
        '
        Me.lblSample.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.lblSample.Location = New System.Drawing.Point(16, 23)
        Me.lblSample.Name = "lblSample"
        Me.lblSample.Size = New System.Drawing.Size(243, 13)
        Me.lblSample.TabIndex = 0
        Me.lblSample.Text = "Sample"
        '
        'grpReservedWords
        '
        Me.grpReservedWords.Controls.Add(Me.lstReservedWords)
        Me.grpReservedWords.Location = New System.Drawing.Point(12, 12)
        Me.grpReservedWords.Name = "grpReservedWords"
        Me.grpReservedWords.Size = New System.Drawing.Size(189, 310)
        Me.grpReservedWords.TabIndex = 0
        Me.grpReservedWords.Text = "Reserved Word"
        '
        'lstReservedWords
        '
        Me.lstReservedWords.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstReservedWords.Items.AddRange(New Object() {"@Date", "@FirstDayThisMonth", "@LastDayofLastMonth", "@LastDayThisMonth", "@LastDayXMonthsAgo", "@LastDayXMonthsOut", "@TodayXYearsAgo", "@XDaysAgo", "@XDaysOut", "@XDayYMonthsAgo", "@XDayYMonthsOut", "@XQuarterYYearsAgoStartDate", "@XQuarterYYearsAgoEndDate", "@XQuarterYYearsOutStartDate", "@XQuarterYYearsOutEndDate", "@XMonthsAgoStartDate", "@XMonthsAgoEndDate", "@XMonthsOutStartDate", "@XMonthsOutEndDate", "@XWeeksAgoStartDate", "@XWeeksAgoEndDate", "@XWeeksOutStartDate", "@XWeeksOutEndDate", "@XYearsAgoStartDate", "@XYearsAgoEndDate", "@XYearsOutStartDate", "@XYearsOutEndDate"})
        Me.lstReservedWords.Location = New System.Drawing.Point(2, 23)
        Me.lstReservedWords.Name = "lstReservedWords"
        Me.lstReservedWords.Size = New System.Drawing.Size(185, 285)
        Me.lstReservedWords.TabIndex = 0
        '
        'XtraTabControl1
        '
        Me.XtraTabControl1.Location = New System.Drawing.Point(207, 127)
        Me.XtraTabControl1.Name = "XtraTabControl1"
        Me.XtraTabControl1.SelectedTabPage = Me.tbStandardFormats
        Me.XtraTabControl1.Size = New System.Drawing.Size(280, 195)
        Me.XtraTabControl1.TabIndex = 2
        Me.XtraTabControl1.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.tbStandardFormats, Me.tbCustom})
        '
        'tbStandardFormats
        '
        Me.tbStandardFormats.Controls.Add(Me.lstStandardFormats)
        Me.tbStandardFormats.Name = "tbStandardFormats"
        Me.tbStandardFormats.Size = New System.Drawing.Size(278, 172)
        Me.tbStandardFormats.Text = "Standard Formats"
        '
        'lstStandardFormats
        '
        Me.lstStandardFormats.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstStandardFormats.Items.AddRange(New Object() {"Mdyyyy", "Mdyy", "MMddyy", "MMddyyyy", "yyMMdd", "yyyy-MM-dd", "dd-MMM-yy", "dddd MMMM dd yyyy", "MMMM dd yyyy", "dddd dd MMMM yyyy", "dd MMMM yyyy", "dddd MMMM dd yyyy hmm tt", "dddd MMMM dd yyyy hhmm tt", "dddd MMMM dd yyyy Hmm", "dddd MMMM dd yyyy HHmm", "MMMM dd yyyy hmm tt", "MMMM dd yyyy hhmm tt", "MMMM dd yyyy Hmm", "MMMM dd yyyy HHmm", "dddd dd MMMM yyyy hmm tt", "dddd dd MMMM yyyy hhmm tt", "dddd dd MMMM yyyy Hmm", "dddd dd MMMM yyyy HHmm", "dd MMMM yyyy hmm tt", "dd MMMM yyyy hhmm tt", "dd MMMM yyyy Hmm", "dd MMMM yyyy HHmm", "dddd MMMM dd yyyy hmmss tt", "dddd MMMM dd yyyy hhmmss tt", "dddd MMMM dd yyyy Hmmss", "dddd MMMM dd yyyy HHmmss", "MMMM dd yyyy hhmmss tt", "MMMM dd yyyy Hmmss", "dddd dd MMMM yyyy hhmmss tt", "dddd dd MMMM yyyy Hmmss", "dddd dd MMMM yyyy HHmmss", "dd MMMM yyyy hmmss tt", "dd MMMM yyyy hhmmss tt", "dd MMMM yyyy Hmmss", "dd MMMM yyyy HHmmss", "Mdyyyy hmm tt", "Mdyyyy hhmm tt", "Mdyyyy Hmm", "Mdyyyy HHmm", "Mdyy hmm tt", "Mdyy hhmm tt", "Mdyy Hmm", "Mdyy HHmm", "MMddyy hmm tt", "MMddyy hhmm tt", "MMddyy Hmm", "MMddyy HHmm", "MMddyyyy hmm tt", "MMddyyyy hhmm tt", "MMddyyyy Hmm", "MMddyyyy HHmm", "yyMMdd hmm tt", "yyMMdd hhmm tt", "yyMMdd Hmm", "yyMMdd HHmm", "yyyy-MM-dd hhmm tt", "yyyy-MM-dd Hmm", "yyyy-MM-dd HHmm", "dd-MMM-yy hmm tt", "dd-MMM-yy hhmm tt", "dd-MMM-yy Hmm", "dd-MMM-yy HHmm", "Mdyyyy hmmss tt", "Mdyyyy hhmmss tt", "Mdyyyy Hmmss", "Mdyyyy HHmmss", "Mdyy hmmss tt", "Mdyy hhmmss tt", "Mdyy Hmmss", "Mdyy HHmmss", "MMddyy hmmss tt", "MMddyy hhmmss tt", "MMddyy Hmmss", "MMddyy HHmmss", "MMddyyyy hmmss tt", "MMddyyyy hhmmss tt", "MMddyyyy Hmmss", "MMddyyyy HHmmss", "yyMMdd hmmss tt", "yyMMdd hhmmss tt", "yyMMdd Hmmss", "yyMMdd HHmmss", "yyyy-MM-dd hmmss tt", "yyyy-MM-dd hhmmss tt", "yyyy-MM-dd Hmmss", "yyyy-MM-dd HHmmss", "dd-MMM-yy hmmss tt", "dd-MMM-yy hhmmss tt", "dd-MMM-yy Hmmss", "dd-MMM-yy HHmmss", "MMMM dd", "yyyy - MM - dd T HH  mm  ss_fffffffK", "yyyy - MM - dd T HH  mm  ss_fffffffK", "ddd dd MMM yyyy HH  mm  ss  GMT ", "ddd dd MMM yyyy HH  mm  ss  GMT ", "yyyy - MM - dd T HH  mm  ss", "hmm tt", "hhmm tt", "Hmm", "HHmm", "hmmss tt", "hhmmss tt", "HHmmss", "yyyy - MM - dd HH  mm  ss Z ", "dddd MMMM dd yyyy hmmss tt", "dddd MMMM dd yyyy hhmmss tt", "dddd MMMM dd yyyy Hmmss", "dddd MMMM dd yyyy HHmmss", "MMMM dd yyyy hmmss tt", "MMMM dd yyyy hhmmss tt", "MMMM dd yyyy Hmmss", "MMMM dd yyyy HHmmss", "dddd dd MMMM yyyy hmmss tt", "dddd dd MMMM yyyy hhmmss tt", "dddd dd MMMM yyyy Hmmss", "dddd dd MMMM yyyy HHmmss", "dd MMMM yyyy hmmss tt", "dd MMMM yyyy hhmmss tt", "dd MMMM yyyy Hmmss", "dd MMMM yyyy HHmmss", "MMMM yyyy"})
        Me.lstStandardFormats.Location = New System.Drawing.Point(0, 0)
        Me.lstStandardFormats.Name = "lstStandardFormats"
        Me.lstStandardFormats.Size = New System.Drawing.Size(278, 172)
        Me.lstStandardFormats.TabIndex = 0
        '
        'tbCustom
        '
        Me.tbCustom.Controls.Add(Me.lstCustomFormats)
        Me.tbCustom.Name = "tbCustom"
        Me.tbCustom.Size = New System.Drawing.Size(278, 172)
        Me.tbCustom.Text = "Custom"
        '
        'lstCustomFormats
        '
        Me.lstCustomFormats.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstCustomFormats.Location = New System.Drawing.Point(0, 0)
        Me.lstCustomFormats.Name = "lstCustomFormats"
        Me.lstCustomFormats.Size = New System.Drawing.Size(278, 172)
        Me.lstCustomFormats.TabIndex = 0
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(410, 328)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(77, 24)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(327, 328)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(77, 24)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'ReservedWordFormatting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(494, 364)
        Me.Controls.Add(Me.PanelControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "ReservedWordFormatting"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Reserved Word Formatting"
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl1.ResumeLayout(False)
        CType(Me.grpVariables, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpVariables.ResumeLayout(False)
        Me.grpVariables.PerformLayout()
        CType(Me.txtX.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtY.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grpSample, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSample.ResumeLayout(False)
        CType(Me.grpReservedWords, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpReservedWords.ResumeLayout(False)
        CType(Me.lstReservedWords, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.XtraTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.XtraTabControl1.ResumeLayout(False)
        Me.tbStandardFormats.ResumeLayout(False)
        CType(Me.lstStandardFormats, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbCustom.ResumeLayout(False)
        CType(Me.lstCustomFormats, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelControl1 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents grpReservedWords As DevExpress.XtraEditors.GroupControl
    Friend WithEvents XtraTabControl1 As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents tbStandardFormats As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents tbCustom As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents btnCancel As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnOK As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents grpSample As DevExpress.XtraEditors.GroupControl
    Friend WithEvents lblSample As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lstReservedWords As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents lstStandardFormats As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents lstCustomFormats As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents grpVariables As DevExpress.XtraEditors.GroupControl
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtX As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblX As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtY As DevExpress.XtraEditors.TextEdit
End Class
