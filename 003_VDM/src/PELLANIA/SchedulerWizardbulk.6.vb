' Each handler responds to a click on a bar menu item by splicing a fixed string literal into the
' text of MemoBody, at the position SelectionStart reports. MemoBody is the only state the
' handlers share. They need no order of calls: each one reads the body's current text and caret
' afresh, builds a new string and assigns it back. Any exception raised along the way is
' swallowed, so a failed click leaves the body as it was and shows no message.
Imports System.Windows.Forms
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Camera
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI

Namespace PELLANIA
Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Message body that every handler below writes into. Each handler rebuilds the whole Text with
    ''' the inserted string added, so nothing already in the body, including any selected text, is
    ''' removed or replaced.
    ''' </summary>
    Private MemoBody As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' All ItemClick handlers in this class follow one pattern: one menu item per chart or gauge
    ''' export format and per name part (file name, folder or full path), each inserting its string
    ''' into MemoBody at the caret. A change to how insertion works has to be repeated in every
    ''' handler.
    ''' </summary>
    Private Sub BtnChartMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartMHTFilePath.ItemClick
        ' The Catch has no body, so any failure of the insert is dropped without a message. The
        ' click then leaves the body unchanged rather than ending the handler with an exception.
        Try
            ' SelectionStart is used as the insert index, so the string goes in at the caret, or
            ' before any selection. String.Insert accepts any index from 0 to Text.Length: 0 puts
            ' the string in front and Text.Length appends it. For example, Text "Hi" with
            ' SelectionStart 2 and an inserted "X" gives "HiX". An index beyond Text.Length throws
            ' ArgumentOutOfRangeException. Text is assigned only after Insert returns, so if
            ' Insert throws, the body keeps its previous content.
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Handles clause is the only link between this method and its menu item, and it requires
    ''' BtnChartMHTFullName to be a WithEvents field of this class. If the item is renamed, this
    ''' clause must be updated, or the handler no longer compiles.
    ''' </summary>
    Private Sub BtnChartMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartMHTFullName.ItemClick
        Try
            ' MemoBody.Text is evaluated before the SelectionStart argument, and both are read in
            ' the same click, so the index always refers to the string being inserted into.
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Neither sender nor e is read, so the result depends only on the caret position and the
    ''' literal, not on which link of the item was clicked.
    ''' </summary>
    Private Sub BtnChartPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartPDFFileName.ItemClick
        Try
            ' Insert returns a new string of length Text.Length plus the literal's length, for
            ' example 120 + 15 = 135; the old string is left untouched until the assignment
            ' replaces it.
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' ItemClick is raised from a user click on the UI thread, so touching MemoBody here needs no
    ''' Invoke.
    ''' </summary>
    Private Sub BtnChartPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartPDFFilePath.ItemClick
        Try
            ' If MemoBody is Nothing, reading its Text throws NullReferenceException, and the
            ' empty Catch turns that into a click that does nothing.
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copying this handler for a new menu item means changing only the Handles target and the
    ''' literal. Those two have to stay matched, because nothing else ties an item to its text.
    ''' </summary>
    Private Sub BtnChartPDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartPDFFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Worked case with a selection: Text "abcdef", SelectionStart 2, SelectionLength 2 (the "cd"),
    ''' literal "Z" gives "abZcdef", and the selected "cd" stays in place after the insert.
    ''' </summary>
    Private Sub BtnChartRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartRTFFilePath.ItemClick
        Try
            ' A negative SelectionStart would also make Insert throw ArgumentOutOfRangeException.
            ' Valid indexes run from 0 through Text.Length inclusive.
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Catch ex As Exception catches every exception derived from System.Exception, and ex is never
    ''' read, so the failure's type and message are lost.
    ''' </summary>
    Private Sub BtnChartRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartRTFFullName.ItemClick
        Try
            ' The Try covers the assignment as well as the Insert. Any handler that runs when the
            ' Text setter raises the control's change events runs inside this block, and an
            ' exception from it is swallowed here as well.
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The handler returns nothing and sets no flag, so the rest of the form learns of the insert
    ''' only through events the body control raises itself.
    ''' </summary>
    Private Sub BtnChartRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartRTFFileName.ItemClick
        Try
            ' A second click reads SelectionStart again. It inserts wherever the caret sits after
            ' the first assignment, which need not be just past the first insert.
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The body text is rebuilt and reassigned as a whole on each click, so the work grows with the
    ''' length of the body, not with the length of the literal.
    ''' </summary>
    Private Sub BtnChartTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartTextFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' With an empty body, SelectionStart can only be 0, so the result is just the literal.
    ''' </summary>
    Private Sub BtnChartTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartTextFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' With the caret at 0, the literal goes in front: Text "Report" with literal "X" gives
    ''' "XReport".
    ''' </summary>
    Private Sub BtnChartTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartTextFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only the Handles target and the literal set this handler apart from its neighbours.
    ''' </summary>
    Private Sub BtnChartXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A click while the body is read-only still changes Text here, since the assignment is made in
    ''' code, not by typing.
    ''' </summary>
    Private Sub BtnChartXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' As in the other handlers, the literal goes in as it is written, with no separator, so any
    ''' spacing or line break around it has to be part of the literal.
    ''' </summary>
    Private Sub BtnChartXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnChartXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnChartXLSXFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The gauge handlers work in the same way as the chart ones and write into the same MemoBody.
    ''' Chart and gauge inserts can mix freely in one body.
    ''' </summary>
    Private Sub BtnGaugeCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clicking the same item twice inserts the literal twice. No handler checks whether its text
    ''' is already present.
    ''' </summary>
    Private Sub BtnGaugeDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Because every exception is swallowed, a wrong Handles target or literal shows up only as
    ''' wrong or missing text in the body, never as an error.
    ''' </summary>
    Private Sub BtnGaugeHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The same method could handle several items by listing them after Handles, separated by
    ''' commas. Here each item keeps its own method.
    ''' </summary>
    Private Sub BtnGaugeImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' No handler checks what is already in the body; the insert only needs SelectionStart to be a
    ''' valid index.
    ''' </summary>
    Private Sub BtnGaugeMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The inserted text is a compile-time literal, so nothing about the chosen export or its
    ''' settings is looked up at click time.
    ''' </summary>
    Private Sub BtnGaugePDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugePDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugePDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The caret is taken from the body itself, so focus moving to the menu does not change where
    ''' the text goes, as long as the body keeps its SelectionStart.
    ''' </summary>
    Private Sub BtnGaugeRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFullName.ItemClick
        Try
            ' Worked case at the end of the body: Text "Path: ", SelectionStart 6, literal "Q"
            ' gives "Path: Q", because index 6 equals Text.Length and Insert appends.
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
