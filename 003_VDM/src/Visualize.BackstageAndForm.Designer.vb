Partial Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart13()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Visualize))
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ShowSplitTableCellsForm1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SplitTableItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableAutoFitItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableAutoFitContentsItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableAutoFitWindowItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableFixedColumnWidthItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsTopLeftAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsMiddleLeftAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsBottomLeftAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsTopCenterAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsMiddleCenterAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsBottomCenterAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsTopRightAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsMiddleRightAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsBottomRightAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ShowTableOptionsFormItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ChangeFloatingObjectFillColorItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ChangeFloatingObjectOutlineColorItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ChangeFloatingObjectOutlineWeightItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ChangeFloatingObjectTextWrapTypeItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectSquareTextWrapTypeItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectTightTextWrapTypeItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectThroughTextWrapTypeItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectTopAndBottomTextWrapTypeItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectBehindTextWrapTypeItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectInFrontOfTextWrapTypeItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ChangeFloatingObjectAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectTopLeftAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectTopCenterAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectTopRightAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectMiddleLeftAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectMiddleCenterAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectMiddleRightAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectBottomLeftAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectBottomCenterAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectBottomRightAlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.FloatingObjectBringForwardSubItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.FloatingObjectBringForwardItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.FloatingObjectBringToFrontItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.FloatingObjectBringInFrontOfTextItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.FloatingObjectSendBackwardSubItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.FloatingObjectSendBackwardItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.FloatingObjectSendToBackItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.FloatingObjectSendBehindTextItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.RtlToggleBulletedListItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.RtlToggleNumberingListItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.RtlToggleMultiLevelListItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.RtlDecreaseIndentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.RtlIncreaseIndentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleParagraphLeftToRightItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleParagraphRightToLeftItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleParagraphAlignmentArabicJustifyItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleParagraphAlignmentJustifyLowItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleParagraphAlignmentJustifyMediumItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleParagraphAlignmentJustifyHighItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleParagraphAlignmentArabicJustifyGroupItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleParagraphAlignmentDistributeItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleParagraphAlignmentThaiDistributeItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.SetFloatingObjectInlineTextWrapTypeItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.WatermarkItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.DeleteWatermarkItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsBottomLeftRotate90AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsBottomCenterRotate90AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsBottomRightRotate90AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsMiddleLeftRotate90AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsMiddleCenterRotate90AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsMiddleRightRotate90AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsTopLeftRotate90AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsTopCenterRotate90AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsTopRightRotate90AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsTopRightRotate270AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsTopCenterRotate270AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsTopLeftRotate270AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsMiddleRightRotate270AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsMiddleCenterRotate270AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsMiddleLeftRotate270AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsBottomRightRotate270AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsBottomCenterRotate270AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ToggleTableCellsBottomLeftRotate270AlignmentItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ChangeTableCellsHorizontalTextDirectionItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ChangeTableCellsVerticalTextDirectionItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ChangeTableCellsRotateAll90TextDirectionItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ChangeTableCellsRotateAll270TextDirectionItem1)
        Me.TextBoxEditorBarController1.BarItems.Add(Me.ChangeTableCellsRotateAsian270TextDirectionItem1)
        Me.TextBoxEditorBarController1.Designer = Me.DashboardDesigner1
        '
        'FileSaveBarItem1
        '
        Me.FileSaveBarItem1.Id = 3
        Me.FileSaveBarItem1.Name = "FileSaveBarItem1"
        '
        'FileOpenBarItem1
        '
        Me.FileOpenBarItem1.Id = 2
        Me.FileOpenBarItem1.Name = "FileOpenBarItem1"
        '
        'FileNewBarItem1
        '
        Me.FileNewBarItem1.Id = 1
        Me.FileNewBarItem1.Name = "FileNewBarItem1"
        '
        'DashboardBackstageRecentTab1
        '
        Me.DashboardBackstageRecentTab1.ContentControl = Nothing
        Me.DashboardBackstageRecentTab1.Name = "DashboardBackstageRecentTab1"
        Me.DashboardBackstageRecentTab1.RecentDashboardsControl = Me.RecentDashboardsControl1
        '
        'RecentDashboardsControl1
        '
        Me.RecentDashboardsControl1.Appearance.ForeColor = System.Drawing.Color.Transparent
        Me.RecentDashboardsControl1.Appearance.Options.UseForeColor = True
        Me.RecentDashboardsControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RecentDashboardsControl1.Location = New System.Drawing.Point(0, 0)
        Me.RecentDashboardsControl1.Name = "RecentDashboardsControl1"
        Me.RecentDashboardsControl1.ServiceProvider = Nothing
        Me.RecentDashboardsControl1.Size = New System.Drawing.Size(108, 150)
        Me.RecentDashboardsControl1.TabIndex = 0
        '
        'BackstageViewClientControl1
        '
        Me.BackstageViewClientControl1.Controls.Add(Me.RecentDashboardsControl1)
        Me.BackstageViewClientControl1.Location = New System.Drawing.Point(132, 0)
        Me.BackstageViewClientControl1.Name = "BackstageViewClientControl1"
        Me.BackstageViewClientControl1.Size = New System.Drawing.Size(108, 150)
        Me.BackstageViewClientControl1.TabIndex = 1
        '
        'DashboardBackstageSaveAsButton1
        '
        Me.DashboardBackstageSaveAsButton1.ImageOptions.ItemNormal.Image = CType(resources.GetObject("DashboardBackstageSaveAsButton1.ImageOptions.ItemNormal.Image"), System.Drawing.Image)
        Me.DashboardBackstageSaveAsButton1.Name = "DashboardBackstageSaveAsButton1"
        Me.DashboardBackstageSaveAsButton1.ServiceProvider = Me.DashboardDesigner1
        '
        'DashboardBackstageSaveButton1
        '
        Me.DashboardBackstageSaveButton1.ImageOptions.ItemNormal.Image = CType(resources.GetObject("DashboardBackstageSaveButton1.ImageOptions.ItemNormal.Image"), System.Drawing.Image)
        Me.DashboardBackstageSaveButton1.Name = "DashboardBackstageSaveButton1"
        Me.DashboardBackstageSaveButton1.ServiceProvider = Me.DashboardDesigner1
        '
        'DashboardBackstageOpenButton1
        '
        Me.DashboardBackstageOpenButton1.ImageOptions.ItemNormal.Image = CType(resources.GetObject("DashboardBackstageOpenButton1.ImageOptions.ItemNormal.Image"), System.Drawing.Image)
        Me.DashboardBackstageOpenButton1.Name = "DashboardBackstageOpenButton1"
        Me.DashboardBackstageOpenButton1.ServiceProvider = Me.DashboardDesigner1
        '
        'DashboardBackstageNewButton1
        '
        Me.DashboardBackstageNewButton1.ImageOptions.ItemNormal.Image = CType(resources.GetObject("DashboardBackstageNewButton1.ImageOptions.ItemNormal.Image"), System.Drawing.Image)
        Me.DashboardBackstageNewButton1.Name = "DashboardBackstageNewButton1"
        Me.DashboardBackstageNewButton1.ServiceProvider = Me.DashboardDesigner1
        '
        'RibbonControl1
        '
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.HomeRibbonPage1, Me.DataSourceRibbonPage1})
        '
        'DashboardDesigner1
        '
        Me.DashboardDesigner1.Dock = System.Windows.Forms.DockStyle.Fill
        '
        'Visualize
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1264, 764)
        Me.Controls.Add(Me.DashboardDesigner1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.Name = "Visualize"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Visualize"
        CType(Me.DashboardDesigner1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DashboardBarAndDockingController1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemSpinEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemFontEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemRichEditFontSizeEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemBorderLineStyle1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemBorderLineWeight1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemFloatingObjectOutlineWeight1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DashboardPopupMenu1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DashboardBarController1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TextBoxEditorBarController1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BackstageViewClientControl1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
