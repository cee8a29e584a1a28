' A view of views' merge of its views' results by their group keys (ProcessViewOfViews.ProcessVoVDataSet), as the
' grid of the view of views shows it.
Public Class ViewOfViewsMergeTests
    Implements IDisposable

    Public Sub New()
        GlobalVars.VDMSettings = New Settings()
        GlobalVars.AppConnections = New ApplicationConnections()
        GlobalVars.RunInfo = New CurrentInfo()
        GlobalVars.RunInfo.VoV = New ViewInfo()
        GlobalVars.dsVoV = New DataSet()
        Dim unused = ViewRunTests.DefaultMain().Handle
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GlobalVars.dsVoV = New DataSet()
        GlobalVars.AppConnections = New ApplicationConnections()
        GlobalVars.RunInfo = New CurrentInfo()
    End Sub

    Private Shared Function Result(keys As Integer, ParamArray tables As DataTable()) As DataTable
        GlobalVars.RunInfo.VoV.VoVGroupLevel = keys
        For Each t In tables
            GlobalVars.dsVoV.Tables.Add(t)
        Next
        ProcessVoVDataSet()
        Return GlobalVars.AppConnections.BindingTableFiltered
    End Function

    ' Region 1 with quarter 23 and region 12 with quarter 3 are two groups: each keeps its own sales.
    <Fact>
    Public Sub TwoGroupKeysWhosePartsJoinToTheSameTextStayApart()
        Dim budget As New DataTable("budget")
        budget.Columns.Add("region", GetType(Integer)) : budget.Columns.Add("quarter", GetType(Integer)) : budget.Columns.Add("budget", GetType(Integer))
        budget.Rows.Add(1, 23, 10) : budget.Rows.Add(12, 3, 20)
        Dim sales As New DataTable("sales")
        sales.Columns.Add("region", GetType(Integer)) : sales.Columns.Add("quarter", GetType(Integer)) : sales.Columns.Add("sales", GetType(Integer))
        sales.Rows.Add(1, 23, 100) : sales.Rows.Add(12, 3, 200)

        Dim merged = Result(2, budget, sales)

        Assert.Equal({"1/23/10/100", "12/3/20/200"},
                     merged.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("/", r.ItemArray)))
    End Sub

    ' A view whose group column is empty on one row still merges: that row stays, and the others get the second view's values.
    <Fact>
    Public Sub AGroupKeyThatIsEmptyOnOneRowStillMerges()
        Dim budget As New DataTable("budget")
        budget.Columns.Add("region", GetType(Integer)) : budget.Columns.Add("budget", GetType(Integer))
        budget.Rows.Add(DBNull.Value, 5) : budget.Rows.Add(1, 10) : budget.Rows.Add(2, 20)
        Dim sales As New DataTable("sales")
        sales.Columns.Add("region", GetType(Integer)) : sales.Columns.Add("sales", GetType(Integer))
        sales.Rows.Add(1, 100) : sales.Rows.Add(2, 200)

        Dim merged = Result(1, budget, sales)

        Assert.Equal({"/5/", "1/10/100", "2/20/200"},
                     merged.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("/", r.ItemArray)))
    End Sub
End Class
