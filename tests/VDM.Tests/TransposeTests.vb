' Transpose Detail turns a result's rows into columns named by each row's first cell (Transpose.TransposeDatatable).
Public Class TransposeTests

    Public Sub New()
        GlobalVars.VDMSettings = New Settings()
        GlobalVars.RunInfo = New CurrentInfo()
    End Sub

    ' A row whose first cell is empty still becomes a column, and the other rows are kept.
    <Fact>
    Public Sub ARowWithAnEmptyFirstCellIsTransposedWithTheOthers()
        Dim result As New DataTable()
        result.Columns.Add("name")
        result.Columns.Add("city")
        result.Rows.Add("Ada", "Berlin")
        result.Rows.Add("", "Paris")
        Dim transpose = GetType(VDMMain).Assembly.GetType("Transpose")
        Dim transposed = CType(transpose.GetMethod("TransposeDatatable").Invoke(Nothing, {result, False}), DataTable)
        Assert.Equal({"name", "Ada", "_1"}, transposed.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal({"Berlin", "Paris"}, {CStr(transposed.Rows(0)("Ada")), CStr(transposed.Rows(0)("_1"))})
    End Sub

End Class
