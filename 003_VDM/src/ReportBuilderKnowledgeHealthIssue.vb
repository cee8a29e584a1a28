Partial Public NotInheritable Class ReportBuilderKnowledgeHealthIssue

    ''' <summary>The name the knowledge tools read CanApply under.</summary>
    Public ReadOnly Property IsActionable As Boolean
        Get
            Return CanApply
        End Get
    End Property

    ''' <summary>The name the knowledge tools read ActionKind under (quarantine, restore, ...).</summary>
    Public ReadOnly Property ReviewAction As String
        Get
            Return ActionKind
        End Get
    End Property

    ''' <summary>The table pair of a join-rule issue; empty for every other area.</summary>
    Public Property FromTable As String = ""
    Public Property ToTable As String = ""

End Class
