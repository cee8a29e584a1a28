Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReservedWordFormatting
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        PanelControl1 = New DevExpress.XtraEditors.PanelControl()
        grpVariables = New DevExpress.XtraEditors.GroupControl()
        LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        txtX = New DevExpress.XtraEditors.TextEdit()
        lblX = New DevExpress.XtraEditors.LabelControl()
        txtY = New DevExpress.XtraEditors.TextEdit()
        grpSample = New DevExpress.XtraEditors.GroupControl()
        lblSample = New DevExpress.XtraEditors.LabelControl()
        grpReservedWords = New DevExpress.XtraEditors.GroupControl()
        lstReservedWords = New DevExpress.XtraEditors.ListBoxControl()
        XtraTabControl1 = New DevExpress.XtraTab.XtraTabControl()
        tbStandardFormats = New DevExpress.XtraTab.XtraTabPage()
        lstStandardFormats = New DevExpress.XtraEditors.ListBoxControl()
        tbCustom = New DevExpress.XtraTab.XtraTabPage()
        lstCustomFormats = New DevExpress.XtraEditors.ListBoxControl()
        btnCancel = New DevExpress.XtraEditors.SimpleButton()
        btnOK = New DevExpress.XtraEditors.SimpleButton()
        CType(PanelControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        PanelControl1.SuspendLayout()
        CType(grpVariables, System.ComponentModel.ISupportInitialize).BeginInit()
        grpVariables.SuspendLayout()
        CType(txtX.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(txtY.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(grpSample, System.ComponentModel.ISupportInitialize).BeginInit()
        grpSample.SuspendLayout()
        CType(grpReservedWords, System.ComponentModel.ISupportInitialize).BeginInit()
        grpReservedWords.SuspendLayout()
        CType(lstReservedWords, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(XtraTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        XtraTabControl1.SuspendLayout()
        tbStandardFormats.SuspendLayout()
        CType(lstStandardFormats, System.ComponentModel.ISupportInitialize).BeginInit()
        tbCustom.SuspendLayout()
        CType(lstCustomFormats, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PanelControl1
        ' 
        PanelControl1.Controls.Add(grpVariables)
        PanelControl1.Controls.Add(grpSample)
        PanelControl1.Controls.Add(grpReservedWords)
        PanelControl1.Controls.Add(XtraTabControl1)
        PanelControl1.Controls.Add(btnCancel)
        PanelControl1.Controls.Add(btnOK)
        PanelControl1.Dock = DockStyle.Fill
        PanelControl1.Location = New Point(0, 0)
        PanelControl1.Name = "PanelControl1"
        PanelControl1.Size = New Size(494, 364)
        PanelControl1.TabIndex = 0
        ' 
        ' grpVariables
        ' 
        grpVariables.Controls.Add(LabelControl1)
        grpVariables.Controls.Add(txtX)
        grpVariables.Controls.Add(lblX)
        grpVariables.Controls.Add(txtY)
        grpVariables.Location = New Point(208, 73)
        grpVariables.Name = "grpVariables"
        grpVariables.Size = New Size(279, 48)
        grpVariables.TabIndex = 1
        grpVariables.Text = "Variables"
        ' 
        ' LabelControl1
        ' 
        LabelControl1.Location = New Point(86, 26)
        LabelControl1.Name = "LabelControl1"
        LabelControl1.Size = New Size(6, 13)
        LabelControl1.TabIndex = 8
        LabelControl1.Text = "y="
        ' 
        ' txtX
        ' 
        txtX.EditValue = "."
        txtX.Location = New Point(30, 23)
        txtX.Name = "txtX"
        txtX.Size = New Size(32, 20)
        txtX.TabIndex = 0
        ' 
        ' lblX
        ' 
        lblX.Location = New Point(18, 26)
        lblX.Name = "lblX"
        lblX.Size = New Size(6, 13)
        lblX.TabIndex = 7
        lblX.Text = "x="
        ' 
        ' txtY
        ' 
        txtY.EditValue = "."
        txtY.Location = New Point(98, 23)
        txtY.Name = "txtY"
        txtY.Size = New Size(32, 20)
        txtY.TabIndex = 1
        ' 
        ' grpSample
        ' 
        grpSample.Controls.Add(lblSample)
        grpSample.Location = New Point(207, 12)
        grpSample.Name = "grpSample"
        grpSample.Size = New Size(279, 55)
        grpSample.TabIndex = 1
        grpSample.Text = "Sample"
        ' 
        ' lblSample
        ' 
        lblSample.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        lblSample.Location = New Point(16, 23)
        lblSample.Name = "lblSample"
        lblSample.Size = New Size(243, 13)
        lblSample.TabIndex = 0
        lblSample.Text = "Sample"
        ' 
        ' grpReservedWords
        ' 
        grpReservedWords.Controls.Add(lstReservedWords)
        grpReservedWords.Location = New Point(12, 12)
        grpReservedWords.Name = "grpReservedWords"
        grpReservedWords.Size = New Size(189, 310)
        grpReservedWords.TabIndex = 0
        grpReservedWords.Text = "Reserved Words"
        ' 
        ' lstReservedWords
        ' 
        lstReservedWords.Dock = DockStyle.Fill
        lstReservedWords.Items.AddRange(New Object() {"Month MM", "Month MMM", "Month MMMM", "Month MMMMM", "Month N", "Month NN", "Month NNN", "Era GG", "Day D", "Day DD", "Day DDD", "Day DDDD", "Hour 12 H", "Hour 12 HH", "Hour 24 H", "Hour 24 HH", "Minute m", "Minute mm", "Second s", "Second ss", "Year y", "Year yy", "Year yyy", "Year yyyy", "Year yyyyy", "", ""})
        lstReservedWords.Location = New Point(2, 23)
        lstReservedWords.Name = "lstReservedWords"
        lstReservedWords.Size = New Size(185, 285)
        lstReservedWords.TabIndex = 0
        ' 
        ' XtraTabControl1
        ' 
        XtraTabControl1.Location = New Point(207, 127)
        XtraTabControl1.Name = "XtraTabControl1"
        XtraTabControl1.SelectedTabPage = tbStandardFormats
        XtraTabControl1.Size = New Size(280, 195)
        XtraTabControl1.TabIndex = 2
        XtraTabControl1.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {tbStandardFormats, tbCustom})
        ' 
        ' tbStandardFormats
        ' 
        tbStandardFormats.Controls.Add(lstStandardFormats)
        tbStandardFormats.Name = "tbStandardFormats"
        tbStandardFormats.Size = New Size(278, 172)
        tbStandardFormats.Text = "Standard Formats"
        ' 
        ' lstStandardFormats
        ' 
        lstStandardFormats.Dock = DockStyle.Fill
        lstStandardFormats.Items.AddRange(New Object() {"MMM", "MMMM", "ddd", "dddd", "H", "HH", "h", "hh", "m", "mm", "s", "ss", "yy", "yyyy",
            "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "",
            "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "",
            "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "",
            "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "",
            "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "",
            "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "",
            "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""})
        lstStandardFormats.Location = New Point(0, 0)
        lstStandardFormats.Name = "lstStandardFormats"
        lstStandardFormats.Size = New Size(278, 172)
        lstStandardFormats.TabIndex = 0
        ' 
        ' tbCustom
        ' 
        tbCustom.Controls.Add(lstCustomFormats)
        tbCustom.Name = "tbCustom"
        tbCustom.Size = New Size(278, 172)
        tbCustom.Text = "Custom Formats"
        ' 
        ' lstCustomFormats
        ' 
        lstCustomFormats.Dock = DockStyle.Fill
        lstCustomFormats.Location = New Point(0, 0)
        lstCustomFormats.Name = "lstCustomFormats"
        lstCustomFormats.Size = New Size(278, 172)
        lstCustomFormats.TabIndex = 0
        ' 
        ' btnCancel
        ' 
        btnCancel.Location = New Point(410, 328)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(77, 24)
        btnCancel.TabIndex = 4
        btnCancel.Text = "Cancel"
        ' 
        ' btnOK
        ' 
        btnOK.Location = New Point(327, 328)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(77, 24)
        btnOK.TabIndex = 3
        btnOK.Text = "OK"
        ' 
        ' ReservedWordFormatting
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(494, 364)
        Controls.Add(PanelControl1)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Name = "ReservedWordFormatting"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Custom Date Formats"
        CType(PanelControl1, System.ComponentModel.ISupportInitialize).EndInit()
        PanelControl1.ResumeLayout(False)
        CType(grpVariables, System.ComponentModel.ISupportInitialize).EndInit()
        grpVariables.ResumeLayout(False)
        grpVariables.PerformLayout()
        CType(txtX.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(txtY.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(grpSample, System.ComponentModel.ISupportInitialize).EndInit()
        grpSample.ResumeLayout(False)
        CType(grpReservedWords, System.ComponentModel.ISupportInitialize).EndInit()
        grpReservedWords.ResumeLayout(False)
        CType(lstReservedWords, System.ComponentModel.ISupportInitialize).EndInit()
        CType(XtraTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        XtraTabControl1.ResumeLayout(False)
        tbStandardFormats.ResumeLayout(False)
        CType(lstStandardFormats, System.ComponentModel.ISupportInitialize).EndInit()
        tbCustom.ResumeLayout(False)
        CType(lstCustomFormats, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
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
End Namespace
