' Borrowed by dx2 (owner dx1) until dx1's versions land: stands in for DevExpress Utils FormatInfo, AppearanceObject and DefaultBoolean.
Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum

    Public Enum FormatType
        None
        Numeric
        DateTime
        Custom
    End Enum

    Public Enum HorzAlignment
        [Default]
        Near
        Center
        Far
    End Enum

    Public Enum VertAlignment
        [Default]
        Top
        Center
        Bottom
    End Enum

    ' A format kind and string; GetDisplayText applies the string to a value ("C2" or "{0:C2}").
    Public Class FormatInfo
        Public Property FormatType As FormatType
        Public Property FormatString As String = ""

        Public Function GetDisplayText(value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            If String.IsNullOrEmpty(FormatString) OrElse FormatType = FormatType.None Then Return Convert.ToString(value)
            Try
                If FormatString.Contains("{0") Then Return String.Format(FormatString, value)
                Return String.Format("{0:" & FormatString & "}", value)
            Catch ex As FormatException
                Return Convert.ToString(value)
            End Try
        End Function
    End Class

    Public Class TextOptions
        Public Property HAlignment As HorzAlignment
        Public Property VAlignment As VertAlignment
        Public Property WordWrap As WordWrap
        Public Property Trimming As Trimming
    End Class

    Public Enum WordWrap
        [Default]
        NoWrap
        Wrap
    End Enum

    Public Enum Trimming
        [Default]
        None
        Character
        Word
        EllipsisCharacter
        EllipsisWord
        EllipsisPath
    End Enum

    Public Class AppearanceOptions
        Public Property UseFont As Boolean
        Public Property UseBackColor As Boolean
        Public Property UseForeColor As Boolean
        Public Property UseTextOptions As Boolean
        Public Property UseBorderColor As Boolean
        Public Property UseImage As Boolean
    End Class

    Public Class AppearanceObject
        Public Property Font As Font = Control.DefaultFont
        Public Property ForeColor As Color = Color.Empty
        Public Property BackColor As Color = Color.Empty
        Public Property BackColor2 As Color = Color.Empty
        Public Property BorderColor As Color = Color.Empty
        Public Property FontSizeDelta As Integer
        Public Property FontStyleDelta As FontStyle
        Public ReadOnly Property TextOptions As New TextOptions()
        Public ReadOnly Property Options As New AppearanceOptions()
    End Class

End Namespace
