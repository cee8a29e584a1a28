' Stands in for DevExpress DevExpress.XtraEditors.Mask: mask settings are kept and read back.
Namespace DevExpress.XtraEditors.Mask

    Public Enum MaskType
        None
        DateTime
        DateTimeAdvancingCaret
        Numeric
        RegEx
        Regular
        Simple
        Custom
        TimeSpan
    End Enum

    Public Enum AutoCompleteType
        [Default]
        None
        Strong
        Optimistic
    End Enum

    Public Class MaskProperties
        Public Property EditMask As String = ""
        Public Property MaskType As MaskType
        Public Property UseMaskAsDisplayFormat As Boolean
        Public Property PlaceHolder As Char = "_"c
        Public Property ShowPlaceHolders As Boolean = True
        Public Property SaveLiteral As Boolean = True
        Public Property IgnoreMaskBlank As Boolean = True
        Public Property BeepOnError As Boolean
        Public Property AutoComplete As AutoCompleteType
    End Class

    Public Class MaskSettings
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Property MaskManagerType As Type
        Public Property UseMaskAsDisplayFormat As Boolean
        Public Property MaskExpression As String
            Get
                Return Convert.ToString([Get]("mask"))
            End Get
            Set(value As String)
                [Set]("mask", value)
            End Set
        End Property
        Public Sub [Set](key As String, value As Object)
            _values(key) = value
        End Sub
        Public Function [Get](key As String) As Object
            Dim v As Object = Nothing
            Return If(_values.TryGetValue(key, v), v, Nothing)
        End Function
    End Class

End Namespace
