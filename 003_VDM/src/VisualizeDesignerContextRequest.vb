' Holds the data passed between the remote planner and the local runtime, plus a service that
' merges a planner's request for more context into the current capability selection. Expand
' normalizes the current selection through the default catalog and copies it. It then adds the
' requested ids with case-insensitive de-duplication, switches on any requested include flags and
' normalizes again. Comparing the result with the starting selection gives MadeProgress. Comparing
' it with the catalog's complete selection gives IsComplete.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.Json
Imports Microsoft.Extensions.AI

''' <summary>
''' Models the API-style contract between Bridgit and the remote Visualize
''' designer agent before the local runtime executes the requested plan.
''' </summary>
Public NotInheritable Class VisualizeDesignerContextRequest
    Public Property SummaryOnly As Boolean
    Public Property CapabilityIds As New List(Of String)()
    Public Property IncludeFullDashboardXml As Boolean
    Public Property IncludeNativeCommands As Boolean
End Class

''' <summary>
''' Fields returned by the internal designer caller assistant.
''' </summary>
Public NotInheritable Class VisualizeDesignerCapabilitySelection

    Public Property capabilityIds As New List(Of String)()
    ''' <summary>
    ''' Nullable flags are read as False by Expand when unset.
    ''' </summary>
    Public Property includeFullDashboardXml As Boolean?
    Public Property includeNativeCommands As Boolean?
    Public Property includeKnowledgeExamples As Boolean?
    Public Property rationale As String = ""

End Class

''' <summary>
''' Runtime expansion result for the internal caller-and-remote assistant loop.
''' </summary>
Public NotInheritable Class VisualizeDesignerContextExpansionResult

    Public Property Selection As VisualizeDesignerCapabilitySelection
    ''' <summary>
    ''' True when the id set or any include flag differs from the starting selection.
    ''' </summary>
    Public Property MadeProgress As Boolean
    ''' <summary>
    ''' True only when the ids match the catalog's complete set and all three include flags are on.
    ''' </summary>
    Public Property IsComplete As Boolean

End Class

''' <summary>
''' Converts remote planner context requests into a broader runtime capability
''' selection.
''' </summary>
Public NotInheritable Class VisualizeDesignerContextExpansionService

    Public Shared Function Expand(
            current As VisualizeDesignerCapabilitySelection,
            request As VisualizeDesignerAssistantContract) _
            As VisualizeDesignerContextExpansionResult
        Dim catalog = VisualizeDesignerCapabilityCatalog.Default
        ' A null current selection becomes an empty one, so expansion can start from nothing.
        Dim normalizedCurrent = catalog.NormalizeSelection(
            If(current, New VisualizeDesignerCapabilitySelection()))
        ' The ids are copied into a new list so that later additions leave normalizedCurrent
        ' intact for the progress comparison. The rationale falls back to a fixed text when the
        ' request or its reason is null.
        Dim expanded = New VisualizeDesignerCapabilitySelection() With {
            .capabilityIds = normalizedCurrent.capabilityIds.ToList(),
            .includeFullDashboardXml = normalizedCurrent.includeFullDashboardXml.GetValueOrDefault(),
            .includeNativeCommands = normalizedCurrent.includeNativeCommands.GetValueOrDefault(),
            .includeKnowledgeExamples = normalizedCurrent.includeKnowledgeExamples.GetValueOrDefault(),
            .rationale = If(request?.standDownReason,
                            "Local planner requested additional context.")
        }

        ' A null request or id list adds nothing.
        For Each capabilityId In If(request?.requestedCapabilityIds,
                                     New List(Of String)())
            ' If "Charts" is already selected, a request for "charts" is skipped.
            If Not expanded.capabilityIds.Contains(capabilityId, StringComparer.OrdinalIgnoreCase) Then
                expanded.capabilityIds.Add(capabilityId)
            End If
        Next
        ' A null request yields no value, which If treats as False. These flags can only be
        ' switched on here, never off.
        If request?.requestFullDashboardXml Then
            expanded.includeFullDashboardXml = True
        End If
        If request?.requestNativeCommands Then
            expanded.includeNativeCommands = True
        End If
        If request?.requestKnowledgeExamples Then
            expanded.includeKnowledgeExamples = True
        End If
        ' The selection is normalized again so that it is compared with the normalized input on
        ' equal terms.
        expanded = catalog.NormalizeSelection(expanded)

        ' Sets ignore order and letter case, so {a, b} and {B, A} count as the same.
        Dim originalIds = New HashSet(Of String)(
            normalizedCurrent.capabilityIds,
            StringComparer.OrdinalIgnoreCase)
        Dim expandedIds = New HashSet(Of String)(
            expanded.capabilityIds,
            StringComparer.OrdinalIgnoreCase)
        ' If the current selection is {a} and the request asks for "A" with no flags, the sets and
        ' flags match, so no progress is reported.
        Dim madeProgress = Not originalIds.SetEquals(expandedIds) OrElse
            normalizedCurrent.includeFullDashboardXml.GetValueOrDefault() <>
                expanded.includeFullDashboardXml.GetValueOrDefault() OrElse
            normalizedCurrent.includeNativeCommands.GetValueOrDefault() <>
                expanded.includeNativeCommands.GetValueOrDefault() OrElse
            normalizedCurrent.includeKnowledgeExamples.GetValueOrDefault() <>
                expanded.includeKnowledgeExamples.GetValueOrDefault()

        Dim complete = catalog.CreateCompleteSelection()
        Dim completeIds = New HashSet(Of String)(
            complete.capabilityIds,
            StringComparer.OrdinalIgnoreCase)
        ' All four conditions must hold. Every id being present with any flag off still counts as
        ' incomplete.
        Dim isComplete = completeIds.SetEquals(expandedIds) AndAlso
            expanded.includeFullDashboardXml.GetValueOrDefault() AndAlso
            expanded.includeNativeCommands.GetValueOrDefault() AndAlso
            expanded.includeKnowledgeExamples.GetValueOrDefault()

        Return New VisualizeDesignerContextExpansionResult() With {
            .Selection = expanded,
            .MadeProgress = madeProgress,
            .IsComplete = isComplete
        }
    End Function

End Class
