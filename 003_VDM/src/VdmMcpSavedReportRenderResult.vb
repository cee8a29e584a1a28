' Data class describing the outcome of a saved-report render: success and failure details,
' parameter lists, page counts, extracted text, and layout and analyzer data. All members except
' the PDF bytes and per-page images are written when serialized with System.Text.Json.
Imports System.Collections.Generic
Imports System.Text.Json
Imports System.Text.Json.Serialization

Friend NotInheritable Class VdmMcpSavedReportRenderResult

    Public Property Success As Boolean

    Public Property Phase As String

    Public Property FailureType As String

    Public Property FailureCode As String

    Public Property ScriptAuthorizationRequired As Boolean

    Public Property MissingReportParameters As New List(Of Object)

    Public Property ReportParameters As New List(Of Object)

    Public Property NativePageCount As Integer

    Public Property PdfPageCount As Integer

    Public Property SavedPdfPageRange As String

    Public Property RenderedText As String

    Public Property RenderedTextCharacters As Integer

    Public Property TextAvailable As Boolean

    Public Property TextFailureType As String

    Public Property Pages As Integer() = Array.Empty(Of Integer)()

    ''' <summary>
    ''' Starts as a JSON null element rather than a default, undefined one, so it serializes as null
    ''' until assigned.
    ''' </summary>
    Public Property LayoutGeometry As JsonElement = JsonSerializer.SerializeToElement(Of Object)(Nothing)

    Public Property Analyzer As JsonElement = JsonSerializer.SerializeToElement(Of Object)(Nothing)

    <JsonIgnore>
    Public Property Pdf As Byte()

    <JsonIgnore>
    Public Property Images As New Dictionary(Of Integer, Byte())()

End Class
