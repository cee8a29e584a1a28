' Lets the user build text in an editor by clicking toolbar items, where each item splices one
' fixed placeholder token into the editor's current text at the caret. A click on a DevExpress bar
' item raises ItemClick, which goes straight to one handler here. That handler reads the editor
' referenced by SelectedTXTEdit, builds a new string with String.Insert and writes it back to
' Text. SelectedTXTEdit is the only state the handlers share, and none of them assigns it, so
' whichever editor it references when the click arrives gets the token. No handler depends on
' another, and clicks can come in any order.
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Gauge"
    ''' <summary>
    ''' Every handler follows one pattern: it inserts a fixed token shaped Prefix.Format.Part at the
    ''' caret. Gauge tokens start with "Gauge." and formatted report tokens start with "FR.".
    ''' </summary>
    Private Sub BtnGaugeCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFilePath.ItemClick
        ' Any exception is caught and dropped without a message, such as a Nothing target or a
        ' SelectionStart past the end of Text. A click that cannot insert leaves the text as it
        ' was.
        Try
            ' Only SelectionStart is read, so selected text is kept and the token goes in front of
            ' it. For example, "abcdef" with the caret at 2 and "cde" selected becomes
            ' "abGauge.CSV.FilePathcdef". "Out_" with the caret at 4 becomes
            ' "Out_Gauge.CSV.FilePath".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.CSV.FilePath")
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Like every handler here, this one changes only Text. SelectedTXTEdit is read and never
    ''' reassigned, so it must already reference the wanted editor when the click arrives.
    ''' </summary>
    Private Sub BtnGaugeCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeCSVFullName.ItemClick
        Try
            ' The token has no delimiter or spacing around it, so it joins straight onto
            ' neighbouring characters. Any separator has to be typed by hand.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.CSV.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Handles clause compiles only while BtnGaugeDOCXFileName is a WithEvents member of the
    ''' class, so renaming or removing that bar item must be matched here.
    ''' </summary>
    Private Sub BtnGaugeDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFileName.ItemClick
        Try
            ' This token is 19 characters long. Inserting it at caret 5 into a 10-character text
            ' gives 29 characters, and the old characters at 5 to 9 move to 24 to 28.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.DOCX.FileName")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' FilePath and FileName share the stem "File", so a search for "Gauge.DOCX.File" in the
    ''' finished text matches both of those tokens but not Gauge.DOCX.FullName.
    ''' </summary>
    Private Sub BtnGaugeDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.DOCX.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeDOCXFullName.ItemClick
        Try
            ' When SelectionStart equals Text.Length, Insert appends, so "Report " with the caret
            ' at 7 becomes "Report Gauge.DOCX.FullName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.DOCX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Text is rebuilt and assigned in full, so one click replaces the whole content with the old
    ''' text plus the token in a single step.
    ''' </summary>
    Private Sub BtnGaugeHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFileName.ItemClick
        Try
            ' A negative SelectionStart also makes Insert throw, and the empty Catch turns that
            ' into a silent no-op, just as it does for an index past the end.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.HTML.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFilePath.ItemClick
        Try
            ' Insert builds the new string before the assignment runs, so if Insert throws, Text
            ' is never written and this click changes nothing in the editor.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.HTML.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeHTMLFullName.ItemClick
        Try
            ' The Try also covers the assignment, so an exception raised while the editor applies
            ' the new Text is swallowed as well.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.HTML.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The format part here is "Image" rather than a file extension, unlike most other formats in
    ''' this set.
    ''' </summary>
    Private Sub BtnGaugeImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFileName.ItemClick
        Try
            ' "Gauge.Image.FileName" is 20 characters long. The four-letter formats give 19
            ' characters and the three-letter ones give 18, because "Image" is five letters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Image.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFilePath.ItemClick
        Try
            ' Handlers keep no state between clicks. Clicking FilePath and then FullName, with the
            ' caret placed after the first token, gives
            ' "Gauge.Image.FilePathGauge.Image.FullName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Image.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeImageFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Image.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The MHT group, like the other full groups, has one handler for each Part (FileName, FilePath
    ''' and FullName), and each is wired by its own Handles clause to a separately named bar item.
    ''' </summary>
    Private Sub BtnGaugeMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFileName.ItemClick
        Try
            ' The format parts "MHT" and "HTML" differ, so neither token is a substring of the
            ' other, and each can be searched for on its own.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.MHT.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFilePath.ItemClick
        Try
            ' The sender and e arguments are never read. The token depends only on which handler
            ' the Handles clause routed the click to.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.MHT.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeMHTFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.MHT.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugePDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFileName.ItemClick
        Try
            ' "Gauge.PDF.FileName" is 18 characters long. With "abc" and the caret at 1, the
            ' result is "aGauge.PDF.FileNamebc", which is 21 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.PDF.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugePDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFilePath.ItemClick
        Try
            ' Nothing checks whether the caret sits inside an existing token. With
            ' "Gauge.PDF.FileName" and the caret at 6, the result is the broken mix
            ' "Gauge.Gauge.PDF.FilePathPDF.FileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.PDF.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Inserts the Gauge.PDF.FullName token, which matches the button.
    ''' </summary>
    Private Sub BtnGaugePDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugePDFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.PDF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The RTF handlers appear as FilePath, FullName, FileName. This order has no effect because
    ''' each one is bound by its own Handles clause.
    ''' </summary>
    Private Sub BtnGaugeRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFilePath.ItemClick
        Try
            ' The three RTF tokens differ only in their third part, so when one literal is edited,
            ' its Part must stay in step with the bar item its Handles clause names.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.RTF.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.RTF.FullName")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Inserts the Gauge.RTF.FileName token.
    ''' </summary>
    Private Sub BtnGaugeRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeRTFFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.RTF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The format part is "Text", so searching the memo for an extension-style name will not find
    ''' these tokens.
    ''' </summary>
    Private Sub BtnGaugeTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeTextFileName.ItemClick
        Try
            ' The inserted string is a fixed literal. Apart from SelectedTXTEdit, it depends on no
            ' other form state, so the result is the same whatever else the form currently shows.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Text.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeTextFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Text.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeTextFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.Text.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnGaugeXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSFileName.ItemClick
        Try
            ' "Gauge.XLS.FileName" is 18 characters long. In "x" with the caret at 1 it gives
            ' "xGauge.XLS.FileName", which is 19 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLS.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSFilePath.ItemClick
        Try
            ' A search for "Gauge.XLS." finds only XLS tokens. A search for "Gauge.XLS" without
            ' the trailing dot also matches every XLSX token.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLS.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSFullName.ItemClick
        Try
            ' FullName does not share the "File" stem, so a search for ".FullName" alone finds the
            ' FullName tokens of every format under both prefixes.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLS.FullName")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The dot after the format keeps Gauge.XLS.FileName from being a leading substring of
    ''' Gauge.XLSX.FileName. A plain text search for one therefore does not match the other.
    ''' </summary>
    Private Sub BtnGaugeXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSXFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLSX.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLSX.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnGaugeXLSXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnGaugeXLSXFullName.ItemClick
        Try
            ' The handler bodies are identical apart from the literal. Adding a format therefore
            ' takes a new bar item plus a copied handler with its own Handles clause and token.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Gauge.XLSX.FullName")
        Catch ex As Exception
        End Try
    End Sub

