''' <summary>
''' TypeName as a call on the value, safe on Nothing: a reset checks that a result set exists
''' (is a "DataSet") before emptying it.
''' </summary>
Friend Module BetterTypeNameExtension
    <Runtime.CompilerServices.Extension>
    Friend Function BetterTypeName(value As DataSet) As String
        Return If(value Is Nothing, "Nothing", TypeName(value))
    End Function
End Module
