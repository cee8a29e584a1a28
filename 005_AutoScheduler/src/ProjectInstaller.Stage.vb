Imports System.Configuration.Install

Namespace AutoScheduler
Partial Public Class ProjectInstaller
    ''' <summary>Where installation stands: "PreInstallation" until the service is installed, then "Installed".</summary>
    Friend Shared Property Stage As String = "PreInstallation"

    Private Sub ProjectInstaller_AfterInstall(sender As Object, e As InstallEventArgs) Handles Me.AfterInstall
        Stage = "Installed"
    End Sub
End Class
End Namespace
