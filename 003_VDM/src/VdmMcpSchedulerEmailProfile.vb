''' <summary>
''' Holds one email profile's name, transport, sender address and default recipients, plus a flag
''' saying whether metadata was available.
''' </summary>
Friend NotInheritable Class VdmMcpSchedulerEmailProfile
    Public Property Name As String
    Public Property Transport As String
    Public Property FromAddress As String
    Public Property DefaultRecipients As String
    Public Property MetadataAvailable As Boolean
End Class
