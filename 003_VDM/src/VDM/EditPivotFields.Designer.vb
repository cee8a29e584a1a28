Namespace VDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EditPivotFields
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
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EditPivotFields))
    Me.PanelControl1 = New DevExpress.XtraEditors.PanelControl()
    Me.GroupControl1 = New DevExpress.XtraEditors.GroupControl()
    Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
    Me.cmbSummaryMode = New DevExpress.XtraEditors.ComboBoxEdit()
    Me.btnEditPivotFieldExpression = New DevExpress.XtraEditors.SimpleButton()
    Me.txtName = New DevExpress.XtraEditors.TextEdit()
    Me.lblGroupInterval = New DevExpress.XtraEditors.LabelControl()
    Me.lblName = New DevExpress.XtraEditors.LabelControl()
    Me.cmbGroupInterval = New DevExpress.XtraEditors.ComboBoxEdit()
    Me.lstFields = New DevExpress.XtraEditors.ListBoxControl()
    Me.FieldMenu = New DevExpress.XtraBars.PopupMenu(Me.components)
    Me.BarSubItem1 = New DevExpress.XtraBars.BarSubItem()
    Me.BarSubItem2 = New DevExpress.XtraBars.BarSubItem()
    Me.btnFieldOptionCurrency1 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionCurrency2 = New DevExpress.XtraBars.BarButtonItem()
    Me.BarSubItem3 = New DevExpress.XtraBars.BarSubItem()
    Me.btnFieldOptionDate1 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionDate2 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionDate3 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionDate4 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionDate5 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionDate6 = New DevExpress.XtraBars.BarButtonItem()
    Me.BarSubItem4 = New DevExpress.XtraBars.BarSubItem()
    Me.btnFieldOptionNumeric1 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionNumeric2 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionNumeric3 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionNumeric4 = New DevExpress.XtraBars.BarButtonItem()
    Me.BarSubItem5 = New DevExpress.XtraBars.BarSubItem()
    Me.btnFieldOptionPercentage1 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionPercentage2 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionPercentage3 = New DevExpress.XtraBars.BarButtonItem()
    Me.BarSubItem6 = New DevExpress.XtraBars.BarSubItem()
    Me.btnFieldOptionLeft = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionCenter = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionRight = New DevExpress.XtraBars.BarButtonItem()
    Me.BarSubItem7 = New DevExpress.XtraBars.BarSubItem()
    Me.btnFieldOptionTime1 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionTime2 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionTime3 = New DevExpress.XtraBars.BarButtonItem()
    Me.btnFieldOptionText = New DevExpress.XtraBars.BarButtonItem()
    Me.btnRemoveField = New DevExpress.XtraBars.BarButtonItem()
    Me.BarManager1 = New DevExpress.XtraBars.BarManager(Me.components)
    Me.barDockControlTop = New DevExpress.XtraBars.BarDockControl()
    Me.barDockControlBottom = New DevExpress.XtraBars.BarDockControl()
    Me.barDockControlLeft = New DevExpress.XtraBars.BarDockControl()
    Me.barDockControlRight = New DevExpress.XtraBars.BarDockControl()
    Me.BarButtonItem1 = New DevExpress.XtraBars.BarButtonItem()
    Me.BarSubItem8 = New DevExpress.XtraBars.BarSubItem()
    CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.PanelControl1.SuspendLayout()
    CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.GroupControl1.SuspendLayout()
    CType(Me.cmbSummaryMode.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.txtName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.cmbGroupInterval.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.lstFields, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.FieldMenu, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.BarManager1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'PanelControl1
    '
    Me.PanelControl1.Controls.Add(Me.GroupControl1)
    Me.PanelControl1.Controls.Add(Me.lstFields)
    Me.PanelControl1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.PanelControl1.Location = New System.Drawing.Point(0, 0)
    Me.PanelControl1.Name = "PanelControl1"
    Me.PanelControl1.Size = New System.Drawing.Size(491, 194)
    Me.PanelControl1.TabIndex = 0
    '
    'GroupControl1
    '
    Me.GroupControl1.Controls.Add(Me.LabelControl1)
    Me.GroupControl1.Controls.Add(Me.cmbSummaryMode)
    Me.GroupControl1.Controls.Add(Me.btnEditPivotFieldExpression)
    Me.GroupControl1.Controls.Add(Me.txtName)
    Me.GroupControl1.Controls.Add(Me.lblGroupInterval)
    Me.GroupControl1.Controls.Add(Me.lblName)
    Me.GroupControl1.Controls.Add(Me.cmbGroupInterval)
    Me.GroupControl1.Location = New System.Drawing.Point(276, 5)
    Me.GroupControl1.Name = "GroupControl1"
    Me.GroupControl1.Size = New System.Drawing.Size(202, 183)
    Me.GroupControl1.TabIndex = 5
    Me.GroupControl1.Text = "Field Settings"
    '
    'LabelControl1
    '
    Me.LabelControl1.Location = New System.Drawing.Point(11, 115)
    Me.LabelControl1.Name = "LabelControl1"
    Me.LabelControl1.Size = New System.Drawing.Size(110, 13)
    Me.LabelControl1.TabIndex = 7
    Me.LabelControl1.Text = "Summary Display Mode"
    '
    'cmbSummaryMode
    '
    Me.cmbSummaryMode.Location = New System.Drawing.Point(11, 134)
    Me.cmbSummaryMode.Name = "cmbSummaryMode"
    Me.cmbSummaryMode.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
    Me.cmbSummaryMode.Properties.Items.AddRange(New Object() {"Undefined", "Difference From", "Percent Of Row", "Percent Of Column", "Percent Of Grand Total", "Rank Larges To Smallest", "Rank Smallest To Largest", "Running Total In", "Percentage Total Column"})
    Me.cmbSummaryMode.Size = New System.Drawing.Size(180, 20)
    Me.cmbSummaryMode.TabIndex = 6
    '
    'btnEditPivotFieldExpression
    '
    Me.btnEditPivotFieldExpression.Enabled = False
    Me.btnEditPivotFieldExpression.Image = CType(resources.GetObject("btnEditPivotFieldExpression.Image"), System.Drawing.Image)
    Me.btnEditPivotFieldExpression.ImageLocation = DevExpress.XtraEditors.ImageLocation.MiddleLeft
    Me.btnEditPivotFieldExpression.Location = New System.Drawing.Point(64, 158)
    Me.btnEditPivotFieldExpression.Name = "btnEditPivotFieldExpression"
    Me.btnEditPivotFieldExpression.Size = New System.Drawing.Size(73, 18)
    Me.btnEditPivotFieldExpression.TabIndex = 5
    Me.btnEditPivotFieldExpression.Text = "Expression"
    '
    'txtName
    '
    Me.txtName.Location = New System.Drawing.Point(11, 44)
    Me.txtName.Name = "txtName"
    Me.txtName.Size = New System.Drawing.Size(180, 20)
    Me.txtName.TabIndex = 1
    '
    'lblGroupInterval
    '
    Me.lblGroupInterval.Location = New System.Drawing.Point(11, 70)
    Me.lblGroupInterval.Name = "lblGroupInterval"
    Me.lblGroupInterval.Size = New System.Drawing.Size(70, 13)
    Me.lblGroupInterval.TabIndex = 4
    Me.lblGroupInterval.Text = "Group Interval"
    '
    'lblName
    '
    Me.lblName.Location = New System.Drawing.Point(11, 25)
    Me.lblName.Name = "lblName"
    Me.lblName.Size = New System.Drawing.Size(27, 13)
    Me.lblName.TabIndex = 3
    Me.lblName.Text = "Name"
    '
    'cmbGroupInterval
    '
    Me.cmbGroupInterval.Location = New System.Drawing.Point(11, 89)
    Me.cmbGroupInterval.Name = "cmbGroupInterval"
    Me.cmbGroupInterval.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
    Me.cmbGroupInterval.Properties.Items.AddRange(New Object() {"Undefined", "Date", "Year", "Quarter", "Month", "Day of Year", "Day of Week", "Day of Month", "Second", "Minute", "Hour", "Date and Time of Day", "Date and Time", "DateHour", "DateMinute", "DateSecond", "Minutes", "Seconds"})
    Me.cmbGroupInterval.Size = New System.Drawing.Size(180, 20)
    Me.cmbGroupInterval.TabIndex = 2
    '
    'lstFields
    '
    Me.lstFields.Location = New System.Drawing.Point(5, 5)
    Me.lstFields.Name = "lstFields"
    Me.BarManager1.SetPopupContextMenu(Me.lstFields, Me.FieldMenu)
    Me.lstFields.Size = New System.Drawing.Size(265, 183)
    Me.lstFields.TabIndex = 0
    '
    'FieldMenu
    '
    Me.FieldMenu.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.btnRemoveField)})
    Me.FieldMenu.Manager = Me.BarManager1
    Me.FieldMenu.Name = "FieldMenu"
    '
    'BarSubItem1
    '
    Me.BarSubItem1.Caption = "Column Options"
    Me.BarSubItem1.Glyph = CType(resources.GetObject("BarSubItem1.Glyph"), System.Drawing.Image)
    Me.BarSubItem1.Id = 2
    Me.BarSubItem1.LargeGlyph = CType(resources.GetObject("BarSubItem1.LargeGlyph"), System.Drawing.Image)
    Me.BarSubItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem2), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem3), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem4), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem5), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem6), New DevExpress.XtraBars.LinkPersistInfo(Me.BarSubItem7), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionText)})
    Me.BarSubItem1.Name = "BarSubItem1"
    '
    'BarSubItem2
    '
    Me.BarSubItem2.Caption = "Currency"
    Me.BarSubItem2.Id = 3
    Me.BarSubItem2.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionCurrency1), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionCurrency2)})
    Me.BarSubItem2.Name = "BarSubItem2"
    '
    'btnFieldOptionCurrency1
    '
    Me.btnFieldOptionCurrency1.Caption = "$22,345.12"
    Me.btnFieldOptionCurrency1.Id = 10
    Me.btnFieldOptionCurrency1.Name = "btnFieldOptionCurrency1"
    '
    'btnFieldOptionCurrency2
    '
    Me.btnFieldOptionCurrency2.Caption = "22,345.12 USD"
    Me.btnFieldOptionCurrency2.Id = 11
    Me.btnFieldOptionCurrency2.Name = "btnFieldOptionCurrency2"
    '
    'BarSubItem3
    '
    Me.BarSubItem3.Caption = "Date"
    Me.BarSubItem3.Id = 4
    Me.BarSubItem3.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionDate1), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionDate2), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionDate3), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionDate4), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionDate5), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionDate6)})
    Me.BarSubItem3.Name = "BarSubItem3"
    '
    'btnFieldOptionDate1
    '
    Me.btnFieldOptionDate1.Caption = "07142008"
    Me.btnFieldOptionDate1.Id = 25
    Me.btnFieldOptionDate1.Name = "btnFieldOptionDate1"
    '
    'btnFieldOptionDate2
    '
    Me.btnFieldOptionDate2.Caption = "7/14/2008"
    Me.btnFieldOptionDate2.Id = 26
    Me.btnFieldOptionDate2.Name = "btnFieldOptionDate2"
    '
    'btnFieldOptionDate3
    '
    Me.btnFieldOptionDate3.Caption = "July 14, 2008"
    Me.btnFieldOptionDate3.Id = 27
    Me.btnFieldOptionDate3.Name = "btnFieldOptionDate3"
    '
    'btnFieldOptionDate4
    '
    Me.btnFieldOptionDate4.Caption = "7 jul. 2008"
    Me.btnFieldOptionDate4.Id = 28
    Me.btnFieldOptionDate4.Name = "btnFieldOptionDate4"
    '
    'btnFieldOptionDate5
    '
    Me.btnFieldOptionDate5.Caption = "Thursday, July 14, 2008"
    Me.btnFieldOptionDate5.Id = 29
    Me.btnFieldOptionDate5.Name = "btnFieldOptionDate5"
    '
    'btnFieldOptionDate6
    '
    Me.btnFieldOptionDate6.Caption = "07/14/2008 15:25:00"
    Me.btnFieldOptionDate6.Id = 30
    Me.btnFieldOptionDate6.Name = "btnFieldOptionDate6"
    '
    'BarSubItem4
    '
    Me.BarSubItem4.Caption = "Number"
    Me.BarSubItem4.Id = 5
    Me.BarSubItem4.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionNumeric1), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionNumeric2), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionNumeric3), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionNumeric4)})
    Me.BarSubItem4.Name = "BarSubItem4"
    '
    'btnFieldOptionNumeric1
    '
    Me.btnFieldOptionNumeric1.Caption = "22345.12457"
    Me.btnFieldOptionNumeric1.Id = 21
    Me.btnFieldOptionNumeric1.Name = "btnFieldOptionNumeric1"
    '
    'btnFieldOptionNumeric2
    '
    Me.btnFieldOptionNumeric2.Caption = "22,345.125"
    Me.btnFieldOptionNumeric2.Id = 22
    Me.btnFieldOptionNumeric2.Name = "btnFieldOptionNumeric2"
    '
    'btnFieldOptionNumeric3
    '
    Me.btnFieldOptionNumeric3.Caption = "22345.124572"
    Me.btnFieldOptionNumeric3.Id = 23
    Me.btnFieldOptionNumeric3.Name = "btnFieldOptionNumeric3"
    '
    'btnFieldOptionNumeric4
    '
    Me.btnFieldOptionNumeric4.Caption = "22.345.125"
    Me.btnFieldOptionNumeric4.Id = 24
    Me.btnFieldOptionNumeric4.Name = "btnFieldOptionNumeric4"
    '
    'BarSubItem5
    '
    Me.BarSubItem5.Caption = "Percent"
    Me.BarSubItem5.Id = 6
    Me.BarSubItem5.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionPercentage1), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionPercentage2), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionPercentage3)})
    Me.BarSubItem5.Name = "BarSubItem5"
    '
    'btnFieldOptionPercentage1
    '
    Me.btnFieldOptionPercentage1.Caption = "22345.1246%"
    Me.btnFieldOptionPercentage1.Id = 18
    Me.btnFieldOptionPercentage1.Name = "btnFieldOptionPercentage1"
    '
    'btnFieldOptionPercentage2
    '
    Me.btnFieldOptionPercentage2.Caption = "22,345.12 %"
    Me.btnFieldOptionPercentage2.Id = 19
    Me.btnFieldOptionPercentage2.Name = "btnFieldOptionPercentage2"
    '
    'btnFieldOptionPercentage3
    '
    Me.btnFieldOptionPercentage3.Caption = "22 345.12%"
    Me.btnFieldOptionPercentage3.Id = 20
    Me.btnFieldOptionPercentage3.Name = "btnFieldOptionPercentage3"
    '
    'BarSubItem6
    '
    Me.BarSubItem6.Caption = "Alignment"
    Me.BarSubItem6.Id = 7
    Me.BarSubItem6.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionLeft), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionCenter), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionRight)})
    Me.BarSubItem6.Name = "BarSubItem6"
    '
    'btnFieldOptionLeft
    '
    Me.btnFieldOptionLeft.Caption = "Left"
    Me.btnFieldOptionLeft.Id = 15
    Me.btnFieldOptionLeft.Name = "btnFieldOptionLeft"
    '
    'btnFieldOptionCenter
    '
    Me.btnFieldOptionCenter.Caption = "Center"
    Me.btnFieldOptionCenter.Id = 16
    Me.btnFieldOptionCenter.Name = "btnFieldOptionCenter"
    '
    'btnFieldOptionRight
    '
    Me.btnFieldOptionRight.Caption = "Right"
    Me.btnFieldOptionRight.Id = 17
    Me.btnFieldOptionRight.Name = "btnFieldOptionRight"
    '
    'BarSubItem7
    '
    Me.BarSubItem7.Caption = "Time"
    Me.BarSubItem7.Id = 8
    Me.BarSubItem7.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionTime1), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionTime2), New DevExpress.XtraBars.LinkPersistInfo(Me.btnFieldOptionTime3)})
    Me.BarSubItem7.Name = "BarSubItem7"
    '
    'btnFieldOptionTime1
    '
    Me.btnFieldOptionTime1.Caption = "15:25:00"
    Me.btnFieldOptionTime1.Id = 12
    Me.btnFieldOptionTime1.Name = "btnFieldOptionTime1"
    '
    'btnFieldOptionTime2
    '
    Me.btnFieldOptionTime2.Caption = "15:25"
    Me.btnFieldOptionTime2.Id = 13
    Me.btnFieldOptionTime2.Name = "btnFieldOptionTime2"
    '
    'btnFieldOptionTime3
    '
    Me.btnFieldOptionTime3.Caption = "3:25 PM"
    Me.btnFieldOptionTime3.Id = 14
    Me.btnFieldOptionTime3.Name = "btnFieldOptionTime3"
    '
    'btnFieldOptionText
    '
    Me.btnFieldOptionText.Caption = "Text"
    Me.btnFieldOptionText.Id = 31
    Me.btnFieldOptionText.Name = "btnFieldOptionText"
    '
    'btnRemoveField
    '
    Me.btnRemoveField.Caption = "Remove Field"
    Me.btnRemoveField.Glyph = CType(resources.GetObject("btnRemoveField.Glyph"), System.Drawing.Image)
    Me.btnRemoveField.Id = 0
    Me.btnRemoveField.LargeGlyph = CType(resources.GetObject("btnRemoveField.LargeGlyph"), System.Drawing.Image)
    Me.btnRemoveField.Name = "btnRemoveField"
    '
    'BarManager1
    '
    Me.BarManager1.DockControls.Add(Me.barDockControlTop)
    Me.BarManager1.DockControls.Add(Me.barDockControlBottom)
    Me.BarManager1.DockControls.Add(Me.barDockControlLeft)
    Me.BarManager1.DockControls.Add(Me.barDockControlRight)
    Me.BarManager1.Form = Me
    Me.BarManager1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.btnRemoveField, Me.BarButtonItem1, Me.BarSubItem1, Me.BarSubItem2, Me.BarSubItem3, Me.BarSubItem4, Me.BarSubItem5, Me.BarSubItem6, Me.BarSubItem7, Me.BarSubItem8, Me.btnFieldOptionCurrency1, Me.btnFieldOptionCurrency2, Me.btnFieldOptionTime1, Me.btnFieldOptionTime2, Me.btnFieldOptionTime3, Me.btnFieldOptionLeft, Me.btnFieldOptionCenter, Me.btnFieldOptionRight, Me.btnFieldOptionPercentage1, Me.btnFieldOptionPercentage2, Me.btnFieldOptionPercentage3, Me.btnFieldOptionNumeric1, Me.btnFieldOptionNumeric2, Me.btnFieldOptionNumeric3, Me.btnFieldOptionNumeric4, Me.btnFieldOptionDate1, Me.btnFieldOptionDate2, Me.btnFieldOptionDate3, Me.btnFieldOptionDate4, Me.btnFieldOptionDate5, Me.btnFieldOptionDate6, Me.btnFieldOptionText})
    Me.BarManager1.MaxItemId = 32
    '
    'barDockControlTop
    '
    Me.barDockControlTop.CausesValidation = False
    Me.barDockControlTop.Dock = System.Windows.Forms.DockStyle.Top
    Me.barDockControlTop.Location = New System.Drawing.Point(0, 0)
    Me.barDockControlTop.Size = New System.Drawing.Size(491, 0)
    '
    'barDockControlBottom
    '
    Me.barDockControlBottom.CausesValidation = False
    Me.barDockControlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.barDockControlBottom.Location = New System.Drawing.Point(0, 194)
    Me.barDockControlBottom.Size = New System.Drawing.Size(491, 0)
    '
    'barDockControlLeft
    '
    Me.barDockControlLeft.CausesValidation = False
    Me.barDockControlLeft.Dock = System.Windows.Forms.DockStyle.Left
    Me.barDockControlLeft.Location = New System.Drawing.Point(0, 0)
    Me.barDockControlLeft.Size = New System.Drawing.Size(0, 194)
    '
    'barDockControlRight
    '
    Me.barDockControlRight.CausesValidation = False
    Me.barDockControlRight.Dock = System.Windows.Forms.DockStyle.Right
    Me.barDockControlRight.Location = New System.Drawing.Point(491, 0)
    Me.barDockControlRight.Size = New System.Drawing.Size(0, 194)
    '
    'BarButtonItem1
    '
    Me.BarButtonItem1.Caption = "BarButtonItem1"
    Me.BarButtonItem1.Id = 1
    Me.BarButtonItem1.Name = "BarButtonItem1"
    '
    'BarSubItem8
    '
    Me.BarSubItem8.Caption = "Text"
    Me.BarSubItem8.Id = 9
    Me.BarSubItem8.Name = "BarSubItem8"
    '
    'EditPivotFields
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(491, 194)
    Me.Controls.Add(Me.PanelControl1)
    Me.Controls.Add(Me.barDockControlLeft)
    Me.Controls.Add(Me.barDockControlRight)
    Me.Controls.Add(Me.barDockControlBottom)
    Me.Controls.Add(Me.barDockControlTop)
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "EditPivotFields"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Fields"
    CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.PanelControl1.ResumeLayout(False)
    CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.GroupControl1.ResumeLayout(False)
    Me.GroupControl1.PerformLayout()
    CType(Me.cmbSummaryMode.Properties, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.txtName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.cmbGroupInterval.Properties, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.lstFields, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.FieldMenu, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.BarManager1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents PanelControl1 As DevExpress.XtraEditors.PanelControl
  Friend WithEvents lstFields As DevExpress.XtraEditors.ListBoxControl
  Friend WithEvents lblGroupInterval As DevExpress.XtraEditors.LabelControl
  Friend WithEvents lblName As DevExpress.XtraEditors.LabelControl
  Friend WithEvents cmbGroupInterval As DevExpress.XtraEditors.ComboBoxEdit
  Friend WithEvents txtName As DevExpress.XtraEditors.TextEdit
  Friend WithEvents GroupControl1 As DevExpress.XtraEditors.GroupControl
  Friend WithEvents FieldMenu As DevExpress.XtraBars.PopupMenu
  Friend WithEvents btnRemoveField As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents BarManager1 As DevExpress.XtraBars.BarManager
  Friend WithEvents barDockControlTop As DevExpress.XtraBars.BarDockControl
  Friend WithEvents barDockControlBottom As DevExpress.XtraBars.BarDockControl
  Friend WithEvents barDockControlLeft As DevExpress.XtraBars.BarDockControl
  Friend WithEvents barDockControlRight As DevExpress.XtraBars.BarDockControl
  Friend WithEvents BarButtonItem1 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents BarSubItem1 As DevExpress.XtraBars.BarSubItem
  Friend WithEvents BarSubItem2 As DevExpress.XtraBars.BarSubItem
  Friend WithEvents btnFieldOptionCurrency1 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionCurrency2 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents BarSubItem3 As DevExpress.XtraBars.BarSubItem
  Friend WithEvents BarSubItem4 As DevExpress.XtraBars.BarSubItem
  Friend WithEvents BarSubItem5 As DevExpress.XtraBars.BarSubItem
  Friend WithEvents BarSubItem6 As DevExpress.XtraBars.BarSubItem
  Friend WithEvents BarSubItem7 As DevExpress.XtraBars.BarSubItem
  Friend WithEvents BarSubItem8 As DevExpress.XtraBars.BarSubItem
  Friend WithEvents btnFieldOptionDate1 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionDate2 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionDate3 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionDate4 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionDate5 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionDate6 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionNumeric1 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionNumeric2 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionNumeric3 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionNumeric4 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionPercentage1 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionPercentage2 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionPercentage3 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionLeft As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionCenter As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionRight As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionTime1 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionTime2 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionTime3 As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnFieldOptionText As DevExpress.XtraBars.BarButtonItem
  Friend WithEvents btnEditPivotFieldExpression As DevExpress.XtraEditors.SimpleButton
  Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
  Friend WithEvents cmbSummaryMode As DevExpress.XtraEditors.ComboBoxEdit
End Class
End Namespace
