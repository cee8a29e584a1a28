<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CustomList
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CustomList))
        Me.LstItems = New DevExpress.XtraEditors.ListBoxControl()
        Me.TxtItems = New DevExpress.XtraEditors.TextEdit()
        Me.BtnAddItems = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnFinish = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnClear = New DevExpress.XtraEditors.SimpleButton()
        Me.MenuPaste = New DevExpress.XtraBars.PopupMenu(Me.components)
        Me.BtnPaste = New DevExpress.XtraBars.BarButtonItem()
        Me.BarManager1 = New DevExpress.XtraBars.BarManager(Me.components)
        Me.barDockControlTop = New DevExpress.XtraBars.BarDockControl()
        Me.barDockControlBottom = New DevExpress.XtraBars.BarDockControl()
        Me.barDockControlLeft = New DevExpress.XtraBars.BarDockControl()
        Me.barDockControlRight = New DevExpress.XtraBars.BarDockControl()
        CType(Me.LstItems, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtItems.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MenuPaste, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BarManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LstItems
        '
        Me.LstItems.Cursor = System.Windows.Forms.Cursors.Default
        Me.LstItems.Location = New System.Drawing.Point(12, 38)
        Me.LstItems.Name = "LstItems"
        Me.LstItems.Size = New System.Drawing.Size(286, 303)
        Me.LstItems.TabIndex = 2
        '
        'TxtItems
        '
        Me.TxtItems.Location = New System.Drawing.Point(12, 12)
        Me.TxtItems.Name = "TxtItems"
        Me.BarManager1.SetPopupContextMenu(Me.TxtItems, Me.MenuPaste)
        Me.TxtItems.Size = New System.Drawing.Size(256, 20)
        Me.TxtItems.TabIndex = 0
        Me.TxtItems.ToolTip = "Enter or paste values.  Multiple values can be separated" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "by a comma (,) or carriage return."
        '
        'BtnAddItems
        '
        Me.BtnAddItems.ImageOptions.SvgImage = CType(resources.GetObject("BtnAddItems.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnAddItems.ImageOptions.SvgImageSize = New System.Drawing.Size(18, 18)
        Me.BtnAddItems.Location = New System.Drawing.Point(274, 12)
        Me.BtnAddItems.Name = "BtnAddItems"
        Me.BtnAddItems.Size = New System.Drawing.Size(24, 20)
        Me.BtnAddItems.TabIndex = 1
        '
        'BtnFinish
        '
        Me.BtnFinish.Location = New System.Drawing.Point(158, 347)
        Me.BtnFinish.Name = "BtnFinish"
        Me.BtnFinish.Size = New System.Drawing.Size(140, 23)
        Me.BtnFinish.TabIndex = 3
        Me.BtnFinish.Text = "Finish"
        '
        'BtnClear
        '
        Me.BtnClear.Location = New System.Drawing.Point(12, 347)
        Me.BtnClear.Name = "BtnClear"
        Me.BtnClear.Size = New System.Drawing.Size(140, 23)
        Me.BtnClear.TabIndex = 4
        Me.BtnClear.Text = "Clear"
        '
        'MenuPaste
        '
        Me.MenuPaste.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnPaste)})
        Me.MenuPaste.Manager = Me.BarManager1
        Me.MenuPaste.Name = "MenuPaste"
        '
        'BtnPaste
        '
        Me.BtnPaste.Caption = "Paste"
        Me.BtnPaste.Id = 0
        Me.BtnPaste.ImageOptions.Image = CType(resources.GetObject("BtnPaste.ImageOptions.Image"), System.Drawing.Image)
        Me.BtnPaste.ImageOptions.LargeImage = CType(resources.GetObject("BtnPaste.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.BtnPaste.Name = "BtnPaste"
        '
        'BarManager1
        '
        Me.BarManager1.DockControls.Add(Me.barDockControlTop)
        Me.BarManager1.DockControls.Add(Me.barDockControlBottom)
        Me.BarManager1.DockControls.Add(Me.barDockControlLeft)
        Me.BarManager1.DockControls.Add(Me.barDockControlRight)
        Me.BarManager1.Form = Me
        Me.BarManager1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.BtnPaste})
        Me.BarManager1.MaxItemId = 1
        '
        'barDockControlTop
        '
        Me.barDockControlTop.CausesValidation = False
        Me.barDockControlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.barDockControlTop.Location = New System.Drawing.Point(0, 0)
        Me.barDockControlTop.Manager = Me.BarManager1
        Me.barDockControlTop.Size = New System.Drawing.Size(310, 0)
        '
        'barDockControlBottom
        '
        Me.barDockControlBottom.CausesValidation = False
        Me.barDockControlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.barDockControlBottom.Location = New System.Drawing.Point(0, 382)
        Me.barDockControlBottom.Manager = Me.BarManager1
        Me.barDockControlBottom.Size = New System.Drawing.Size(310, 0)
        '
        'barDockControlLeft
        '
        Me.barDockControlLeft.CausesValidation = False
        Me.barDockControlLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.barDockControlLeft.Location = New System.Drawing.Point(0, 0)
        Me.barDockControlLeft.Manager = Me.BarManager1
        Me.barDockControlLeft.Size = New System.Drawing.Size(0, 382)
        '
        'barDockControlRight
        '
        Me.barDockControlRight.CausesValidation = False
        Me.barDockControlRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.barDockControlRight.Location = New System.Drawing.Point(310, 0)
        Me.barDockControlRight.Manager = Me.BarManager1
        Me.barDockControlRight.Size = New System.Drawing.Size(0, 382)
        '
        'CustomList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(310, 382)
        Me.Controls.Add(Me.BtnClear)
        Me.Controls.Add(Me.BtnFinish)
        Me.Controls.Add(Me.BtnAddItems)
        Me.Controls.Add(Me.TxtItems)
        Me.Controls.Add(Me.LstItems)
        Me.Controls.Add(Me.barDockControlLeft)
        Me.Controls.Add(Me.barDockControlRight)
        Me.Controls.Add(Me.barDockControlBottom)
        Me.Controls.Add(Me.barDockControlTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "CustomList"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Create/Edit List"
        CType(Me.LstItems, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtItems.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MenuPaste, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BarManager1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LstItems As DevExpress.XtraEditors.ListBoxControl
    Friend WithEvents TxtItems As DevExpress.XtraEditors.TextEdit
    Friend WithEvents BtnAddItems As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnFinish As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnClear As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents MenuPaste As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnPaste As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarManager1 As DevExpress.XtraBars.BarManager
    Friend WithEvents barDockControlTop As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlBottom As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlLeft As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlRight As DevExpress.XtraBars.BarDockControl
End Class
