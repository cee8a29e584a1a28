' Builds the report designer form's starting state on load. When the view holds no finished
' reports, it makes a blank report over a copy of the filtered binding table and opens it in the
' designer. Load then sets the icon and the selected data table, and runs the designer setup:
' component event handlers, fixed document tabs and hidden commands. IsFirstLoad is true only
' while this setup runs. Option Compare Text makes the product-name Select Case match regardless
' of case.
Option Compare Text

Imports System.ComponentModel.Design
Imports System.IO
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner

Namespace VDM
Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Handlers are attached on each call, so calling this again for the same panel attaches them a
    ''' second time.
    ''' </summary>
    Private Sub ApplyDefaultReportingConfig()
        AddHandler ReportDesigner1.ActiveDesignPanel.ComponentAdded, AddressOf ActiveDesignPanel_ComponentAdded
        AddHandler ReportDesigner1.ActiveDesignPanel.ComponentChanged, AddressOf ActiveDesignPanel_ComponentChanged
        AddHandler ReportDesigner1.ActiveDesignPanel.ComponentRemoved, AddressOf ActiveDesignPanel_ComponentRemoved
        ' This cast sits outside the Try, so a manager of another type throws here.
        CType(ReportDesigner1.XtraTabbedMdiManager, DevExpress.XtraBars.Docking2010.DocumentManager).View.DocumentProperties.AllowClose = False
        CType(ReportDesigner1.XtraTabbedMdiManager, DevExpress.XtraBars.Docking2010.DocumentManager).View.DocumentProperties.AllowFloat = False
        _controller.ModifyingBindingSource = False

        Try
            Dim printingSystem As DevExpress.XtraPrinting.PrintingSystemBase = ReportDesigner1.ActiveDesignPanel.Report.PrintingSystem
            ' Hides the listed printing and designer commands; any failure here is swallowed and
            ' setup continues.
            printingSystem.SetCommandVisibility(CType(65, DevExpress.XtraPrinting.PrintingSystemCommand), DevExpress.XtraPrinting.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(CType(3, ReportCommand), DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(CType(2, ReportCommand), DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(CType(245, ReportCommand), DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(CType(195, ReportCommand), DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(CType(175, ReportCommand), DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(CType(207, ReportCommand), DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(CType(5, ReportCommand), DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(CType(6, ReportCommand), DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadReport(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim View = _controller.ReportingController.ReturnView()

        Dim xtraReport As XtraReport
        ' A new report is opened only when there are no finished reports.
        If View.FinishedReport.Count = 0 Then
            xtraReport = New XtraReport()
            ' Copies the table so the designer does not share rows with the controller's table,
            ' and renames it so the DataMember set below matches it.
            Dim dt As DataTable = _controller.XProperties.BindingTableFiltered.Copy()
            dt.TableName = DefaultTableName
            Dim ds As New DataSet With {.DataSetName = "XtraReport"}
            ds.Tables.Add(dt)

            ' For example, a report name of "Sales.repx" gives the display name "Sales".
            xtraReport.DisplayName = Path.GetFileNameWithoutExtension(_controller.ReportName)
            RefreshData(View, xtraReport)
            CType(xtraReport, DevExpress.XtraReports.UI.XtraReportBase).DataMember = DefaultTableName

            ReportDesigner1.OpenReport(xtraReport)
        End If

        ' Stays true through the setup below and is cleared at the end, because both Try blocks
        ' swallow their errors.
        IsFirstLoad = True
        Select Case Application.ProductName
            Case ZaldatroSoftware
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
            Case ZaldatroSoftwareSolution
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = My.Resources.VDMv7
        End Select


        cmbDataTable.EditValue = View.FinishedReportDatatable
        ApplyDefaultReportingConfig()
        _controller.ModifyingBindingSource = False

        ' Disable save button when view is TkReports
        If _controller.IsTkReportView Then btnSave.Enabled = False

        Try
            ApplyFontSize()
            ' Resets the report state so the changes made during loading are not counted as edits.
            ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.None
            ' The match ignores case, so "SalesTemplate" is renamed to "Report".
            If ReportDesigner1.ActiveDesignPanel.Report.DisplayName.ToUpper.Contains("TEMPLATE") Then
                ReportDesigner1.ActiveDesignPanel.Report.DisplayName = "Report"
            End If

            ' Replace the default SaveAs menu creation with our custom implementation
            ReportDesigner1.AddService(GetType(IMenuCreationService), New CustomSaveAsMenuCreator(ReportDesigner1))
        Catch ex As Exception

        End Try

        IsFirstLoad = False
    End Sub

End Class
End Namespace
