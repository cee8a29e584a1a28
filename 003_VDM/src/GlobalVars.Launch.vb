Partial Module GlobalVars

    ''' <summary>The PELLANIA-named files read the settings under this name; they are the same settings as VDMSettings.</summary>
    Friend ReadOnly Property PELLANIASettings As Settings
        Get
            Return VDMSettings
        End Get
    End Property

    ''' <summary>The licence web service's client that the registration form calls.</summary>
    Friend NextApp As New Global.VDM.VDMLicensingService.VDMLicensingService()

    ''' <summary>Log lines carry the id of the process that wrote them.</summary>
    Public Sub SetProcessID()
        ProcessID = Process.GetCurrentProcess().Id
    End Sub

    ''' <summary>Start-up after the options are read: the licence is read and checked, and its state decides what the main window offers.</summary>
    Public Sub LaunchInitialize()
        ReadLicenseFile()
    End Sub

    ' The legacy licence file's lines are encrypted with the maker's key, which this build doesn't
    ' have: no line can be read, so a legacy licence file is never taken as valid.
    Private Function Decrypt(line As String) As String
        Throw New Security.Cryptography.CryptographicException("The legacy licence file can't be decrypted.")
    End Function

End Module
