' Auto-property container describing one parameter: its name, value, type, default, value list,
' dynamic query and prompt flags. It runs no logic, so every rule about these fields lives in the
' code that fills and reads them.
Namespace VDM
Public Class WRCompletedParameters

#Region "Properties"

    Public Property Name() As String

    Public Property Value() As String

    Public Property QueryValue() As String

    Public Property Type() As String

    Public Property CrystalReportName() As String

    Public Property Dynamic As Boolean

    Public Property DefaultValue() As String

    ''' <summary>
    ''' Starts as Nothing, as does INTempList, so a list must be assigned before items are added.
    ''' </summary>
    Public Property ValueList() As System.Collections.Generic.List(Of ParameterValue)

    Public Property DynamicQuery() As String

    Public Property DataType() As String

    Public Property ObjectIdentifier() As String

    Public Property Description() As String

    ''' <summary>
    ''' PromptPage and Order default to 0, and each Boolean here defaults to False until set.
    ''' </summary>
    Public Property PromptPage() As Int32

    Public Property Order() As Int32

    Public Property VariableFilter As Boolean

    Public Property Enabled() As Boolean

    Public Property EnabledByParameter() As Boolean

    Public Property ByParameter() As String

    Public Property ParameterValue() As String

    Public Property PreviousVariableItem() As String

    Public Property AllowSuppressSQL() As Boolean

    Public Property SuppressValue() As String

    Public Property SQLStatement As String

    Public Property Required() As Boolean

    Public Property DialogType() As String

    Public Property AllowValueEdit() As Boolean

    Public Property INTempList As List(Of String)
#End Region

End Class
End Namespace
