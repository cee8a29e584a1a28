Imports DevExpress.XtraBars

' Ribbon items some handlers in KnowledgeEditorForm.22 are bound to (the others are wired in WireEvents), the knowledge-health splitter
' sizes, and the selected SQL connection the store operations run against.
Partial Public Class KnowledgeEditorForm
    Friend WithEvents RemoveRepairLessonButton As New BarButtonItem() With {.Caption = "Remove Repair Lesson"}
    Friend WithEvents ToggleRepairLessonActiveButton As New BarButtonItem() With {.Caption = "Enable/Disable Repair Lesson"}
    Friend WithEvents RemoveMemoryButton As New BarButtonItem() With {.Caption = "Remove Learning Candidate"}
    Friend WithEvents RemoveMemoryButtonNotes As New BarButtonItem() With {.Caption = "Remove Memory"}
    Friend WithEvents RemoveSchemaVocabularyButton As New BarButtonItem() With {.Caption = "Remove Schema Vocabulary"}
    Friend WithEvents RefreshSectionButton As New BarButtonItem() With {.Caption = "Refresh Section"}

    Private Const KnowledgeHealthSplitterMaximumLogicalWidth As Integer = 720
    Private Const KnowledgeHealthIssueMinimumLogicalWidth As Integer = 420
    Private Const KnowledgeHealthSummaryFallbackLogicalWidth As Integer = 280
    Private Const KnowledgeHealthSplitterTargetRatio As Double = 0.4

    ''' <summary>The open connection this editor's profile belongs to; Nothing when it is not loaded.</summary>
    Private ReadOnly Property _connection As ConnectionSchema
        Get
            If String.IsNullOrWhiteSpace(_connectionName) Then Return Nothing
            Return GlobalVars.AppConnections.ReturnConnection(_connectionName)
        End Get
    End Property

    ''' <summary>Who health actions run on behalf of: SendUser is the end-user id sent with AI requests.</summary>
    Private NotInheritable Class KnowledgeRequestContext
        Public Property SendUser As String = ""
    End Class

    Private ReadOnly Property Context As KnowledgeRequestContext
        Get
            Return New KnowledgeRequestContext With {.SendUser = If(GlobalVars.VDMSettings?.Bridgit_user, "")}
        End Get
    End Property
End Class
