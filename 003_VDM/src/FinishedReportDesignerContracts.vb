''' <summary>
''' Data-only contract classes that carry a report-design exchange: the assistant contract holds a
''' design brief, requested reference ranges and a list of operations, and each operation nests
''' property pairs, table rows with cells, group fields and chart and script settings. Lowercase
''' property names set the key names when System.Text.Json serializes these classes, and the two
''' JsonIgnore members are kept out of that JSON. Every string starts as an empty string and every
''' list as an empty list unless given another default, so a missing key leaves that default in
''' place rather than null.
''' </summary>
Public Class FinishedReportDesignerAssistantContract

    Public Property responseKind As String = ""
    Public Property documentationQuery As String = ""
    Public Property answer As String = ""
    Public Property voiceCompletion As String = ""
    Public Property expectedRevision As String = ""
    Public Property stage As String = ""
    ''' <summary>
    ''' Defaults to True, so a payload that omits this key is treated as finished unless it says
    ''' otherwise; applyApprovedCheckpoint likewise stays False unless the payload sets it.
    ''' </summary>
    Public Property workflowComplete As Boolean = True
    Public Property applyApprovedCheckpoint As Boolean = False
    Public Property workflowStages As New List(Of String)()
    Public Property designBrief As New FinishedReportDesignerBrief()
    ''' <summary>
    ''' Set only by code in this assembly and never read from or written to the JSON payload.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore>
    Friend Property BaseCandidateId As String = ""
    Public Property requirements As New List(Of String)()
    Public Property assumptions As New List(Of String)()
    Public Property postconditions As New List(Of String)()
    Public Property requestedComponentNames As New List(Of String)()
    Public Property requestedExampleIds As New List(Of String)()
    ''' <summary>
    ''' Has no initializer, so it is False when the key is absent.
    ''' </summary>
    Public Property requestAllComponents As Boolean
    Public Property requestedReferenceRanges As New List(Of FinishedReportDesignerReferenceRange)()
    Public Property operations As New List(Of FinishedReportDesignerOperation)()

End Class

Public Class FinishedReportDesignerBrief

    Public Property requireStableRepeatedExports As Boolean = False
    ''' <summary>
    ''' A fresh brief already names two runtime targets; the other lists start empty.
    ''' </summary>
    Public Property runtimeTargets As New List(Of String) From {"vdm", "quanevo"}
    Public Property exportTargets As New List(Of String)()
    Public Property referenceFiles As New List(Of String)()
    Public Property calculations As New List(Of String)()
    Public Property presentation As New List(Of String)()
    Public Property requirements As New List(Of String)()

End Class

Public Class FinishedReportDesignerReferenceRange

    Public Property fileName As String = ""
    Public Property sheetName As String = ""
    Public Property range As String = ""

End Class

Public Class FinishedReportDesignerOperation

    Public Property operation As String = ""
    Public Property name As String = ""
    Public Property parentName As String = ""
    Public Property nativeType As String = ""
    Public Property dataMember As String = ""
    Public Property expression As String = ""
    ''' <summary>
    ''' Defaults to BeforePrint when the operation omits an event name, and propertyName defaults to
    ''' Text in the same way.
    ''' </summary>
    Public Property eventName As String = "BeforePrint"
    Public Property propertyName As String = "Text"
    Public Property properties As New List(Of FinishedReportDesignerProperty)()
    Public Property rows As New List(Of FinishedReportDesignerTableRow)()
    Public Property fields As New List(Of FinishedReportDesignerGroupField)()
    Public Property series As New List(Of FinishedReportDesignerChartSeries)()
    Public Property chartParameters As New List(Of FinishedReportDesignerChartParameter)()
    Public Property chartProperties As New List(Of FinishedReportDesignerProperty)()
    Public Property seriesProperties As New List(Of FinishedReportDesignerSeriesPresentation)()
    Public Property exportProperties As New List(Of FinishedReportDesignerProperty)()
    ''' <summary>
    ''' Starts as native unless the operation names another rendering mode.
    ''' </summary>
    Public Property chartRendering As String = "native"
    Public Property referenceFileName As String = ""
    ''' <summary>
    ''' Image data stays outside the JSON and can only be assigned from inside this assembly; it
    ''' starts as Nothing.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore>
    Friend Property ImageBytes As Byte()
    Public Property scriptSource As String = ""
    Public Property scriptLanguage As String = ""
    Public Property expectedScriptHash As String = ""
    Public Property scriptBindings As New List(Of FinishedReportDesignerScriptBinding)()

End Class

Public Class FinishedReportDesignerScriptBinding

    Public Property componentName As String = ""
    Public Property eventName As String = ""
    Public Property handlerName As String = ""

End Class

Public Class FinishedReportDesignerProperty

    Public Property name As String = ""
    Public Property value As String = ""

End Class

Public Class FinishedReportDesignerSeriesPresentation

    Public Property name As String = ""
    Public Property properties As New List(Of FinishedReportDesignerProperty)()

End Class

Public Class FinishedReportDesignerTableRow

    Public Property name As String = ""
    ''' <summary>
    ''' A row with no height in the payload gets 25.
    ''' </summary>
    Public Property height As Single = 25
    Public Property cells As New List(Of FinishedReportDesignerTableCell)()

End Class

Public Class FinishedReportDesignerTableCell

    Public Property name As String = ""
    Public Property text As String = ""
    Public Property expression As String = ""
    ''' <summary>
    ''' A cell with no weight in the payload gets 1.
    ''' </summary>
    Public Property weight As Double = 1
    Public Property properties As New List(Of FinishedReportDesignerProperty)()

End Class

Public Class FinishedReportDesignerGroupField

    Public Property fieldName As String = ""
    ''' <summary>
    ''' Sort order defaults to Ascending when the field entry gives none.
    ''' </summary>
    Public Property sortOrder As String = "Ascending"

End Class
