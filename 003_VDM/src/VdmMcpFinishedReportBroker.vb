' Declares two property-only data classes: a request holding identifiers, JSON values and numeric
' limits, and an output pairing an untyped payload with image byte arrays.
Imports System.Text.Json

#Region "McpTypes"

Friend NotInheritable Class VdmMcpFinishedReportRequest

    Friend Property ConnectionId As String
    Friend Property ViewId As String
    Friend Property ReportId As String
    Friend Property ExpectedRevision As String
    Friend Property GuidanceRevision As String
    Friend Property ViewName As String
    Friend Property Contract As JsonElement
    Friend Property ParameterValues As Dictionary(Of String, JsonElement)
    Friend Property ComponentNames As String()
    Friend Property AllComponents As Boolean
    ''' <summary>
    ''' Auto-property initializers give MaxRows 100 and TimeoutSeconds 30 on each new instance
    ''' unless the caller assigns other values.
    ''' </summary>
    Friend Property MaxRows As Integer = 100
    Friend Property TimeoutSeconds As Integer = 30
    Friend Property ReviewNotes As String
    Friend Property UseSavedData As Boolean
    Friend Property AllowScripts As Boolean
    Friend Property InspectionId As String
    Friend Property Pages As Integer()
    Friend Property ArtifactId As String
    Friend Property OffsetBytes As Integer
    ''' <summary>
    ''' Defaults to 262144, which is 256 times 1024.
    ''' </summary>
    Friend Property MaxBytes As Integer = 262144
    Friend Property ReportParameterValues As Dictionary(Of String, JsonElement)
End Class

Friend NotInheritable Class VdmMcpFinishedReportOutput

    Friend Property Payload As Object
    ''' <summary>
    ''' Created empty with each instance, so callers can add images without a null check.
    ''' </summary>
    Friend Property Images As New List(Of Byte())

End Class
#End Region
