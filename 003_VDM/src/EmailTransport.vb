''' <summary>
''' Selects how email is sent: over SMTP or through Microsoft Graph.
''' </summary>
Public Enum EmailTransport
    Smtp
    MicrosoftGraph
End Enum
