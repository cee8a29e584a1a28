' Defines the shape of the designer assistant's structured reply and the small value types it
' carries. The lower-case property names are the serialized names, so they must match the JSON.
' Strings and lists start empty, so fields missing from a payload read as empty values rather than
' Nothing.
Imports System.Text.Json.Serialization

Public Class VisualizeDesignerAssistantContract

    Public Property responseKind As String = ""
    Public Property answer As String = ""
    Public Property voiceCompletion As String = ""
    Public Property expectedRevision As String = ""
    Public Property postconditions As List(Of String) = New List(Of String)()
    Public Property operations As List(Of VisualizeDesignerOperation) = New List(Of VisualizeDesignerOperation)()
    Public Property dashboardXml As String = ""
    Public Property requestedCapabilityIds As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' The three request flags are nullable, so an absent field stays Nothing and can be told apart
    ''' from an explicit False.
    ''' </summary>
    Public Property requestFullDashboardXml As Boolean?
    Public Property requestNativeCommands As Boolean?
    Public Property requestKnowledgeExamples As Boolean?
    Public Property standDownReasonCode As String = ""
    Public Property standDownReason As String = ""
    ''' <summary>
    ''' Defaults to "design" when the payload does not set a mode.
    ''' </summary>
    Public Property interactionMode As String = "design"

    ''' <summary>
    ''' JsonIgnore keeps this internal marker out of serialized and deserialized JSON.
    ''' </summary>
    <JsonIgnore>
    Friend Property IsPreparedUndo As Boolean

End Class

''' <summary>
''' Pairs a data item id with the caption to show for that grid column.
''' </summary>
Public Class VisualizeDesignerGridColumnSetting
    Public Property dataItemId As String = ""
    Public Property caption As String = ""
End Class

Public Class VisualizeDesignerLayoutWeight
    Public Property itemName As String = ""
    ''' <summary>
    ''' A numeric weight for the item named in itemName; zero by default when omitted.
    ''' </summary>
    Public Property weight As Double
End Class

''' <summary>
''' Names a property by path and gives its new value as a string.
''' </summary>
Public Class VisualizeDesignerPropertyMutation
    Public Property propertyPath As String = ""
    Public Property value As String = ""
End Class
