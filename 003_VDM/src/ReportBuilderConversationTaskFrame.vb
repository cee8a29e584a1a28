' Plain data holders with no logic. One records a conversation task's state as strings and lists,
' another identifies a numbered saved example, and a third groups numbered candidate example
' references under a label. Every string defaults to empty and every list to a new empty list, so
' a fresh instance needs no null checks before use.
Imports System.Collections.Generic

Public Class ReportBuilderConversationTaskFrame
    Public Property ActiveObjective As String = ""
    Public Property CurrentMode As String = ""
    Public Property PendingStateId As String = ""
    ''' <summary>
    ''' Each instance starts with its own empty list, so appending to a new frame never touches
    ''' another frame's mappings.
    ''' </summary>
    Public Property AcceptedSchemaMappings As List(Of ReportBuilderResolvedSchemaMapping) = New List(Of ReportBuilderResolvedSchemaMapping)()
    Public Property TaskSummary As String = ""
    Public Property LastStateAction As String = ""
    Public Property LastTransitionReason As String = ""
    Public Property LastIntent As String = ""
    Public Property LastQueryAction As String = ""
    Public Property LastEffectiveUserRequest As String = ""
    Public Property CurrentSqlVersion As String = ""
    Public Property Constraints As List(Of String) = New List(Of String)()
    Public Property UnresolvedAsks As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Unlike the CreatedAtUtc properties below, this stays Nothing until assigned, so code reading
    ''' it must check HasValue first.
    ''' </summary>
    Public Property UpdatedAtUtc As DateTime?
End Class

Public Class ReportBuilderSavedExampleReference
    Public Property Number As Integer
    Public Property SourceKind As String = ""
    Public Property Id As String = ""
    Public Property Name As String = ""
    Public Property DisplayTitle As String = ""
    ''' <summary>
    ''' Stamped with the UTC time at construction; the public setter lets a caller replace it
    ''' afterwards.
    ''' </summary>
    Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
End Class

Public Class ReportBuilderSavedExampleCategoryReference
    Public Property Number As Integer
    Public Property Label As String = ""
    Public Property NormalizedLabel As String = ""
    ''' <summary>
    ''' Each category starts with its own empty candidate list; a category with no candidates still
    ''' yields a usable, empty list.
    ''' </summary>
    Public Property CandidateReferences As List(Of ReportBuilderSavedExampleReference) = New List(Of ReportBuilderSavedExampleReference)()
    Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
End Class
