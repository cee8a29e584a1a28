' Stands in for DevExpress Data: the sort, unbound-column and summary kinds the grids use.
Namespace DevExpress.Data

    Public Enum ColumnSortOrder
        None
        Ascending
        Descending
    End Enum

    Public Enum UnboundColumnType
        Bound
        [Integer]
        [Decimal]
        [DateTime]
        [String]
        [Boolean]
        [Object]
    End Enum

    Public Enum SummaryItemType
        Sum
        Min
        Max
        Count
        Average
        Custom
        None
    End Enum

    ' The grid's data controller: evaluates expressions on the rows of its view, by row handle.
    Public Class BaseGridController
        Private ReadOnly _getRow As Func(Of Integer, Object)

        Public Sub New(getRow As Func(Of Integer, Object))
            _getRow = getRow
        End Sub

        Public Function CreateExpressionEvaluator(criteria As DevExpress.Data.Filtering.CriteriaOperator, caseSensitive As Boolean, ByRef exception As Exception) As DevExpress.Data.Filtering.Helpers.ExpressionEvaluator
            Dim ev As New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(Nothing, criteria, caseSensitive)
            ev.RowResolver = Function(o) If(TypeOf o Is Integer, _getRow(CInt(o)), o)
            exception = Nothing
            Return ev
        End Function

        Public Function GetRow(rowHandle As Integer) As Object
            Return _getRow(rowHandle)
        End Function
    End Class

End Namespace
