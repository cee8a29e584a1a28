''' <summary>
''' Carries one render job's outcome between two processes as JSON: the worker writes it to
''' result.json and the caller deserializes it. The lists start empty, so an error-only result still
''' serializes with empty collections.
''' </summary>
Friend NotInheritable Class VdmMcpVisualizeRenderResult
    Inherits System.Object

    Public Property Success As Boolean
    Public Property ErrorMessage As String
    Public Property DashboardXml As String
    Public Property Evidence As String
    Public Property Images As System.Collections.Generic.List(Of Byte()) = New System.Collections.Generic.List(Of Byte())()
    Public Property NativeDataEvidence As System.Collections.Generic.List(Of VdmMcpVisualizeItemEvidence) = New System.Collections.Generic.List(Of VdmMcpVisualizeItemEvidence)()
    Public Property XmlDiagnostics As System.Collections.Generic.List(Of VdmMcpVisualizeXmlDiagnostic) = New System.Collections.Generic.List(Of VdmMcpVisualizeXmlDiagnostic)()
End Class
