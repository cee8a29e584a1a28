' Compares the current SQL text with a proposed SQL text line by line and lets the user accept or
' reject each block of changes before the host applies the result. LoadDiff stores both texts.
' RebuildSegments runs BuildDiff, a longest-common-subsequence diff, and groups its steps into
' alternating unchanged and change segments. PopulateHunkList shows one checkbox per change, and
' RenderDiff paints both panes from the segments and the acceptedHunks flags. Toggling a checkbox
' updates acceptedHunks and repaints. GetEffectiveSql stitches the chosen lines back into one
' string, while Apply and Discard only raise events.
Imports DevExpress.XtraEditors

''' <summary>
''' Align aware review panel that shows current Advanced Query SQL and Bridgit proposed SQL.
''' </summary>
Public Class AdvancedQueryDiffReviewPanel
    Inherits XtraUserControl

    ''' <summary>
    ''' Equal marks a line present in both texts, Delete a line only in the current text, and Insert
    ''' a line only in the proposed text.
    ''' </summary>
    Private Enum DiffKind
        [Equal]
        Delete
        Insert
    End Enum

    ''' <summary>
    ''' Chooses the colour pair in AppendLine; Rejected is used in the right pane for an unchecked
    ''' hunk, where the current lines are shown in place of the proposed ones.
    ''' </summary>
    Private Enum DiffLineColor
        Normal
        Added
        Removed
        Rejected
    End Enum

    Private NotInheritable Class DiffOperation
        Public ReadOnly Kind As DiffKind
        Public ReadOnly Text As String

        Public Sub New(operationKind As DiffKind, operationText As String)
            Me.Kind = operationKind
            Me.Text = If(operationText, "")
        End Sub
    End Class

    ''' <summary>
    ''' An unchanged segment passes the same list as both sides with HunkIndex -1; a change segment
    ''' holds deleted lines as CurrentLines and inserted lines as ProposedLines, and either list may
    ''' be empty. Start lines are 1-based positions in each text.
    ''' </summary>
    Private NotInheritable Class DiffSegment
        Public ReadOnly CurrentLines As List(Of String)
        Public ReadOnly ProposedLines As List(Of String)
        Public ReadOnly HunkIndex As Integer
        Public ReadOnly CurrentStartLine As Integer
        Public ReadOnly ProposedStartLine As Integer

        Public Sub New(currentLineList As List(Of String),
                       proposedLineList As List(Of String),
                       segmentHunkIndex As Integer,
                       currentStart As Integer,
                       proposedStart As Integer)
            Me.CurrentLines = If(currentLineList, New List(Of String)())
            Me.ProposedLines = If(proposedLineList, New List(Of String)())
            Me.HunkIndex = segmentHunkIndex
            Me.CurrentStartLine = Math.Max(1, currentStart)
            Me.ProposedStartLine = Math.Max(1, proposedStart)
        End Sub

        Public ReadOnly Property IsChange As Boolean
            Get
                Return Me.HunkIndex >= 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' ResizeRedraw makes the whole panel repaint on resize; without it the previous right and
    ''' bottom border lines would stay painted inside the grown area.
    ''' </summary>
    Private NotInheritable Class FlatBorderPanel
        Inherits Panel

        Private Shared ReadOnly BorderPenColor As Color = Color.FromArgb(203, 213, 225)

        Public Sub New()
            MyBase.SetStyle(ControlStyles.ResizeRedraw, True)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Me.ClientSize.Width <= 0 Then Return
            If Me.ClientSize.Height <= 0 Then Return

            Using pen As New Pen(BorderPenColor)
                ' Width and height are reduced by one because DrawRectangle includes the far edge,
                ' which would otherwise fall outside the client area.
                e.Graphics.DrawRectangle(pen, 0, 0, Me.ClientSize.Width - 1, Me.ClientSize.Height - 1)
            End Using
        End Sub
    End Class

    Private ReadOnly header As LabelControl
    Private ReadOnly hunkListHost As Panel
    Private ReadOnly hunkList As CheckedListBox
    Private ReadOnly bodyPanel As Panel
    Private ReadOnly diffSplit As SplitContainer
    Private ReadOnly leftBox As RichTextBox
    Private ReadOnly rightBox As RichTextBox
    Private ReadOnly applyButton As SimpleButton
    Private ReadOnly discardButton As SimpleButton

    Private currentSql As String = ""
    Private proposedSql As String = ""
    Private segments As New List(Of DiffSegment)()
    ''' <summary>
    ''' One flag per change segment, indexed by HunkIndex; RebuildSegments resets every entry to
    ''' True.
    ''' </summary>
    Private acceptedHunks As New List(Of Boolean)()
    ''' <summary>
    ''' Set while the checkbox list is rebuilt so HunkList_ItemCheck ignores checks that were not
    ''' made by the user.
    ''' </summary>
    Private suppressHunkEvents As Boolean = False

    Public Event ApplyRequested As EventHandler
    Public Event DiscardRequested As EventHandler

    ''' <summary>
    ''' WinForms docks controls from the last one added to the first, so the footer takes the bottom
    ''' first, then header and compareHeader stack at the top, and bodyPanel fills what remains; the
    ''' same rule inside bodyPanel docks the hunk list left before the split fills.
    ''' </summary>
    Public Sub New()
        Me.Dock = DockStyle.Fill
        Me.Padding = New Padding(0)

        header = New LabelControl() With {
            .Dock = DockStyle.Top,
            .AutoSizeMode = LabelAutoSizeMode.None,
            .Height = 42,
            .Padding = New Padding(10, 8, 10, 0)
        }

        Dim compareHeader As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 26,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(6, 0, 6, 0)
        }
        compareHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        compareHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        compareHeader.Controls.Add(New LabelControl() With {
            .Text = "Current Advanced Query",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 5, 0, 0)
        }, 0, 0)
        compareHeader.Controls.Add(New LabelControl() With {
            .Text = "Selected Result",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 5, 0, 0)
        }, 1, 0)

        hunkList = New CheckedListBox() With {
            .Dock = DockStyle.Fill,
            .CheckOnClick = True,
            .IntegralHeight = False,
            .BorderStyle = BorderStyle.None,
            .Font = New Font("Segoe UI", 8.25F)
        }
        AddHandler hunkList.ItemCheck, AddressOf HunkList_ItemCheck

        hunkListHost = New Panel() With {
            .Dock = DockStyle.Left,
            .Width = 178,
            .Padding = New Padding(0, 1, 8, 0)
        }
        hunkListHost.Controls.Add(hunkList)

        diffSplit = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical,
            .Padding = New Padding(6, 0, 6, 0),
            .SplitterWidth = 6
        }

        leftBox = CreateDiffTextBox()
        rightBox = CreateDiffTextBox()
        diffSplit.Panel1.Controls.Add(CreateDiffTextBoxHost(leftBox))
        diffSplit.Panel2.Controls.Add(CreateDiffTextBoxHost(rightBox))
        ' Re-centres the splitter whenever the split is resized, so the two panes stay equal
        ' width.
        AddHandler diffSplit.SizeChanged, AddressOf SetEvenSplit

        bodyPanel = New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6, 0, 6, 0)
        }
        bodyPanel.Controls.Add(diffSplit)
        bodyPanel.Controls.Add(hunkListHost)

        Dim footer As New PanelControl() With {
            .Dock = DockStyle.Bottom,
            .Height = 42,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        }

        discardButton = New SimpleButton() With {
            .Text = "Discard",
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .Size = New Size(82, 26)
        }

        applyButton = New SimpleButton() With {
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .Size = New Size(96, 26)
        }

        ' The buttons are positioned by hand: Apply sits 10 pixels from the right edge and Discard
        ' 8 pixels to its left, both 8 pixels from the top.
        AddHandler footer.Resize, Sub()
                                     Me.applyButton.Left = footer.ClientSize.Width - Me.applyButton.Width - 10
                                     Me.discardButton.Left = Me.applyButton.Left - Me.discardButton.Width - 8
                                     Me.applyButton.Top = 8
                                     Me.discardButton.Top = 8
                                 End Sub
        AddHandler applyButton.Click, Sub() RaiseEvent ApplyRequested(Me, EventArgs.Empty)
        AddHandler discardButton.Click, Sub() RaiseEvent DiscardRequested(Me, EventArgs.Empty)

        footer.Controls.Add(discardButton)
        footer.Controls.Add(applyButton)

        Me.Controls.Add(bodyPanel)
        Me.Controls.Add(compareHeader)
        Me.Controls.Add(header)
        Me.Controls.Add(footer)
    End Sub

    ''' <summary>
    ''' The order matters: RebuildSegments must run before PopulateHunkList because the list is
    ''' built from acceptedHunks and segments. Every hunk starts accepted, so until the user
    ''' unchecks one, the effective SQL is the proposed text with its line endings normalised.
    ''' </summary>
    Public Sub LoadDiff(currentSql As String, proposedSql As String, applyAndRun As Boolean)
        SetEvenSplit()
        Me.currentSql = If(currentSql, "")
        Me.proposedSql = If(proposedSql, "")
        header.Text = If(applyAndRun,
                         "Review Bridgit's SQL before applying and running.",
                         "Review Bridgit's SQL before applying.")
        ' A doubled ampersand shows as one literal ampersand, since a single one would mark a
        ' keyboard mnemonic.
        applyButton.Text = If(applyAndRun, "Apply && Run", "Apply")
        RebuildSegments()
        PopulateHunkList()
        RenderDiff()
        SetEvenSplit()
    End Sub

    ''' <summary>
    ''' Unchanged segments always contribute their lines; each change contributes its proposed lines
    ''' if checked, otherwise its current lines. Example: current "A,B,C" and proposed "A,X,C" give
    ''' one hunk B to X, so the result is "A X C" when checked and "A B C" when unchecked, joined
    ''' with Environment.NewLine.
    ''' </summary>
    Public Function GetEffectiveSql() As String
        ' With no segments, which happens when both texts are empty, the proposed text is returned
        ' unchanged.
        If segments Is Nothing OrElse segments.Count = 0 Then Return proposedSql

        Dim lines As New List(Of String)()
        For Each segment As DiffSegment In segments
            If segment.IsChange Then
                Dim accepted = segment.HunkIndex >= 0 AndAlso
                               segment.HunkIndex < acceptedHunks.Count AndAlso
                               acceptedHunks(segment.HunkIndex)
                lines.AddRange(If(accepted, segment.ProposedLines, segment.CurrentLines))
            Else
                lines.AddRange(segment.CurrentLines)
            End If
        Next
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' True only when at least one hunk is unchecked; with no hunks it is False.
    ''' </summary>
    Public Function HasPartialSelection() As Boolean
        Return acceptedHunks IsNot Nothing AndAlso
               acceptedHunks.Count > 0 AndAlso
               acceptedHunks.Any(Function(accepted) Not accepted)
    End Function

    ''' <summary>
    ''' Setting SplitterDistance outside the allowed range is rejected by SplitContainer, so the
    ''' method returns early when the control has no width or the minimum sizes cannot both fit.
    ''' </summary>
    Private Sub SetEvenSplit()
        If diffSplit Is Nothing Then Return

        Dim availableWidth As Integer = diffSplit.ClientSize.Width
        If availableWidth <= 0 Then Return

        Dim minLeft As Integer = Math.Max(1, diffSplit.Panel1MinSize)
        Dim minRight As Integer = Math.Max(1, diffSplit.Panel2MinSize)
        Dim maxDistance As Integer = availableWidth - minRight
        If maxDistance < minLeft Then Return

        ' For example, with a width of 600 and minimum sizes of 25, maxDistance is 575 and the
        ' splitter goes to 300; CInt rounds half to even, so a width of 601 also gives 300.
        Dim targetDistance As Integer = CInt(availableWidth / 2.0)
        Dim safeDistance As Integer = Math.Max(minLeft, Math.Min(maxDistance, targetDistance))

        If safeDistance >= minLeft AndAlso safeDistance <= maxDistance AndAlso diffSplit.SplitterDistance <> safeDistance Then
            diffSplit.SplitterDistance = safeDistance
        End If
    End Sub

    ''' <summary>
    ''' Word wrap is off and the font is monospaced, so each logical line stays on one visual row
    ''' and the left and right rows line up.
    ''' </summary>
    Private Shared Function CreateDiffTextBox() As RichTextBox
        Dim rtb As New RichTextBox() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .BorderStyle = BorderStyle.None,
            .BackColor = Color.White,
            .Font = New Font("Consolas", 9.0F),
            .WordWrap = False,
            .ScrollBars = RichTextBoxScrollBars.Both,
            .DetectUrls = False
        }
        Return rtb
    End Function

    Private Shared Function CreateDiffTextBoxHost(box As RichTextBox) As Control
        Dim host As New FlatBorderPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(1)
        }
        host.Controls.Add(box)
        Return host
    End Function

    ''' <summary>
    ''' Within a change segment the shorter side is padded with blank rows, so both panes get the
    ''' same number of rows per segment and stay aligned. Example: deleting B and C while inserting
    ''' X gives left "- B", "- C" and right "+ X" plus one blank row. If that hunk is unchecked, the
    ''' right pane shows "  B", "  C" in the Rejected colour instead.
    ''' </summary>
    Private Sub RenderDiff()
        leftBox.Clear()
        rightBox.Clear()

        ' Rebuilding an empty segment list still yields no segments when both texts are empty, so
        ' the loop below simply draws nothing.
        If segments Is Nothing OrElse segments.Count = 0 Then RebuildSegments()
        For Each segment As DiffSegment In segments
            If segment.IsChange Then
                Dim accepted = segment.HunkIndex >= 0 AndAlso
                               segment.HunkIndex < acceptedHunks.Count AndAlso
                               acceptedHunks(segment.HunkIndex)
                Dim selectedLines = If(accepted, segment.ProposedLines, segment.CurrentLines)
                Dim currentLines = segment.CurrentLines
                For lineIndex As Integer = 0 To Math.Max(currentLines.Count, selectedLines.Count) - 1
                    AppendLine(leftBox, If(lineIndex < currentLines.Count, "- " & currentLines(lineIndex), ""), If(lineIndex < currentLines.Count, DiffLineColor.Removed, DiffLineColor.Normal))
                    If accepted Then
                        AppendLine(rightBox, If(lineIndex < selectedLines.Count, "+ " & selectedLines(lineIndex), ""), If(lineIndex < selectedLines.Count, DiffLineColor.Added, DiffLineColor.Normal))
                    Else
                        AppendLine(rightBox, If(lineIndex < selectedLines.Count, "  " & selectedLines(lineIndex), ""), If(lineIndex < selectedLines.Count, DiffLineColor.Rejected, DiffLineColor.Normal))
                    End If
                Next
            Else
                For Each item In segment.CurrentLines
                    AppendLine(leftBox, "  " & item, DiffLineColor.Normal)
                    AppendLine(rightBox, "  " & item, DiffLineColor.Normal)
                Next
            End If
        Next

        ' Moves the caret to the start of each pane and scrolls there, so a repaint after a toggle
        ' starts from the top of both panes.
        leftBox.SelectionStart = 0
        rightBox.SelectionStart = 0
        leftBox.ScrollToCaret()
        rightBox.ScrollToCaret()
    End Sub

    Private Sub RebuildSegments()
        Dim currentLines = SplitLines(currentSql)
        Dim proposedLines = SplitLines(proposedSql)
        Dim operations = BuildDiff(currentLines, proposedLines)
        Dim result As New List(Of DiffSegment)()
        Dim index As Integer = 0
        Dim hunkIndex As Integer = 0
        Dim currentLineNumber As Integer = 1
        Dim proposedLineNumber As Integer = 1
        Do While index < operations.Count
            If operations(index).Kind = DiffKind.Equal Then
                Dim equalLines As New List(Of String)()
                Dim currentStartLine = currentLineNumber
                Dim proposedStartLine = proposedLineNumber
                Do While index < operations.Count AndAlso operations(index).Kind = DiffKind.Equal
                    equalLines.Add(operations(index).Text)
                    currentLineNumber += 1
                    proposedLineNumber += 1
                    index += 1
                Loop
                result.Add(New DiffSegment(equalLines, equalLines, -1, currentStartLine, proposedStartLine))
            Else
                Dim currentHunk As New List(Of String)()
                Dim proposedHunk As New List(Of String)()
                Dim currentStartLine = currentLineNumber
                Dim proposedStartLine = proposedLineNumber
                Do While index < operations.Count AndAlso operations(index).Kind <> DiffKind.Equal
                    If operations(index).Kind = DiffKind.Delete Then
                        currentHunk.Add(operations(index).Text)
                        currentLineNumber += 1
                    ElseIf operations(index).Kind = DiffKind.Insert Then
                        proposedHunk.Add(operations(index).Text)
                        proposedLineNumber += 1
                    End If
                    index += 1
                Loop
                result.Add(New DiffSegment(currentHunk, proposedHunk, hunkIndex, currentStartLine, proposedStartLine))
                hunkIndex += 1
            End If
        Loop
        segments = result
        ' The number of flags equals the number of change segments, and any earlier user choices
        ' are discarded.
        acceptedHunks = Enumerable.Repeat(True, hunkIndex).ToList()
    End Sub

    Private Sub PopulateHunkList()
        suppressHunkEvents = True
        Try
            hunkList.Items.Clear()
            For i As Integer = 0 To acceptedHunks.Count - 1
                Dim segment As DiffSegment = segments.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.HunkIndex = i)
                hunkList.Items.Add(BuildHunkLabel(i, segment), acceptedHunks(i))
            Next
            ' Hides the checkbox column when there are no changes, so the text panes take the full
            ' width.
            hunkListHost.Visible = acceptedHunks.Count > 0
        Finally
            suppressHunkEvents = False
        End Try
    End Sub

    Private Shared Function BuildHunkLabel(index As Integer, segment As DiffSegment) As String
        If segment Is Nothing Then
            Return $"Change {index + 1}"
        End If

        If segment.CurrentLines.Count = 0 Then
            Return $"Insert at {segment.CurrentStartLine}: +{segment.ProposedLines.Count}"
        End If

        If segment.ProposedLines.Count = 0 Then
            Return $"Remove {FormatLineRange(segment.CurrentStartLine, segment.CurrentLines.Count)}"
        End If

        Return $"{FormatLineRange(segment.CurrentStartLine, segment.CurrentLines.Count)} -> {FormatLineRange(segment.ProposedStartLine, segment.ProposedLines.Count)}"
    End Function

    Private Shared Function FormatLineRange(startLine As Integer, count As Integer) As String
        Dim safeStart As Integer = Math.Max(1, startLine)
        Dim safeCount As Integer = Math.Max(0, count)
        If safeCount <= 1 Then Return $"Line {safeStart}"
        Return $"Lines {safeStart}-{safeStart + safeCount - 1}"
    End Function

    ''' <summary>
    ''' ItemCheck fires before the checked state changes, so reading GetItemChecked here would
    ''' return the old value. BeginInvoke defers the read and the repaint until after the change is
    ''' applied.
    ''' </summary>
    Private Sub HunkList_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If suppressHunkEvents OrElse e.Index < 0 OrElse e.Index >= acceptedHunks.Count Then Return
        BeginInvoke(New Action(Sub()
                                   acceptedHunks(e.Index) = hunkList.GetItemChecked(e.Index)
                                   RenderDiff()
                               End Sub))
    End Sub

    ''' <summary>
    ''' CRLF and lone CR are both normalised to LF before splitting. An empty or null string yields
    ''' zero lines rather than one empty line, and a trailing newline yields a final empty line.
    ''' </summary>
    Private Shared Function SplitLines(value As String) As List(Of String)
        Dim normalized As String = If(value, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        If normalized.Length = 0 Then Return New List(Of String)()
        Return normalized.Split({vbLf}, StringSplitOptions.None).ToList()
    End Function

    ''' <summary>
    ''' table(i, j) holds the length of the longest common subsequence of left from i and right from
    ''' j. The table has one extra row and column of zeros, so the i + 1 and j + 1 reads at the
    ''' edges are valid. Comparison is ordinal, so any difference in case or whitespace makes lines
    ''' unequal.
    ''' </summary>
    Private Shared Function BuildDiff(left As List(Of String), right As List(Of String)) As List(Of DiffOperation)
        Dim table(left.Count, right.Count) As Integer

        For i As Integer = left.Count - 1 To 0 Step -1
            For j As Integer = right.Count - 1 To 0 Step -1
                If String.Equals(left(i), right(j), StringComparison.Ordinal) Then
                    table(i, j) = table(i + 1, j + 1) + 1
                Else
                    table(i, j) = Math.Max(table(i + 1, j), table(i, j + 1))
                End If
            Next
        Next

        Dim operations As New List(Of DiffOperation)()
        Dim leftIndex As Integer = 0
        Dim rightIndex As Integer = 0

        Do While leftIndex < left.Count AndAlso rightIndex < right.Count
            If String.Equals(left(leftIndex), right(rightIndex), StringComparison.Ordinal) Then
                operations.Add(New DiffOperation(DiffKind.Equal, left(leftIndex)))
                leftIndex += 1
                rightIndex += 1
            ElseIf table(leftIndex + 1, rightIndex) >= table(leftIndex, rightIndex + 1) Then
                operations.Add(New DiffOperation(DiffKind.Delete, left(leftIndex)))
                leftIndex += 1
            Else
                operations.Add(New DiffOperation(DiffKind.Insert, right(rightIndex)))
                rightIndex += 1
            End If
        Loop

        ' Once either list is exhausted, the rest of the other list is all deletions or all
        ' insertions.
        Do While leftIndex < left.Count
            operations.Add(New DiffOperation(DiffKind.Delete, left(leftIndex)))
            leftIndex += 1
        Loop

        Do While rightIndex < right.Count
            operations.Add(New DiffOperation(DiffKind.Insert, right(rightIndex)))
            rightIndex += 1
        Loop

        Return operations
    End Function

    ''' <summary>
    ''' The appended text includes the newline, so the background colour spans the whole row.
    ''' Afterwards the selection is collapsed at the end and the colours are reset, so the next
    ''' append does not inherit this line's colours.
    ''' </summary>
    Private Shared Sub AppendLine(box As RichTextBox, text As String, lineColor As DiffLineColor)
        Dim start As Integer = box.TextLength
        box.AppendText(text & Environment.NewLine)
        box.Select(start, box.TextLength - start)
        Select Case lineColor
            Case DiffLineColor.Added
                box.SelectionBackColor = Color.FromArgb(221, 244, 224)
                box.SelectionColor = Color.FromArgb(17, 94, 52)
            Case DiffLineColor.Removed
                box.SelectionBackColor = Color.FromArgb(255, 226, 226)
                box.SelectionColor = Color.FromArgb(153, 27, 27)
            Case DiffLineColor.Rejected
                box.SelectionBackColor = Color.FromArgb(255, 247, 214)
                box.SelectionColor = Color.FromArgb(92, 65, 7)
            Case Else
                box.SelectionBackColor = Color.White
                box.SelectionColor = Color.FromArgb(31, 41, 55)
        End Select
        box.Select(box.TextLength, 0)
        box.SelectionBackColor = Color.White
        box.SelectionColor = Color.FromArgb(31, 41, 55)
    End Sub

End Class
