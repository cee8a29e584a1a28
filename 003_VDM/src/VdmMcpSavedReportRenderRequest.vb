' Data class holding the inputs for rendering a saved report: raw layout bytes, mode, script and
' page options, and two parameter maps with values kept as raw JSON elements.
Imports System.Text.Json

Friend NotInheritable Class VdmMcpSavedReportRenderRequest

    Public Property Layout As Byte()

    Public Property Mode As String

    Public Property AllowScripts As Boolean

    Public Property PagesOnly As Boolean

    Public Property Pages As Integer()

    Public Property ViewParameterValues As Dictionary(Of String, JsonElement)

    Public Property ReportParameterValues As Dictionary(Of String, JsonElement)

End Class
