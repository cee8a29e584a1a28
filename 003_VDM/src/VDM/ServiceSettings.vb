Option Compare Text

Imports System.Configuration

Namespace VDM
Public Class ServiceSettings
    Private _OPTIONSLocation As String

    Public OPTIONSLocation As String
    Public Property OPTIONSLocationRaw() As String
        Get
            Return _OPTIONSLocation
        End Get
        Set(ByVal value As String)
            ' Expansion happens once here, so OPTIONSLocation is a snapshot; later environment
            ' variable changes are not seen until the raw value is set again.
            OPTIONSLocation = Environment.ExpandEnvironmentVariables(value)
            _OPTIONSLocation = value
        End Set
    End Property


    Private m_ServiceConfig As System.Configuration.Configuration

    Public Sub Load(ByVal FileName As String)
        ' A missing file, or one without the settings section, leaves the fields unchanged, with no error.
        If System.IO.File.Exists(FileName) Then
            Dim fileMap As ExeConfigurationFileMap = New ExeConfigurationFileMap()
            fileMap.ExeConfigFilename = FileName
            m_ServiceConfig = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)


            ' Load Service settings
            Dim ServiceSection As ClientSettingsSection = m_ServiceConfig.GetSection("VDM.My.MySettings")
            If ServiceSection Is Nothing Then Return

            ' For each Setting, Load the value, and set the VB field associated with it
            For Each Setting As SettingElement In ServiceSection.Settings
                Select Case Setting.Name
                    Case "OPTIONSLocation"
                        OPTIONSLocationRaw = Setting.Value.ValueXml.InnerText
                End Select
            Next
        End If
    End Sub

    Public Sub Save(ByVal FileName As String)
        Dim fileMap As ExeConfigurationFileMap = New ExeConfigurationFileMap()
        fileMap.ExeConfigFilename = FileName
        ' Reopens the file instead of reusing the loaded configuration, so Save can target another
        ' file; only settings already in the section are written, and a file without the section is left as it is.
        m_ServiceConfig = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)


        ' Load Service settings
        Dim ServiceSection As ClientSettingsSection = m_ServiceConfig.GetSection("VDM.My.MySettings")
        If ServiceSection Is Nothing Then Return

        ' For each Setting, store the value of the VB field associated with it
        For Each Setting As SettingElement In ServiceSection.Settings
            Dim section As String = ""
            Select Case Setting.Name
                Case "OPTIONSLocation"
                    Setting.Value.ValueXml.InnerText = _OPTIONSLocation
            End Select
        Next


        ' Modified writes only changed values, and True forces a save even when nothing is marked
        ' as changed.
        m_ServiceConfig.Save(ConfigurationSaveMode.Modified, True)
    End Sub

    Public Property Config() As System.Configuration.Configuration
        Get
            Return m_ServiceConfig
        End Get
        Set(ByVal Value As System.Configuration.Configuration)
            m_ServiceConfig = Value
        End Set
    End Property
End Class
End Namespace
