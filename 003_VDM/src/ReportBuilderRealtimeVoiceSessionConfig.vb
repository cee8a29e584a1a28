''' <summary>
''' Holds the settings for one realtime voice session as plain settable properties, with every
''' string starting empty and greeting suppression off.
''' </summary>
Friend NotInheritable Class ReportBuilderRealtimeVoiceSessionConfig
    Public Property ClientSecret As String = ""
    Public Property ChatId As String = ""
    Public Property Model As String = ""
    Public Property Voice As String = ""
    Public Property CallsUrl As String = ""
    Public Property Instructions As String = ""
    Public Property InitialResponseInstructions As String = ""
    Public Property SuppressInitialGreeting As Boolean
End Class
