' Sets up the report designer for finished reports and the designer services it uses. When the
' design panel loads and its container has no DataSet yet, a copy of FinishedReportDS is added.
' The first XtraReport in the container is then given its controls, chart bindings and data
' sources from the current view info. The nested classes add show/hide grid menu commands, clear
' one kind of context menu, and take the Paste command away from later handlers. Option Compare
' Text makes the string comparisons below case-insensitive.
Option Compare Text

Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraCharts
Imports Newtonsoft.Json
Imports DevExpress.XtraReports.Design
Imports DevExpress.XtraReports.Design.Commands
Imports DevExpress.XtraReports.UserDesigner.SnapGrid
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports DevExpress.XtraReports.Design.PropertyGridTools
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraCharts.Wizard
Imports DevExpress.DataProcessing
Imports DevExpress.DashboardCommon
Imports DevExpress.XtraReports.Services


Namespace VDM
Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Must be filled before any design panel loads, since it is copied into the designer container
    ''' there.
    ''' </summary>
    Private FinishedReportDS As DataSet

    ''' <summary>
    ''' Runs on each panel load, so the DataSet check keeps a report that already carries one from
    ''' getting a second.
    ''' </summary>
    Private Sub ReportDesigner1_DesignPanelLoaded(sender As Object, e As DesignerLoadedEventArgs) Handles ReportDesigner1.DesignPanelLoaded
        Dim found As Boolean
        For i = 0 To e.DesignerHost.Container.Components.Count - 1
            If TypeOf e.DesignerHost.Container.Components(i) Is DataSet Then
                found = True
                Exit For
            End If
        Next
        Dim Tran2 As String = e.DesignerHost.TransactionDescription
        If found = False Then
            ' Copy takes both schema and rows, so the designer works on its own instance and
            ' FinishedReportDS stays untouched.
            Dim Dataset1 As DataSet = FinishedReportDS.Copy
            e.DesignerHost.Container.Add(Dataset1)
            ' The count now includes the DataSet just added; the loop stops at the first
            ' XtraReport, so only one report is configured.
            For i = 0 To e.DesignerHost.Container.Components.Count - 1
                If TypeOf e.DesignerHost.Container.Components(i) Is XtraReport Then
                    Dim VI As ViewInfo = MainFormInstance.ReturnView()
                    AssignControls(VI, e.DesignerHost.Container.Components(i))
                    BindCharts(VI, e.DesignerHost.Container.Components(i))
                    ' If the view's table name matches none of the three cases, controls and
                    ' charts are still bound but no data sources change.
                    Select Case VI.FinishedReportDatatable
                        Case ControlText(18175)
                            UpdateReportDatasources(Dataset1, ControlText(18175), e.DesignerHost.Container.Components(i), VI)
                        Case ControlText(14735)
                            UpdateReportDatasources(Dataset1, ControlText(14735), e.DesignerHost.Container.Components(i), VI)
                        Case ControlText(77373)
                            UpdateReportDatasources(Dataset1, ControlText(77373), e.DesignerHost.Container.Components(i), VI)
                    End Select
                    Exit For
                End If
            Next

        End If


    End Sub

    ''' <summary>
    ''' Designer menu service: clears one context menu and adds grid show/hide commands whose state
    ''' follows the active report's DrawGrid.
    ''' </summary>
    Friend Class CustomMenuCreationService
        Implements IMenuCreationService
        Private controller As XRDesignMdiController
        Private showGridCommand As CommandID
        Private hideGridCommand As CommandID

        Public Sub New(ByVal controller As XRDesignMdiController)
            Me.controller = controller
            ' A fresh Guid per instance gives both commands their own group, and offsets 0 and 1
            ' tell show from hide.
            Dim commandGroup As Guid = Guid.NewGuid()
            showGridCommand = New CommandID(commandGroup, 0)
            hideGridCommand = New CommandID(commandGroup, 1)
        End Sub

        ''' <summary>
        ''' Nothing when no design panel is active; the status handlers rely on this to disable both
        ''' commands.
        ''' </summary>
        Private ReadOnly Property ActiveReport As XtraReport
            Get
                Dim panel As XRDesignPanel = controller.ActiveDesignPanel
                Return If(panel Is Nothing, Nothing, panel.Report)
            End Get
        End Property

        Public Sub ProcessMenuItems(ByVal menuKind As MenuKind, ByVal items As MenuItemDescriptionCollection) Implements IMenuCreationService.ProcessMenuItems
            Try
                ' Items are removed only when the kind's value is 3 and the first item's text
                ' matches. Removal runs backwards so the indices still to be removed stay valid.
                ' An exception, such as one from an empty collection, leaves the items as they
                ' are.
                If menuKind = CType(3, MenuKind) Then
                    If items(0).Text = ControlText(475412) Then
                        For i As Integer = items.Count - 1 To 0 Step -1
                            items.RemoveAt(i)
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        Public Function GetCustomMenuCommands() As MenuCommandDescription() Implements IMenuCreationService.GetCustomMenuCommands
            ' Each command is paired with its execute handler and a status handler that sets
            ' whether it is enabled.
            Return New MenuCommandDescription() {
                New MenuCommandDescription(showGridCommand, New EventHandler(Of CommandExecuteEventArgs)(AddressOf OnShowGrid), New EventHandler(AddressOf OnShowGridStatus)),
                New MenuCommandDescription(hideGridCommand, New EventHandler(Of CommandExecuteEventArgs)(AddressOf OnHideGrid), New EventHandler(AddressOf OnHideGridStatus))}
        End Function

        Private Sub OnShowGrid(ByVal sender As Object, ByVal e As CommandExecuteEventArgs)
            SetDrawGrid(True)
        End Sub

        Private Sub OnHideGrid(ByVal sender As Object, ByVal e As CommandExecuteEventArgs)
            SetDrawGrid(False)
        End Sub

        Private Sub SetDrawGrid(ByVal value As Boolean)
            ' The property is found by name through TypeDescriptor rather than set directly. This
            ' path needs an active design panel, because it does not check ActiveReport.
            Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(GetType(XtraReport))(ControlText(475445))
            prop.SetValue(controller.ActiveDesignPanel.Report, value)
        End Sub

        Private Sub OnShowGridStatus(ByVal sender As Object, ByVal e As EventArgs)
            Dim command As MenuCommand = TryCast(sender, MenuCommand)
            ' Show is enabled only while a report is open and its grid is hidden; Supported
            ' follows Enabled.
            command.Enabled = ActiveReport IsNot Nothing AndAlso Not ActiveReport.DrawGrid
            command.Supported = command.Enabled
        End Sub

        Private Sub OnHideGridStatus(ByVal sender As Object, ByVal e As EventArgs)
            Dim command As MenuCommand = TryCast(sender, MenuCommand)
            ' The reverse of the show status: enabled only while the grid is drawn.
            command.Enabled = ActiveReport IsNot Nothing AndAlso ActiveReport.DrawGrid
            command.Supported = command.Enabled
        End Sub
    End Class

    Public Class ComponentInfo
        Public Property Name As String
        Public Property Member As String
        Public Property [Type] As String
    End Class

    Public Class PasteCommandHandler
        Implements ICommandHandler
        Private designPanel As XRDesignPanel
        Public Sub New(ByVal panel As XRDesignPanel)
            Me.designPanel = panel
        End Sub
        Public Sub HandleCommand(ByVal command As DevExpress.XtraReports.UserDesigner.ReportCommand, ByVal args() As Object) Implements DevExpress.XtraReports.UserDesigner.ICommandHandler.HandleCommand

        End Sub
        Public Function CanHandleCommand(ByVal command As DevExpress.XtraReports.UserDesigner.ReportCommand, ByRef useNextHandler As Boolean) As Boolean Implements DevExpress.XtraReports.UserDesigner.ICommandHandler.CanHandleCommand
            ' For Paste, useNextHandler becomes False and the result is True, so this handler
            ' claims it. For any other command, the result is False and the next handler takes it.
            useNextHandler = Not (command = ReportCommand.Paste)
            Return Not useNextHandler
        End Function
    End Class
End Class

''' <summary>
''' Ties a series position to the chart data filters for that series.
''' </summary>
Public Class SeriesFilters
    Public Property SeriesLocation As Integer
    Public Property DataFilters As List(Of DevExpress.XtraCharts.DataFilter)
End Class
End Namespace
