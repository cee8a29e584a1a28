' Stands in for the licence server's client: there is no licence server here, so every request is refused.
Imports MelteTix.Models

''' <summary>
''' Client of the licence service. Each call gets the answer a refusing server gives: nothing is
''' registered, no licence is issued or changed, and no licence file is sent.
''' </summary>
Public Class Licensing

    Private Const Refused As String = "The licence server refused the request."

    Private Shared Function Refusal() As RegistrationResponse
        Return New RegistrationResponse With {.Success = False, .Message = Refused}
    End Function

    Public Function ReadLicense() As String
        Throw New System.Net.WebException(Refused)
    End Function

    Public Function IsRegistered(id As String) As RegistrationResponse
        Return Refusal()
    End Function

    Public Function ConvertLicense(request As LICConversion) As Boolean
        Return False
    End Function

    Public Function GetDistributorInfo(id As String) As DistributorInfo
        Return Nothing
    End Function

    ' The usage record (VDMUsage) is never read: the refusing server takes none.
    Public Sub SendUsage(usage As Object)
        Throw New System.Net.WebException(Refused)
    End Sub

    Public Sub CustomLog(message As VDMCustomMessage)
    End Sub

    Public Function ActivateLicense() As RegistrationResponse
        Return Refusal()
    End Function

    Public Function DeactivateLicense() As RegistrationResponse
        Return Refusal()
    End Function

    Public Function GetRegistration(id As String) As Registration
        Throw New System.Net.WebException(Refused)
    End Function

    Public Function ChangeLicense(request As RegisterPost) As RegistrationResponse
        Return Refusal()
    End Function

    Public Function ViewLicenses(request As ViewLicensesResponse) As ViewLicensesResponse
        Return New ViewLicensesResponse With {.Success = False, .Message = Refused}
    End Function

End Class

''' <summary>The licence service's answer to a registration request.</summary>
Public Class RegistrationResponse
    Public Property Success As Boolean
    Public Property Message As String = String.Empty
End Class

Namespace MelteTix.Models

    ''' <summary>A registration as the licence service holds it.</summary>
    Public Class Registration
        Public Property Key As String = String.Empty
    End Class

    ''' <summary>A request to move a registration to another licence key.</summary>
    Public Class RegisterPost
        Public Property LicKey As String = String.Empty
        Public Property Pwd As String = String.Empty
        Public Property RegInfo As Registration
    End Class

    ''' <summary>One licence of the company, as listed by the licence service.</summary>
    Public Class LicenseRegistration
        Public Property ID As String = String.Empty
        Public Property Workstation As String = String.Empty
        Public Property Domain As String = String.Empty
    End Class

End Namespace