#End Region
#Region "FormatedReports"
    ''' <summary>
    ''' These tokens use the same Format.Part names as the Gauge set but start with "FR.". Gauge and
    ''' formatted report tokens can sit in the same text without matching each other.
    ''' </summary>
    Private Sub BtnFRCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRCSVFileName.ItemClick
        Try
            ' On an empty box SelectionStart is 0, so the text becomes exactly "FR.CSV.FileName".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.CSV.FileName")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' "FR.CSV.FilePath" is 15 characters long, three fewer than "Gauge.CSV.FilePath", because
    ''' "FR." is three characters shorter than "Gauge.".
    ''' </summary>
    Private Sub BtnFRCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRCSVFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.CSV.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRCSVFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.CSV.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRDOCXFileName.ItemClick
        Try
            ' Only the prefix tells the two families apart, so a search for ".DOCX.FileName"
            ' matches the DOCX file-name token of both the FR and the Gauge sets.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.DOCX.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRDOCXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.DOCX.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRDOCXFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.DOCX.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRHTMLFileName.ItemClick
        Try
            ' With "name_" and the caret at 5, the result is "name_FR.HTML.FileName", which is 21
            ' characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.HTML.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRHTMLFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.HTML.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRHTMLFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.HTML.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRImageFileName.ItemClick
        Try
            ' "FR.Image.FileName" is 17 characters long, the longest token in this region, because
            ' "Image" is the longest format part used here.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Image.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRImageFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Image.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRImageFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Image.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRMHTFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.MHT.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRMHTFilePath.ItemClick
        Try
            ' Splitting any of these tokens on "." gives exactly three parts. For example,
            ' "FR.MHT.FilePath" gives FR, MHT and FilePath in that order.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.MHT.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRMHTFullName.ItemClick
        Try
            ' "FR.MHT." cannot occur inside "FR.HTML.", so a search for the MHT tokens never picks
            ' up the HTML ones, or the other way round.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.MHT.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRPDFFileName.ItemClick
        Try
            ' With "ab" and the caret at 1, the result is "aFR.PDF.FileNameb". The characters
            ' after the caret move right by the token's 15 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.PDF.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRPDFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.PDF.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The Handles clause binds this handler to BtnFRPDFFullName, and the token it inserts is
    ''' FR.PDF.FullName.
    ''' </summary>
    Private Sub BtnFRPDFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRPDFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.PDF.FullName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRRTFFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.RTF.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRRTFFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.RTF.FullName")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' This handler is bound to BtnFRRTFFileName by its Handles clause, and the token is
    ''' FR.RTF.FileName.
    ''' </summary>
    Private Sub BtnFRRTFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRRTFFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.RTF.FileName")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRTextFileName.ItemClick
        Try
            ' "FR.Text.FileName" and "Gauge.Text.FileName" share the tail ".Text.FileName", so
            ' only the leading prefix tells them apart.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Text.FileName")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub BtnFRTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRTextFilePath.ItemClick
        Try
            ' "FR.Text.FilePath" is 16 characters long. Inserting it at caret 3 of "abcdef" gives
            ' "abcFR.Text.FilePathdef", which is 22 characters.
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Text.FilePath")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Tokens are inserted even when the same token is already present, so repeated clicks add
    ''' repeated copies.
    ''' </summary>
    Private Sub BtnFRTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFRTextFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.Text.FullName")
        Catch ex As Exception
        End Try
    End Sub
#End Region


End Class
