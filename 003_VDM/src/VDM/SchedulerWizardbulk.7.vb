' Lets the user build text in a DevExpress memo editor by clicking bar items, each of which
' splices one macro token into the memo at the caret. Every handler takes the same path: it asks
' Parameter for the string of a fixed key, with the kind "Macro" and three empty arguments,
' inserts that string at memo.SelectionStart, and writes the whole result back to memo.Text. The
' handlers share only the memo field, so the editor it refers to when a click arrives is the one
' that changes. Keys come in two families, GAUGE... and FRTO..., split per format into file name,
' file path and full name.
Imports DevExpress.XtraBars

Namespace VDM
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Target editor shared by every handler below. It is declared without an initializer, so until
    ''' something assigns it, reading memo.Text throws NullReferenceException. Each handler's Catch
    ''' absorbs that exception, and the click then does nothing.
    ''' </summary>
    Dim memo As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' Gauge RTF file-name macro. The new text is built in full from the current text before the
    ''' assignment, so memo.Text is replaced in one step rather than edited in place.
    ''' </summary>
    Private Sub BtnGaugeRTFFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnGaugeRTFFileName.ItemClick
' Any exception from Parameter, Insert or the memo is swallowed. The assignment is the last step,
' so a failure before it leaves the memo text as it was.
Try
    ' Example: with memo text "ab", the caret at 1 and a returned string T, the result is "a" + T
    ' + "b", and a caret at 2 appends T. A start index beyond the text length, or a Nothing value,
    ' makes String.Insert throw, and the memo is left unchanged.
    memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("GAUGERTFFILENAME", "Macro", "", "", ""))
Catch ex As Exception
End Try
    End Sub

    ''' <summary>
    ''' Only SelectionStart is read, so selected text is kept and the token lands in front of it
    ''' rather than replacing it.
    ''' </summary>
    Private Sub BtnGaugeTextFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnGaugeTextFileName.ItemClick
       Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("GAUGETEXTFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same insertion with the GAUGETEXTFILEPATH key. The three trailing empty strings are
    ''' identical in every handler, so only the first argument tells the handlers apart.
    ''' </summary>
    Private Sub BtnGaugeTextFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnGaugeTextFilePath.ItemClick
       Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("GAUGETEXTFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The button is named FullName, but the key it sends is GAUGETEXTFILEFULLNAME. The
    ''' FILEFULLNAME suffix is the pattern for every full-name handler here.
    ''' </summary>
    Private Sub BtnGaugeTextFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnGaugeTextFullName.ItemClick
       Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("GAUGETEXTFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' XLS and XLSX gauge handlers pass separate keys (GAUGEXLS... and GAUGEXLSX...), so changing
    ''' one set does not touch the other.
    ''' </summary>
    Private Sub BtnGaugeXLSFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnGaugeXLSFileName.ItemClick
      Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("GAUGEXLSFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeXLSFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnGaugeXLSFilePath.ItemClick
      Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("GAUGEXLSFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeXLSFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnGaugeXLSFullName.ItemClick
      Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("GAUGEXLSFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The XLSX trio repeats the XLS trio with an X added to each key. Button and key must stay
    ''' paired by hand, because nothing links them but this call.
    ''' </summary>
    Private Sub BtnGaugeXLSXFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnGaugeXLSXFileName.ItemClick
      Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("GAUGEXLSXFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeXLSXFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnGaugeXLSXFilePath.ItemClick
      Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("GAUGEXLSXFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Last gauge handler. The Gauge family covers RTF only as a file name, while Text, XLS and
    ''' XLSX each have a name, a path and a full name.
    ''' </summary>
    Private Sub BtnGaugeXLSXFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnGaugeXLSXFullName.ItemClick
      Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("GAUGEXLSXFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' First of the FRTO... family. Each of its nine formats (CSV, DOCX, HTML, Image, MHT, PDF,
    ''' RTF, Text, XLS) has a FILENAME, FILEPATH and FILEFULLNAME key.
    ''' </summary>
    Private Sub BtnFRCSVFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRCSVFileName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOCSVFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRCSVFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRCSVFilePath.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOCSVFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRCSVFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRCSVFullName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOCSVFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' DOCX handlers follow the same three-key pattern. Only the key string differs from the CSV
    ''' handlers above.
    ''' </summary>
    Private Sub BtnFRDOCXFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRDOCXFileName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTODOCXFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRDOCXFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRDOCXFilePath.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTODOCXFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRDOCXFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRDOCXFullName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTODOCXFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The button names say HTML, but the keys say HTM (FRTOHTMFILENAME and so on), so search for
    ''' HTM when tracing this macro.
    ''' </summary>
    Private Sub BtnFRHTMLFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRHTMLFileName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOHTMFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRHTMLFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRHTMLFilePath.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOHTMFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRHTMLFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRHTMLFullName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOHTMFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Image keys carry no file extension, unlike the other FRTO keys, which each name their
    ''' format.
    ''' </summary>
    Private Sub BtnFRImageFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRImageFileName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOIMAGEFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRImageFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRImageFilePath.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOIMAGEFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRImageFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRImageFullName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOIMAGEFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' MHT file-name key. It is inserted exactly like the others, with no check on where the caret
    ''' sits relative to existing tokens.
    ''' </summary>
    Private Sub BtnFRMHTFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRMHTFileName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOMHTFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRMHTFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRMHTFilePath.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOMHTFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRMHTFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRMHTFullName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOMHTFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clicks are independent: clicking twice inserts the token twice, since nothing checks whether
    ''' it is already in the text.
    ''' </summary>
    Private Sub BtnFRPDFFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRPDFFileName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOPDFFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRPDFFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRPDFFilePath.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOPDFFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRPDFFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRPDFFullName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOPDFFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The FRTORTF keys differ from the GAUGERTFFILENAME key used earlier, so the two RTF file-name
    ''' buttons pass different keys to Parameter.
    ''' </summary>
    Private Sub BtnFRRTFFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRRTFFileName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTORTFFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRRTFFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRRTFFilePath.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTORTFFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRRTFFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRRTFFullName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTORTFFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An empty memo works too: inserting at index 0 of an empty string yields just the returned
    ''' string.
    ''' </summary>
    Private Sub BtnFRTextFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRTextFileName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOTEXTFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRTextFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRTextFilePath.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOTEXTFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRTextFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRTextFullName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOTEXTFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRXLSFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSFileName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOXLSFILENAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRXLSFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSFilePath.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOXLSFILEPATH", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Last handler. Like the others it returns nothing and shows no message, so a failed insert is
    ''' silent to the user.
    ''' </summary>
    Private Sub BtnFRXLSFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSFullName.ItemClick
        Try
            memo.Text = memo.Text.Insert(memo.SelectionStart, Parameter("FRTOXLSFILEFULLNAME", "Macro", "", "", ""))
        Catch ex As Exception
        End Try
    End Sub


End Class


End Namespace
