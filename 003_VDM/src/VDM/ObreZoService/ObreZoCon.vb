' The ObreZo web service client: an "ObreZo SaaS" connection keeps an ObreZoCon as its DConnection.Connection,
' pointed by ChangeUrl at the server the connection names.
Imports System.Web.Services.Protocols

Namespace VDM.ObreZoService

    ''' <summary>
    ''' The binding name and namespace in this attribute identify which binding of the service the
    ''' proxy speaks to, and must match what the server publishes.
    ''' </summary>
    <System.Web.Services.WebServiceBinding(Name:="ObreZo Web ServiceSoap", [Namespace]:="http://www.obrezo.com/")>
    Public Class ObreZoWebService
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' The calls are document/literal and wrapped, so the arguments travel as child elements of
        ''' one request element in the service namespace.
        ''' </summary>
        <SoapDocumentMethod("http://www.obrezo.com/TestCredentials", RequestNamespace:="http://www.obrezo.com/", ResponseNamespace:="http://www.obrezo.com/",
            Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function TestCredentials(ByVal username As String, ByVal password As String, ByVal organizationName As String) As ObreZoWebServiceResponse
            ' Invoke returns the reply values as an array, and element 0 is the method's return
            ' value. A SOAP fault from the server surfaces as a SoapException rather than a
            ' response object.
            Return CType(Me.Invoke("TestCredentials", New Object() {username, password, organizationName})(0), ObreZoWebServiceResponse)
        End Function
    End Class

    Public Class ObreZoCon
        Inherits ObreZoWebService

        ''' <summary>
        ''' This class sets no URL of its own, so ChangeUrl must run before any call to give the
        ''' proxy an endpoint.
        ''' </summary>
        Public Sub ChangeUrl(server As String)
            Me.Url = server
        End Sub
    End Class

    ''' <summary>
    ''' The XmlType name maps this class to the reply's "WebServiceResponse" element, so the
    ''' serializer can fill it.
    ''' </summary>
    <Serializable(), System.Xml.Serialization.XmlType("WebServiceResponse", [Namespace]:="http://www.obrezo.com/")>
    Public Class ObreZoWebServiceResponse
        Public Property Status As StatusCode
        Public Property Message As String
        Public Property Dataset As System.Data.DataSet
    End Class

End Namespace
