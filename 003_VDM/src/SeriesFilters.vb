' Holds an integer series location alongside a list of XtraCharts DataFilter objects.
Imports DevExpress.XtraCharts


Public Class SeriesFilters
    Public Property SeriesLocation As Integer
    ''' <summary>
    ''' Not initialized here, so it stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Property DataFilters As List(Of DataFilter)
End Class
