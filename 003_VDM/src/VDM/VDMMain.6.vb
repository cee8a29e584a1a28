' Sets up four rich-edit controls as code-style editors. Each one uses the simple view, a
' 9999-inch page so lines never wrap, Consolas text and hidden formatting features; two also show
' line numbers, and three get a custom syntax highlighter. Closing the form may write the
' recent-file list, refuses to close while document generation is visible, and asks about unsaved
' filter work. PopulateTablesAndFieldsBG waits briefly, then queues the cbPopulateTablesAndFields
' delegate on the UI thread. PopulateTablesAndFields locks the open and search commands, warns
' about duplicate subset names in the tree, and unlocks them; it shares the LastTable, LastPanel,
' CheckFinished and carpediem state.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking2010
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Card
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.Skins
Imports Newtonsoft.Json.Linq
Imports DevExpress.Utils
Imports DevExpress.XtraEditors

Imports DevExpress.XtraSplashScreen

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Delegate that PopulateTablesAndFieldsBG queues on the form's thread with BeginInvoke; it is
    ''' called, not run inline, so it must be assigned before that method runs.
    ''' </summary>
    Private cbPopulateTablesAndFields As System.Threading.ThreadStart
    ''' <summary>
    ''' Most recent top-level tvFiles node matched by FindTablesWithSameName; on each match its old
    ''' value moves into LastPanel.
    ''' </summary>
    Private LastTable As TreeListNode
    Private LastPanel As TreeListNode
    ''' <summary>
    ''' Set True at the end of every PopulateTablesAndFields pass; nothing shown here sets it back
    ''' to False.
    ''' </summary>
    Private CheckFinished As Boolean

    ''' <summary>
    ''' Unlike the other three editors, this one keeps the control's default syntax highlighting.
    ''' Any exception is swallowed, so a failed step leaves the rest of the setup undone without
    ''' notice.
    ''' </summary>
    Public Sub InitializeRicheditNLQ()
        Try
            RichEditNQL.ActiveViewType = RichEditViewType.Simple
            ' A page 9999 inches wide means long query lines scroll sideways instead of wrapping,
            ' which keeps one line number per logical line.
            RichEditNQL.Document.Sections.Item(0).Page.Width = DevExpress.Office.Utils.Units.InchesToDocumentsF(9999)

            RichEditNQL.Document.DefaultCharacterProperties.FontName = "Consolas" 'fn


            ' The left padding of 80 leaves space for the line numbers drawn beside the text; the
            ' same padding goes on the draft view so switching views keeps the gutter.
            RichEditNQL.Views.SimpleView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 4, 0)
            RichEditNQL.Views.DraftView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 4, 0)

            ' Only section 0 is set up; with a single section, numbering starts at 1 and labels
            ' every line (CountBy 1), close to the text (Distance 0.1).
            RichEditNQL.Document.Sections.Item(0).LineNumbering.RestartType = LineNumberingRestart.NewSection
            RichEditNQL.Document.Sections.Item(0).LineNumbering.Start = 1
            RichEditNQL.Document.Sections.Item(0).LineNumbering.CountBy = 1
            RichEditNQL.Document.Sections.Item(0).LineNumbering.Distance = 0.1

            ' Hidden takes these features out of the editor's commands and UI; inline pictures are
            ' Disabled instead, so pasted images are refused.
            RichEditNQL.Options.DocumentCapabilities.ParagraphFormatting = DocumentCapability.Hidden
            RichEditNQL.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Hidden
            RichEditNQL.Options.DocumentCapabilities.Numbering.Bulleted = DocumentCapability.Hidden
            RichEditNQL.Options.DocumentCapabilities.Numbering.Simple = DocumentCapability.Hidden
            RichEditNQL.Options.DocumentCapabilities.Numbering.MultiLevel = DocumentCapability.Hidden
            RichEditNQL.Options.DocumentCapabilities.Comments = DocumentCapability.Hidden
            RichEditNQL.Options.DocumentCapabilities.Bookmarks = DocumentCapability.Hidden
            RichEditNQL.Options.DocumentCapabilities.InlinePictures = DocumentCapability.Disabled
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same setup as the query editor, plus a CustomSyntaxHighlightService bound to this document
    ''' and zero right padding.
    ''' </summary>
    Public Sub InitializeRicheditNLQResult()
        Try
            RichEditNQLResult.ActiveViewType = RichEditViewType.Simple
            ' ReplaceService installs the highlighter for this control only; it receives the
            ' document it colours.
            RichEditNQLResult.ReplaceService(Of DevExpress.XtraRichEdit.Services.ISyntaxHighlightService)(New CustomSyntaxHighlightService(RichEditNQLResult.Document, ""))
            RichEditNQLResult.Document.Sections.Item(0).Page.Width = DevExpress.Office.Utils.Units.InchesToDocumentsF(9999)

            RichEditNQLResult.Document.DefaultCharacterProperties.FontName = "Consolas" 'fn

            RichEditNQLResult.Views.SimpleView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)
            RichEditNQLResult.Views.DraftView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)

            RichEditNQLResult.Document.Sections.Item(0).LineNumbering.RestartType = LineNumberingRestart.NewSection
            RichEditNQLResult.Document.Sections.Item(0).LineNumbering.Start = 1
            RichEditNQLResult.Document.Sections.Item(0).LineNumbering.CountBy = 1
            RichEditNQLResult.Document.Sections.Item(0).LineNumbering.Distance = 0.1

            RichEditNQLResult.Options.DocumentCapabilities.ParagraphFormatting = DocumentCapability.Hidden
            RichEditNQLResult.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Hidden
            RichEditNQLResult.Options.DocumentCapabilities.Numbering.Bulleted = DocumentCapability.Hidden
            RichEditNQLResult.Options.DocumentCapabilities.Numbering.Simple = DocumentCapability.Hidden
            RichEditNQLResult.Options.DocumentCapabilities.Numbering.MultiLevel = DocumentCapability.Hidden
            RichEditNQLResult.Options.DocumentCapabilities.Comments = DocumentCapability.Hidden
            RichEditNQLResult.Options.DocumentCapabilities.Bookmarks = DocumentCapability.Hidden
            RichEditNQLResult.Options.DocumentCapabilities.InlinePictures = DocumentCapability.Disabled

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Filter editor setup: highlighting comes from CustomSyntaxHighlightServiceFilter. No padding
    ''' or line numbering is set, so this editor has no number gutter.
    ''' </summary>
    Public Sub InitializeRicheditFilter()
        Try
            txtFilterStatement.ActiveViewType = RichEditViewType.Simple
            Dim rescustom As DevExpress.XtraRichEdit.Services.ISyntaxHighlightService = txtFilterStatement.ReplaceService(Of DevExpress.XtraRichEdit.Services.ISyntaxHighlightService)(New CustomSyntaxHighlightServiceFilter(txtFilterStatement.Document))
            txtFilterStatement.Document.Sections.Item(0).Page.Width = DevExpress.Office.Utils.Units.InchesToDocumentsF(9999)

            txtFilterStatement.Document.DefaultCharacterProperties.FontName = "Consolas" 'fn


            txtFilterStatement.Options.DocumentCapabilities.ParagraphFormatting = DocumentCapability.Hidden
            txtFilterStatement.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Hidden
            txtFilterStatement.Options.DocumentCapabilities.Numbering.Bulleted = DocumentCapability.Hidden
            txtFilterStatement.Options.DocumentCapabilities.Numbering.Simple = DocumentCapability.Hidden
            txtFilterStatement.Options.DocumentCapabilities.Numbering.MultiLevel = DocumentCapability.Hidden
            txtFilterStatement.Options.DocumentCapabilities.Comments = DocumentCapability.Hidden
            txtFilterStatement.Options.DocumentCapabilities.Bookmarks = DocumentCapability.Hidden
            txtFilterStatement.Options.DocumentCapabilities.InlinePictures = DocumentCapability.Disabled
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Same configuration as the filter statement editor, applied to the dataset filter expression
    ''' box.
    ''' </summary>
    Public Sub InitializeRicheditExpressionFilter()
        Try
            txtDataSetFilter.ActiveViewType = RichEditViewType.Simple
            txtDataSetFilter.ReplaceService(Of DevExpress.XtraRichEdit.Services.ISyntaxHighlightService)(New CustomSyntaxHighlightServiceFilter(txtDataSetFilter.Document))
            txtDataSetFilter.Document.Sections.Item(0).Page.Width = DevExpress.Office.Utils.Units.InchesToDocumentsF(9999)

            txtDataSetFilter.Document.DefaultCharacterProperties.FontName = "Consolas" 'fn

            txtDataSetFilter.Options.DocumentCapabilities.ParagraphFormatting = DocumentCapability.Hidden
            txtDataSetFilter.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Hidden
            txtDataSetFilter.Options.DocumentCapabilities.Numbering.Bulleted = DocumentCapability.Hidden
            txtDataSetFilter.Options.DocumentCapabilities.Numbering.Simple = DocumentCapability.Hidden
            txtDataSetFilter.Options.DocumentCapabilities.Numbering.MultiLevel = DocumentCapability.Hidden
            txtDataSetFilter.Options.DocumentCapabilities.Comments = DocumentCapability.Hidden
            txtDataSetFilter.Options.DocumentCapabilities.Bookmarks = DocumentCapability.Hidden
            txtDataSetFilter.Options.DocumentCapabilities.InlinePictures = DocumentCapability.Disabled
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' ClosingformNow works as a two-step flag. If FormClosing already set it (the user chose
    ''' "No"), or an earlier close set it, the whole application exits; otherwise the first close
    ''' only sets it.
    ''' </summary>
    Private Sub VDMMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        CleanUpMemory()

        If ClosingformNow Then
            Application.Exit()
        Else
            ClosingformNow = True
        End If
    End Sub
    Private Sub VDMMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try

            ' Option Compare Text makes the empty-string test case-insensitive. The recent list is
            ' written only when no file is waiting to open and DataSetSave returns True, and it is
            ' written before the busy check, so it is saved even if this close is then cancelled.
            If FileToOpen = "" And NeedsSave.DataSetSave() = True Then


                ' StreamWriter on a path creates or overwrites Recent.txt, and each recent entry
                ' goes on its own line in menu order.
                Dim eSW As New IO.StreamWriter(APCommon.AppData & "\Recent.txt")
                For i As Integer = 0 To RecentToolStripMenuItem.Strings.Count - 1
                    eSW.WriteLine(RecentToolStripMenuItem.Strings(i))
                Next
                eSW.Close()
            End If
            ' Cancelling here keeps the form open while either progress window is visible; Exit
            ' Sub skips the save prompt entirely.
            If FinishedReporting.Visible = True Or Visualize.Visible = True Then
                XtraMessageBox.Show("Document is being generated, cannot close until complete.")
                e.Cancel = True
                Exit Sub
            End If
            If FilterNeedsSave Then

                Dim obj As New VDMYesNoCancel
                ' With no current file the prompt is generic; otherwise only the file name, not
                ' its folder, is shown.
                If CurrentFileName = "" Then
                    obj.LabelControl1.Text = "Do you want to save your work?"
                Else
                    obj.LabelControl1.Text = "Do you want to save your work to " & System.IO.Path.GetFileName(CurrentFileName) & "?"
                End If
                obj.YesNoType = "CLOSE"

                Dim result As DialogResult = obj.ShowDialog()

                Dim rsp As String = obj.Response

                ' Text comparison makes these cases match regardless of letter case. Any other
                ' response, including an empty one, leaves e.Cancel False, so the form closes
                ' without saving.
                Select Case rsp

                    Case "Yes"
                        ' PerformClick runs the save handler at once; if that save is abandoned,
                        ' SaveCancelled keeps the form open.
                        iSave.PerformClick()
                        If SaveCancelled Then e.Cancel = True
                    Case "No"
                        ClosingformNow = True
                    Case "Cancel"
                        e.Cancel = True
                End Select
            End If
        Catch ex As Exception
            ' Errors are logged with code 101 and e.Cancel is left as set so far, so a failure
            ' after the prompt does not block closing.
            ProcessError(ExceptionErrObj, "", "Error CloseOut: " & ex.Message, False, "VDMMain", "CLOSEOUT", 101, DB.ReturnConnection(DB.SelectedConnection))
        End Try


    End Sub
    Private Sub VDMMain_Paint(sender As PictureBox, e As PaintEventArgs)

    End Sub

    ''' <summary>
    ''' Service and task runs that are not web API or web export calls populate directly with no
    ''' overlay. Interactive runs show a loading overlay, and Finally closes it even if populating
    ''' throws.
    ''' </summary>
    Public Sub PrepareToPopulateTablesAndFields()
        Dim sp As IOverlaySplashScreenHandle = Nothing
        If (Streams.ServiceProcess Or Streams.TaskProcess) AndAlso Streams.WebAPI = False AndAlso Streams.WebExport = False Then
            PopulateTablesAndFields()
        Else



            Try
                sp = ShowLoadingOverlay()


                PopulateTablesAndFields()

            Finally
                CloseLoadingOverlay(sp)

            End Try
        End If
    End Sub

    Private Sub PopulateTablesAndFieldsBG()
        ' The 500 ms pause is skipped only when carpediem is True. PopulateTablesAndFields resets
        ' it to False, so later calls pause unless something sets it again.
        If carpediem = False Then
            Threading.Thread.Sleep(500)
        End If
        ' BeginInvoke returns at once; the delegate runs later on the UI thread, and the
        ' IAsyncResult is never waited on.
        Dim r As IAsyncResult = BeginInvoke(cbPopulateTablesAndFields)
    End Sub

    ''' <summary>
    ''' The search, SQL view, open, recent and reset commands are disabled first so none can start
    ''' while the tree is being checked, then re-enabled at the end.
    ''' </summary>
    Private Sub PopulateTablesAndFields()

        HideLastTables()
        btnSearch.Enabled = False
        btnViewSqlQuery.Enabled = False
        iOpen.Enabled = False
        RecentToolStripMenuItem.Enabled = False
        ResetToolStripMenuItem.Enabled = False

        ' The duplicate-name check, and its message box, are skipped while the application is
        ' shutting down.
        If Not ClosingAppNow Then
            FindTablesWithSameName()
        End If
        CheckFinished = True
        carpediem = False

        If DB.MDSLoadedByView = True Then
            EnableForConnections()
            ResetTVFilesImages()
        End If


        ' Column index 6 of TLFilter is made visible on every pass.
        TLFilter.Columns.Item(6).Visible = True

        btnSearch.Enabled = True
        btnViewSqlQuery.Enabled = True
        iOpen.Enabled = True
        RecentToolStripMenuItem.Enabled = True
        ResetToolStripMenuItem.Enabled = True


        CheckAndEnableAddColumn()

    End Sub
    ''' <summary>
    ''' Walks only the top-level tvFiles nodes and compares column 0, in upper case, against four
    ''' subset names. Each match is focused, shifts LastTable into LastPanel, and then looks for a
    ''' direct child named "ALL FIELDS".
    ''' </summary>
    Private Sub FindTablesWithSameName()
        Dim hasTotals As Boolean = False
        Dim hasTotalsSub As Boolean = False
        Dim hasTotalsTotal As Boolean = False
        Dim hasTotalsFiltered As Boolean = False
        Dim hasTotalsTotalFiltered As Boolean = False
        For Each node As TreeListNode In tvFiles.Nodes
            Dim cname As String = node.GetValue(0)
            If cname.ToUpper = "TOTALS" Then
                tvFiles.SetFocusedNode(node)

                LastPanel = LastTable
                LastTable = node
                For Each sNode As TreeListNode In node.Nodes
                    Dim cssname As String = sNode.GetValue(0)
                    If cssname.ToUpper = "ALL FIELDS" Then
                        hasTotalsTotal = True

                        Exit For
                    End If
                Next
            End If

            If cname.ToUpper = "TOTALSFILTERED" Then
                tvFiles.SetFocusedNode(node)

                LastPanel = LastTable
                LastTable = node
                For Each sNode As TreeListNode In node.Nodes
                    Dim cssname As String = sNode.GetValue(0)
                    If cssname.ToUpper = "ALL FIELDS" Then
                        hasTotalsFiltered = True

                        ' A TOTALSFILTERED match sets two flags, so it can pair with either TOTALS
                        ' or TOTALSSUB in the warning test below.
                        hasTotalsSub = True

                        Exit For
                    End If
                Next
            End If
            If cname.ToUpper = "TOTALSSUB" Then
                Dim i As Integer = tvFiles.SetFocusedNode(node)

                LastPanel = LastTable
                LastTable = node
                For Each sNode As TreeListNode In node.Nodes
                    Dim cssname As String = sNode.GetValue(0)
                    If cssname.ToUpper = "ALL FIELDS" Then
                        hasTotals = True

                        Exit For
                    End If
                Next
            End If

            If cname.ToUpper = "PARAMETERSFILTERED" Then
                Dim i As Integer = tvFiles.SetFocusedNode(node)

                LastPanel = LastTable
                LastTable = node
                For Each sNode As TreeListNode In node.Nodes
                    Dim cssname As String = sNode.GetValue(0)
                    If cssname.ToUpper = "ALL FIELDS" Then
                        hasTotalsTotalFiltered = True

                        Exit For
                    End If
                Next
            End If

        Next

        ' For example, TOTALS and TOTALSFILTERED each with an ALL FIELDS child gives
        ' hasTotalsTotal and hasTotalsFiltered, so the warning shows. TOTALSSUB plus
        ' TOTALSFILTERED gives hasTotals and hasTotalsSub, so it shows too. PARAMETERSFILTERED
        ' with ALL FIELDS shows it on its own. The message appears at most once per pass.
        If (hasTotalsTotal And hasTotalsFiltered) Or (hasTotals And hasTotalsSub) Or hasTotalsTotalFiltered Then
            Dim dr As DialogResult
            dr = XtraMessageBox.Show("It is recommended to not give two subsets the same table name as that does not work correctly.  Please rename one.  You will find those subsets between SELECT and TOTALS in the Field Subset section.")

        End If

    End Sub
    ''' <summary>
    ''' Stores in NumRunningDevExpress the total number of running processes named devenv and SSDT;
    ''' a failure is logged with code 102.
    ''' </summary>
    Private Sub ProcessCountDevExpress()
        Try
            Dim pList() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName("devenv")
            Dim pList2() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName("SSDT")
            NumRunningDevExpress = pList.Count + pList2.Count

        Catch ex As Exception
            ProcessError(ExceptionErrObj, "", "Error DevExpress Process: " & ex.Message, False, "VDMMain", "CLOSEOUT", 102, DB.ReturnConnection(DB.SelectedConnection))
        End Try

    End Sub
End Class
End Namespace
