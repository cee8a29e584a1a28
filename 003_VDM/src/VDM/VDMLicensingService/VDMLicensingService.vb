' Stands in for the licence web service that NextApp calls: there is no licence server here, so every request is refused.
Namespace VDM.VDMLicensingService

    ''' <summary>
    ''' Client of the licence web service. Each call gets the answer a refusing server gives: no
    ''' registration is found, none is made or changed, and no licence is issued.
    ''' </summary>
    Public Class VDMLicensingService

        Private Const Refused As String = "The licence server refused the request."

        Public Function EchoIP() As String
            Throw New System.Net.WebException(Refused)
        End Function

        Public Function GetRegisteredInfo(companyId As String, workstation As String, domain As String, ip As String) As String
            Return "No License"
        End Function

        Public Function RegisterVDM(companyId As String, key As String, password As String, workstation As String, domain As String, version As String,
                                    firstName As String, lastName As String, email As String, license As Integer, country As String, phone As String,
                                    agencyKey As String, ip As String) As String
            Return Refused
        End Function

        Public Function UpdateUserInfo(companyId As String, workstation As String, domain As String, version As String, firstName As String,
                                       lastName As String, email As String, country As String, phone As String, ip As String) As String
            Return Refused
        End Function

        Public Function UpgradeFromExpress(companyId As String, key As String, password As String, workstation As String, domain As String, version As String,
                                           firstName As String, lastName As String, email As String, license As Integer, country As String, phone As String,
                                           upgradePassword As String, ip As String, currentCompanyId As String) As String
            Return Refused
        End Function

        Public Function CreateLicense(companyId As String, workstation As String, domain As String, version As String, ip As String) As String
            Throw New System.Net.WebException(Refused)
        End Function

        Public Function GetDistributor(companyId As String) As String
            Throw New System.Net.WebException(Refused)
        End Function

    End Class

End Namespace
