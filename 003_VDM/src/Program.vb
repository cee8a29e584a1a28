' Sets up the application process, then either runs one headless worker or opens the main window.
' DevExpress report settings are applied first: CodeDom layout deserialization is turned off and
' DataSet and DataTable are registered as trusted classes. High-DPI, visual-style and
' text-rendering defaults follow. The command line is then checked against three switches, and a
' match runs the matching worker with the one remaining argument and returns. With no match, a
' dialog clipboard message filter is added and VDMMain runs as the main form.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraReports.Configuration
Imports System.Data
Imports System.Windows.Forms

Module Program

    <STAThread>
    Sub Main()

        DevExpress.XtraReports.Configuration.Settings.Default.AllowCodeDomLayoutDeserialization = False

        DeserializationSettings.RegisterTrustedClass(GetType(DataSet))
        DeserializationSettings.RegisterTrustedClass(GetType(DataTable))

        Net48.SetHighDpiMode(HighDpiMode.PerMonitorV2)
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Index 0 is the executable path, so a length of 3 means one switch plus one argument.
        ' Option Compare Text makes each switch comparison below case-insensitive.
        Dim commandLineArgs = Environment.GetCommandLineArgs()
        If commandLineArgs.Length = 3 AndAlso commandLineArgs(1) = "--mcp-visualize-render" Then
            VdmMcpVisualizeRenderWorker.Run(commandLineArgs(2))
            Return
        End If

        If commandLineArgs.Length = 3 AndAlso commandLineArgs(1) = FinishedReportDesignerRenderWorker.CommandSwitch Then
            FinishedReportDesignerRenderWorker.Run(commandLineArgs(2))
            Return
        End If

        If commandLineArgs.Length = 3 AndAlso commandLineArgs(1) = VdmMcpSavedReportRender.CommandSwitch Then
            VdmMcpSavedReportRender.Run(commandLineArgs(2))
            Return
        End If

        ' The filter is installed only on the interactive path; worker modes return before
        ' reaching it.
        Application.AddMessageFilter(New DialogClipboardMessageFilter())
        Application.Run(VDMMain)
    End Sub

End Module
