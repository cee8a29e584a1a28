Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CommandTable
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CommandTable))
        Me.SplitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.BtnImportFields = New DevExpress.XtraEditors.SimpleButton()
        Me.ChkReplaceFieldNames = New DevExpress.XtraEditors.CheckEdit()
        Me.LstValues = New DevExpress.XtraEditors.ListBoxControl()
        Me.BtnDown = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnUp = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnRemove = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnAdd = New DevExpress.XtraEditors.SimpleButton()
        Me.SplitContainerControl2 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.PropertyGridCommandFields = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.PropertyDescriptionControl1 = New DevExpress.XtraVerticalGrid.PropertyDescriptionControl()
        Me.PanelControl2 = New DevExpress.XtraEditors.PanelControl()
        Me.BtnImportQuery = New DevExpress.XtraEditors.SimpleButton()
        Me.SplitContainerControl3 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.TxtCommandText = New DevExpress.XtraRichEdit.RichEditControl()
        Me.BtnOkay = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnCancel = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainerControl1.Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl1.Panel1.SuspendLayout()
        CType(Me.SplitContainerControl1.Panel2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl1.Panel2.SuspendLayout()
        Me.SplitContainerControl1.SuspendLayout()
        CType(Me.ChkReplaceFieldNames.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LstValues, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainerControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainerControl2.Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl2.Panel1.SuspendLayout()
        CType(Me.SplitContainerControl2.Panel2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl2.Panel2.SuspendLayout()
        Me.SplitContainerControl2.SuspendLayout()
        CType(Me.PropertyGridCommandFields, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PanelControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl2.SuspendLayout()
        CType(Me.SplitContainerControl3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainerControl3.Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl3.Panel1.SuspendLayout()
        CType(Me.SplitContainerControl3.Panel2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl3.Panel2.SuspendLayout()
        Me.SplitContainerControl3.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainerControl1
        '
        Me.SplitContainerControl1.IsSplitterFixed = True
        Me.SplitContainerControl1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainerControl1.Name = "SplitContainerControl1"
        '
        'SplitContainerControl1.Panel1
        '
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.BtnImportFields)
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.ChkReplaceFieldNames)
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.LstValues)
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.BtnDown)
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.BtnUp)
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.BtnRemove)
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.BtnAdd)
        Me.SplitContainerControl1.Panel1.Text = "Panel1"
        '
        'SplitContainerControl1.Panel2
        '
        Me.SplitContainerControl1.Panel2.Controls.Add(Me.SplitContainerControl2)
        Me.SplitContainerControl1.Panel2.Text = "Panel2"
        Me.SplitContainerControl1.Size = New System.Drawing.Size(872, 301)
        Me.SplitContainerControl1.SplitterPosition = 300
        Me.SplitContainerControl1.TabIndex = 0
        Me.SplitContainerControl1.Text = "SplitContainerControl1"
        '
        'BtnImportFields
        '
        Me.BtnImportFields.Location = New System.Drawing.Point(189, 261)
        Me.BtnImportFields.Name = "BtnImportFields"
        Me.BtnImportFields.Size = New System.Drawing.Size(75, 23)
        Me.BtnImportFields.TabIndex = 6
        Me.BtnImportFields.Text = "Import Fields"
        '
        'ChkReplaceFieldNames
        '
        Me.ChkReplaceFieldNames.Enabled = False
        Me.ChkReplaceFieldNames.Location = New System.Drawing.Point(36, 236)
        Me.ChkReplaceFieldNames.Name = "ChkReplaceFieldNames"
        Me.ChkReplaceFieldNames.Properties.Caption = "Add Hidden Fields in Search (behind the scene only)"
        Me.ChkReplaceFieldNames.Size = New System.Drawing.Size(206, 20)
        Me.ChkReplaceFieldNames.TabIndex = 1
        '
        'LstValues
        '
        Me.LstValues.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LstValues.Cursor = System.Windows.Forms.Cursors.Default
        Me.LstValues.Location = New System.Drawing.Point(9, 0)
        Me.LstValues.MinimumSize = New System.Drawing.Size(221, 230)
        Me.LstValues.Name = "LstValues"
        Me.LstValues.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.LstValues.Size = New System.Drawing.Size(255, 230)
        Me.LstValues.TabIndex = 0
        '
        'BtnDown
        '
        Me.BtnDown.ImageOptions.Image = CType(resources.GetObject("BtnDown.ImageOptions.Image"), System.Drawing.Image)
        Me.BtnDown.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.BottomCenter
        Me.BtnDown.ImageOptions.ImageToTextIndent = 1
        Me.BtnDown.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.BtnDown.Location = New System.Drawing.Point(270, 119)
        Me.BtnDown.Name = "BtnDown"
        Me.BtnDown.Size = New System.Drawing.Size(23, 23)
        Me.BtnDown.TabIndex = 5
        '
        'BtnUp
        '
        Me.BtnUp.ImageOptions.Image = CType(resources.GetObject("BtnUp.ImageOptions.Image"), System.Drawing.Image)
        Me.BtnUp.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.TopCenter
        Me.BtnUp.ImageOptions.ImageToTextIndent = 0
        Me.BtnUp.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.BtnUp.Location = New System.Drawing.Point(270, 90)
        Me.BtnUp.Name = "BtnUp"
        Me.BtnUp.Size = New System.Drawing.Size(23, 23)
        Me.BtnUp.TabIndex = 4
        '
        'BtnRemove
        '
        Me.BtnRemove.Location = New System.Drawing.Point(99, 261)
        Me.BtnRemove.Name = "BtnRemove"
        Me.BtnRemove.Size = New System.Drawing.Size(75, 23)
        Me.BtnRemove.TabIndex = 3
        Me.BtnRemove.Text = "Remove"
        '
        'BtnAdd
        '
        Me.BtnAdd.Location = New System.Drawing.Point(9, 261)
        Me.BtnAdd.Name = "BtnAdd"
        Me.BtnAdd.Size = New System.Drawing.Size(75, 23)
        Me.BtnAdd.TabIndex = 2
        Me.BtnAdd.Text = "Add"
        '
        'SplitContainerControl2
        '
        Me.SplitContainerControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerControl2.Horizontal = False
        Me.SplitContainerControl2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerControl2.Name = "SplitContainerControl2"
        '
        'SplitContainerControl2.Panel1
        '
        Me.SplitContainerControl2.Panel1.Controls.Add(Me.PropertyGridCommandFields)
        Me.SplitContainerControl2.Panel1.Text = "Panel1"
        '
        'SplitContainerControl2.Panel2
        '
        Me.SplitContainerControl2.Panel2.Controls.Add(Me.PropertyDescriptionControl1)
        Me.SplitContainerControl2.Panel2.Text = "Panel2"
        Me.SplitContainerControl2.Size = New System.Drawing.Size(562, 301)
        Me.SplitContainerControl2.SplitterPosition = 230
        Me.SplitContainerControl2.TabIndex = 0
        Me.SplitContainerControl2.Text = "SplitContainerControl2"
        '
        'PropertyGridCommandFields
        '
        Me.PropertyGridCommandFields.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PropertyGridCommandFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyGridCommandFields.Location = New System.Drawing.Point(0, 0)
        Me.PropertyGridCommandFields.Name = "PropertyGridCommandFields"
        Me.PropertyGridCommandFields.OptionsView.AllowReadOnlyRowAppearance = DevExpress.Utils.DefaultBoolean.[True]
        Me.PropertyGridCommandFields.Size = New System.Drawing.Size(562, 230)
        Me.PropertyGridCommandFields.TabIndex = 0
        '
        'PropertyDescriptionControl1
        '
        Me.PropertyDescriptionControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyDescriptionControl1.Location = New System.Drawing.Point(0, 0)
        Me.PropertyDescriptionControl1.Name = "PropertyDescriptionControl1"
        Me.PropertyDescriptionControl1.PropertyGrid = Me.PropertyGridCommandFields
        Me.PropertyDescriptionControl1.Size = New System.Drawing.Size(562, 61)
        Me.PropertyDescriptionControl1.TabIndex = 0
        Me.PropertyDescriptionControl1.TabStop = False
        '
        'PanelControl2
        '
        Me.PanelControl2.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.PanelControl2.Controls.Add(Me.BtnImportQuery)
        Me.PanelControl2.Controls.Add(Me.SplitContainerControl3)
        Me.PanelControl2.Controls.Add(Me.BtnOkay)
        Me.PanelControl2.Controls.Add(Me.BtnCancel)
        Me.PanelControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelControl2.Location = New System.Drawing.Point(0, 0)
        Me.PanelControl2.Name = "PanelControl2"
        Me.PanelControl2.Size = New System.Drawing.Size(878, 715)
        Me.PanelControl2.TabIndex = 3
        '
        'BtnImportQuery
        '
        Me.BtnImportQuery.Location = New System.Drawing.Point(12, 680)
        Me.BtnImportQuery.Name = "BtnImportQuery"
        Me.BtnImportQuery.Size = New System.Drawing.Size(75, 23)
        Me.BtnImportQuery.TabIndex = 4
        Me.BtnImportQuery.Text = "Import Code"
        '
        'SplitContainerControl3
        '
        Me.SplitContainerControl3.Dock = System.Windows.Forms.DockStyle.Top
        Me.SplitContainerControl3.Horizontal = False
        Me.SplitContainerControl3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerControl3.Name = "SplitContainerControl3"
        '
        'SplitContainerControl3.Panel1
        '
        Me.SplitContainerControl3.Panel1.Controls.Add(Me.SplitContainerControl1)
        Me.SplitContainerControl3.Panel1.Text = "Panel1"
        '
        'SplitContainerControl3.Panel2
        '
        Me.SplitContainerControl3.Panel2.Controls.Add(Me.TxtCommandText)
        Me.SplitContainerControl3.Panel2.Text = "Panel2"
        Me.SplitContainerControl3.Size = New System.Drawing.Size(878, 674)
        Me.SplitContainerControl3.SplitterPosition = 305
        Me.SplitContainerControl3.TabIndex = 3
        '
        'TxtCommandText
        '
        Me.TxtCommandText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TxtCommandText.Location = New System.Drawing.Point(0, 0)
        Me.TxtCommandText.Name = "TxtCommandText"
        Me.TxtCommandText.Options.HorizontalRuler.Visibility = DevExpress.XtraRichEdit.RichEditRulerVisibility.Hidden
        Me.TxtCommandText.Options.VerticalRuler.Visibility = DevExpress.XtraRichEdit.RichEditRulerVisibility.Hidden
        Me.TxtCommandText.Size = New System.Drawing.Size(878, 359)
        Me.TxtCommandText.TabIndex = 2
        Me.TxtCommandText.Views.DraftView.AllowDisplayLineNumbers = True
        Me.TxtCommandText.Views.SimpleView.AllowDisplayLineNumbers = True
        '
        'BtnOkay
        '
        Me.BtnOkay.Location = New System.Drawing.Point(710, 680)
        Me.BtnOkay.Name = "BtnOkay"
        Me.BtnOkay.Size = New System.Drawing.Size(75, 23)
        Me.BtnOkay.TabIndex = 1
        Me.BtnOkay.Text = "OK"
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(791, 680)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 0
        Me.BtnCancel.Text = "Cancel"
        '
        'CommandTable
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(878, 715)
        Me.Controls.Add(Me.PanelControl2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "CommandTable"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CommandTable"
        CType(Me.SplitContainerControl1.Panel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.Panel1.ResumeLayout(False)
        CType(Me.SplitContainerControl1.Panel2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.ResumeLayout(False)
        CType(Me.ChkReplaceFieldNames.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LstValues, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SplitContainerControl2.Panel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl2.Panel1.ResumeLayout(False)
        CType(Me.SplitContainerControl2.Panel2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainerControl2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl2.ResumeLayout(False)
        CType(Me.PropertyGridCommandFields, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PanelControl2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl2.ResumeLayout(False)
        CType(Me.SplitContainerControl3.Panel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl3.Panel1.ResumeLayout(False)
        CType(Me.SplitContainerControl3.Panel2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl3.Panel2.ResumeLayout(False)
        CType(Me.SplitContainerControl3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainerControl1 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents BtnDown As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnUp As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnRemove As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnAdd As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LstValues As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents SplitContainerControl2 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents PropertyGridCommandFields As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents PropertyDescriptionControl1 As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PanelControl2 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents BtnOkay As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCancel As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SplitContainerControl3 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents TxtCommandText As DevExpress.XtraRichEdit.RichEditControl
    Friend WithEvents BtnImportQuery As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents ChkReplaceFieldNames As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents BtnImportFields As DevExpress.XtraEditors.SimpleButton
End Class
End Namespace
