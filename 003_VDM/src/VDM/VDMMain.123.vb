' Handles edits in the global settings property grid. When the event-log row changes, it picks an
' event source name from the product name. If that source is not yet registered, it registers it
' only when the user is an administrator; otherwise it warns and turns off event-log writing. For
' each folder row, it appends the resource-1729 suffix when the entered value lacks it. It then
' saves the settings. Option Compare Text makes every `=` and `Select Case` string test here
' case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraReports
Imports NAudio
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraScheduler


Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Each row-name test is a separate If rather than ElseIf, so every test is evaluated on each
    ''' edit and only the matching block acts.
    ''' </summary>
    Private Sub PropertyGridGlobalSettings_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridGlobalSettings.CellValueChanged
        '' change event log name
        If e.Row.Name = StringResources.GetString(398175) Then
            ' z becomes the event source name and is also inserted twice into each warning message
            ' below.
            Dim z As String = ""
            ' Under Option Compare Text the product name matches these cases regardless of letter
            ' case. The second case returns the same resource it matches, so the source name is
            ' that product text itself.
            Select Case Application.ProductName
                Case StringResources.GetString(1333)
                    z = StringResources.GetString(104122)
                Case StringResources.GetString(1408)
                    z = StringResources.GetString(1408)
                Case Else
                    z = StringResources.GetString(104153)
            End Select
            ' The outer Try also covers exceptions from the identity lookup and from SourceExists,
            ' not only from creation.
            Try
                Dim WI As Security.Principal.WindowsIdentity = Security.Principal.WindowsIdentity.GetCurrent()
                Dim WP As New Security.Principal.WindowsPrincipal(WI)
                ' Registering an event source needs administrative rights on Windows, so creation
                ' is attempted only when this is True.
                Dim as1 As Boolean = WP.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
                ' z2 is the log name the new source is registered under.
                Dim z2 As String = StringResources.GetString(104865)
                ' Nothing happens when the source already exists, and WriteLogsToEvents is left as
                ' the user set it.
                If Diagnostics.EventLog.SourceExists(z) = False Then
                    If as1 = True Then
                        Try
                            ' The source is bound to log z2 through the creation data.
                            Dim objEventSourceCreationData As New EventSourceCreationData(z, z2)
                            System.Diagnostics.EventLog.CreateEventSource(objEventSourceCreationData)
                        Catch ex As Exception
                            ' If creation fails even with admin rights, the user is warned and
                            ' event-log writing is switched off.
                            Dim dr As DialogResult = XtraMessageBox.Show(StringResources.GetString(398216) & z & StringResources.GetString(398275) & z & StringResources.GetString(398372))
                            App.Settings.WriteLogsToEvents = False
                        End Try
                    Else
                        ' A non-administrator gets the same warning and the same switch-off,
                        ' without any creation attempt.
                        Dim dr As DialogResult = XtraMessageBox.Show(StringResources.GetString(398216) & z & StringResources.GetString(398275) & z & StringResources.GetString(398372))
                        App.Settings.WriteLogsToEvents = False
                    End If
                End If
            Catch ex As Exception
                ' This path is reached when the identity or existence check itself throws.
                XtraMessageBox.Show(StringResources.GetString(398216) & z & StringResources.GetString(398275) & z & StringResources.GetString(398372))
                App.Settings.WriteLogsToEvents = False
            End Try
        End If
        '' check user edit to see if folder locations have a \ at the end
        If e.Row.Name = StringResources.GetString(398591) Then
            ' EndsWith is a method call, so Option Compare Text does not apply and the suffix test
            ' is case-sensitive. When the value already ends with the suffix, nothing is assigned
            ' here.
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                ' `&` converts the Object value to text before joining. For example, a value X
                ' with no suffix is stored as X followed by the resource-1729 suffix.
                App.Settings.DefaultViewDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        ' This block and the folder blocks after it repeat the same pattern, each writing a
        ' different Raw directory property.
        If e.Row.Name = StringResources.GetString(398638) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.DefaultDashboardDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(398701) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.DefaultFormulasDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(398762) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.DefaultFormatDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(398819) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.AutoSchedulerDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(398876) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.LinkingDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(398921) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.ListsDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(398962) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.ProfilesDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(399009) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.LogsDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(399048) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.MapsDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(399087) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.UpdatesDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(399132) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.TemplatesDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(399181) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.CommandTablesDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(399232) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.InsightsDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        If e.Row.Name = StringResources.GetString(399279) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.InsightsLayoutDirectoryRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        ' The calendar location follows the same suffix rule even though its name does not say
        ' directory.
        If e.Row.Name = StringResources.GetString(399338) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                App.Settings.CalendarLocationRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        ' Unlike the other rows, this one writes to App.ServiceSettings instead of App.Settings.
        If e.Row.Name = StringResources.GetString(399383) Then
            If Not e.Value.ToString().EndsWith(StringResources.GetString(1729)) Then
                ' The value goes into the Raw property, and the suffix is added only when missing.
                App.ServiceSettings.ServiceCalendarlocationRaw = e.Value & StringResources.GetString(1729)
            End If
        End If
        ' Saving runs after any edit that gets this far, including rows not tested above. It also
        ' persists a WriteLogsToEvents value that was turned off earlier in this handler.
        SettingsStore.SaveSettings()
    End Sub


End Class
End Namespace
