' Runs the custom install and uninstall steps for a scheduler Windows service that ships with a
' desktop program. Install reads its settings from the installer context through CustomParameters,
' picks a service name and icon from AppName and refreshes the desktop shortcut. It then takes one
' of two paths. If ServiceInstalled reports the service, it stops it, replaces its files under
' CommonApplicationData and restarts it; otherwise it creates the folders, copies the files,
' registers the service with InstallUtil, edits its config and stores options and registration
' data. Both paths end by launching ngen on the main executable, and Uninstall removes the
' shortcut, stops the service with net stop and unregisters it.
Option Strict On
Imports System
Imports System.ServiceProcess
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Configuration
Imports System.Environment
Imports System.IO
Imports System.Threading.Thread
Imports System.Windows.Forms
Namespace ServiceInstaller.ServiceInstaller
''' <summary>
''' RunInstaller(True) makes InstallUtil and setup custom actions create this class and call its
''' Install, Commit, Rollback and Uninstall overrides.
''' </summary>
<RunInstaller(True)> _
Public Class ServiceInstall
    Inherits System.Configuration.Install.Installer
    Private ReadOnly CommandLineArgs As Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
    ''' <summary>
    ''' Stays empty until Install or Uninstall sets it from AppName. ServiceRunning and
    ''' ServiceInstalled build their ServiceController from this field, so they give meaningful
    ''' results only after that Select Case has run.
    ''' </summary>
    Private ServiceName As String = ""
    ' Overrides the Installer class's Install method.  
    ' This method is automatically invoked during install time  
    ' if ServiceInstall is marked as runnable in the project 
    ' installer.
    Public Overrides Sub Install(ByVal savedState As IDictionary)

        ' all the application configuration values are stored 
        ' in the Context property as Parameters.  To access 
        ' the parameters use:  
        '    Context.Parameters ("parameter-name")

        MyBase.Install(savedState)

        ' Wraps Context.Parameters. Log and CreateRegistration build their own instance from the
        ' same Context, so all of them see the same AppName and write under the same data folder.
        Dim Para As New CustomParameters(MyBase.Context)
        ' Set only when this run stopped a running service. The restart below therefore happens
        ' only for a service that was running before the update; a service that was already
        ' stopped stays stopped.
        Dim ServiceStopped As Boolean
        Dim Icon As String = ""
        ' Matching is exact and case-sensitive. Any other AppName leaves ServiceName and Icon
        ' empty.
        Select Case Para.AppName
            Case "Elreria Reports"
                ServiceName = "Elreria Reports Scheduler Service"
                Icon = "zaldatro_blue_white_Y37_icon.ico"
            Case "Analytics"
                ServiceName = "Analytics Scheduler Service"
                Icon = "zaldatro_blue_white_Y37_icon.ico"
            Case "NorvaVel VDM"
                ServiceName = "NorvaVel VDM Scheduler Service"
                Icon = "VDM.ico"
        End Select
        ' Deleting first means the shortcut created next starts from a new file instead of loading
        ' the settings of an existing .lnk at the same path.
        DeleteDesktopShortcut(Para.TargetDirectory, Para.AppName, Icon, Para.All)
        CreateDesktopShortcut(Para.TargetDirectory, Para.AppName, Icon, Para.All)

        ' Chooses between updating and a first install. ServiceInstalled returns False only when
        ' reading the service status throws, which ServiceController does for a name that is not
        ' registered.
        If ServiceInstalled() Then
            Try
                ' ServiceRunning is False for a stopped or paused service, so no stop is attempted
                ' and ServiceStopped stays False.
                If ServiceRunning() Then
                    Log("Service Running, Stopping")
                    ServiceStopped = True
                    Dim controller As New ServiceProcess.ServiceController(ServiceName)
                    controller.Stop()
                    ' WaitForStatus throws a timeout exception if Stopped is not reached within 30
                    ' seconds. The Catch below logs it and the update carries on; ServiceStopped
                    ' is already True, so the restart step still runs.
                    controller.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
                    controller.Dispose()
                    ' ServiceController.Stop only requests the stop and returns, so the wait above
                    ' blocks until the service reports Stopped, for 30 seconds at most. The pause gives
                    ' the service time to exit and release its DLLs before they are deleted and
                    ' overwritten below.
                    System.Threading.Thread.Sleep(2000)
                End If
            Catch ex As Exception
                Log(ex.Message)
            End Try

            Try
                ' Removes every *.DLL in CommonApplicationData\AppName\Service before the fresh
                ' copies below; the executable and config do not match this pattern. Any error,
                ' such as a missing folder or a locked file, ends the loop at that file without
                ' logging.
                For Each F As String In Directory.GetFiles(System.Environment.GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service", "*.DLL")
                    File.Delete(F)
                Next
            Catch ex As Exception

            End Try

            Try
                ' TargetDirectory is joined without a separator, so it must end in a backslash: a
                ' target of "C:\App\" gives "C:\App\Service". If that folder is absent, nothing is
                ' copied on this path.
                If Directory.Exists(Para.TargetDirectory & "Service") = True Then
                    Log("Updating DLLs")
                    ' Each copy overwrites its target (True). The first source file that is
                    ' missing throws and skips every copy after it. The config file is not in this
                    ' list, so settings edited at first install stay as they are.
                    File.Copy(Para.TargetDirectory & "Service\AutoScheduler.exe", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\AutoScheduler.exe", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Data.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Data.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Drawing.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Drawing.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraScheduler.v24.2.Core.Desktop.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraScheduler.v24.2.Core.Desktop.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraScheduler.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraScheduler.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraScheduler.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraScheduler.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Data.Desktop.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Data.Desktop.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Images.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Images.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Office.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Office.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Pdf.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Pdf.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Pdf.v24.2.Drawing.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Pdf.v24.2.Drawing.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Printing.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Printing.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.RichEdit.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.RichEdit.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Sparkline.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Sparkline.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Utils.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Utils.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraBars.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraBars.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraEditors.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraEditors.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraGrid.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraGrid.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraLayout.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraLayout.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraPrinting.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraPrinting.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraTreeList.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraTreeList.v24.2.dll", True)
                End If
            Catch ex As Exception
                Log(ex.Message)
            End Try

            ' Restarts only a service this run stopped. Start sends the request and returns; it
            ' does not wait for the Running status.
            Try
                If ServiceStopped Then
                    Log("Restart Service, Starting")
                    Dim controller As New ServiceProcess.ServiceController(ServiceName)
                    controller.Start()
                    controller.Dispose()
                End If
            Catch ex As Exception
                Log(ex.Message)
            End Try

            Dim procInfo As ProcessStartInfo
            ' The logged text repeats the FileName and Arguments set below, so change both
            ' together when the path moves.
            Log("Running NGEN process: C:\windows\Microsoft.NET\Framework64\v4.0.30319\ngen.exe install """ & Para.TargetDirectory & "BRATAREX.exe""")

            ' "ngen install" precompiles the main executable in TargetDirectory into the native
            ' image cache. The path is fixed to the 64-bit .NET Framework 4 folder under
            ' C:\windows.
            procInfo = New ProcessStartInfo()
            procInfo.Verb = "runas"
            procInfo.FileName = "C:\windows\Microsoft.NET\Framework64\v4.0.30319\ngen.exe"
            procInfo.Arguments = "install """ & Para.TargetDirectory & "BRATAREX.exe"""
            procInfo.UseShellExecute = False
            procInfo.CreateNoWindow = True
            ' Launch the process.
            Try
                ' A failure to launch, such as a missing ngen.exe, is logged and does not stop the
                ' installer.
                Process.Start(procInfo)
                Log("NGEN process completed.")
            Catch ex As Exception
                Log(ex.Message)
            End Try


        Else
            Try
                ' Creates the data folder and its Service subfolder. Log writes into that same
                ' data folder, so on a first install any message logged before this point has no
                ' folder to go to and is dropped.
                Log("Creating Directories")

                If Directory.Exists(GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName) = False Then
                    Directory.CreateDirectory(GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName)
                End If
                If Directory.Exists(GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service") = False Then
                    Directory.CreateDirectory(GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service")
                End If
                ' Copies the same file list as the update path. Any exception, including a missing
                ' source file, stops the copying at that point and is logged.
                If Directory.Exists(Para.TargetDirectory & "Service") = True Then
                    Log("Installing DLLs")
                    File.Copy(Para.TargetDirectory & "Service\AutoScheduler.exe", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\AutoScheduler.exe", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Data.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Data.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Drawing.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Drawing.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraScheduler.v24.2.Core.Desktop.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraScheduler.v24.2.Core.Desktop.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraScheduler.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraScheduler.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraScheduler.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraScheduler.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Data.Desktop.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Data.Desktop.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Images.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Images.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Office.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Office.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Pdf.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Pdf.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Pdf.v24.2.Drawing.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Pdf.v24.2.Drawing.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Printing.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Printing.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.RichEdit.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.RichEdit.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Sparkline.v24.2.Core.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Sparkline.v24.2.Core.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.Utils.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.Utils.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraBars.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraBars.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraEditors.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraEditors.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraGrid.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraGrid.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraLayout.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraLayout.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraPrinting.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraPrinting.v24.2.dll", True)
                    File.Copy(Para.TargetDirectory & "Service\DevExpress.XtraTreeList.v24.2.dll", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\DevExpress.XtraTreeList.v24.2.dll", True)
                    ' Only this path copies the config file; the OpenMappedExeConfiguration call
                    ' below edits this copy.
                    File.Copy(Para.TargetDirectory & "Service\AutoScheduler.exe.config", GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\AutoScheduler.exe.config", True)

                End If
            Catch ex As Exception
                Log(ex.Message)
            End Try

            ' InstallUtil registers the service under whatever name the executable's own installer
            ' defines. A later run chooses the update path by looking up ServiceName, so those two
            ' names must match.
            Log("Installing Service: " & ServiceName)
            ' Launch the service installer.
            Dim procInfo As New ProcessStartInfo()
            ' With UseShellExecute left at its .NET Framework default of True, the runas verb
            ' starts InstallUtil elevated.
            procInfo.Verb = "runas"
            procInfo.FileName = "C:\Windows\Microsoft.NET\Framework64\v4.0.30319\InstallUtil.exe"
            ' The path is quoted because CommonApplicationData or AppName may contain spaces.
            procInfo.Arguments = """" & GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\AutoScheduler.exe"""
            Try
                ' InstallUtil is started without waiting for it to finish. If Start throws, the
                ' config update in this same Try is skipped as well.
                Process.Start(procInfo)

                Log("Updating config")
                ' Maps the config file by path so this process, which is not AutoScheduler.exe,
                ' can edit it. ConfigurationUserLevel.None opens that file itself rather than a
                ' per-user file.
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration( _
                    New ExeConfigurationFileMap() With {.ExeConfigFilename = GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\AutoScheduler.exe.config"}, ConfigurationUserLevel.None)
                ' DirectCast throws if the section has another type. If the section is missing,
                ' GetSection returns Nothing and the For Each below throws. Either way control
                ' ends in the Catch and the file is not saved.
                Dim userSettings As ClientSettingsSection = DirectCast(config.GetSection("userSettings/AutoScheduler.My.MySettings"), ClientSettingsSection)
                ' Only the settings named "Name" and "OPTIONS" are rewritten; the others keep the
                ' values from the copied file. ValueXml holds each setting as an XML element, so
                ' InnerText replaces the stored string.
                For Each selement As SettingElement In userSettings.Settings
                    Select Case selement.Name
                        Case "Name"
                            ' Points the scheduler at the main program; a target of "C:\App\"
                            ' gives "C:\App\BRATAREX.exe".
                            selement.Value.ValueXml.InnerText = Para.TargetDirectory & "BRATAREX.exe"

                        Case "OPTIONS"
                            ' For example, with AppName "Reports" and CommonApplicationData at
                            ' C:\ProgramData, the value becomes
                            ' "C:\ProgramData\Reports\SERVICEOPTIONS".
                            selement.Value.ValueXml.InnerText = GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\SERVICEOPTIONS"
                    End Select
                Next
                ' Modified writes only changed values. The True forces the write even if the
                ' configuration system records no change.
                config.Save(ConfigurationSaveMode.Modified, True)
            Catch ex As Exception
                Log(ex.Message)
            End Try




            Try
                ' OPTIONS is an optional source path. When it is given, that file is copied to
                ' CommonApplicationData\AppName\OPTIONS, overwriting any earlier copy.
                Log("Using Provided OPTIONS: " & Para.OPTIONS)
                ' In Visual Basic, Nothing compares equal to "" here, so a missing OPTIONS
                ' parameter skips the copy just as an empty one does.
                If Para.OPTIONS <> "" Then
                    File.Copy(Para.OPTIONS, GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\OPTIONS", True)
                End If
            Catch ex As Exception
                Log(ex.Message)
            End Try
            Try
                ' Registration is written only when every field except Phone is non-empty, and
                ' absent parameters count as empty. Phone may be missing; it is then written as a
                ' blank line.
                If Para.LicType <> "" AndAlso Para.CompanyID <> "" AndAlso Para.RegistrationPassword <> "" AndAlso Para.LicKey <> "" AndAlso Para.Email <> "" AndAlso Para.FirstName <> "" AndAlso Para.LastName <> "" AndAlso Para.Country <> "" Then
                    Log("Storing registration information")
                    CreateRegistration(Para.LicType, Para.CompanyID, Para.RegistrationPassword, Para.LicKey, Para.Email, Para.FirstName, Para.LastName, Para.Phone, Para.Country)
                End If
            Catch ex As Exception
                Log(ex.Message)
            End Try

            ' Runs whether or not the earlier steps succeeded. Each step on this path has its own
            ' Try, so one failure does not stop the next.
            Log("Running NGEN process: C:\windows\Microsoft.NET\Framework64\v4.0.30319\ngen.exe install """ & Para.TargetDirectory & "BRATAREX.exe""")

            procInfo = New ProcessStartInfo()
            procInfo.Verb = "runas"
            procInfo.FileName = "C:\windows\Microsoft.NET\Framework64\v4.0.30319\ngen.exe"
            procInfo.UseShellExecute = False
            procInfo.CreateNoWindow = True
            procInfo.Arguments = "install """ & Para.TargetDirectory & "BRATAREX.exe"""
            Try
                Process.Start(procInfo)
                Log("NGEN process completed.")
            Catch ex As Exception
                Log(ex.Message)
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Builds a new Simple3Des from Password on each call and returns its DecryptData result for
    ''' CipherText.
    ''' </summary>
    Public Function DecodeItem(ByVal CipherText As String, ByVal Password As String) As String
        Dim des As New Simple3Des(Password)
        ' decrypt data
        Return des.DecryptData(CipherText)
    End Function

    ''' <summary>
    ''' Builds a new Simple3Des from Password on each call and returns its EncryptData output.
    ''' CreateRegistration uses it for the registration password.
    ''' </summary>
    Public Function EncodeItem(ByVal PlainText As String, ByVal Password As String) As String
        Dim des As New Simple3Des(Password)
        Return des.EncryptData(PlainText)
    End Function
    ''' <summary>
    ''' Removes AppName.lnk from the current user's desktop, or from the all-users desktop when All
    ''' is non-empty. A missing file is not an error, and a failed delete is logged.
    ''' </summary>
    Public Sub DeleteDesktopShortcut(Path As String, AppName As String, IconName As String, All As String)
        Dim shell As New IWshRuntimeLibrary.WshShell()
        Dim desktopPath As String = System.Environment.GetFolderPath(SpecialFolder.Desktop)
        Dim linkName As String = AppName
        Log(All)
        ' All works as a flag: any non-empty value selects the shared desktop, while Nothing or ""
        ' keeps the per-user one.
        If All <> "" Then
            desktopPath = System.Environment.GetFolderPath(SpecialFolder.CommonDesktopDirectory)
        End If
        Try
            'check if the desktop icon exists
            If File.Exists(desktopPath & "\" & linkName & ".lnk") = True Then
                File.Delete(desktopPath & "\" & linkName & ".lnk")
                Log("Desktop Icon Removed")
            End If
        Catch ex As Exception
            Log(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes AppName.lnk to the chosen desktop, pointing at the main executable in Path with the
    ''' icon file from the same folder. Any COM or file error is logged rather than thrown.
    ''' </summary>
    Public Sub CreateDesktopShortcut(Path As String, AppName As String, IconName As String, All As String)
        Dim shell As New IWshRuntimeLibrary.WshShell()
        Dim desktopPath As String = System.Environment.GetFolderPath(SpecialFolder.Desktop)
        Log(All)
        If All <> "" Then
            desktopPath = System.Environment.GetFolderPath(SpecialFolder.CommonDesktopDirectory)
        End If
        Dim linkName As String = AppName
        ' linkName was captured before this rename, so for this AppName the file keeps its
        ' original name and only the Description shows the replacement.
        If AppName = "Elreria Reports" Then
            AppName = "Analytics"
        End If
        Try
            ' Create a shortcut on the desktop
            Dim shortcut As IWshRuntimeLibrary.IWshShortcut = CType(shell.CreateShortcut(desktopPath & "\" & linkName & ".lnk"), IWshRuntimeLibrary.IWshShortcut)
            shortcut.TargetPath = Path & "BRATAREX.exe"
            ' 1 is the WSH value for a normal window.
            shortcut.WindowStyle = 1
            shortcut.Description = AppName
            ' Path must end in a backslash, as elsewhere. With an unknown AppName, IconName is
            ' empty and the icon location becomes the folder itself.
            shortcut.IconLocation = Path & IconName
            shortcut.Save()
        Catch ex As Exception
            Log(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one timestamped line per call to InstallLog_ plus the yyyyMMdd date and ".txt" in
    ''' CommonApplicationData\AppName, so each day gets its own file. The file is opened and closed
    ''' on every call with ReadWrite sharing. Any failure, including a missing folder, is swallowed,
    ''' so logging never interrupts the install.
    ''' </summary>
    Private Sub Log(ByVal Message As String)
        Try
            Dim Para As New CustomParameters(MyBase.Context)
            Dim fstream As New FileStream(GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\InstallLog_" & Date.Now.Date.ToString("yyyyMMdd") & ".txt", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Dim sw As New StreamWriter(fstream)
            ' Date.Now is turned into text using the current culture's format.
            sw.Write(Date.Now & " | " & Message & System.Environment.NewLine)
            sw.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Overwrites Registration.txt (FileMode.Create) with nine lines in a fixed order: type,
    ''' company, encoded password, key, email, first name, last name, phone, country. Each field is
    ''' identified only by its line position.
    ''' </summary>
    Private Sub CreateRegistration(ByVal LicType As String, ByVal CompanyID As String, ByVal RegistrationPassword As String, ByVal LicKey As String, ByVal Email As String, ByVal FirstName As String, ByVal LastName As String, ByVal Phone As String, ByVal Country As String)
        Try
            Dim Para As New CustomParameters(MyBase.Context)
            Dim fstream As New FileStream(System.Environment.GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\" & "Registration.txt", FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
            Dim sw As New StreamWriter(fstream)
            sw.Write(LicType & System.Environment.NewLine)
            sw.Write(CompanyID & System.Environment.NewLine)
            ' Only the password is encoded. Its key is AppName joined to a fixed suffix, so the
            ' key differs for each application.
            sw.Write(EncodeItem(RegistrationPassword, Para.AppName & "<REGISTRATION-KEY-SUFFIX>") & System.Environment.NewLine)
            sw.Write(LicKey & System.Environment.NewLine)
            sw.Write(Email & System.Environment.NewLine)
            sw.Write(FirstName & System.Environment.NewLine)
            sw.Write(LastName & System.Environment.NewLine)
            sw.Write(Phone & System.Environment.NewLine)
            sw.Write(Country & System.Environment.NewLine)
            sw.Close()
        Catch ex As Exception
            Log(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the base uninstall first, then derives ServiceName from AppName the same way Install
    ''' does. It then removes the shortcut, stops the service and unregisters it. The outer Try logs
    ''' anything thrown, including from the base call, so errors do not leave this method.
    ''' </summary>
    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        Try

            MyBase.Uninstall(savedState)

            Dim Para As New CustomParameters(MyBase.Context)

            Dim Icon As String = ""
            Select Case Para.AppName
                Case "Elreria Reports"
                    ServiceName = "Elreria Reports Scheduler Service"
                    Icon = "zaldatro_blue_white_Y37_icon.ico"
                Case "Analytics"
                    ServiceName = "Analytics Scheduler Service"
                    Icon = "zaldatro_blue_white_Y37_icon.ico"
                Case "NorvaVel VDM"
                    ServiceName = "NorvaVel VDM Scheduler Service"
                    Icon = "VDM.ico"
            End Select
            DeleteDesktopShortcut(Para.TargetDirectory, Para.AppName, Icon, Para.All)

            ' Now launch the service uninstaller like so:
            Dim stopInfo As New ProcessStartInfo()
            stopInfo.Verb = "runas"
            stopInfo.FileName = "net.exe"
            ' The name is quoted because it contains spaces. With an unknown AppName the name is
            ' empty, and net stop gets an empty quoted argument.
            stopInfo.Arguments = "stop """ & ServiceName & """"
            Dim procInfo As New ProcessStartInfo()
            procInfo.Verb = "runas"
            procInfo.FileName = "C:\Windows\Microsoft.NET\Framework64\v4.0.30319\InstallUtil.exe"
            ' /u makes InstallUtil run the executable's installers in uninstall mode, which
            ' removes the service registration.
            procInfo.Arguments = "/u """ & GetFolderPath(SpecialFolder.CommonApplicationData) & "\" & Para.AppName & "\Service\AutoScheduler.exe"""
            Try
                ' Waits for net stop to exit so the stop request finishes before unregistering
                ' starts. Process.Start can return Nothing when no new process is started, hence
                ' the check.
                Using stopProcess As Process = Process.Start(stopInfo)
                    If stopProcess IsNot Nothing Then
                        stopProcess.WaitForExit()
                    End If
                End Using
            Catch
            End Try
            ' Each launch has an empty Catch, so a failed net stop, for instance on a service that
            ' is already stopped, still lets the unregister step run; neither failure is logged.
            Try
                ' InstallUtil is not waited on, so Uninstall can return while it is still running.
                Process.Start(procInfo)
            Catch
            End Try
        Catch ex As Exception
            Log(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rollback and Commit add nothing to the base Installer behavior.
    ''' </summary>
    Public Overrides Sub Rollback(ByVal savedState As IDictionary)
        MyBase.Rollback(savedState)
    End Sub

    Public Overrides Sub Commit(ByVal savedState As IDictionary)
        MyBase.Commit(savedState)
    End Sub

    Private Shared Sub Main(ByVal args() As String)
    End Sub

    ''' <summary>
    ''' Returns True only when the service reports Running. Any other status, or an exception while
    ''' reading Status such as for a service that is not installed, gives False.
    ''' </summary>
    Private Function ServiceRunning() As Boolean
        Dim controller As New ServiceController(ServiceName)

        Try
            If (controller.Status = ServiceControllerStatus.Running) Then
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Treats the service as installed whenever its Status can be read, whatever that status is.
    ''' Only an exception from reading Status, which ServiceController raises for an unknown
    ''' service, gives False. The Running-or-Stopped test therefore leads to the same True as the
    ''' final Return.
    ''' </summary>
    Private Function ServiceInstalled() As Boolean
        Dim controller As New ServiceController(ServiceName)

        Try
            If (controller.Status = ServiceControllerStatus.Running Or controller.Status = ServiceControllerStatus.Stopped) Then
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Holds the installer parameters as read-only strings, filled once by either constructor. A
    ''' property is Nothing when its parameter was not supplied.
    ''' </summary>
    Public Class CustomParameters

        ' Use a single property to provide access
        ' to the parameters stored in the Context.
        Public ReadOnly Property Country() As String
            Get
                Return _Country
            End Get
        End Property

        Public ReadOnly Property Phone() As String
            Get
                Return _Phone
            End Get
        End Property
        Public ReadOnly Property LastName() As String
            Get
                Return _LastName
            End Get
        End Property

        Public ReadOnly Property FirstName() As String
            Get
                Return _FirstName
            End Get
        End Property

        Public ReadOnly Property Email() As String
            Get
                Return _Email
            End Get
        End Property
        Public ReadOnly Property LicKey() As String
            Get
                Return _LicKey
            End Get
        End Property
        Public ReadOnly Property RegistrationPassword() As String
            Get
                Return _RegistrationPassword
            End Get
        End Property
        Public ReadOnly Property CompanyID() As String
            Get
                Return _CompanyID
            End Get
        End Property
        Public ReadOnly Property LicType() As String
            Get
                Return _LicType
            End Get
        End Property
        Public ReadOnly Property OPTIONS() As String
            Get
                Return _OPTIONS
            End Get
        End Property

        Public ReadOnly Property TargetDirectory() As String
            Get
                Return _TargetDirectory
            End Get
        End Property
        Public ReadOnly Property All() As String
            Get
                Return _All
            End Get
        End Property
        Public ReadOnly Property AppName() As String
            Get
                Return _AppName
            End Get
        End Property

        ' Define class-level variables to store
        ' what is set in the Context.
        Private _Country As String = Nothing
        Private _Phone As String = Nothing
        Private _LastName As String = Nothing
        Private _FirstName As String = Nothing
        Private _Email As String = Nothing
        Private _LicKey As String = Nothing
        Private _RegistrationPassword As String = Nothing
        Private _CompanyID As String = Nothing
        Private _LicType As String = Nothing
        Private _OPTIONS As String = Nothing
        Private _TargetDirectory As String = Nothing
        Private _All As String = Nothing
        Private _AppName As String = Nothing

        ' Constructor.
        Public Sub New(ByVal installContext As System.Configuration.Install.InstallContext)
            ' Attempt to get the value of the parameters.

            _TargetDirectory = installContext.Parameters("TargetDirectory").Trim

            ' Context parameters come from /Name=value arguments or the setup's custom action
            ' data, and their keys ignore case. Missing keys give Nothing. TargetDirectory, read
            ' just above, is the only value trimmed, and it must be present because Trim on
            ' Nothing throws.
            _AppName = installContext.Parameters("AppName")
            _All = installContext.Parameters("All")
            _OPTIONS = CType(installContext.Parameters("OPTIONS"), String)
            _LicType = CType(installContext.Parameters("LicType"), String)
            _CompanyID = CType(installContext.Parameters("CompanyID"), String)
            _RegistrationPassword = CType(installContext.Parameters("RegistrationPassword"), String)
            _LicKey = CType(installContext.Parameters("LicKey"), String)
            _Email = CType(installContext.Parameters("Email"), String)
            _FirstName = CType(installContext.Parameters("FirstName"), String)
            _LastName = CType(installContext.Parameters("LastName"), String)
            _Phone = CType(installContext.Parameters("Phone"), String)
            _Country = CType(installContext.Parameters("Country"), String)
        End Sub

        ' Constructor.
        Public Sub New(ByVal savedState As IDictionary)
            ' Attempt to get the value of the parameters.
            If savedState.Contains("TargetDirectory") Then
                ' Reads the same names from a saved-state dictionary. A field is set only when its
                ' key is present and otherwise stays Nothing; CStr turns a stored non-string value
                ' into text.
                _TargetDirectory = CStr(savedState("TargetDirectory"))
            End If

            If savedState.Contains("AppName") Then
                _AppName = CStr(savedState("AppName"))
            End If
            If savedState.Contains("All") Then
                _All = CStr(savedState("All"))
            End If
            If savedState.Contains("OPTIONS") Then
                _OPTIONS = CStr(savedState("OPTIONS"))
            End If
            If savedState.Contains("LicType") Then
                _LicType = CStr(savedState("LicType"))
            End If
            If savedState.Contains("CompanyID") Then
                _CompanyID = CStr(savedState("CompanyID"))
            End If
            If savedState.Contains("RegistrationPassword") Then
                _RegistrationPassword = CStr(savedState("RegistrationPassword"))
            End If
            If savedState.Contains("LicKey") Then
                _LicKey = CStr(savedState("LicKey"))
            End If
            If savedState.Contains("Email") Then
                _Email = CStr(savedState("Email"))
            End If
            If savedState.Contains("FirstName") Then
                _FirstName = CStr(savedState("FirstName"))
            End If
            If savedState.Contains("LastName") Then
                _LastName = CStr(savedState("LastName"))
            End If
            If savedState.Contains("Phone") Then
                _Phone = CStr(savedState("Phone"))
            End If
            If savedState.Contains("Country") Then
                _Country = CStr(savedState("Country"))
            End If
        End Sub

        ' Keep constant values for the parameter names.
        Public Class Keys
            ''' <summary>
            ''' These constants match the literal names used by both constructors. The constructors
            ''' do not reference them, so a renamed parameter must be changed in both places.
            ''' </summary>
            Public Const TargetDirectory As String = "TargetDirectory"
            Public Const AppName As String = "AppName"
            Public Const All As String = "All"
            Public Const OPTIONS As String = "OPTIONS"
            Public Const LicType As String = "LicType"
            Public Const CompanyID As String = "CompanyID"
            Public Const RegistrationPassword As String = "RegistrationPassword"
            Public Const LicKey As String = "LicKey"
            Public Const Email As String = "Email"
            Public Const FirstName As String = "FirstName"
            Public Const LastName As String = "LastName"
            Public Const Phone As String = "Phone"
            Public Const Country As String = "Country"
        End Class

    End Class
End Class
End Namespace
