' Lets the user pick saved view files (.vdm or .vdmv) and an output folder, then rewrites the
' finished-report and sub-report sections of each view and writes the result under the same file
' name in that folder. The Upgrade click validates the inputs, finds outputs that already exist,
' asks whether to overwrite, skip or cancel, and converts the files one after another on a
' background task. ConvertSingleView loads and converts each report, and
' RewriteFinishedReportSections splices the converted lines back between the section markers of
' the original text. Layout is recalculated on Shown and Resize from the DPI scale. Option Compare
' Text makes the marker comparisons with = and <> case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Windows.Forms
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraEditors

Partial Public Class FinishedReportBatchConvertForm
  Inherits DevExpress.XtraEditors.XtraForm

  ''' <summary>
  ''' Set only by SetBusyState, together with enabling or disabling the input controls.
  ''' </summary>
  Private isBusy As Boolean
  ''' <summary>
  ''' Ensures the DPI-scaled minimum size is applied only the first time the form is shown.
  ''' </summary>
  Private hasAppliedInitialLayout As Boolean

  ''' <summary>
  ''' Result of the overwrite prompt; CancelBatch returns before any file is written.
  ''' </summary>
  Private Enum OverwriteChoice
    OverwriteMatching
    SkipMatching
    CancelBatch
  End Enum

  ''' <summary>
  ''' The controls are built in code, and these bounds are unscaled 96-DPI values that
  ''' LayoutFormControls replaces once the form is shown.
  ''' </summary>
  Public Sub New()
    lblFiles = New DevExpress.XtraEditors.LabelControl()
    lblOutput = New DevExpress.XtraEditors.LabelControl()
    lstFiles = New DevExpress.XtraEditors.ListBoxControl()
    txtOutputFolder = New DevExpress.XtraEditors.ButtonEdit()
    btnSelectFiles = New DevExpress.XtraEditors.SimpleButton()
    btnConvert = New DevExpress.XtraEditors.SimpleButton()
    btnCancel = New DevExpress.XtraEditors.SimpleButton()
    lblStatus = New DevExpress.XtraEditors.LabelControl()
    ofdViews = New OpenFileDialog()
    fbdOutput = New FolderBrowserDialog()
    Text = "Finished Report Batch Upgrade"
    StartPosition = FormStartPosition.CenterParent
    ShowIcon = False
    AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
    Width = 920
    Height = 660
    ' This minimum is unscaled; ApplyScaledMinimumSize raises it by the DPI factor.
    MinimumSize = New Size(760, 500)
    MinimizeBox = False
    MaximizeBox = False

    btnSelectFiles.Text = "Select Views"
    btnSelectFiles.SetBounds(12, 12, 160, 36)
    btnSelectFiles.Anchor = AnchorStyles.Top Or AnchorStyles.Left
    AddHandler btnSelectFiles.Click, AddressOf BtnSelectFiles_Click

    lblOutput.Text = "Output Folder"
    lblOutput.SetBounds(12, 56, 160, 20)

    txtOutputFolder.SetBounds(12, 80, 864, 36)
    txtOutputFolder.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
    txtOutputFolder.Properties.ReadOnly = True
    txtOutputFolder.Properties.Buttons.Clear()
    ' The handler does not check which button was pressed, because this Ellipsis-glyph button is the
    ' only one and it opens the folder browser.
    txtOutputFolder.Properties.Buttons.Add(New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis))
    AddHandler txtOutputFolder.ButtonClick, AddressOf TxtOutputFolder_ButtonClick

    btnConvert.Text = "Upgrade"
    btnConvert.SetBounds(760, 584, 116, 36)
    btnConvert.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    AddHandler btnConvert.Click, AddressOf BtnConvert_Click

    btnCancel.Text = "Cancel"
    btnCancel.SetBounds(636, 584, 116, 36)
    btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    ' Close is unreachable during a batch because SetBusyState disables this button.
    AddHandler btnCancel.Click, Sub() Close()

    lblFiles.Text = "Selected Views"
    lblFiles.SetBounds(12, 128, 160, 20)

    lstFiles.SetBounds(12, 152, 864, 380)
    lstFiles.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

    lblStatus.SetBounds(12, 544, 864, 28)
    lblStatus.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
    lblStatus.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None

    Controls.Add(lblFiles)
    Controls.Add(lblOutput)
    Controls.Add(btnSelectFiles)
    Controls.Add(txtOutputFolder)
    Controls.Add(btnConvert)
    Controls.Add(btnCancel)
    Controls.Add(lstFiles)
    Controls.Add(lblStatus)

    AddHandler Shown, AddressOf FinishedReportBatchConvertForm_Shown
    AddHandler Resize, AddressOf FinishedReportBatchConvertForm_Resize

    ofdViews.Multiselect = True
    ' Both extensions are accepted; ConvertSingleView uses the extension to decide whether the
    ' file is parsed as CSV.
    ofdViews.Filter = "VDM Views (*.vdm;*.vdmv)|*.vdm;*.vdmv"
    ofdViews.Title = "Select Views to Upgrade"

    ' Must run after the dialogs, text box and status label exist, because it writes into all of
    ' them.
    InitializeDefaultPaths()
  End Sub

  ''' <summary>
  ''' Creates the configured view folder if it is missing and ignores any creation error; the second
  ''' Exists check then decides whether the folder becomes the default for both dialogs and the
  ''' output box.
  ''' </summary>
  Private Sub InitializeDefaultPaths()
    Dim defaultViewFolder = GlobalVars.VDMSettings.DefaultViewDirectory
    If String.IsNullOrWhiteSpace(defaultViewFolder) Then Return
    Try
      If Not Directory.Exists(defaultViewFolder) Then
        Directory.CreateDirectory(defaultViewFolder)
      End If
    Catch
    End Try
    If Not Directory.Exists(defaultViewFolder) Then Return
    ofdViews.InitialDirectory = defaultViewFolder
    fbdOutput.SelectedPath = defaultViewFolder
    txtOutputFolder.Text = defaultViewFolder
    lblStatus.Text = $"Defaulting view selection and output folder to {defaultViewFolder}."
  End Sub

  ''' <summary>
  ''' Shown fires after the handle exists, so the DPI reported for the form is available for scaling
  ''' here.
  ''' </summary>
  Private Sub FinishedReportBatchConvertForm_Shown(sender As Object, e As EventArgs)
    If Not hasAppliedInitialLayout Then
      ApplyScaledMinimumSize()
      hasAppliedInitialLayout = True
    End If
    LayoutFormControls()
  End Sub

  Private Sub FinishedReportBatchConvertForm_Resize(sender As Object, e As EventArgs)
    LayoutFormControls()
  End Sub

  ''' <summary>
  ''' Example at 144 DPI: the scale is 1.5, so the minimum becomes 1140 x 750; Ceiling rounds up,
  ''' Max keeps any larger existing minimum, and the current size grows to fit.
  ''' </summary>
  Private Sub ApplyScaledMinimumSize()
    Dim scaleFactor = GetDpiScale()
    Dim minimumWidth = Math.Max(MinimumSize.Width, CInt(Math.Ceiling(760 * scaleFactor)))
    Dim minimumHeight = Math.Max(MinimumSize.Height, CInt(Math.Ceiling(500 * scaleFactor)))
    MinimumSize = New Size(minimumWidth, minimumHeight)
    If Width < minimumWidth Then Width = minimumWidth
    If Height < minimumHeight Then Height = minimumHeight
  End Sub

  ''' <summary>
  ''' Header controls are stacked from the top, the buttons and status label are placed from the
  ''' bottom, and the list fills the gap between them; a zero client area, as when minimized, skips
  ''' layout.
  ''' </summary>
  Private Sub LayoutFormControls()
    If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return

    Dim scaleFactor = GetDpiScale()
    Dim outer = CInt(Math.Round(12 * scaleFactor))
    Dim section = CInt(Math.Round(12 * scaleFactor))
    Dim controlSpacing = CInt(Math.Round(4 * scaleFactor))
    Dim buttonSpacing = CInt(Math.Round(8 * scaleFactor))
    ' Each size is the larger of a scaled base value and the measured text plus padding, so larger
    ' fonts enlarge the controls beyond plain DPI scaling.
    Dim buttonHeight = Math.Max(CInt(Math.Round(36 * scaleFactor)), TextRenderer.MeasureText("Upgrade", btnConvert.Font).Height + CInt(Math.Round(14 * scaleFactor)))
    Dim fieldHeight = Math.Max(CInt(Math.Round(36 * scaleFactor)), TextRenderer.MeasureText("Ag", txtOutputFolder.Font).Height + CInt(Math.Round(16 * scaleFactor)))
    Dim statusHeight = Math.Max(CInt(Math.Round(52 * scaleFactor)), TextRenderer.MeasureText("Ag", lblStatus.Font).Height * 2)
    Dim selectWidth = Math.Max(CInt(Math.Round(160 * scaleFactor)), TextRenderer.MeasureText(btnSelectFiles.Text, btnSelectFiles.Font).Width + CInt(Math.Round(32 * scaleFactor)))
    Dim convertWidth = Math.Max(CInt(Math.Round(116 * scaleFactor)), TextRenderer.MeasureText(btnConvert.Text, btnConvert.Font).Width + CInt(Math.Round(34 * scaleFactor)))

    SuspendLayout()

    btnSelectFiles.SetBounds(outer, outer, selectWidth, buttonHeight)

    lblOutput.SetBounds(outer, btnSelectFiles.Bottom + section, ClientSize.Width - (outer * 2), lblOutput.Height)
    txtOutputFolder.SetBounds(outer, lblOutput.Bottom + controlSpacing, ClientSize.Width - (outer * 2), fieldHeight)

    lblFiles.SetBounds(outer, txtOutputFolder.Bottom + section, ClientSize.Width - (outer * 2), lblFiles.Height)
    btnConvert.SetBounds(ClientSize.Width - outer - convertWidth, ClientSize.Height - outer - buttonHeight, convertWidth, buttonHeight)
    ' Cancel reuses convertWidth so both bottom buttons have the same width, separated by
    ' buttonSpacing.
    btnCancel.SetBounds(btnConvert.Left - buttonSpacing - convertWidth, btnConvert.Top, convertWidth, buttonHeight)

    Dim statusTop = btnConvert.Top - section - statusHeight
    ' The status label runs from the left margin to one margin short of the Cancel button, and is
    ' never narrower than 220 scaled pixels.
    Dim statusWidth = Math.Max(CInt(Math.Round(220 * scaleFactor)), btnCancel.Left - (outer * 2))
    lblStatus.SetBounds(outer, statusTop, statusWidth, statusHeight)

    Dim listTop = lblFiles.Bottom + controlSpacing
    Dim listBottom = statusTop - section
    ' Example at scale 1.0 with a 900 x 620 client area: buttons at 572, status top 508, list
    ' bottom 496; the list is never shorter than 140 scaled pixels.
    Dim listHeight = Math.Max(CInt(Math.Round(140 * scaleFactor)), listBottom - listTop)
    lstFiles.SetBounds(outer, listTop, ClientSize.Width - (outer * 2), listHeight)

    ResumeLayout()
  End Sub

  ''' <summary>
  ''' A non-positive DPI reading falls back to 1; for example, 120 DPI gives 1.25.
  ''' </summary>
  Private Function GetDpiScale() As Double
    If Net48.DeviceDpi(Me) <= 0 Then Return 1
    Return CDbl(Net48.DeviceDpi(Me)) / 96.0
  End Function

  ''' <summary>
  ''' Each selection replaces the whole list, and the folder of the first chosen file becomes the
  ''' starting folder for the next dialog.
  ''' </summary>
  Private Sub BtnSelectFiles_Click(sender As Object, e As EventArgs)
    If ofdViews.ShowDialog(Me) <> DialogResult.OK Then Return
    lstFiles.Items.Clear()
    For Each fileName In ofdViews.FileNames
      lstFiles.Items.Add(fileName)
    Next
    Dim initialDirectory As String = Path.GetDirectoryName(ofdViews.FileNames.FirstOrDefault())
    If Not String.IsNullOrWhiteSpace(initialDirectory) AndAlso Directory.Exists(initialDirectory) Then
      ofdViews.InitialDirectory = initialDirectory
    End If
    lblStatus.Text = $"{ofdViews.FileNames.Length} view(s) selected."
  End Sub

  ''' <summary>
  ''' Opens the browser on the current output folder when it still exists.
  ''' </summary>
  Private Sub TxtOutputFolder_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
    If Directory.Exists(txtOutputFolder.Text) Then
      fbdOutput.SelectedPath = txtOutputFolder.Text
    End If
    If fbdOutput.ShowDialog(Me) <> DialogResult.OK Then Return
    txtOutputFolder.Text = fbdOutput.SelectedPath
    lblStatus.Text = $"Output folder set to {txtOutputFolder.Text}."
  End Sub

  ''' <summary>
  ''' Runs as Async Sub so the UI thread stays responsive while the conversion loop runs on a
  ''' background task.
  ''' </summary>
  Private Async Sub BtnConvert_Click(sender As Object, e As EventArgs)
    If lstFiles.Items.Count = 0 Then
      XtraMessageBox.Show(Me, "Please select at least one view.", "No Views Selected")
      Return
    End If

    If String.IsNullOrWhiteSpace(txtOutputFolder.Text) OrElse Not Directory.Exists(txtOutputFolder.Text) Then
      XtraMessageBox.Show(Me, "Please select a valid output folder.", "No Output Folder")
      Return
    End If

    ' Converts list items to path strings and drops blank entries.
    Dim selectedFiles = lstFiles.Items.Cast(Of Object)() _
                                       .Select(Function(item) item.ToString()) _
                                       .Where(Function(pathValue) Not String.IsNullOrWhiteSpace(pathValue)) _
                                       .ToList()
    Dim outputFolder = txtOutputFolder.Text
    ' Holds source paths, not destination paths, so the skip branch can filter selectedFiles
    ' against it directly.
    Dim matchingExistingFiles = GetFilesThatWouldBeOverwritten(selectedFiles, outputFolder)
    Dim choice = PromptForOverwriteChoice(matchingExistingFiles.Count)
    If choice = OverwriteChoice.CancelBatch Then
      lblStatus.Text = "Batch upgrade cancelled."
      Return
    End If
    If choice = OverwriteChoice.SkipMatching Then
      ' The set compares ignoring case, so a source is removed even if its casing differs.
      selectedFiles = selectedFiles.Where(Function(sourceFile) Not matchingExistingFiles.Contains(sourceFile)).ToList()
    End If
    ' The message text assumes the skip choice is what emptied the list.
    If selectedFiles.Count = 0 Then
      lblStatus.Text = "No views were upgraded. Existing output files were skipped."
      XtraMessageBox.Show(Me, "No views were upgraded because those views already existed in the output folder and No was selected at the overwrite prompt.", "Batch Upgrade Skipped", MessageBoxButtons.OK, MessageBoxIcon.Information)
      Return
    End If

    SetBusyState(True)
    lblStatus.Text = "Upgrading selected views. Please wait..."

    Dim convertedCount = 0
    ' When skipping, every matching file counts as skipped; after overwriting, the count stays 0.
    Dim skippedCount = If(choice = OverwriteChoice.SkipMatching, matchingExistingFiles.Count, 0)
    Dim failed As New List(Of String)
    Dim splashHandle As IOverlaySplashScreenHandle = Nothing
    Try
      splashHandle = SplashScreenManager.ShowOverlayForm(Me)
      ' Files are processed one at a time inside the task, so failed and convertedCount are never
      ' touched concurrently, and they are read only after the Await returns to the UI thread.
      Await Task.Run(Sub()
                       For Each sourceFile In selectedFiles
                         ' A source that disappeared since selection is recorded as a failure
                         ' instead of stopping the batch.
                         If Not File.Exists(sourceFile) Then
                           failed.Add($"{Path.GetFileName(sourceFile)}: Source view file was not found at '{sourceFile}'.")
                           Continue For
                         End If
                         Try
                           Dim convertedLines = ConvertSingleView(sourceFile)
                           ' Only the file name is kept, so the output always sits directly in
                           ' outputFolder.
                           Dim destinationFile = Path.Combine(outputFolder, Path.GetFileName(sourceFile))
                           ' Writes UTF-8 without a byte-order mark.
                           File.WriteAllLines(destinationFile, convertedLines, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
                           convertedCount += 1
                         Catch ex As Exception
                           ' A failure on one file is recorded with its name and message, and the
                           ' loop continues with the next file.
                           failed.Add($"{Path.GetFileName(sourceFile)}: {ex.Message}")
                         End Try
                       Next
                     End Sub)
      ' The list is cleared only when every file succeeded, so after failures the same selection
      ' can be run again.
      If failed.Count = 0 Then
        lstFiles.Items.Clear()
        lblStatus.Text = BuildCompletionStatus(convertedCount, skippedCount, outputFolder)
        XtraMessageBox.Show(Me, BuildCompletionMessage(convertedCount, skippedCount, outputFolder), "Batch Upgrade Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
      Else
        lblStatus.Text = BuildIssueStatus(convertedCount, skippedCount, failed.Count)
        XtraMessageBox.Show(Me, BuildIssueMessage(convertedCount, skippedCount, failed), "Batch Upgrade Issues", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      End If
    Finally
      ' The Finally block closes the overlay, refreshes the main form and re-enables the controls
      ' even if reporting throws.
      If splashHandle IsNot Nothing Then SplashScreenManager.CloseOverlayForm(splashHandle)
      VDMMain.ResetForm()
      VDMMain.RefreshCurrentNavigationState()
      SetBusyState(False)
    End Try
  End Sub

  ''' <summary>
  ''' With no matches, the batch overwrites without asking; closing the dialog falls through to
  ''' CancelBatch.
  ''' </summary>
  Private Function PromptForOverwriteChoice(ByVal matchingCount As Integer) As OverwriteChoice
    If matchingCount = 0 Then Return OverwriteChoice.OverwriteMatching
    Dim result = XtraMessageBox.Show(Me, $"The output folder already contains {matchingCount} of the selected view(s). Select Yes to overwrite them, No to skip those views, or Cancel to stop the batch.", "Overwrite Views", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
    Select Case result
      Case DialogResult.Yes
        Return OverwriteChoice.OverwriteMatching
      Case DialogResult.No
        Return OverwriteChoice.SkipMatching
      Case Else
        Return OverwriteChoice.CancelBatch
    End Select
  End Function

  ''' <summary>
  ''' Returns an empty set when the output folder is blank after trimming; otherwise a source is
  ''' included when a same-named file exists in the folder.
  ''' </summary>
  Private Function GetFilesThatWouldBeOverwritten(ByVal selectedFiles As IEnumerable(Of String), ByVal outputFolder As String) As HashSet(Of String)
    Dim matchingFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    If String.IsNullOrWhiteSpace(NormalizePath(outputFolder)) Then Return matchingFiles
    For Each sourceFile In selectedFiles
      Dim destinationFile = Path.Combine(outputFolder, Path.GetFileName(sourceFile))
      If File.Exists(destinationFile) Then
        matchingFiles.Add(sourceFile)
      End If
    Next
    Return matchingFiles
  End Function

  ''' <summary>
  ''' Trims whitespace and trailing separators, so "C:\out\ " becomes "C:\out"; here it only serves
  ''' the blank check.
  ''' </summary>
  Private Shared Function NormalizePath(ByVal pathValue As String) As String
    If String.IsNullOrWhiteSpace(pathValue) Then Return String.Empty
    Return pathValue.Trim().TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
  End Function

  ''' <summary>
  ''' Disables every input control and shows the wait cursor while isWorking is True, and reverses
  ''' both when it is False.
  ''' </summary>
  Private Sub SetBusyState(ByVal isWorking As Boolean)
    isBusy = isWorking
    btnConvert.Enabled = Not isWorking
    btnSelectFiles.Enabled = Not isWorking
    txtOutputFolder.Enabled = Not isWorking
    btnCancel.Enabled = Not isWorking
    UseWaitCursor = isWorking
  End Sub

  ''' <summary>
  ''' The skipped clause is added only when something was skipped.
  ''' </summary>
  Private Shared Function BuildCompletionStatus(ByVal convertedCount As Integer, ByVal skippedCount As Integer, ByVal outputFolder As String) As String
    Dim summary = $"Upgraded {convertedCount} view(s) to {outputFolder}."
    If skippedCount > 0 Then
      summary &= $" Skipped: {skippedCount} existing."
    End If
    Return summary
  End Function

  ''' <summary>
  ''' Lines are joined with CRLF, and an empty entry produces a blank line in the message box.
  ''' </summary>
  Private Shared Function BuildCompletionMessage(ByVal convertedCount As Integer, ByVal skippedCount As Integer, ByVal outputFolder As String) As String
    Dim lines As New List(Of String) From {
      "Batch Upgrade FR completed successfully.",
      "",
      $"Upgraded {convertedCount} view(s) to:",
      outputFolder
    }
    If skippedCount > 0 Then
      lines.Add("")
      lines.Add($"Skipped {skippedCount} matching view(s) because those views already existed in the output folder and No was selected at the overwrite prompt.")
    End If
    Return String.Join(vbCrLf, lines)
  End Function

  Private Shared Function BuildIssueStatus(ByVal convertedCount As Integer, ByVal skippedCount As Integer, ByVal failedCount As Integer) As String
    Dim summary = $"Upgraded {convertedCount} view(s). Failed: {failedCount}."
    If skippedCount > 0 Then
      summary &= $" Skipped: {skippedCount} existing."
    End If
    Return summary
  End Function

  ''' <summary>
  ''' The failure details come last, one line each, after a blank separator line.
  ''' </summary>
  Private Shared Function BuildIssueMessage(ByVal convertedCount As Integer, ByVal skippedCount As Integer, ByVal failed As List(Of String)) As String
    Dim lines As New List(Of String) From {
      $"Batch Upgrade FR finished with {failed.Count} issue(s).",
      "",
      $"Upgraded {convertedCount} view(s)."
    }
    If skippedCount > 0 Then
      lines.Add($"Skipped {skippedCount} matching view(s) because those views already existed in the output folder and No was selected at the overwrite prompt.")
    End If
    lines.Add("")
    lines.AddRange(failed)
    Return String.Join(vbCrLf, lines)
  End Function

  ''' <summary>
  ''' Loads the view through CustomView.LoadView (CSV for .vdmv), converts the finished report and
  ''' each non-empty sub-report in list order, then splices them into the original text.
  ''' </summary>
  Private Shared Function ConvertSingleView(ByVal sourceFile As String) As String()
    Dim originalLines = File.ReadAllLines(sourceFile)
    Dim isCsv = String.Equals(Path.GetExtension(sourceFile), ".vdmv", StringComparison.OrdinalIgnoreCase)
    Dim report = CustomView.LoadView(sourceFile, isCsv, False, originalLines)
    If report.FinishedReport IsNot Nothing AndAlso report.FinishedReport.Count > 0 Then
      report.FinishedReport = ReportLayoutLoader.GetReportLinesAsXmlIfNeeded(report.FinishedReport)
    End If
    If report.SubReports IsNot Nothing Then
      For Each subReport In report.SubReports
        If subReport IsNot Nothing AndAlso subReport.Report IsNot Nothing AndAlso subReport.Report.Count > 0 Then
          subReport.Report = ReportLayoutLoader.GetReportLinesAsXmlIfNeeded(subReport.Report)
        End If
      Next
    End If
    Return RewriteFinishedReportSections(originalLines, report)
  End Function

  ''' <summary>
  ''' Copies the original lines, replacing the body of each marker block with the converted lines;
  ''' the nth StartSubReport block receives the nth sub-report. If an end marker is missing, the end
  ''' marker is not written and all remaining original lines are consumed.
  ''' </summary>
  Private Shared Function RewriteFinishedReportSections(ByVal originalLines As String(), ByVal report As ViewInfo) As String()
    Dim rewrittenLines As New List(Of String)()
    Dim subReportIndex = 0
    Dim index = 0
    While index < originalLines.Length
      ' A null line is treated as empty, so Trim and the comparisons do not fail on it.
      Dim currentLine = If(originalLines(index), String.Empty)
      Dim trimmedLine = currentLine.Trim()

      ' Example: Start, x, y, End becomes Start, the converted lines, End; the old lines x and y
      ' are dropped.
      If trimmedLine = "!!StartFinishedReport!!" Then
        rewrittenLines.Add("!!StartFinishedReport!!")
        If report.FinishedReport IsNot Nothing Then
          For Each reportLine In report.FinishedReport.Cast(Of String)()
            rewrittenLines.Add(SanitizeReportLine(reportLine))
          Next
        End If
        index += 1
        While index < originalLines.Length AndAlso originalLines(index).Trim() <> "!!EndFinishedReport!!"
          index += 1
        End While
        If index < originalLines.Length Then
          rewrittenLines.Add("!!EndFinishedReport!!")
        End If
      ElseIf trimmedLine = "!!StartSubReport!!" Then
        rewrittenLines.Add("!!StartSubReport!!")
        If report.SubReports IsNot Nothing AndAlso subReportIndex < report.SubReports.Count AndAlso report.SubReports(subReportIndex) IsNot Nothing AndAlso report.SubReports(subReportIndex).Report IsNot Nothing Then
          For Each reportLine In report.SubReports(subReportIndex).Report.Cast(Of String)()
            rewrittenLines.Add(SanitizeReportLine(reportLine))
          Next
        End If
        ' Advances even when no sub-report exists for this block, so later blocks stay paired with
        ' their own sub-reports.
        subReportIndex += 1
        index += 1
        While index < originalLines.Length AndAlso originalLines(index).Trim() <> "!!EndSubReport!!"
          index += 1
        End While
        If index < originalLines.Length Then
          rewrittenLines.Add("!!EndSubReport!!")
        End If
      Else
        rewrittenLines.Add(currentLine)
      End If

      ' Moves past the end marker or the plain line that was just handled.
      index += 1
    End While
    Return rewrittenLines.ToArray()
  End Function

  ''' <summary>
  ''' When a line contains an XML declaration after other text, everything before the first "&lt;"
  ''' is dropped; for example, "ab&lt;?xml ...&gt;" becomes "&lt;?xml ...&gt;". Leading
  ''' byte-order-mark and NUL characters are then removed.
  ''' </summary>
  Private Shared Function SanitizeReportLine(ByVal line As String) As String
    Dim sanitized = If(line, String.Empty)
    Dim xmlStartIndex = sanitized.IndexOf("<"c)
    If xmlStartIndex > 0 AndAlso sanitized.IndexOf("<?xml", StringComparison.OrdinalIgnoreCase) >= 0 Then
      sanitized = sanitized.Substring(xmlStartIndex)
    End If
    Return sanitized.TrimStart(ChrW(&HFEFF), ControlChars.NullChar)
  End Function

End Class
