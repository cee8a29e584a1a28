' Supplies the values and editors behind a date-style wizard parameter, and runs a parameter's
' default-value query to list the values it offers. Each input panel holds a DateEdit named
' "DateValue" and a ComboBoxEdit named "ReservedWordValue". A tagged left-side glyph button on
' either editor switches which one is visible. The panel's AccessibleDescription records the
' current mode, and the click handler reads it back on the next toggle. When a template word that
' still contains X or Y is chosen, the combo shows a tooltip and error text until numbers replace
' the letters.
Option Compare Text

Imports System.Text.RegularExpressions
Imports DevExpress.Skins
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository


Partial Public Class SchedulerWizard
    Inherits XtraForm

    ''' <summary>
    ''' Runs Parameter.DefaultValue as a query against the chosen connection and returns the first
    ''' column of the result as strings. A failure anywhere inside the inner Try is logged as a
    ''' warning, and the list gathered so far is returned, often empty. The progress panel is closed
    ''' in Finally on every path.
    ''' </summary>
    Private Function ProcessDefaultValueQuery(ByVal Parameter As ViewParameter) As List(Of String)
        Dim result As New List(Of String)
        Dim ProgressPanel As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
        Try
            ProgressPanel = ShowProgressPanel()
            Try
                If GlobalVars.RunInfo.IsVoV Then
                    ' In VoV runs, a job with a parameter of this name selects the connection
                    ' paired with that job's view file name. Exit For at the end only leaves the
                    ' parameter loop, so a later matching job can select again, and the last match
                    ' decides.
                    For count = 0 To GlobalVars.RunInfo.VoV.VoVJobs.Count - 1
                        For param = 0 To GlobalVars.RunInfo.VoV.VoVJobs(count).Parameters.Count - 1
                            ' Option Compare Text makes this equality, and the file-name check
                            ' below, case-insensitive.
                            If GlobalVars.RunInfo.VoV.VoVJobs(count).Parameters(param).Name = Parameter.Name Then
                                For connection = 0 To GlobalVars.RunInfo.VoV.ViewConnectionList.Count - 1
                                    ' Entries are "viewfile||connection" pairs. Index 1 is read
                                    ' only after the view name matches, and an entry without "||"
                                    ' then raises an exception that lands in the Catch below.
                                    Dim Connstuff As String() = Split(GlobalVars.RunInfo.VoV.ViewConnectionList(connection), "||")
                                    If Connstuff(0) = System.IO.Path.GetFileName(GlobalVars.RunInfo.VoV.VoVJobs(count).ViewName) Then
                                        ' An unknown connection is registered and opened before it
                                        ' is selected, so the selection refers to a live,
                                        ' registered connection.
                                        If GlobalVars.AppConnections.Exists(Connstuff(1)) Then
                                            GlobalVars.AppConnections.SetConnection(Connstuff(1))
                                        Else
                                            GlobalVars.AppConnections.AddConnection(Connstuff(1))
                                            GlobalVars.AppConnections.OpenConnection(Connstuff(1))
                                            GlobalVars.AppConnections.SetConnection(Connstuff(1))
                                        End If
                                        Exit For
                                    End If
                                Next
                                Exit For
                            End If
                        Next
                    Next
                End If
                ' Outside VoV, or when nothing matched above, whatever connection was already
                ' selected is used.
                Dim aConnection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
                Dim DynamicQuery As String = Parameter.DefaultValue
                Dim NonRanged As New GlobalVars.NonRangedReservedWords
                For nr = 0 To NonRanged.ReservedWords.Count - 1
                    ' Loops until the pattern no longer matches, so each NonRangeReservedWords
                    ' call has to rewrite the matched text, or the loop never ends.
                    While Regex.Match(DynamicQuery, NonRanged.ReservedWords(nr), RegexOptions.IgnoreCase) IsNot Match.Empty
                        Dim m As Match = Regex.Match(DynamicQuery, NonRanged.ReservedWords(nr), RegexOptions.IgnoreCase)
                        If m.Success Then
                            DynamicQuery = ReservedWords.NonRangeReservedWords(NonRanged.ReservedWords(nr), m.Value, Parameter, DynamicQuery, True, Nothing)
                        End If
                    End While
                Next
                DynamicQuery = CStr(VDMMain.UpdateParameterQuery(DynamicQuery, Nothing))
                Dim logMessage As String = "Dynamic Query sent: " & DynamicQuery
                ' With redaction on, the query text never reaches the log; only the fixed notice
                ' is written.
                If GlobalVars.RunInfo.View.RedactQuery Then
                    logMessage = "Dynamic Query Redacted."
                End If
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, logMessage, False, "", "Info",, aConnection, Nothing)
                Dim dtDynamic As New DataTable
                ' FirstDynamic is only set further down, so the first dynamic query runs at once
                ' and later ones wait QueryDelay seconds (for example, 3 gives a 3000 ms sleep).
                ' After the wait a closed connection is reopened and tracked in
                ' ConnectionsInSearch.
                If GlobalVars.VDMSettings.QueryDelay > 0 AndAlso FirstDynamic Then
                    System.Threading.Thread.Sleep(GlobalVars.VDMSettings.QueryDelay * 1000)
                    If GlobalVars.AppConnections.Closed(aConnection.ConnectionName) Then
                        GlobalVars.AppConnections.ReOpenConnection(aConnection.ConnectionName)
                        GlobalVars.AppConnections.ConnectionsInSearch.Add(aConnection)
                    End If
                    Try
                        aConnection.FillDetail(dtDynamic, DynamicQuery)
                    Finally
                        aConnection.DConnection.Connection.Close()
                        GlobalVars.AppConnections.ConnectionsInSearch.Remove(aConnection)
                    End Try
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Connection Removed from In Search: " & aConnection.ConnectionName, False, "", "Info",, aConnection, Nothing)
                Else
                    aConnection.FillDetail(dtDynamic, DynamicQuery)
                End If
                ' A fill that produced no columns falls back to a copy of the connection's own
                ' Result table.
                If dtDynamic.Columns.Count = 0 Then
                    dtDynamic = aConnection.Result.Copy
                End If
                ' Reached only after a fill that did not throw, so a failed first query leaves the
                ' delay off for the next call.
                FirstDynamic = True
                dtDynamic = DynamicParameterQueryMetadata.PrepareValues(dtDynamic, DynamicQuery)
                ' Only column 0 is used. A DBNull cell becomes an empty string through ToString.
                For Each dRow As DataRow In dtDynamic.Rows
                    result.Add(dRow.Item(0).ToString)
                Next
            Catch ex As Exception
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error getting dynamic query for parameter. " & ex.Message, False, "", "Warning",,
                                    GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End Try
        Finally
            CloseProgressPanel(ProgressPanel)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Suggestions for the reserved-word combo, in display order: four fixed words, then templates
    ''' whose X and Y the user must replace with numbers. The templates must stay in step with the
    ''' set in HasDateReservedWordPlaceholder.
    ''' </summary>
    Private Function GetDateReservedWordSuggestions() As List(Of String)
        Return New List(Of String) From {
            "@Date",
            "@FirstDayThisMonth",
            "@LastDayofLastMonth",
            "@LastDayThisMonth",
            "@LastDayXMonthsAgo",
            "@LastDayXMonthsOut",
            "@TodayXYearsAgo",
            "@XDaysAgo",
            "@XDaysOut",
            "@XDayYMonthsAgo",
            "@XDayYMonthsOut",
            "@XQuarterYYearsAgoStartDate",
            "@XQuarterYYearsAgoEndDate",
            "@XQuarterYYearsOutStartDate",
            "@XQuarterYYearsOutEndDate",
            "@XMonthsAgoStartDate",
            "@XMonthsAgoEndDate",
            "@XMonthsOutStartDate",
            "@XMonthsOutEndDate",
            "@XWeeksAgoStartDate",
            "@XWeeksAgoEndDate",
            "@XWeeksOutStartDate",
            "@XWeeksOutEndDate",
            "@XYearsAgoStartDate",
            "@XYearsAgoEndDate",
            "@XYearsOutStartDate",
            "@XYearsOutEndDate"
        }
    End Function

    Private Function IsDateReservedWordValue(ByVal value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If
        ' Whitespace is trimmed first, then quotes and hashes at either end, so " '#@Date#' "
        ' becomes "@Date". A space inside the quotes, as in "' @Date'", leaves a leading space and
        ' fails the "@" check.
        Dim trimmedValue As String = value.Trim().Trim("'"c, "#"c)

        If Not trimmedValue.StartsWith("@", StringComparison.Ordinal) Then
            Return False
        End If
        ' "@Date" contains none of the keywords, so this explicit list is what admits it. The
        ' other three names would pass the keyword test anyway.
        If trimmedValue.Equals("@Date", StringComparison.OrdinalIgnoreCase) OrElse
           trimmedValue.Equals("@FirstDayThisMonth", StringComparison.OrdinalIgnoreCase) OrElse
           trimmedValue.Equals("@LastDayThisMonth", StringComparison.OrdinalIgnoreCase) OrElse
           trimmedValue.Equals("@LastDayOfLastMonth", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        Return trimmedValue.IndexOf("DAY", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               trimmedValue.IndexOf("MONTH", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               trimmedValue.IndexOf("WEEK", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               trimmedValue.IndexOf("YEAR", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               trimmedValue.IndexOf("QUARTER", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Function HasDateReservedWordPlaceholder(ByVal value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If
        Dim trimmedValue As String = value.Trim().Trim("'"c, "#"c)
        Dim placeholderValues As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "@LastDayXMonthsAgo",
            "@LastDayXMonthsOut",
            "@TodayXYearsAgo",
            "@XDaysAgo",
            "@XDaysOut",
            "@XDayYMonthsAgo",
            "@XDayYMonthsOut",
            "@XQuarterYYearsAgoStartDate",
            "@XQuarterYYearsAgoEndDate",
            "@XQuarterYYearsOutStartDate",
            "@XQuarterYYearsOutEndDate",
            "@XMonthsAgoStartDate",
            "@XMonthsAgoEndDate",
            "@XMonthsOutStartDate",
            "@XMonthsOutEndDate",
            "@XWeeksAgoStartDate",
            "@XWeeksAgoEndDate",
            "@XWeeksOutStartDate",
            "@XWeeksOutEndDate",
            "@XYearsAgoStartDate",
            "@XYearsAgoEndDate",
            "@XYearsOutStartDate",
            "@XYearsOutEndDate"
        }
        Return placeholderValues.Contains(trimmedValue)
    End Function

    ''' <summary>
    ''' The placeholder case puts the same message in the tooltip and the error text. Any other
    ''' value restores the mode tooltip and clears the error, so calling it again after every change
    ''' keeps both current.
    ''' </summary>
    Private Sub SetDateReservedPlaceholderWarning(ByVal reservedEdit As ComboBoxEdit)
        Dim value As String = Convert.ToString(reservedEdit.EditValue)
        If HasDateReservedWordPlaceholder(value) Then
            reservedEdit.ToolTip = "Replace X and Y with numbers before running."
            reservedEdit.ErrorText = reservedEdit.ToolTip
            reservedEdit.ErrorIconAlignment = ErrorIconAlignment.MiddleRight
        Else
            reservedEdit.ToolTip = ReservedWordValueMode
            reservedEdit.ErrorText = ""
        End If
    End Sub

    ''' <summary>
    ''' The panel is marked as reserved-word mode only while the combo is visible, so a value loaded
    ''' into the hidden combo does not flip the stored mode.
    ''' </summary>
    Private Sub DateReservedWord_EditValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim reservedEdit As ComboBoxEdit = TryCast(sender, ComboBoxEdit)
        If reservedEdit Is Nothing Then
            Exit Sub
        End If
        Dim panel As PanelControl = TryCast(reservedEdit.Parent, PanelControl)
        If panel IsNot Nothing AndAlso reservedEdit.Visible Then
            panel.AccessibleDescription = ReservedWordValueMode
        End If
        SetDateReservedPlaceholderWarning(reservedEdit)
    End Sub

    ''' <summary>
    ''' Hooked to focus enter and leave so the warning reflects the text as it stands at those
    ''' moments.
    ''' </summary>
    Private Sub DateReservedWord_EnterOrLeave(ByVal sender As Object, ByVal e As EventArgs)
        Dim reservedEdit As ComboBoxEdit = TryCast(sender, ComboBoxEdit)
        If reservedEdit IsNot Nothing Then
            SetDateReservedPlaceholderWarning(reservedEdit)
        End If
    End Sub

    ''' <summary>
    ''' Builds the glyph-only toggle on the left of an editor. The tag lets the click handler and
    ''' SetDateReservedModeButton tell it apart from the editor's other buttons, such as the
    ''' DateEdit drop-down. Any mode other than ReservedWordValueMode gets the DateValueMode
    ''' tooltip.
    ''' </summary>
    Private Function CreateDateReservedModeButton(ByVal mode As String) As EditorButton
        Dim switchButton As New EditorButton With {
            .Kind = ButtonPredefines.Glyph,
            .Caption = ""
        }
        switchButton.ToolTip = If(String.Equals(mode, ReservedWordValueMode, StringComparison.OrdinalIgnoreCase),
                                  ReservedWordValueMode,
                                  DateValueMode)
        switchButton.ImageOptions.Image = CreateDateReservedModeGlyph(mode)
        switchButton.Tag = DateReservedModeButtonTag
        switchButton.IsLeft = True
        Return switchButton
    End Function

    ''' <summary>
    ''' The glyph shows the mode in effect: a text page for reserved words, otherwise a calendar.
    ''' </summary>
    Private Function CreateDateReservedModeGlyph(ByVal mode As String) As Image
        If String.Equals(mode, ReservedWordValueMode, StringComparison.OrdinalIgnoreCase) Then
            Return CreateReservedWordGlyph()
        End If
        Return CreateCalendarGlyph()
    End Function

    ''' <summary>
    ''' Draws a 16x16 calendar: a translucent body (alpha 28) with an outline, a solid three-pixel
    ''' header band, and four 2x2 day squares in two rows. The returned bitmap belongs to the
    ''' caller.
    ''' </summary>
    Private Function CreateCalendarGlyph() As Image
        Dim glyph As New Bitmap(16, 16)
        Using glyphGraphics As Graphics = Graphics.FromImage(glyph)
            glyphGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            glyphGraphics.Clear(Color.Transparent)

            Dim glyphColor As Color = GetDateReservedGlyphColor()
            Dim outlinePen As New Pen(glyphColor, 1.4F)
            Using outlinePen
                Dim bodyBrush As New SolidBrush(Color.FromArgb(28, glyphColor))
                Using bodyBrush
                    Dim accentBrush As New SolidBrush(glyphColor)
                    Using accentBrush
                        glyphGraphics.FillRectangle(bodyBrush, 2, 3, 12, 11)
                        glyphGraphics.DrawRectangle(outlinePen, 2, 3, 12, 11)
                        glyphGraphics.FillRectangle(accentBrush, 2, 3, 12, 3)
                    End Using
                End Using
            End Using

            Dim gridBrush As New SolidBrush(glyphColor)
            Using gridBrush
                glyphGraphics.FillRectangle(gridBrush, 5, 8, 2, 2)
                glyphGraphics.FillRectangle(gridBrush, 9, 8, 2, 2)
                glyphGraphics.FillRectangle(gridBrush, 5, 11, 2, 2)
                glyphGraphics.FillRectangle(gridBrush, 9, 11, 2, 2)
            End Using
        End Using
        Return glyph
    End Function

    ''' <summary>
    ''' Draws a 16x16 page with the same translucent body and outline, and three text lines, the
    ''' last one shorter.
    ''' </summary>
    Private Function CreateReservedWordGlyph() As Image
        Dim glyph As New Bitmap(16, 16)
        Using glyphGraphics As Graphics = Graphics.FromImage(glyph)
            glyphGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            glyphGraphics.Clear(Color.Transparent)

            Dim glyphColor As Color = GetDateReservedGlyphColor()
            Dim outlinePen As New Pen(glyphColor, 1.4F)
            Using outlinePen
                Dim bodyBrush As New SolidBrush(Color.FromArgb(28, glyphColor))
                Using bodyBrush
                    Dim lineBrush As New SolidBrush(glyphColor)
                    Using lineBrush
                        glyphGraphics.FillRectangle(bodyBrush, 3, 2, 10, 12)
                        glyphGraphics.DrawRectangle(outlinePen, 3, 2, 10, 12)
                        glyphGraphics.FillRectangle(lineBrush, 5, 6, 6, 1)
                        glyphGraphics.FillRectangle(lineBrush, 5, 9, 6, 1)
                        glyphGraphics.FillRectangle(lineBrush, 5, 12, 4, 1)
                    End Using
                End Using
            End Using
        End Using
        Return glyph
    End Function

    ''' <summary>
    ''' Picks the glyph colour from the active skin: the button fore colour if it is set, white if
    ''' only a dark back colour is set (brightness under 130), otherwise ControlText. Any exception
    ''' from the skin lookup also ends in ControlText.
    ''' </summary>
    Private Function GetDateReservedGlyphColor() As Color
        Try
            Dim currentSkin As Skin = CommonSkins.GetSkin(UserLookAndFeel.Default)
            Dim buttonElement As SkinElement = currentSkin(CommonSkins.SkinButton)
            Dim buttonForeColor As Color = currentSkin.TranslateColor(buttonElement.Color.ForeColor)
            If Not buttonForeColor.IsEmpty Then
                Return buttonForeColor
            End If
            Dim buttonBackColor As Color = currentSkin.TranslateColor(buttonElement.Color.BackColor)
            If Not buttonBackColor.IsEmpty AndAlso GetColorBrightness(buttonBackColor) < 130 Then
                Return Color.White
            End If
        Catch
        End Try
        Return SystemColors.ControlText
    End Function

    ''' <summary>
    ''' Weighted brightness on a 0 to 255 scale with weights 0.299, 0.587 and 0.114. Pure blue gives
    ''' 29.07 and grey 128 gives 128, both below 130, while grey 140 gives 140.
    ''' </summary>
    Private Function GetColorBrightness(ByVal colorValue As Color) As Double
        Return colorValue.R * 0.299 + colorValue.G * 0.587 + colorValue.B * 0.114
    End Function

    ''' <summary>
    ''' Both editors' Properties derive from RepositoryItemButtonEdit, which is where the button
    ''' collection comes from. Any other editor type is ignored. Only the first tagged button is
    ''' updated, and its glyph is redrawn so it picks up the current skin colour.
    ''' </summary>
    Private Sub SetDateReservedModeButton(ByVal editor As BaseEdit, ByVal mode As String)
        Dim buttons As EditorButtonCollection = Nothing
        Dim dateEditor As DateEdit = TryCast(editor, DateEdit)
        If dateEditor IsNot Nothing Then
            buttons = CType(dateEditor.Properties, RepositoryItemButtonEdit).Buttons
        Else
            Dim reservedEdit As ComboBoxEdit = TryCast(editor, ComboBoxEdit)
            If reservedEdit IsNot Nothing Then
                buttons = CType(reservedEdit.Properties, RepositoryItemButtonEdit).Buttons
            End If
        End If
        If buttons Is Nothing Then
            Exit Sub
        End If
        For Each modeButton As EditorButton In buttons
            If Equals(modeButton.Tag, DateReservedModeButtonTag) Then
                modeButton.Caption = ""
                modeButton.ToolTip = If(String.Equals(mode, ReservedWordValueMode, StringComparison.OrdinalIgnoreCase),
                                        ReservedWordValueMode,
                                        DateValueMode)
                modeButton.ImageOptions.Image = CreateDateReservedModeGlyph(mode)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Needs both named editors on the panel, or it changes nothing. It writes the mode the click
    ''' handler reads later and makes exactly one editor visible. It refreshes the buttons on both
    ''' editors so the glyph stays right when the other becomes visible.
    ''' </summary>
    Private Sub SetDateReservedEditorMode(ByVal inputPanel As PanelControl, ByVal mode As String)
        Dim dateEditor As DateEdit = TryCast(inputPanel.Controls("DateValue"), DateEdit)
        Dim reservedEdit As ComboBoxEdit = TryCast(inputPanel.Controls("ReservedWordValue"), ComboBoxEdit)
        If dateEditor Is Nothing OrElse reservedEdit Is Nothing Then
            Exit Sub
        End If

        Dim useReservedWord As Boolean = String.Equals(mode, ReservedWordValueMode, StringComparison.OrdinalIgnoreCase)
        inputPanel.AccessibleDescription = If(useReservedWord, ReservedWordValueMode, DateValueMode)
        dateEditor.Visible = Not useReservedWord
        reservedEdit.Visible = useReservedWord
        SetDateReservedModeButton(dateEditor, mode)
        SetDateReservedModeButton(reservedEdit, mode)
        SetDateReservedPlaceholderWarning(reservedEdit)
    End Sub

    ''' <summary>
    ''' Clicks on any button without the mode tag, such as the date drop-down, are left to the
    ''' editor.
    ''' </summary>
    Private Sub DateReservedEditor_ButtonClick(ByVal sender As Object, ByVal e As ButtonPressedEventArgs)
        If e.Button Is Nothing OrElse Not Equals(e.Button.Tag, DateReservedModeButtonTag) Then
            Exit Sub
        End If
        Dim editor As BaseEdit = TryCast(sender, BaseEdit)
        Dim inputPanel As PanelControl = TryCast(editor?.Parent, PanelControl)
        If inputPanel Is Nothing Then
            Exit Sub
        End If
        ' The stored description wins. Otherwise the combo's visibility decides, and a missing
        ' combo yields Nothing, which counts as date mode below.
        Dim showReservedWord As Boolean? = If(String.Equals(inputPanel.AccessibleDescription, ReservedWordValueMode, StringComparison.OrdinalIgnoreCase),
                                              True,
                                              TryCast(inputPanel.Controls("ReservedWordValue"), ComboBoxEdit)?.Visible)
        ' Switches to the opposite mode. For example, a description of DateValueMode with the
        ' combo hidden gives False, so the panel moves to ReservedWordValueMode.
        Dim projectedMode As String = If(showReservedWord.GetValueOrDefault(), DateValueMode, ReservedWordValueMode)
        SetDateReservedEditorMode(inputPanel, projectedMode)
    End Sub
End Class
