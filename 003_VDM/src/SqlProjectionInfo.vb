Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class SqlProjectionInfo
    ''' <summary>
    ''' The column an unaliased projection is named after: the last part of a plain (optionally
    ''' dotted or bracketed) column reference, or Nothing when the expression is computed.
    ''' </summary>
    Public ReadOnly Property ColumnName As String
        Get
            Dim match = Regex.Match(If(Expression, "").Trim(), "^(?:[\[""`]?[A-Za-z_][\w$#]*[\]""`]?\.)*[\[""`]?(?<name>[A-Za-z_][\w$#]*)[\]""`]?$")
            Return If(match.Success, match.Groups("name").Value, Nothing)
        End Get
    End Property
End Class
