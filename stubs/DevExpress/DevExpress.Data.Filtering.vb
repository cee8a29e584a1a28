' Stands in for DevExpress Data.Filtering: criteria parsed from filter strings and handed back as given.
Namespace DevExpress.Data.Filtering

    Public Class CriteriaOperator
        Friend Text As String = ""

        Public Shared Function Parse(criteria As String, ParamArray parameters As Object()) As CriteriaOperator
            If String.IsNullOrWhiteSpace(criteria) Then Return Nothing
            Return New CriteriaOperator() With {.Text = criteria}
        End Function

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

End Namespace
