' Plain data types describe the work contexts a chat can act in, and a snapshot serializes them to
' JSON through Describe. Describe writes one object per context, always with the fixed keys and
' with optional keys only when their values are set. It also adds a pending_save block when a
' request is waiting on a save. The decision type holds the chosen context id, a clarification, a
' view file name and a view parameter context id.
Imports System.Text.Json.Nodes

Friend NotInheritable Class BridgitWorkContext
    Friend Property Id As String
    Friend Property Kind As BridgitChatType
    Friend Property Label As String
    Friend Property IsCurrent As Boolean
    Friend Property RequiresOpen As Boolean
    Friend Property RequiresSave As Boolean
    ''' <summary>
    ''' Null means unknown, and Describe then leaves has_query out instead of writing false.
    ''' </summary>
    Friend Property HasQuery As Boolean?
    Friend Property SourceQueryContextId As String
    Friend Property SupportsViewParameters As Boolean
End Class

Friend NotInheritable Class BridgitWorkContextSnapshot
    Friend Property SourceChatId As String
    Friend Property RequestId As String
    ''' <summary>
    ''' Starts as an empty list, so Describe returns an empty contexts array without setup.
    ''' </summary>
    Friend Property Contexts As New List(Of BridgitWorkContext)()
    Friend Property IsCurrent As Func(Of Boolean)
    Friend Property PendingOriginalRequest As String
    Friend Property PendingContextId As String
    Friend Property RequestedViewFileName As String
    Friend Property FollowActiveVoice As Boolean

    ''' <summary>
    ''' For example, one current FRViewer context with HasQuery Nothing yields is_current true, its
    ''' viewer purpose text and no has_query key.
    ''' </summary>
    Friend Function Describe() As JsonObject
        Dim contexts As New JsonArray()
        For Each ctx As BridgitWorkContext In Me.Contexts
            ' The requires_view_file_name key is filled from RequiresSave.
            Dim item As New JsonObject From {
                {"context_id", ctx.Id},
                {"capability", ctx.Kind.ToString()},
                {"label", ctx.Label},
                {"is_current", ctx.IsCurrent},
                {"purpose", DescribePurpose(ctx.Kind)},
                {"requires_open", ctx.RequiresOpen},
                {"requires_view_file_name", ctx.RequiresSave}}
            If ctx.HasQuery.HasValue Then item("has_query") = ctx.HasQuery.Value
            ' Written only when True; false is expressed by the key's absence.
            If ctx.SupportsViewParameters Then item("supports_view_parameters") = True
            If Not String.IsNullOrWhiteSpace(ctx.SourceQueryContextId) Then item("source_query_context_id") = ctx.SourceQueryContextId
            contexts.Add(item)
        Next
        ' contains_database_values is always the literal False.
        Dim result As New JsonObject From {{"contexts", contexts}, {"contains_database_values", False}}
        ' The trigger is a non-blank PendingOriginalRequest; PendingContextId is written as is,
        ' even when empty.
        If Not String.IsNullOrWhiteSpace(Me.PendingOriginalRequest) Then
            result("pending_save") = New JsonObject From {
                {"context_id", Me.PendingContextId},
                {"original_request", Me.PendingOriginalRequest}}
        End If
        Return result
    End Function

    ''' <summary>
    ''' Any kind not named below, including future ones, gets the general-conversation text.
    ''' </summary>
    Private Shared Function DescribePurpose(kind As BridgitChatType) As String
        Select Case kind
            Case BridgitChatType.ReportBuilder : Return "Native VDM query and schema work using the existing Query Builder."
            Case BridgitChatType.FRViewer : Return "Interpret the open Finished Report. This viewer does not create or edit its native layout."
            Case BridgitChatType.VizViewer : Return "Interpret the open Visualize dashboard. This viewer does not create or edit its native layout."
            Case BridgitChatType.FRDesigner : Return "Create or edit native VDM Finished Report layouts, embedded charts, grouping, calculations and formatting in the existing Designer."
            Case BridgitChatType.VizDesigner : Return "Create or edit native VDM Visualize dashboards, charts, categories, measures, filters and formatting in the existing Designer."
            Case Else : Return "General conversation and explanations. Cannot build, install or edit native VDM queries, Finished Reports or Visualize dashboards."
        End Select
    End Function
End Class

Friend NotInheritable Class BridgitWorkContextDecision
    Friend Property SelectedContextId As String
    Friend Property Clarification As String
    Friend Property ViewFileName As String
    Friend Property ViewParameterContextId As String
End Class
