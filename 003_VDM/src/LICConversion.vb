''' <summary>
''' Holds data in plain classes with auto-implemented properties and no methods, so no call order or
''' shared state is involved. Every String property starts as String.Empty, so reading one on a new
''' instance gives an empty string rather than Nothing. Integer and Boolean properties start at
''' their type defaults, 0 and False. ViewLicensesResponse pairs a success flag and message with a
''' list of license entries.
''' </summary>
Public Class LICConversion
    Public Property CompanyID As Integer
    Public Property ID As String = String.Empty
    Public Property Workstation As String = String.Empty
    Public Property Domain As String = String.Empty
    Public Property Version As String = String.Empty
    Public Property ApplicationID As String = String.Empty

End Class

Namespace MelteTix.Models

''' <summary>
''' These three classes sit in MelteTix.Models, unlike LICConversion and GetInfoRequest.
''' </summary>
Public Class VDMCustomMessage
    Public Property LogID As Integer
    Public Property LogType As String = String.Empty
    Public Property ID As String = String.Empty
    Public Property ValidCheck As String = String.Empty
    Public Property Message As String = String.Empty


End Class

Public Class ViewLicensesResponse
    Public Property ID As String = String.Empty
    Public Property ValidCheck As String = String.Empty
    Public Property Pwd As String = String.Empty
    Public Property Message As String = String.Empty
    Public Property Success As Boolean
    ''' <summary>
    ''' Unlike the strings, this list has no initializer, so it is Nothing until a caller assigns it
    ''' and must be checked before use.
    ''' </summary>
    Public Property Licenses As List(Of LicenseRegistration)
    
End Class

Public Class DistributorInfo
    Public Property Status As String = String.Empty
    Public Property ReleaseNotes As String = String.Empty
    Public Property UpdateURL As String = String.Empty
    Public Property SupportURL As String = String.Empty
    Public Property TemplateVersion As String = String.Empty
    Public Property Version As String = String.Empty
    Public Property PromoteCommunity As Boolean
    Public Property CommunitySite As String = String.Empty
    Public Property NewsSite As String = String.Empty
    Public Property PromotionMessage As String = String.Empty
End Class

End Namespace

Public Class GetInfoRequest
    ''' <summary>
    ''' Holds only an identifier, which is empty until set.
    ''' </summary>
    Public Property ID As String = String.Empty
End Class
