Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart7()
        ' -----------------------------------------------------------------
        ' FR RTF submenu
        ' -----------------------------------------------------------------
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SchedulerWizard))
        CType(Me.FRRTFMenu, DevExpress.XtraBars.BarLinkContainerItem).LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRRTFFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRRTFFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRRTFFileName)})
        Me.FRRTFMenu.Name = "FRRTFMenu"
        '
        'BtnFRRTFFullName
        '
        Me.BtnFRRTFFullName.Caption = "Full Name"
        Me.BtnFRRTFFullName.Id = 145
        Me.BtnFRRTFFullName.Name = "BtnFRRTFFullName"
        '
        'BtnFRRTFFilePath
        '
        Me.BtnFRRTFFilePath.Caption = "File Path"
        Me.BtnFRRTFFilePath.Id = 146
        Me.BtnFRRTFFilePath.Name = "BtnFRRTFFilePath"
        '
        'BtnFRRTFFileName
        '
        Me.BtnFRRTFFileName.Caption = "File Name"
        Me.BtnFRRTFFileName.Id = 147
        Me.BtnFRRTFFileName.Name = "BtnFRRTFFileName"
        '
        'FRDOCXMenu
        '
        Me.FRDOCXMenu.Caption = "DOCX"
        Me.FRDOCXMenu.Id = 63
        CType(Me.FRDOCXMenu, DevExpress.XtraBars.BarLinkContainerItem).LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRDOCXFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRDOCXFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRDOCXFileName)})
        Me.FRDOCXMenu.Name = "FRDOCXMenu"
        '
        'BtnFRDOCXFullName
        '
        Me.BtnFRDOCXFullName.Caption = "Full Name"
        Me.BtnFRDOCXFullName.Id = 130
        Me.BtnFRDOCXFullName.Name = "BtnFRDOCXFullName"
        '
        'BtnFRDOCXFilePath
        '
        Me.BtnFRDOCXFilePath.Caption = "File Path"
        Me.BtnFRDOCXFilePath.Id = 131
        Me.BtnFRDOCXFilePath.Name = "BtnFRDOCXFilePath"
        '
        'BtnFRDOCXFileName
        '
        Me.BtnFRDOCXFileName.Caption = "File Name"
        Me.BtnFRDOCXFileName.Id = 132
        Me.BtnFRDOCXFileName.Name = "BtnFRDOCXFileName"
        '
        'FRCSVMenu
        '
        Me.FRCSVMenu.Caption = "CSV"
        Me.FRCSVMenu.Id = 64
        CType(Me.FRCSVMenu, DevExpress.XtraBars.BarLinkContainerItem).LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRCSVFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRCSVFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRCSVFileName)})
        Me.FRCSVMenu.Name = "FRCSVMenu"
        '
        'BtnFRCSVFullName
        '
        Me.BtnFRCSVFullName.Caption = "Full Name"
        Me.BtnFRCSVFullName.Id = 127
        Me.BtnFRCSVFullName.Name = "BtnFRCSVFullName"
        '
        'BtnFRCSVFilePath
        '
        Me.BtnFRCSVFilePath.Caption = "File Path"
        Me.BtnFRCSVFilePath.Id = 128
        Me.BtnFRCSVFilePath.Name = "BtnFRCSVFilePath"
        '
        'BtnFRCSVFileName
        '
        Me.BtnFRCSVFileName.Caption = "File Name"
        Me.BtnFRCSVFileName.Id = 129
        Me.BtnFRCSVFileName.Name = "BtnFRCSVFileName"
        '
        'FRTextMenu
        '
        Me.FRTextMenu.Caption = "Text"
        Me.FRTextMenu.Id = 65
        CType(Me.FRTextMenu, DevExpress.XtraBars.BarLinkContainerItem).LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRTextFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRTextFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRTextFileName)})
        Me.FRTextMenu.Name = "FRTextMenu"
        '
        'BtnFRTextFullName
        '
        Me.BtnFRTextFullName.Caption = "Full Name"
        Me.BtnFRTextFullName.Id = 148
        Me.BtnFRTextFullName.Name = "BtnFRTextFullName"
        '
        'BtnFRTextFilePath
        '
        Me.BtnFRTextFilePath.Caption = "File Path"
        Me.BtnFRTextFilePath.Id = 149
        Me.BtnFRTextFilePath.Name = "BtnFRTextFilePath"
        '
        'BtnFRTextFileName
        '
        Me.BtnFRTextFileName.Caption = "File Name"
        Me.BtnFRTextFileName.Id = 150
        Me.BtnFRTextFileName.Name = "BtnFRTextFileName"
        '
        'FRImageMenu
        '
        Me.FRImageMenu.Caption = "Image"
        Me.FRImageMenu.Id = 66
        CType(Me.FRImageMenu, DevExpress.XtraBars.BarLinkContainerItem).LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRImageFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRImageFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnFRImageFileName)})
        Me.FRImageMenu.Name = "FRImageMenu"
        '
        'BtnFRImageFullName
        '
        Me.BtnFRImageFullName.Caption = "Full Name"
        Me.BtnFRImageFullName.Id = 136
        Me.BtnFRImageFullName.Name = "BtnFRImageFullName"
        '
        'BtnFRImageFilePath
        '
        Me.BtnFRImageFilePath.Caption = "File Path"
        Me.BtnFRImageFilePath.Id = 137
        Me.BtnFRImageFilePath.Name = "BtnFRImageFilePath"
        '
        'BtnFRImageFileName
        '
        Me.BtnFRImageFileName.Caption = "File Name"
        Me.BtnFRImageFileName.Id = 138
        Me.BtnFRImageFileName.Name = "BtnFRImageFileName"
        '
        'BtnAddReservedWordBody
        '
        Me.BtnAddReservedWordBody.Caption = ReservedWordValueMode
        Me.BtnAddReservedWordBody.Id = 247
        Me.BtnAddReservedWordBody.Name = "BtnAddReservedWordBody"
        '
        'BarManager1
        '
        Me.BarManager1.DockControls.Add(Me.barDockControlTop)
        Me.BarManager1.DockControls.Add(Me.barDockControlBottom)
        Me.BarManager1.DockControls.Add(Me.barDockControlLeft)
        Me.BarManager1.DockControls.Add(Me.barDockControlRight)
        Me.BarManager1.Form = Me
        Me.BarManager1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.BarSubItem1, Me.BarSubItem2, Me.BarSubItem3, Me.BarSubItem4, Me.BarSubItem5, Me.BarSubItem6, Me.DetailsPDFMenu, Me.DetailsXLSXMenu, Me.DetailsXLSMenu, Me.BtnDetailsHTMLMenu, Me.DetailsRTFMenu, Me.DetailsMHTMenu, Me.DetailsDOCXMenu, Me.DetailsCSVMenu, Me.DetailsTextMenu, Me.DetailsImageMenu, Me.SummaryPDFMenu, Me.SummaryXLSXMenu, Me.SummaryXLSMenu, Me.SummaryHTMLMenu, Me.SummaryMHTMenu, Me.SummaryRTFMenu, Me.BarStaticItem1, Me.SummaryDOCXMenu, Me.SummaryCSVMenu, Me.SummaryTextMenu, Me.SummaryImageMenu, Me.PivotPDFMenu, Me.PivotXLSXMenu, Me.PivotXLSMenu, Me.PivotHTMLMenu, Me.PivotMHTMenu, Me.PivotRTFMenu, Me.PivotDOCXMenu, Me.PivotCSVMenu, Me.PivotTextMenu, Me.PivotImageMenu, Me.ChartPDFMenu, Me.ChartXLSXMenu, Me.ChartXLSMenu, Me.ChartHTMLMenu, Me.ChartMHTMenu, Me.ChartRTFMenu, Me.ChartDOCXMenu, Me.ChartCSVMenu, Me.ChartTextMenu, Me.ChartImageMenu, Me.GaugePDFMenu, Me.GaugeXLSXMenu, Me.GaugeXLSMenu, Me.GaugeHTMLMenu, Me.GaugeMHTMenu, Me.GaugeRTFMenu, Me.GaugeDOCXMenu, Me.GaugeCSVMenu, Me.GaugeTextMenu, Me.GaugeImageMenu, Me.FRPDFMenu, Me.FRXLSXMenu, Me.FRXLSMenu, Me.FRHTMLMenu, Me.FRMHTMenu, Me.FRRTFMenu, Me.FRDOCXMenu, Me.FRCSVMenu, Me.FRTextMenu, Me.FRImageMenu, Me.BtnDetailsPDFFullPath, Me.BtnDetailsPDFFilePath, Me.BtnDetailsPDFFileName, Me.BtnDetailsXLSXFullName, Me.BtnDetailsXLSXFilePath, Me.BtnDetailsXLSXFileName, Me.BtnDetailsXLSFullName, Me.BtnDetailsXLSFilePath, Me.BtnDetailsXLSFileName, Me.BtnDetailsHTMLFullName, Me.BtnDetailsHTMLFilePath, Me.BtnDetailsHTMLFileName, Me.BtnDetailsMHTFullName, Me.BtnDetailsMHTFilePath, Me.BtnDetailsMHTFileName, Me.BtnDetailsRTFFullName, Me.BtnDetailsRTFFilePath, Me.BtnDetailsRTFLFileName, Me.BtnDetailsDOCXFullName, Me.BtnDetailsDOCXFilePath, Me.BtnDetailsDOCXFileName, Me.BtnDetailsCSVFullName, Me.BtnDetailsCSVFilePath, Me.BtnDetailsCSVFileName, Me.BtnDetailsTextFullName, Me.BtnDetailsTextFilePath, Me.BtnDetailsTextFileName, Me.BtnDetailsImageFullName, Me.BtnDetailsImageFilePath, Me.BtnDetailsImageFileName, Me.BtnChartCSVFullName, Me.BtnChartCSVFilePath, Me.BtnChartCSVFileName, Me.BtnChartDOCXFullName, Me.BtnChartDOCXFilePath, Me.BtnChartDOCXFileName, Me.BtnChartHTMLFullName, Me.BtnChartHTMLFilePath, Me.BtnChartHTMLFileName, Me.BtnChartImageFullName, Me.BtnChartImageFilePath, Me.BtnChartImageFileName, Me.BtnChartMHTFullName, Me.BtnChartMHTFilePath, Me.BtnChartMHTFileName, Me.BtnChartPDFFullName, Me.BtnChartPDFFilePath, Me.BtnChartPDFFileName, Me.BtnChartRTFFullName, Me.BtnChartRTFFilePath, Me.BtnChartRTFFileName, Me.BtnChartTextFullName, Me.BtnChartTextFilePath, Me.BtnChartTextFileName, Me.BtnChartXLSFullName, Me.BtnChartXLSFilePath, Me.BtnChartXLSFileName, Me.BtnChartXLSXFullName, Me.BtnChartXLSXFilePath, Me.BtnChartXLSXFileName, Me.BtnFRCSVFullName, Me.BtnFRCSVFilePath, Me.BtnFRCSVFileName, Me.BtnFRDOCXFullName, Me.BtnFRDOCXFilePath, Me.BtnFRDOCXFileName, Me.BtnFRHTMLFullName, Me.BtnFRHTMLFilePath, Me.BtnFRHTMLFileName, Me.BtnFRImageFullName, Me.BtnFRImageFilePath, Me.BtnFRImageFileName, Me.BtnFRMHTFullName, Me.BtnFRMHTFilePath, Me.BtnFRMHTFileName, Me.BtnFRPDFFullName, Me.BtnFRPDFFilePath, Me.BtnFRPDFFileName, Me.BtnFRRTFFullName, Me.BtnFRRTFFilePath, Me.BtnFRRTFFileName, Me.BtnFRTextFullName, Me.BtnFRTextFilePath, Me.BtnFRTextFileName, Me.BtnFRXLSFullName, Me.BtnFRXLSFilePath, Me.BtnFRXLSFileName, Me.BtnFRXLSXFullPath, Me.BtnFRXLSXFilePath, Me.BtnFRXLSXFileName, Me.BtnGaugeCSVFullName, Me.BtnGaugeCSVFilePath, Me.BtnGaugeCSVFileName, Me.BtnGaugeDOCXFullName, Me.BtnGaugeDOCXFilePath, Me.BtnGaugeDOCXFileName, Me.BtnGaugeHTMLFullName, Me.BtnGaugeHTMLFilePath, Me.BtnGaugeHTMLFileName, Me.BtnGaugeImageFullName, Me.BtnGaugeImageFilePath, Me.BtnGaugeImageFileName, Me.BtnGaugeMHTFullName, Me.BtnGaugeMHTFilePath, Me.BtnGaugeMHTFileName, Me.BtnGaugePDFFullName, Me.BtnGaugePDFFilePath, Me.BtnGaugePDFFileName, Me.BtnGaugeRTFFullName, Me.BtnGaugeRTFFilePath, Me.BtnGaugeRTFFileName, Me.BtnGaugeTextFullName, Me.BtnGaugeTextFilePath, Me.BtnGaugeTextFileName, Me.BtnGaugeXLSFullName, Me.BtnGaugeXLSFilePath, Me.BtnGaugeXLSFileName, Me.BtnGaugeXLSXFullName, Me.BtnGaugeXLSXFilePath, Me.BtnGaugeXLSXFileName, Me.BtnPivotCSVFullName, Me.BtnPivotCSVFilePath, Me.BtnPivotCSVFileName, Me.BtnPivotDOCXFullName, Me.BtnPivotDOCXFilePath, Me.BtnPivotDOCXFileName, Me.BtnPivotHTMLFullName, Me.BtnPivotHTMLFilePath, Me.BtnPivotHTMLFileName, Me.BtnPivotImageFullName, Me.BtnPivotImageFilePath, Me.BtnPivotImageFileName, Me.BtnPivotMHTFullName, Me.BtnPivotMHTFilePath, Me.BtnPivotMHTFileName, Me.BtnPivotPDFFullName, Me.BtnPivotPDFFilePath, Me.BtnPivotPDFFileName, Me.BtnPivotRTFFullName, Me.BtnPivotRTFFilePath, Me.BtnPivotRTFFileName, Me.BtnPivotTextFullName, Me.BtnPivotTextFilePath, Me.BtnPivotTextFileName, Me.BtnPivotXLSFullName, Me.BtnPivotXLSFilePath, Me.BtnPivotXLSFileName, Me.BtnPivotXLSXFullName, Me.BtnPivotXLSXFilePath, Me.BtnPivotXLSXFileName, Me.BtnSummaryCSVFullName, Me.BtnSummaryCSVFilePath, Me.BtnSummaryCSVFileName, Me.BtnSummaryDOCXFullName, Me.BtnSummaryDOCXFilePath, Me.BtnSummaryDOCXFileName, Me.BtnSummaryHTMLFullName, Me.BtnSummaryHTMLFilePath, Me.BtnSummaryHTMLFileName, Me.BtnSummaryImageFullName, Me.BtnSummaryImageFilePath, Me.BtnSummaryImageFileName, Me.BtnSummaryMHTFullName, Me.BtnSummaryMHTFilePath, Me.BtnSummaryMHTFileName, Me.BtnSummaryPDFFullName, Me.BtnSummaryPDFFilePath, Me.BtnSummaryPDFFileName, Me.BtnSummaryRTFFullName, Me.BtnSummaryRTFFilePath, Me.BtnSummaryRTFFileName, Me.BtnSummaryTextFullName, Me.BtnSummaryTextFilePath, Me.BtnSummaryTextFileName, Me.BtnSummaryXLSFullName, Me.BtnSummaryXLSFilePath, Me.BtnSummaryXLSFileName, Me.BtnSummaryXLSXFullName, Me.BtnSummaryXLSXFilePath, Me.BtnSummaryXLSXFileName, Me.BarSubItem7, Me.BtnCombinedExportFullName, Me.BtnCombinedExportFilePath, Me.BtnCombinedExportFileName, Me.BtnAddReservedWordBody, Me.BtnAddReservedWordSubject})
        Me.BarManager1.MaxItemId = 249
        '
        'PMReservedWordSubject
        '
        CType(Me.PMReservedWordSubject, DevExpress.XtraBars.PopupMenuBase).LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnAddReservedWordSubject)})
        CType(Me.PMReservedWordSubject, DevExpress.XtraBars.PopupMenuBase).Manager = Me.BarManager1
        CType(Me.PMReservedWordSubject, DevExpress.XtraBars.PopupMenuBase).Name = "PMReservedWordSubject"
        '
        'BtnAddReservedWordSubject
        '
        Me.BtnAddReservedWordSubject.Caption = "Add Reserved Word"
        Me.BtnAddReservedWordSubject.Id = 248
        Me.BtnAddReservedWordSubject.Name = "BtnAddReservedWordSubject"
        '
        'barDockControlTop
        '
        Me.barDockControlTop.CausesValidation = False
        Me.barDockControlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.barDockControlTop.Location = New System.Drawing.Point(0, 0)
        Me.barDockControlTop.Manager = Me.BarManager1
        Me.barDockControlTop.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.barDockControlTop.Size = New System.Drawing.Size(886, 0)
        '
        'barDockControlBottom
        '
        Me.barDockControlBottom.CausesValidation = False
        Me.barDockControlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.barDockControlBottom.Location = New System.Drawing.Point(0, 540)
        Me.barDockControlBottom.Manager = Me.BarManager1
        Me.barDockControlBottom.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.barDockControlBottom.Size = New System.Drawing.Size(886, 0)
        '
        'barDockControlLeft
        '
        Me.barDockControlLeft.CausesValidation = False
        Me.barDockControlLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.barDockControlLeft.Location = New System.Drawing.Point(0, 0)
        Me.barDockControlLeft.Manager = Me.BarManager1
        Me.barDockControlLeft.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.barDockControlLeft.Size = New System.Drawing.Size(0, 540)
        '
        'barDockControlRight
        '
        Me.barDockControlRight.CausesValidation = False
        Me.barDockControlRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.barDockControlRight.Location = New System.Drawing.Point(886, 0)
        Me.barDockControlRight.Manager = Me.BarManager1
        Me.barDockControlRight.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.barDockControlRight.Size = New System.Drawing.Size(0, 540)
        '
        'DetailsMHTMenu
        '
        Me.DetailsMHTMenu.Caption = "MHT"
        Me.DetailsMHTMenu.Id = 11
        CType(Me.DetailsMHTMenu, DevExpress.XtraBars.BarLinkContainerItem).LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsMHTFullName), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsMHTFilePath), New DevExpress.XtraBars.LinkPersistInfo(Me.BtnDetailsMHTFileName)})
        Me.DetailsMHTMenu.Name = "DetailsMHTMenu"
        '
        'BtnDetailsMHTFullName
        '
        Me.BtnDetailsMHTFullName.Caption = "Full Name"
        Me.BtnDetailsMHTFullName.Id = 79
        Me.BtnDetailsMHTFullName.Name = "BtnDetailsMHTFullName"
        '
        'BtnDetailsMHTFilePath
        '
        Me.BtnDetailsMHTFilePath.Caption = "File Path"
        Me.BtnDetailsMHTFilePath.Id = 80
        Me.BtnDetailsMHTFilePath.Name = "BtnDetailsMHTFilePath"
        '
        'BtnDetailsMHTFileName
        '
        Me.BtnDetailsMHTFileName.Caption = "File Name"
        Me.BtnDetailsMHTFileName.Id = 81
        Me.BtnDetailsMHTFileName.Name = "BtnDetailsMHTFileName"
        '
        'BarStaticItem1
        '
        Me.BarStaticItem1.Caption = "BarStaticItem1"
        Me.BarStaticItem1.Id = 22
        Me.BarStaticItem1.Name = "BarStaticItem1"
        '
        'PMReservedWordBody
        '
        CType(Me.PMReservedWordBody, DevExpress.XtraBars.PopupMenuBase).LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.BtnAddReservedWordBody)})
        CType(Me.PMReservedWordBody, DevExpress.XtraBars.PopupMenuBase).Manager = Me.BarManager1
        CType(Me.PMReservedWordBody, DevExpress.XtraBars.PopupMenuBase).Name = "PMReservedWordBody"
        '
        'SVGParametersImageCollection
        '
        Me.SVGParametersImageCollection.Add("ArrowRight", CType(resources.GetObject("SVGParametersImageCollection.ArrowRight"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("ArrowDoubleRight", CType(resources.GetObject("SVGParametersImageCollection.ArrowDoubleRight"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("ArrowLeft", CType(resources.GetObject("SVGParametersImageCollection.ArrowLeft"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("ArrowDoubleLeft", CType(resources.GetObject("SVGParametersImageCollection.ArrowDoubleLeft"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("ArrowPlus", CType(resources.GetObject("SVGParametersImageCollection.ArrowPlus"), DevExpress.Utils.Svg.SvgImage))
        Me.SVGParametersImageCollection.Add("Actions_Add", CType(resources.GetObject("SVGParametersImageCollection.Actions_Add"), DevExpress.Utils.Svg.SvgImage))
        '
        'SchedulerWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(886, 540)
        Me.Controls.Add(Me.WizardControl1)
        Me.Controls.Add(Me.barDockControlLeft)
        Me.Controls.Add(Me.barDockControlRight)
        Me.Controls.Add(Me.barDockControlBottom)
        Me.Controls.Add(Me.barDockControlTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SchedulerWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Job Wizard"
        CType(Me.WizardControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardControl1.ResumeLayout(False)
        Me.WelcomePage.ResumeLayout(False)
        Me.WelcomePage.PerformLayout()
        CType(Me.ChkExportDataStorage.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkCombinedExport.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkInsights.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportFinishedReport.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportPivot.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportSummary.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportChart.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkExportDetails.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbConnection.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkNoDataNoExport.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkSeparateSession.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtJobName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PageEmailAndAlerts.ResumeLayout(False)
        Me.PageEmailAndAlerts.PerformLayout()
        CType(Me.ChkAIAnalysis.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkIncludeInJobEmail.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkEmbedFinishedReport.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkAttachFile.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtCC.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtMailTo.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtSubject.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbSuccessAlertProfile.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkSuccessAlert.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbFailureAlertProfile.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkFailureAlert.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbEmailDeliveryProfile.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkEnableEmailDelivery.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtBody.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CompletionWizardPage1.ResumeLayout(False)
        CType(Me.TxtPowerShellText.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkEnablePowerShellPostProcess.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtCommandText.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkEnableCommandPostProcessing.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageDetails.ResumeLayout(False)
        Me.WizardPageDetails.PerformLayout()
        CType(Me.TxtDetailsDateValue.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtDetailsDateFormat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkDetailsAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkDetailsAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtDetailsExportLocation.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtDetailsFileName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TabControlDetails, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlDetails.ResumeLayout(False)
        Me.TabPageDetailsPDF.ResumeLayout(False)
        CType(Me.PropertyGridDetailsPDF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsXLSX.ResumeLayout(False)
        CType(Me.PropertyGridDetailsXLSX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsXLS.ResumeLayout(False)
        CType(Me.PropertyGridDetailsXLS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsHTML.ResumeLayout(False)
        CType(Me.PropertyGridDetailsHTML, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsMHT.ResumeLayout(False)
        CType(Me.PropertyGridDetailsMHT, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsRTF.ResumeLayout(False)
        CType(Me.PropertyGridDetailsRTF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsDOCX.ResumeLayout(False)
        CType(Me.PropertyGridDetailsDOCX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsCSV.ResumeLayout(False)
        CType(Me.PropertyGridDetailsCSV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsText.ResumeLayout(False)
        CType(Me.PropertyGridDetailsText, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDetailsImage.ResumeLayout(False)
        CType(Me.PropertyGridDetailsImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageSummary.ResumeLayout(False)
        Me.WizardPageSummary.PerformLayout()
        CType(Me.TxtSummaryDateValue.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtSummaryDateFormat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkSummaryAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkSummaryAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtSummaryExportLocation.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtSummaryFileName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TabControlSummary, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlSummary.ResumeLayout(False)
        Me.TabPageSummaryPDF.ResumeLayout(False)
        CType(Me.PropertyGridSummaryPDF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageSummaryXLSX.ResumeLayout(False)
        CType(Me.PropertyGridSummaryXLSX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageSummaryXLS.ResumeLayout(False)
        CType(Me.PropertyGridSummaryXLS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageSummaryHTML.ResumeLayout(False)
        CType(Me.PropertyGridSummaryHTML, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageSummaryMHT.ResumeLayout(False)
        CType(Me.PropertyGridSummaryMHT, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageSummaryRTF.ResumeLayout(False)
        CType(Me.PropertyGridSummaryRTF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageSummaryDOCX.ResumeLayout(False)
        CType(Me.PropertyGridSummaryDOCX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageSummaryCSV.ResumeLayout(False)
        CType(Me.PropertyGridSummaryCSV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageSummaryText.ResumeLayout(False)
        CType(Me.PropertyGridSummaryText, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageSummaryImage.ResumeLayout(False)
        CType(Me.PropertyGridSummaryImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPagePivot.ResumeLayout(False)
        Me.WizardPagePivot.PerformLayout()
        CType(Me.TxtPivotDateValue.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtPivotDateFormat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkPivotAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkPivotAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtPivotExportLocation.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtPivotFileName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TabControlPivot, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlPivot.ResumeLayout(False)
        Me.TabPagePivotPDF.ResumeLayout(False)
        CType(Me.PropertyGridPivotPDF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPagePivotXLSX.ResumeLayout(False)
        CType(Me.PropertyGridPivotXLSX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPagePivotXLS.ResumeLayout(False)
        CType(Me.PropertyGridPivotXLS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPagePivotHTML.ResumeLayout(False)
        CType(Me.PropertyGridPivotHTML, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPagePivotMHT.ResumeLayout(False)
        CType(Me.PropertyGridPivotMHT, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPagePivotRTF.ResumeLayout(False)
        CType(Me.PropertyGridPivotRTF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPagePivotDOCX.ResumeLayout(False)
        CType(Me.PropertyGridPivotDOCX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPagePivotCSV.ResumeLayout(False)
        CType(Me.PropertyGridPivotCSV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPagePivotText.ResumeLayout(False)
        CType(Me.PropertyGridPivotText, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPagePivotImage.ResumeLayout(False)
        CType(Me.PropertyGridPivotImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageChart.ResumeLayout(False)
        Me.WizardPageChart.PerformLayout()
        CType(Me.TxtChartDateValue.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtChartDateFormat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkChartAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkChartAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtChartExportLocation.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtChartFileName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TabControlChart, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlChart.ResumeLayout(False)
        Me.TabPageChartPDF.ResumeLayout(False)
        CType(Me.PropertyGridChartPDF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageChartXLSX.ResumeLayout(False)
        CType(Me.PropertyGridChartXLSX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageChartXLS.ResumeLayout(False)
        CType(Me.PropertyGridChartXLS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageChartHTML.ResumeLayout(False)
        CType(Me.PropertyGridChartHTML, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageChartMHT.ResumeLayout(False)
        CType(Me.PropertyGridChartMHT, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageChartRTF.ResumeLayout(False)
        CType(Me.PropertyGridChartRTF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageChartDOCX.ResumeLayout(False)
        CType(Me.PropertyGridChartDOCX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageChartCSV.ResumeLayout(False)
        CType(Me.PropertyGridChartCSV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageChartText.ResumeLayout(False)
        CType(Me.PropertyGridChartText, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageChartImage.ResumeLayout(False)
        CType(Me.PropertyGridChartImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageFinishedReport.ResumeLayout(False)
        Me.WizardPageFinishedReport.PerformLayout()
        CType(Me.TxtFinishedReportDateValue.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtFinishedReportDateFormat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkFinishedReportAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkFinishedReportAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtFinishedReportExportLocation.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtFinishedReportFileName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TabControlFinishedReport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlFinishedReport.ResumeLayout(False)
        Me.TabPageFinishedReportPDF.ResumeLayout(False)
        CType(Me.PropertyGridFinishedReportPDF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageFinishedReportXLSX.ResumeLayout(False)
        CType(Me.PropertyGridFinishedReportXLSX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageFinishedReportXLS.ResumeLayout(False)
        CType(Me.PropertyGridFinishedReportXLS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageFinishedReportHTML.ResumeLayout(False)
        CType(Me.PropertyGridFinishedReportHTML, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageFinishedReportMHT.ResumeLayout(False)
        CType(Me.PropertyGridFinishedReportMHT, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageFinishedReportRTF.ResumeLayout(False)
        CType(Me.PropertyGridFinishedReportRTF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageFinishedReportDOCX.ResumeLayout(False)
        CType(Me.PropertyGridFinishedReportDOCX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageFinishedReportCSV.ResumeLayout(False)
        CType(Me.PropertyGridFinishedReportCSV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageFinishedReportText.ResumeLayout(False)
        CType(Me.PropertyGridFinishedReportText, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageFinishedReportImage.ResumeLayout(False)
        CType(Me.PropertyGridFinishedReportImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageCombinedExport.ResumeLayout(False)
        Me.WizardPageCombinedExport.PerformLayout()
        CType(Me.TxtCombinedDateFormat.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkCombinedAddDateAfter.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChkCombinedAddDateBefore.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtCombinedExportLocation.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtCombinedFileName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LstControls, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PMCommand, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BarManager1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PMReservedWordSubject, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PMReservedWordBody, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SVGParametersImageCollection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
