''' <summary>
''' A value with a name and datatype, describing the value contained.
''' </summary>
Friend NotInheritable Class VdmMcpBoundValue

    Friend Property Name As String
    Friend Property DataType As DbType
    Friend Property Value As Object
    Friend Property Items As List(Of VdmMcpBoundValue)
    Friend Property ListParentheses As Boolean

End Class

''' <summary>
''' Holds incoming values indexed by view parameter name, with status indicators.
''' </summary>
Friend NotInheritable Class VdmMcpParameterInput

    ''' <summary>
    ''' Keys ignore case, so "Id" and "ID" name the same parameter; adding both throws an
    ''' ArgumentException.
    ''' </summary>
    Friend Property Values As New Dictionary(Of String, VdmMcpBoundValue)(StringComparer.OrdinalIgnoreCase)
    Friend Property Missing As New List(Of VdmMcpViewParameter)
    Friend Property Undefined As New List(Of String)

End Class
