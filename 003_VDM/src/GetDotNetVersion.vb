' Reads the Release value under the .NET Framework v4 Full setup key in the 32-bit registry view
' and reports whether it reaches a minimum, storing the value in GlobalVars.DotNETVersion and
' logging the outcome.
Imports Microsoft.Win32

Public Class GetDotNetVersion

    '.NET 4.5 and newer
    Public Shared Function Main() As Boolean

        Return Get45PlusFromRegistry()

    End Function

    ''' <summary>
    ''' Returns False when the key or its Release value is missing; otherwise the value, converted
    ''' with CInt, goes to the threshold check.
    ''' </summary>
    Private Shared Function Get45PlusFromRegistry() As Boolean
        Const subkey As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\"

        'Detect using registry
        Using ndpKey As RegistryKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(subkey) 'Detect both x64 and Win32
            If Not ndpKey Is Nothing AndAlso ndpKey.GetValue("Release") IsNot Nothing Then
                Return CheckFor45PlusVersion(CInt(ndpKey.GetValue("Release")))
            Else
                Return False
            End If
        End Using

    End Function

    Private Shared Function CheckFor45PlusVersion(ByVal releaseKey As Integer) As Boolean

        ' Both branches store the release number, and only the result and the log text differ; for
        ' example, 394254 passes and 394253 fails.
        If releaseKey >= 394254 Then
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", ".NET v" & releaseKey, False, "", "Info", 20012, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            GlobalVars.DotNETVersion = CStr(releaseKey)
            Return True
        Else
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", ".NET Version is not 4.6.1 or higher.  Please install .NET 4.6.1 or higher.", False, "", "Info", 20024, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            GlobalVars.DotNETVersion = CStr(releaseKey)
            Return False
        End If

    End Function
End Class
