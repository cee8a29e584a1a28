' Chooses the process role from the command line. "/UnRegCOM" removes the COM registration and
' exits. The render switch runs a headless dashboard render job against a work directory. Any
' other arguments build a VDMFramework, run its window loop inside a browser session, and log any
' startup exception.
Imports System
Imports System.Diagnostics
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows.Forms
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports DevExpress.ExpressApp.Dashboards
Imports DevExpress.XtraSplashScreen
Imports BRATAREX.Framework

Namespace BRATAREX
Module Program
    Dim VM As VDMFramework = Nothing

    <STAThread()> _
    Public Sub Main(ByVal args() As String)

        If (args.Length > 0 AndAlso args(0) = "/UnRegCOM") Then
            VDMFramework.RemoveVDMCOM()
            Exit Sub
        End If

        ' Exactly two arguments are required: the switch, and the work directory that RenderAsync
        ' quotes into the command line. Any other count falls through to the normal UI start.
        If args.Length = 2 AndAlso args(0) = VdmMcpVisualizeRenderWorker.CommandSwitch Then
            Try
                VdmMcpVisualizeRenderWorker.Run(args(1))
            Catch
                REM The communicating service reports infrastructure failure without exposing host paths or process output.
            End Try

            Exit Sub
        End If

        Try
            VM = New VDMFramework(args)

            Application.Run(VdmMcpBrowserSession.WithinSession(VM))

        Catch ex As Exception

            VDMLogger.EventLog("Program:Main:", ex)

        End Try

    End Sub

    Sub VDMOLD()
        If VM.DevLoginEntity.GlobalParams Is Nothing OrElse VM.DevLoginEntity.GlobalParams.UniqueId <> 0 Then
            VM = New VDMFramework()

            Application.Run(VdmMcpBrowserSession.WithinSession(VM))
        Else
            'INITIALIZE SPLASH SCREEN 

            SplashScreenManager.ShowForm(VdmMcpUiSession.NewForm(Of SplashScreen1)(New SplashScreen1))

            'Initialize First Form
            VM = New VDMFramework()

            'Run First Form
            Application.Run(VdmMcpBrowserSession.WithinSession(VM))

            'Run Second Form
            End
        End If


    End Sub

End Module
End Namespace
