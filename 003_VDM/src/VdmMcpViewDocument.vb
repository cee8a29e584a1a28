' Describes the MCP shape of a view (its queries, parameter definitions and bound values) and
' turns each parameter into VDM's native delimited parameter record. Multi-word parameter
' properties map to snake_case JSON names. NativeFields maps the data type and list settings onto
' a fixed 34-slot array, and NativeRecord joins that array into one string. Option Compare Text
' makes every DataType comparison ignore case, so "Date" acts like "date".
Option Compare Text

Imports System.Collections.Generic
Imports System.Text.Json.Serialization

Friend NotInheritable Class VdmMcpViewParameter
    Public Property Name As String
    <JsonPropertyName("data_type")>
    Public Property DataType As String
    Public Property Description As String = ""
    ''' <summary>
    ''' Defaults to True when JSON omits it; it ends up in slot 16 as "True" or "False".
    ''' </summary>
    Public Property Required As Boolean = True
    <JsonPropertyName("default_value")>
    Public Property DefaultValue As String
    <JsonPropertyName("is_list")>
    Public Property IsList As Boolean
    ''' <summary>
    ''' Defaults to True, so a list uses "IN" unless JSON sets this to false.
    ''' </summary>
    <JsonPropertyName("list_parentheses")>
    Public Property ListParentheses As Boolean = True
    <JsonPropertyName("list_options")>
    Public Property ListOptions As List(Of VdmMcpParameterOption)

    ''' <summary>
    ''' Slots are positional, and any slot not set here stays an empty string. Type mapping: date
    ''' and datetime become DateTime, string becomes String, integer and boolean become Integer, and
    ''' anything else, including an unset DataType, becomes Decimal.
    ''' </summary>
    Friend Function NativeFields(order As Integer) As String()
        Dim isDateParameter As Boolean =
            DataType = "date" OrElse DataType = "datetime"
        Dim nativeType As String =
            If(isDateParameter, "DateTime",
               If(DataType = "string", "String",
                  If(DataType = "integer" OrElse DataType = "boolean",
                     "Integer", "Decimal")))
        Dim fields As String() = Enumerable.Repeat("", 34).ToArray()
        fields(0) = "?" & Name & "?"
        ' The list check comes first, so a list of dates still gets an IN operator rather than the
        ' date picker.
        fields(1) =
            If(IsList,
               If(ListParentheses, "IN", "IN No Parenthesis"),
               If(isDateParameter, "Date Time Picker", "Value"))
        fields(2) = "False"
        fields(3) = If(DefaultValue, "")

        If IsList Then
            ' Each option becomes "value||description", and options are comma-joined; for example,
            ' options A/Alpha and B/Beta give "A||Alpha,B||Beta". A missing ListOptions yields an
            ' empty slot.
            fields(4) =
                String.Join(
                    ",",
                    If(ListOptions, New List(Of VdmMcpParameterOption)) _
                    .Select(Function(item) item.Value & "||" & item.Description))
        End If

        ' Runs after the plain copy above, so for booleans slot 3 becomes "1" or "0", as parsed by
        ' the shared boolean reader from the default wrapped as a JSON string.
        If DataType = "boolean" AndAlso DefaultValue IsNot Nothing Then
            fields(3) =
                If(VdmMcpParameterService.BooleanValue(
            System.Text.Json.JsonSerializer.SerializeToElement(DefaultValue),
            Name), "1", "0")
        End If

        fields(6) = nativeType
        ' Quote character for date and string values; the numeric types get none.
        fields(7) = If(isDateParameter OrElse DataType = "string", "'", "")
        fields(8) = If(Description, "")
        fields(9) = "1"
        ' Invariant culture keeps the order digits independent of the user's locale.
        fields(10) = order.ToString(Globalization.CultureInfo.InvariantCulture)
        fields(11) = "True"
        fields(12) = "False"
        fields(13) = "False"
        fields(16) = Required.ToString()
        fields(20) = If(DataType = "datetime", "Date and Time", "Date")
        fields(21) = "yyyy-MM-dd"
        fields(22) = "HH:mm:ss"

        For Each key As Integer In {24, 25, 27, 28, 29, 33}
            fields(key) = "False"
        Next

        Return fields
    End Function

    Friend Function NativeRecord(order As Integer) As String
        ' The "!!Parameter!!" prefix runs straight into slot 0, and the 34 slots are joined by 33
        ' "!!" separators; for example, a parameter named id begins "!!Parameter!!?id?!!".
        Return "!!Parameter!!" & String.Join("!!", NativeFields(order))
    End Function
End Class

Friend NotInheritable Class VdmMcpParameterOption
    Public Property Value As String
    Public Property Description As String = ""
End Class

Friend NotInheritable Class VdmMcpViewDocument
    Friend Property Queries As List(Of VdmMcpViewQuery) = New List(Of VdmMcpViewQuery)
    Friend Property Parameters As List(Of VdmMcpViewParameter) =
        New List(Of VdmMcpViewParameter)
End Class

Friend NotInheritable Class VdmMcpBoundValue
    Friend Property Name As String
    Friend Property DataType As Data.DbType
    Private _Value As Object
    Friend Property Value As Object
        Get
            Return _Value
        End Get
        Set(value As Object)
            _Value = value
        End Set
    End Property
    ''' <summary>
    ''' Holds nested bound values of the same type.
    ''' </summary>
    Friend Property Items As List(Of VdmMcpBoundValue)
    Friend Property ListParentheses As Boolean
End Class
