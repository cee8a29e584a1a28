''' <summary>
''' Holds the result of parsing one chat message as a slash command: flags for slash, known and
''' valid, the lowercased name, its action string, arguments, a sample row count and an error
''' message. IsHelp and IsInvalid are recomputed from these flags on each read.
''' </summary>
Friend NotInheritable Class ReportBuilderSlashCommandDirective
    Public Property IsSlashCommand As Boolean
    Public Property IsKnownCommand As Boolean
    Public Property IsValid As Boolean
    Public Property CommandName As String = ""
    Public Property NormalizedAction As String = ""
    Public Property ArgumentText As String = ""
    Public Property PreviewRowCount As Integer
    Public Property ValidationMessage As String = ""

    Public ReadOnly Property IsHelp() As Boolean
        Get
            Return IsSlashCommand AndAlso IsKnownCommand AndAlso String.Equals(CommandName, "help", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsInvalid() As Boolean
        Get
            Return IsSlashCommand AndAlso Not IsValid
        End Get
    End Property

End Class
