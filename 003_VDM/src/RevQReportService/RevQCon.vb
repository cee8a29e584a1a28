' The client a "RevQ SaaS" connection keeps as its DConnection.Connection: the RevQ web service proxy pointed at the
' server the connection names, answering in RevQWebServiceResponse.
Namespace RevQReportService

    Public Class RevQCon
        Private ReadOnly service As New PELLANIA.RevQService.RevQWebService()

        Public Sub ChangeUrl(server As String)
            service.Url = server
        End Sub

        Public Function TestCredentials(userName As String, password As String, organizationName As String) As RevQWebServiceResponse
            Return New RevQWebServiceResponse(service.TestCredentials(userName, password, organizationName))
        End Function

        Public Function GetReportsDataService(userName As String, password As String, organizationName As String, query As String) As RevQWebServiceResponse
            service.WebServiceUserProfileValue = New PELLANIA.RevQService.WebServiceUserProfile With {.Username = userName, .Password = password, .OrganizationName = organizationName}
            Return New RevQWebServiceResponse(service.GetReportsDataService(userName, password, organizationName, query))
        End Function
    End Class

    Public Class RevQWebServiceResponse
        ' Same values as the service's StatusCode: 0 is success.
        Public Enum StatusEnum
            OK = 0
            Fail = 1
            Warning = 2
        End Enum

        Public ReadOnly Property Status As StatusEnum
        Public ReadOnly Property Message As String
        Public ReadOnly Property Dataset As DataSet

        Friend Sub New(response As PELLANIA.RevQService.WebServiceResponse)
            Status = CType(response.Status, StatusEnum)
            Message = response.Message
            Dataset = response.Dataset
        End Sub
    End Class

End Namespace
