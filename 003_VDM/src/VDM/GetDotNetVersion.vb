' Reads the .NET Framework 4 Release number from the registry and tests it against a fixed
' minimum. Main returns what Get45PlusFromRegistry returns, and that function passes the number to
' CheckFor45PlusVersion. Only CheckFor45PlusVersion logs through ClientCheck.PrintConstructor and
' writes ClientCheck.DotNetVersion.
Imports Microsoft.Win32

Namespace VDM
Public Class GetDotNetVersion
#Region "Main program"
    Shared Function Main() As Boolean
        Return Get45PlusFromRegistry()
    End Function
#End Region
#Region "Get .NET version"
    Private Shared Function Get45PlusFromRegistry() As Boolean
        Const subkey As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\"
        ' Reads the 32-bit view of HKLM; a missing key or Release value returns False and logs
        ' nothing.
        Using ndpKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(subkey)
            If ndpKey IsNot Nothing AndAlso ndpKey.GetValue("Release") IsNot Nothing Then
                ' CInt throws if the stored value cannot be converted, so such a value raises an
                ' exception instead of returning False.
                Dim _version As Integer = CInt(ndpKey.GetValue("Release"))
                Return CheckFor45PlusVersion(_version)
            Else
                Return False
            End If
        End Using
    End Function
#End Region
#Region "Check version"
    ''' <summary>
    ''' The test is inclusive: a release of 394254 returns True, and 394253 returns False.
    ''' </summary>
    Private Shared Function CheckFor45PlusVersion(ByVal releaseKey As Integer) As Boolean
        ' Values at or above 394254 are logged with code 20012; lower ones with code 20024. Both
        ' store the number.
        If releaseKey >= 394254 Then
            ClientCheck.PrintConstructor(ClientCheck.GeneralIni, "", ".Net framework version : " & releaseKey, False, "", "", 20012, ClientCheck.Connections.ReturnConnection(ClientCheck.Connections.SelectedConnection))
            ClientCheck.DotNetVersion = CStr(releaseKey)
            Return True
        Else
            ClientCheck.PrintConstructor(ClientCheck.GeneralIni, "", ".Net framework version is below the minimum suport ", False, "", "", 20024, ClientCheck.Connections.ReturnConnection(ClientCheck.Connections.SelectedConnection))
            ' DotNetVersion is set on both branches, but it keeps any earlier value when the key
            ' or the Release value is missing.
            ClientCheck.DotNetVersion = CStr(releaseKey)
            Return False
        End If
    End Function
#End Region
End Class
End Namespace
