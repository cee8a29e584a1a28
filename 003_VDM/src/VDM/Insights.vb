' Part of a ribbon form that holds per-instance state fields initialised at construction, builds
' its controls in the constructor and releases its component container on disposal.
Imports DevExpress.XtraBars
Imports DevExpress.XtraNavBar
Imports UI = VDM.Forms
Imports DevExpress.XtraPivotGrid
Imports VDM.Reporting
Imports DevExpress.XtraReports.UI

Namespace VDM
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Dim settings As InsightsSettings = New InsightsSettings()
    Dim overview As New DevExpress.XtraBars.Navigation.NavigationPage()
    Dim cubeData As New DataTable
    Dim AlllExpanded As Boolean = False
    ''' <summary>
    ''' Starts True, so the form begins in its load state.
    ''' </summary>
    Dim Onload As Boolean = True
    Dim LastDxSelectedParent As NavBarHitInfo = Nothing
    Dim PrintForPeriod As String = ""
    Dim scheduledJobs As New List(Of SchedulerJob)
    Dim insightsPageCollection As New List(Of InsightsPage)

    ''' <summary>
    ''' InitializeComponent must run before any code touches the form's controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container is released only on an explicit Dispose, not during finalization, and is
        ' skipped when no components were created.
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        ' The base call runs in every case so the ribbon form frees its own resources.
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
