' Handles clicks on a set of bar items of the SchedulerWizardbulk form by splicing a string into
' the MemoBody editor at its caret. Every handler here runs the same three steps: read
' MemoBody.Text, call String.Insert at MemoBody.SelectionStart, and assign the combined string
' back to MemoBody.Text. The only state the handlers share is the MemoBody field, so it must refer
' to a live editor before any click arrives. Each handler wraps its work in a Try with an empty
' Catch, so an exception raised before the assignment leaves the text as it was and shows the user
' nothing.
Namespace VDM
Partial Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Editor that every handler below reads from and writes to. It is declared without WithEvents,
    ''' so this class handles none of its events. If it is still Nothing when an item is clicked,
    ''' the NullReferenceException is swallowed by that handler's Catch.
    ''' </summary>
    Private MemoBody As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' The Handles clause binds this routine to the ItemClick event of BtnDetailsXLSXFullName, so
    ''' it runs once per click of that item. Neither sender nor e is read, so the result depends
    ''' only on MemoBody's current text and caret.
    ''' </summary>
    Private Sub BtnDetailsXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSXFullName.ItemClick
        ' String.Insert throws ArgumentOutOfRangeException when the index is negative or greater
        ' than the text length. The empty Catch discards that and any other exception, so a click
        ' never surfaces an error.
        Try
            ' The right side is evaluated before the assignment. With Text "Report" and
            ' SelectionStart 3, Insert places its argument at index 3, between "Rep" and "ort".
            ' Index 0 prepends, and an index equal to Text.Length appends. The whole new string
            ' then replaces Text in one assignment.
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Summary handlers start here. Each of CSV, DOCX, HTML, Image, MHT, PDF, RTF, Text, XLS
    ''' and XLSX has a FileName, FilePath and FullName item, and all thirty share the body of the
    ''' handler above.
    ''' </summary>
    Private Sub BtnSummaryCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryCSVFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryCSVFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryCSVFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The target index comes from SelectionStart at the moment of the click, not from any stored
    ''' position. Typing or moving the caret between two clicks changes where the second insert
    ''' lands.
    ''' </summary>
    Private Sub BtnSummaryDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryDOCXFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryDOCXFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryDOCXFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' String.Insert never deletes characters. If the editor holds a selection, the argument goes
    ''' in at the selection's start and the selected characters stay in the text after it.
    ''' </summary>
    Private Sub BtnSummaryHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryHTMLFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryHTMLFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryHTMLFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryImageFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryImageFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryImageFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' ItemClick is raised on the form's UI thread, so clicks are handled one at a time. Each
    ''' handler therefore reads the text the previous one wrote, and the read-then-assign sequence
    ''' cannot interleave with another handler.
    ''' </summary>
    Private Sub BtnSummaryMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryMHTFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryMHTFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryMHTFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryPDFFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryPDFFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryPDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryPDFFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The RTF handlers appear in FilePath, FullName, FileName order, unlike the other groups.
    ''' Their order in the file has no effect, because each is tied to its item only by its Handles
    ''' clause.
    ''' </summary>
    Private Sub BtnSummaryRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryRTFFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryRTFFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryRTFFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This line repeats the pattern of the earlier Summary handlers. Renaming a bar item requires
    ''' updating its Handles clause to match, or this routine stops being called on clicks.
    ''' </summary>
    Private Sub BtnSummaryTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryTextFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryTextFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryTextFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' To add another insert button, copy this routine and give it its own Handles clause. The body
    ''' needs no change, because it takes no input from sender or e.
    ''' </summary>
    Private Sub BtnSummaryXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSXFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSXFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnSummaryXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSummaryXLSXFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Pivot handlers below cover CSV and DOCX items. Each uses the same read, insert at
    ''' SelectionStart and assign body as the Summary group.
    ''' </summary>
    Private Sub BtnPivotCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotCSVFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotCSVFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotCSVFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Nothing in the body distinguishes one Pivot item from another, so any difference between
    ''' buttons can only come from the argument passed to Insert.
    ''' </summary>
    Private Sub BtnPivotDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotDOCXFileName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnPivotDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotDOCXFilePath.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This body matches every other handler in the class as shown. A change to the insert logic,
    ''' such as how the caret index or errors are handled, has to be repeated in each handler to
    ''' keep the buttons consistent.
    ''' </summary>
    Private Sub BtnPivotDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnPivotDOCXFullName.ItemClick
        Try
            MemoBody.Text = MemoBody.Text.Insert(MemoBody.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
