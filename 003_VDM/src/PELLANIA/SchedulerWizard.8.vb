' Responds to clicks on a set of bar items of the wizard form, each handler splicing a string into
' the MemoMessage editor's text at its current caret position. Every handler follows the same
' three steps: read MemoMessage.Text and SelectionStart, build a new string with String.Insert,
' and assign it back to Text. The only state the handlers share is the MemoMessage field, so they
' can fire in any order and none depends on another having run. Exceptions inside a handler are
' caught and dropped, so a click never raises an error to the user.
Imports System.Drawing.Imaging
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors

Namespace PELLANIA
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Editor whose text every handler in this class part reads and rewrites; if it is Nothing when
    ''' a click arrives, the NullReferenceException from reading its Text is caught and the click
    ''' changes nothing.
    ''' </summary>
    Private MemoMessage As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' Handles binds this method to the bar item's ItemClick event, which requires
    ''' BtnSummaryXLSFileName to be a WithEvents field of this class; sender and e are not read.
    ''' </summary>
    Private Sub BtnSummaryXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSFileName.ItemClick
        ' The Try wraps the whole body and its Catch is empty, so any exception is neither logged
        ' nor shown and MemoMessage keeps its previous text.
        Try
            ' String.Insert builds a new string with the value placed at index SelectionStart, and
            ' the result replaces the editor's whole text. Example: Text "Report" with the caret
            ' at 6 inserts at the end; with the empty value here the result is again "Report".
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The insert index is valid from 0 up to the text length inclusive; anything outside that
    ''' range makes Insert throw ArgumentOutOfRangeException, which the Catch absorbs.
    ''' </summary>
    Private Sub BtnSummaryXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Insert returns a new string rather than changing the old one, so an exception before the
    ''' assignment leaves Text untouched.
    ''' </summary>
    Private Sub BtnSummaryXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSXFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' SelectionStart is read before the new text is assigned, so the index always refers to the
    ''' text as it stood at the moment of the click.
    ''' </summary>
    Private Sub BtnSummaryXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSXFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Example with a selection: text "abcdef" with characters 2 to 4 selected gives SelectionStart
    ''' 2, so the value goes in at index 2 and the selected characters stay in place rather than
    ''' being replaced.
    ''' </summary>
    Private Sub BtnSummaryXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSXFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handlers from here on share MemoMessage with the handlers above, so all of them write into
    ''' the same editor.
    ''' </summary>
    Private Sub BtnPivotCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotCSVFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotCSVFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Where the caret sits after the assignment is decided by the editor control, since this
    ''' method sets no selection of its own.
    ''' </summary>
    Private Sub BtnPivotCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotCSVFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotDOCXFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotDOCXFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An empty MemoMessage text is a valid input: SelectionStart is then 0, and Insert at index 0
    ''' of an empty string succeeds.
    ''' </summary>
    Private Sub BtnPivotDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotDOCXFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotHTMLFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotHTMLFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Try covers both the read and the assignment, so an error raised by the editor while
    ''' accepting the new Text is swallowed as well.
    ''' </summary>
    Private Sub BtnPivotHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotHTMLFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotImageFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotImageFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The text is changed through the Text property, not by simulated typing, so the insertion
    ''' does not depend on the editor having focus.
    ''' </summary>
    Private Sub BtnPivotImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotImageFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotMHTFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotMHTFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotMHTFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotPDFFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotPDFFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The handlers differ only in which bar item they handle, not in the value they insert; a
    ''' change to the insertion logic has to be repeated in each one, as none calls a shared
    ''' routine.
    ''' </summary>
    Private Sub BtnPivotPDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotPDFFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' These handlers appear in a different order from the groups above; source order has no
    ''' effect, since each is wired through its own Handles clause.
    ''' </summary>
    Private Sub BtnPivotRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotRTFFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotRTFFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotRTFFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Because the result is assigned to Text instead of being typed into the control, the whole
    ''' memo is copied into a new string on every click, so the cost grows with the text length.
    ''' </summary>
    Private Sub BtnPivotTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotTextFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotTextFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotTextFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The body is repeated unchanged here; the only state touched is MemoMessage.Text.
    ''' </summary>
    Private Sub BtnPivotXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSXFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSXFilePath.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotXLSXFullName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The last handler of the class part uses the same insert-at-caret body as every handler
    ''' before it.
    ''' </summary>
    Private Sub BtnChartCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartCSVFileName.ItemClick
        Try
            MemoMessage.Text = MemoMessage.Text.Insert(MemoMessage.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
