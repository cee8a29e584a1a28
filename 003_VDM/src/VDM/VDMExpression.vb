' Describes a named expression with its data type and whether it applies to summary or detail
' output, and gives it value equality. Equals compares all five properties, with Option Compare
' Text making the string parts case-insensitive. GetHashCode therefore hashes strings with
' matching culture options, so items that are Equal share a hash.
Option Compare Text

Namespace VDM
Public Class VDMExpression
    Public Property DataType As String
    Public Property Expression As String
    Public Property Name As String
    Public Property SummaryExpression As Boolean
    Public Property DetailExpression As Boolean
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim Item As VDMExpression = TryCast(obj, VDMExpression)
        If Item Is Nothing Then Return False
        Return DetailExpression = Item.DetailExpression And SummaryExpression = Item.SummaryExpression And Name = Item.Name And Expression = Item.Expression And DataType = Item.DataType
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return DetailExpression.GetHashCode() Xor SummaryExpression.GetHashCode() Xor TextHash(Name) Xor TextHash(Expression) Xor TextHash(DataType)
    End Function
    Private Shared Function TextHash(value As String) As Integer
        ' Nothing is mapped to "", matching Equals, where Nothing and "" compare equal.
        Return Globalization.CultureInfo.CurrentCulture.CompareInfo.GetHashCode(If(value, ""), Globalization.CompareOptions.IgnoreCase Or Globalization.CompareOptions.IgnoreKanaType Or Globalization.CompareOptions.IgnoreWidth)
    End Function
End Class
End Namespace
