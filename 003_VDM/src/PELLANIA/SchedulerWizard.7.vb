' Handles clicks on DevExpress bar items by inserting a string from StringTable into MemoEdit1 at
' the current caret position. Every handler follows the same steps: it fetches a string by its own
' fixed numeric key, splices it into the editor's current Text at SelectionStart, and writes the
' result back to Text. The only state the handlers share is MemoEdit1, and each click reads it
' fresh, so the handlers need no particular call order. Any exception inside a handler is caught
' and discarded, which leaves the memo exactly as it was before the click.
Namespace PELLANIA
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' All handlers read from and write back to this one editor, using only its Text and
    ''' SelectionStart.
    ''' </summary>
    Private MemoEdit1 As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' Bound to the bar item's ItemClick by the Handles clause, which requires
    ''' BtnDetailsPDFFullPath to be a WithEvents field of this class, so renaming either side stops
    ''' compilation. Neither sender nor e is read, so the inserted string depends only on which
    ''' method runs.
    ''' </summary>
    Private Sub BtnDetailsPDFFullPath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsPDFFullPath.ItemClick
        Try
            ' String.Insert builds a new string and assigns it back. For example, with Text of
            ' length 10 and SelectionStart 4, the result holds original characters 0 to 3, then
            ' the fetched string, then original characters 4 to 9. Its length is 10 plus the
            ' length of the fetched string.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196112))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsRTFFilePath.ItemClick
        Try
            ' SelectionLength is never consulted, so highlighted text is not replaced. The fetched
            ' string lands just before the selection, and the selected characters stay in the
            ' result.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196153))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsRTFFullName.ItemClick
        Try
            ' The whole Text is rebuilt and reassigned on every click rather than edited in place,
            ' so the work grows with the length of the memo's contents.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196194))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsRTFLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsRTFLFileName.ItemClick
        Try
            ' If GetString throws, or returns Nothing so that Insert raises ArgumentNullException,
            ' control jumps to the Catch before the assignment runs. Text is then left untouched.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196235))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsTextFileName.ItemClick
        Try
            ' Insert accepts a start index from 0 to Text.Length. At 0 the string is prepended and
            ' at Length it is appended. Any larger SelectionStart raises
            ' ArgumentOutOfRangeException, which the empty Catch absorbs without changing the
            ' memo.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196276))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsTextFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196319))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsTextFullName.ItemClick
        Try
            ' The handlers differ only in the method name, the bar item in Handles and the key
            ' passed to GetString. A new insertion button needs a copy of this pattern with its
            ' own item and key.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196362))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSFileName.ItemClick
        Try
            ' The keys rise through the file and no two handlers share one, so each bar item
            ' inserts its own StringTable entry.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196405))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196446))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196487))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSXFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196528))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSXFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196571))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDetailsXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSXFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196614))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryCSVFileName.ItemClick
        Try
            ' The Summary handlers use the same mechanism as the Details handlers above. Only
            ' their keys and bound items differ.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196657))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryCSVFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196698))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryCSVFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196739))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryDOCXFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196780))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryDOCXFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196823))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryDOCXFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196866))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryHTMLFileName.ItemClick
        Try
            ' The key is the only input to GetString here. Whatever that call returns is inserted
            ' verbatim, with no trimming or separator added around it.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196909))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryHTMLFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196952))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryHTMLFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(196995))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryImageFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197038))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryImageFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197083))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryImageFullName.ItemClick
        Try
            ' A handler does not set SelectionStart after writing Text. A second click therefore
            ' inserts at whatever position the editor reports after the previous assignment, not
            ' necessarily just past the earlier insertion.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197128))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryMHTFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197173))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryMHTFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197214))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryMHTFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197255))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryPDFFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197296))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryPDFFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197337))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryPDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryPDFFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197378))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryRTFFilePath.ItemClick
        Try
            ' These RTF handlers appear in the order FilePath, FullName, FileName. Their position
            ' in the file has no effect, because each one is attached to its item by its Handles
            ' clause.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197419))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryRTFFullName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197460))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryRTFFileName.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197501))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryTextFileName.ItemClick
        Try
            ' The same exception handling applies here: a failed lookup or insert leaves the memo
            ' unchanged and produces no message.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197542))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryTextFilePath.ItemClick
        Try
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197585))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnSummaryTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryTextFullName.ItemClick
        Try
            ' This is the last handler in the chain, and it takes the highest key in the file. It
            ' behaves like every other handler: it fetches, splices at SelectionStart, and
            ' reassigns Text inside the Try.
            MemoEdit1.Text = MemoEdit1.Text.Insert(MemoEdit1.SelectionStart, StringTable.GetString(197628))
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
