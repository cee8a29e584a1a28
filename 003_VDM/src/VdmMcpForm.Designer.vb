Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraTab

Partial Class VdmMcpForm
    Inherits RibbonForm

    Private ReadOnly profiles As New GridControl With {.Dock = DockStyle.Fill}
    Private ReadOnly profileView As New GridView
    Private ReadOnly knowledgeEmbeddingCalls As New CheckEdit With {.Dock = DockStyle.Fill, .Text = "Allow Bridgit embedding API calls (billed)"}
    Private ReadOnly port As New SpinEdit With {.Width = 76}
    Private ReadOnly startStop As New BarButtonItem
    Private ReadOnly openKnowledge As New BarButtonItem
    Private ReadOnly status As New BarStaticItem
    Private ReadOnly notification As New LabelControl With {.AutoSizeMode = LabelAutoSizeMode.Vertical, .Dock = DockStyle.Fill}
    Private ReadOnly endpoint As New TextEdit With {.Anchor = AnchorStyles.Left Or AnchorStyles.Right}
    Private ReadOnly activity As New MemoEdit With {.Dock = DockStyle.Fill}
    Private ReadOnly workspace As New XtraTabControl With {.Name = "McpWorkspaceTabs", .Dock = DockStyle.Fill}
    Private ReadOnly startAutomatically As New CheckEdit With {.Text = "Start MCP automatically when VDM starts", .Dock = DockStyle.Fill}
    Private ReadOnly ribbonStatus As New RibbonStatusBar
    Private ReadOnly statusMessage As New BarStaticItem
    Private ReadOnly copyEndpoint As New BarButtonItem
    Private ReadOnly copyConfiguration As New BarButtonItem
    Private ReadOnly resetToken As New BarButtonItem
    Private ReadOnly setEnvironment As New BarButtonItem
    Private ReadOnly deleteEnvironment As New BarButtonItem
    Private ReadOnly environmentStatus As New BarStaticItem With {.Name = "McpEnvironmentStatus"}
    Private ReadOnly environmentHelp As New LabelControl With {.Name = "McpClientEnvironmentHelp", .AutoSizeMode = LabelAutoSizeMode.Vertical, .Dock = DockStyle.Fill}
    Private ReadOnly ribbonControl As New RibbonControl
    Private ReadOnly activityTimer As New Timer With {.Interval = 1000}
    Private ReadOnly settingsSaveTimer As New Timer With {.Interval = 300}

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Me.activityTimer.Stop()
            Me.activityTimer.Dispose()
            Me.settingsSaveTimer.Stop()
            Me.settingsSaveTimer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
