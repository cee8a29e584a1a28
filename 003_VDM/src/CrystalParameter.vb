''' <summary>
''' Plain data holders describing one report parameter: its name, type and data type, prompt text,
''' flags for multiple, range, null and optional values, a display order, and lists of default and
''' current values, each paired with a description.
''' </summary>
Public Class CrystalParameterInfo
    Public Property Name As String
    Public Property Type As String
    Public Property DataType As String
    Public Property Description As String
    Public Property PromptText As String
    Public Property ParameterValueKind As String
    Public Property DiscreteOrRangeKind As String
    Public Property AllowMultiple As Boolean
    Public Property IsRange As Boolean
    Public Property AllowNull As Boolean
    Public Property IsOptional As Boolean
    Public Property DefaultValues As List(Of CrystalParameterValueInfo)
    Public Property CurrentValues As List(Of CrystalParameterValueInfo)
    Public Property Order As Integer
End Class

Public Class CrystalParameterValueInfo
    Public Property Value As String ' Store as string
    Public Property Description As String
End Class
