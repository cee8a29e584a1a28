' Stands in for DevExpress Spreadsheet (and Spreadsheet.Export): a cell range and the data-table exporter's conversion-error arguments.
Namespace DevExpress.Spreadsheet
    Public Class CellRange
        Public Sub New(row As Integer, column As Integer)
            Me.TopRowIndex = row
            Me.LeftColumnIndex = column
        End Sub
        Public ReadOnly Property TopRowIndex As Integer
        Public ReadOnly Property LeftColumnIndex As Integer

        ''' <summary>The A1 reference of the range's first cell, e.g. "C5".</summary>
        Public Function GetReferenceA1() As String
            Dim col = LeftColumnIndex + 1, letters = ""
            While col > 0
                Dim m = (col - 1) Mod 26
                letters = ChrW(AscW("A"c) + m) & letters
                col = (col - 1) \ 26
            End While
            Return letters & (TopRowIndex + 1).ToString()
        End Function
    End Class
End Namespace

Namespace DevExpress.Spreadsheet.Export
    Public Enum DataTableExporterAction
        [Continue]
        SkipRow
        [Stop]
    End Enum

    Public Class CellValueConversionErrorEventArgs
        Inherits EventArgs
        Public Sub New(cell As DevExpress.Spreadsheet.CellRange)
            Me.Cell = cell
        End Sub
        Public ReadOnly Property Cell As DevExpress.Spreadsheet.CellRange
        Public Property DataTableValue As Object
        Public Property Action As DataTableExporterAction
    End Class
End Namespace
