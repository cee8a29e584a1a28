' Backs two parts of the main form. The first is the ribbon checkboxes that choose a report's
' default view control. They act as a one-of-many group: at least one stays checked, and the
' checked one's name is written to GlobalVars.RunInfo.View.DefaultControl. The second is the host
' side of SQL autocomplete in the advanced query editor. The autocomplete controller calls the
' IAdvancedQueryAutocompleteHost members. UpdateFieldsList then builds a completion context from
' the text before the caret, records the token range to replace, rebuilds the parameter nodes in
' tvAdvQueryFields and filters the list. ShowFieldsList places that list at the caret and shows or
' hides it. The filter text, the context and the replacement start, length and text are form
' fields that these steps share. Option Compare Text makes every plain "=" string comparison and
' Select Case here case-insensitive.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraTreeList.Nodes

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Set to True only when ShowFieldsList actually shows the list, and back to False whenever the
    ''' suggestions are hidden.
    ''' </summary>
    Private advancedQueryAutocompleteIsOpen As Boolean

    ''' <summary>
    ''' Image index for parameter nodes. GetAdvancedQueryParameterImageIndex treats any value of
    ''' zero or more as already resolved and only computes one when this is negative.
    ''' </summary>
    Private advancedQueryParameterImageIndex As Integer

    ''' <summary>
    ''' Checks the ribbon box that matches the report's stored default control, but only for desktop
    ''' runs. Setting Checked fires that box's CheckedChanged handler below, which clears the other
    ''' boxes and writes the name back to the view. For example, a stored "FinishedReport" checks
    ''' chkDefaultFinishedReporting and ends up saved as "FinishedReporting". An unknown name leaves
    ''' every box as it was.
    ''' </summary>
    Public Sub SetDefaultControl(ByVal Report As ViewInfo)
        'Only change the default control IF the report is being run from the desktop app
        Dim RunFromDesktop As Boolean = True
        ' A second command-line argument equal to one of the non-desktop modes marks the run as
        ' not from the desktop. Because of Option Compare Text, "api" matches "API" as well.
        If System.Linq.Enumerable.Count(GlobalVars.CommandLineArgs) > 0 Then
            Select Case GlobalVars.CommandLineArgs(1)
                Case "SS"
                    RunFromDesktop = False
                Case "API"
                    RunFromDesktop = False
                Case "Web-API"
                    RunFromDesktop = False
                Case "API-KEY"
                    RunFromDesktop = False
                Case "AS"
                    RunFromDesktop = False
                Case "DASHBOARD"
                    RunFromDesktop = False
            End Select
        End If

        If RunFromDesktop Then
            Select Case Report.DefaultControl
                Case "Details"
                    chkDefaultDetails.Checked = True
                Case "Summary"
                    chkDefaultSummary.Checked = True
                Case "Pivot"
                    chkDefaultPivot.Checked = True
                Case "Totals"
                    chkDefaultTotals.Checked = True
                Case "Charting"
                    chkDefaultCharting.Checked = True
                Case "Gauges"
                    chkDefaultGauges.Checked = True
                Case "Maps"
                    chkDefaultMaps.Checked = True
                Case "Visualize"
                    chkDefaultVisualize.Checked = True
                Case "FinishedReporting"
                    chkDefaultFinishedReporting.Checked = True
                Case "FinishedReport"
                    chkDefaultFinishedReporting.Checked = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs when a box is unchecked. If that leaves no default selected, it re-checks Details,
    ''' whose handler then sets DefaultControl to "Details", so the group never stays empty.
    ''' </summary>
    Private Sub CheckForOtherDefaults()
        If chkDefaultDetails.Checked = False And
            chkDefaultSummary.Checked = False And
            chkDefaultPivot.Checked = False And
            chkDefaultTotals.Checked = False And
            chkDefaultCharting.Checked = False And
            chkDefaultGauges.Checked = False And
            chkDefaultMaps.Checked = False And
            chkDefaultVisualize.Checked = False And
            chkDefaultFinishedReporting.Checked = False Then
            chkDefaultDetails.Checked = True
        End If

    End Sub

    ''' <summary>
    ''' Each default-control handler follows the same pattern: when checked, it clears the rest of
    ''' the group and records its own name; when unchecked, it falls back to CheckForOtherDefaults.
    ''' If clearing unchecks other boxes, their handlers take the Else branch and find this box
    ''' still checked, so nothing more happens.
    ''' </summary>
    Private Sub ChkDefaultDetails_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultDetails.CheckedChanged
        If chkDefaultDetails.Checked = True Then
            ResetDefaultControlCheckboxes("Details")
            GlobalVars.RunInfo.View.DefaultControl = "Details"
        Else
            CheckForOtherDefaults()
        End If
    End Sub

    Private Sub ChkDefaultSummary_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultSummary.CheckedChanged
        If chkDefaultSummary.Checked = True Then
            ResetDefaultControlCheckboxes("Summary")
            GlobalVars.RunInfo.View.DefaultControl = "Summary"
        Else
            CheckForOtherDefaults()
        End If
    End Sub

    Private Sub ChkDefaultPivot_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultPivot.CheckedChanged
        If chkDefaultPivot.Checked = True Then
            ResetDefaultControlCheckboxes("Pivot")
            GlobalVars.RunInfo.View.DefaultControl = "Pivot"
        Else
            CheckForOtherDefaults()
        End If
    End Sub

    Private Sub ChkDefaultTotals_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultTotals.CheckedChanged
        If chkDefaultTotals.Checked = True Then
            ResetDefaultControlCheckboxes("Totals")
            GlobalVars.RunInfo.View.DefaultControl = "Totals"
        Else
            CheckForOtherDefaults()
        End If
    End Sub

    Private Sub ChkDefaultCharting_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultCharting.CheckedChanged
        If chkDefaultCharting.Checked = True Then
            ResetDefaultControlCheckboxes("Charting")
            GlobalVars.RunInfo.View.DefaultControl = "Charting"
        Else
            CheckForOtherDefaults()
        End If
    End Sub

    Private Sub ChkDefaultGauges_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultGauges.CheckedChanged
        If chkDefaultGauges.Checked = True Then
            ResetDefaultControlCheckboxes("Gauges")
            GlobalVars.RunInfo.View.DefaultControl = "Gauges"
        Else
            CheckForOtherDefaults()
        End If
    End Sub

    Private Sub ChkDefaultMaps_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultMaps.CheckedChanged
        If chkDefaultMaps.Checked = True Then
            ResetDefaultControlCheckboxes("Maps")
            GlobalVars.RunInfo.View.DefaultControl = "Maps"
        Else
            CheckForOtherDefaults()
        End If
    End Sub

    Private Sub ChkDefaultVisualize_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkDefaultVisualize.CheckedChanged
        If chkDefaultVisualize.Checked = True Then
            ResetDefaultControlCheckboxes("Visualize")
            GlobalVars.RunInfo.View.DefaultControl = "Visualize"
        Else
            CheckForOtherDefaults()
        End If
    End Sub

    Private Sub ChkServiceAccount_CheckedChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' The name recorded here is "FinishedReporting", also when the report stored "FinishedReport".
    ''' </summary>
    Private Sub ChkDefaultFinishedReporting_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkDefaultFinishedReporting.CheckedChanged
        If chkDefaultFinishedReporting.Checked = True Then
            ResetDefaultControlCheckboxes("FinishedReporting")
            GlobalVars.RunInfo.View.DefaultControl = "FinishedReporting"
        Else
            CheckForOtherDefaults()
        End If
    End Sub

    Private Sub TvAdvQueryFields_KeyUp(sender As Object, e As KeyEventArgs) Handles tvAdvQueryFields.KeyUp

    End Sub

    ''' <summary>
    ''' The controller is told first, and may not exist yet, hence the null-conditional call. The
    ''' multi-query flag is only ever cleared here, never set. Any exception skips the remaining
    ''' steps and is swallowed, so an edit never raises an error to the user.
    ''' </summary>
    Private Sub TxtSQLAdvancedDetails_ContentChanged(sender As Object, e As EventArgs) Handles txtSQLAdvancedDetails.ContentChanged
        Try
            advancedQueryAutocompleteController?.HandleEditorContentChanged()

            ' An emptied editor is reinitialized through InitializeRichedit.
            If txtSQLAdvancedDetails.Document.Text = "" Then
                InitializeRichedit()
            End If

            If txtSQLAdvancedDetails.Document.Text.Contains(GlobalVars.RunInfo.View.MultiQuerySplitter) = False Then
                GlobalVars.RunInfo.MultiQuery = False
            End If
            RefreshRegisteredBuilderChatCurrentReportContext()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Order matters here: UpdateFieldsList sets the context and filter text that ShowFieldsList
    ''' reads.
    ''' </summary>
    Private Sub IAdvancedQueryAutocompleteHost_ShowSuggestions(ByVal filter As String, ByVal completionContext As SqlCompletionContext) Implements IAdvancedQueryAutocompleteHost.ShowSuggestions
        UpdateFieldsList(filter, completionContext)
        ShowFieldsList()
    End Sub

    ''' <summary>
    ''' Filters the list, positions it below and to the right of the caret, keeps it inside the
    ''' form, picks a focused node, then shows it or hides it.
    ''' </summary>
    Private Sub ShowFieldsList()
        ApplyAdvancedQueryAutocompleteFilter(True)

        ' A second, unrestricted pass runs at most once, because
        ' ShouldBroadenAdvancedQueryAutocompleteWhenEmpty returns False once ForceAll is set.
        If tvAdvQueryFields.VisibleNodesCount = 0 AndAlso ShouldBroadenAdvancedQueryAutocompleteWhenEmpty() Then
            advancedQueryAutocompleteContext.ForceAll = True
            ApplyAdvancedQueryAutocompleteFilter(True)
        End If

        Dim position As DocumentPosition = txtSQLAdvancedDetails.Document.CaretPosition

        ' The caret bounds come in document units and are converted to pixels using the editor's
        ' DPI. Their bottom-right corner is then mapped from the editor to screen coordinates and
        ' back into this form's coordinates.
        Dim activePopupLocation As Rectangle = DevExpress.Office.Utils.Units.DocumentsToPixels(txtSQLAdvancedDetails.GetBoundsFromPosition(position), txtSQLAdvancedDetails.DpiX, txtSQLAdvancedDetails.DpiY)
        Dim screenLocation As Point = txtSQLAdvancedDetails.PointToScreen(New Point(activePopupLocation.Right, activePopupLocation.Bottom))
        tvAdvQueryFields.Location = MyBase.PointToClient(screenLocation)

        ' Adjust the position of the tvAdvQueryFields if it goes beyond the form borders
        If tvAdvQueryFields.Location.X + tvAdvQueryFields.Width > MyBase.Width Then
            ' The overflow is negative and shifts the list left. For example, a form width of 800,
            ' X of 700 and list width of 200 give adjustX = -100, so X becomes 600.
            Dim adjustX As Integer = MyBase.Width - tvAdvQueryFields.Location.X - tvAdvQueryFields.Width
            tvAdvQueryFields.Location = New Point(tvAdvQueryFields.Location.X + adjustX, tvAdvQueryFields.Location.Y)
        End If

        If tvAdvQueryFields.Location.Y + tvAdvQueryFields.Height > MyBase.Height Then
            Dim adjustY As Integer = MyBase.Height - tvAdvQueryFields.Location.Y - tvAdvQueryFields.Height
            ' The list moves up by the overflow plus 110 more pixels. For example, a form height
            ' of 600, Y of 500 and list height of 250 give adjustY = -150, so Y becomes 500 - 150
            ' - 110 = 240.
            tvAdvQueryFields.Location = New Point(tvAdvQueryFields.Location.X, tvAdvQueryFields.Location.Y + adjustY - 110)
        End If

        ' With filter text, the first match gets focus. Otherwise the list scrolls to the top when
        ' nothing is focused. A focused node that the filter hid is replaced by its parent. In all
        ' other cases the list scrolls to the node that is already focused.
        If Not advancedQueryAutocompleteFilterText = "" Then
            FocusFirstVisibleAdvancedQueryAutocompleteNode()
        ElseIf tvAdvQueryFields.FocusedNode Is Nothing Then
            tvAdvQueryFields.TopVisibleNodeIndex = 0
        ElseIf tvAdvQueryFields.FocusedNode.Visible = False AndAlso tvAdvQueryFields.FocusedNode.ParentNode IsNot Nothing Then
            tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(tvAdvQueryFields.FocusedNode.ParentNode)
            tvAdvQueryFields.FocusedNode = tvAdvQueryFields.FocusedNode.ParentNode
        Else
            tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(tvAdvQueryFields.FocusedNode)
            tvAdvQueryFields.FocusedNode = tvAdvQueryFields.FocusedNode
        End If

        If tvAdvQueryFields.VisibleNodesCount > 0 Then
            tvAdvQueryFields.Show()
            tvAdvQueryFields.BringToFront()
            advancedQueryAutocompleteIsOpen = True
            ' Keyboard focus stays in the editor so typing continues, unless the user has already
            ' moved into the list.
            If Not ActiveControl Is tvAdvQueryFields Then
                ActiveControl = txtSQLAdvancedDetails
                txtSQLAdvancedDetails.Focus()
            End If
            Return
        End If
        HideAdvancedQueryAutocompleteDuringTyping()
    End Sub

    ''' <summary>
    ''' Broadens only when a non-empty filter matched nothing in a general context. That means not
    ''' after a dot, not inside a parameter, and either some tables are referenced or the caret is
    ''' in a select list or expression.
    ''' </summary>
    Private Function ShouldBroadenAdvancedQueryAutocompleteWhenEmpty() As Boolean
        If advancedQueryAutocompleteContext Is Nothing Then Return False
        If advancedQueryAutocompleteContext.ForceAll Then Return False

        If advancedQueryAutocompleteContext.IsAfterDot Then Return False
        If advancedQueryAutocompleteContext.IsParameterContext Then Return False
        If advancedQueryAutocompleteFilterText = "" Then Return False

        Return advancedQueryAutocompleteContext.ReferencedTables.Count > 0 OrElse
               advancedQueryAutocompleteContext.Clause = SqlCompletionClause.Expression OrElse
               advancedQueryAutocompleteContext.Clause = SqlCompletionClause.SelectList
    End Function

    ''' <summary>
    ''' Closing goes through the controller when one exists; only without one does the form hide the
    ''' list directly.
    ''' </summary>
    Private Sub CloseAdvancedQueryAutocomplete()
        If advancedQueryAutocompleteController IsNot Nothing Then
            advancedQueryAutocompleteController.Close()
            Return
        End If

        IAdvancedQueryAutocompleteHost_HideSuggestions()
    End Sub

    ''' <summary>
    ''' Hiding also clears the replacement range to start -1, length 0 and empty text, which means
    ''' no token is waiting to be replaced.
    ''' </summary>
    Private Sub IAdvancedQueryAutocompleteHost_HideSuggestions() Implements IAdvancedQueryAutocompleteHost.HideSuggestions
        If tvAdvQueryFields IsNot Nothing AndAlso tvAdvQueryFields.Visible Then
            tvAdvQueryFields.Visible = False
        End If

        advancedQueryAutocompleteIsOpen = False
        advancedQueryAutocompleteReplacementStart = -1
        advancedQueryAutocompleteReplacementLength = 0
        advancedQueryAutocompleteReplacementText = ""
    End Sub

    ''' <summary>
    ''' Gives focus back to the editor only while the advanced query page is selected, so hiding
    ''' from elsewhere does not pull focus.
    ''' </summary>
    Private Sub HideAdvancedQueryAutocompleteDuringTyping()
        IAdvancedQueryAutocompleteHost_HideSuggestions()
        If txtSQLAdvancedDetails IsNot Nothing AndAlso NavigationFrameMain.SelectedPage Is NavPageAdvQuery Then
            ActiveControl = txtSQLAdvancedDetails
            txtSQLAdvancedDetails.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Looks only at the last character. For example, "SELECT t." returns True because of the dot,
    ''' and "a " returns False. Letters and digits include Unicode letters, and ?, @, a double quote
    ''' and [ start parameter or quoted names.
    ''' </summary>
    Private Function IsAdvancedQueryAutocompleteTypingTrigger(ByVal text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False

        Dim lastCharacter As Char = text.Chars(text.Length - 1)
        Return Char.IsLetterOrDigit(lastCharacter) OrElse
               lastCharacter = "_"c OrElse
               lastCharacter = "."c OrElse
               lastCharacter = "?"c OrElse
               lastCharacter = "@"c OrElse
               lastCharacter = """"c OrElse
               lastCharacter = "["c
    End Function

    ''' <summary>
    ''' Autocomplete needs the user setting, a run that is not view-only, and an existing editor.
    ''' </summary>
    Private ReadOnly Property IAdvancedQueryAutocompleteHost_IsAutocompleteEnabled() As Boolean Implements IAdvancedQueryAutocompleteHost.IsAutocompleteEnabled
        Get
            Return GlobalVars.VDMSettings.AutoComplete AndAlso Not GlobalVars.ViewOnly AndAlso txtSQLAdvancedDetails IsNot Nothing
        End Get
    End Property

    Private ReadOnly Property IAdvancedQueryAutocompleteHost_IsPopupVisible() As Boolean Implements IAdvancedQueryAutocompleteHost.IsPopupVisible
        Get
            Return tvAdvQueryFields IsNot Nothing AndAlso tvAdvQueryFields.Visible
        End Get
    End Property

    ''' <summary>
    ''' Returns only the single character to the left of the caret, or "" when the caret is at the
    ''' start.
    ''' </summary>
    Private Function IAdvancedQueryAutocompleteHost_GetLastInsertedText() As String Implements IAdvancedQueryAutocompleteHost.GetLastInsertedText
        If txtSQLAdvancedDetails Is Nothing OrElse txtSQLAdvancedDetails.Document.CaretPosition.ToInt() <= 0 Then Return ""

        Dim caretPosition = txtSQLAdvancedDetails.Document.CaretPosition.ToInt()
        Return txtSQLAdvancedDetails.Document.GetText(txtSQLAdvancedDetails.Document.CreateRange(caretPosition - 1, 1))
    End Function

    ''' <summary>
    ''' These host members pass straight through to the form's own context and decision functions.
    ''' </summary>
    Private Function IAdvancedQueryAutocompleteHost_GetCompletionContext(Optional ByVal forceAll As Boolean = False) As SqlCompletionContext Implements IAdvancedQueryAutocompleteHost.GetCompletionContext
        Return GetAdvancedQueryCompletionContext(forceAll)
    End Function

    Private Function IAdvancedQueryAutocompleteHost_ShouldOpenAfterSpace(ByVal completionContext As SqlCompletionContext) As Boolean Implements IAdvancedQueryAutocompleteHost.ShouldOpenAfterSpace
        Return ShouldShowAdvancedQueryAutocompleteAfterSpace(completionContext)
    End Function

    Private Function IAdvancedQueryAutocompleteHost_ShouldOpenForToken(ByVal completionContext As SqlCompletionContext) As Boolean Implements IAdvancedQueryAutocompleteHost.ShouldOpenForToken
        Return ShouldShowAdvancedQueryAutocompleteForToken(completionContext)
    End Function

    ''' <summary>
    ''' Overload that builds the completion context from the current caret position.
    ''' </summary>
    Private Sub UpdateFieldsList(ByVal Filter As String)
        UpdateFieldsList(Filter, GetAdvancedQueryCompletionContext())
    End Sub

    ''' <summary>
    ''' A missing context is replaced by an empty one at the caret, and a Nothing filter becomes "".
    ''' The parameter nodes and the table named before a dot are loaded before the filter runs, so
    ''' both can match.
    ''' </summary>
    Private Sub UpdateFieldsList(ByVal Filter As String, ByVal completionContext As SqlCompletionContext)
        advancedQueryAutocompleteContext = If(completionContext, SqlCompletionContext.Empty(txtSQLAdvancedDetails.Document.CaretPosition.ToInt()))
        advancedQueryAutocompleteFilterText = SqlCompletionContextAnalyzer.NormalizeIdentifier(If(Filter, "").Trim())

        CaptureAdvancedQueryAutocompleteReplacementRange(advancedQueryAutocompleteContext)

        RefreshAdvancedQueryParameterAutocompleteNodes()

        EnsureAdvancedQueryAutocompleteQualifiedTableLoaded(advancedQueryAutocompleteContext)
        ApplyAdvancedQueryAutocompleteFilter(True)
    End Sub

    ''' <summary>
    ''' The range is reset first, so a failed capture never leaves the previous token's range
    ''' behind.
    ''' </summary>
    Private Sub CaptureAdvancedQueryAutocompleteReplacementRange(ByVal completionContext As SqlCompletionContext)
        advancedQueryAutocompleteReplacementStart = -1
        advancedQueryAutocompleteReplacementLength = 0
        advancedQueryAutocompleteReplacementText = ""

        If completionContext Is Nothing OrElse completionContext.CurrentTokenLength <= 0 Then Return

        ' If the document text at the context's own positions does not match the token, this falls
        ' back to a range that ends at the caret. For example, caret 20 with token "cust" tries
        ' positions 16 to 20.
        If TryCaptureAdvancedQueryAutocompleteReplacementRange(completionContext.CurrentTokenStart, completionContext.CurrentTokenLength, completionContext.CurrentToken) Then Return

        Dim caretPosition As Integer = txtSQLAdvancedDetails.Document.CaretPosition.ToInt()
        Dim tokenLength As Integer = If(completionContext.CurrentToken, "").Length
        If tokenLength <= 0 Then Return

        TryCaptureAdvancedQueryAutocompleteReplacementRange(Math.Max(0, caretPosition - tokenLength), tokenLength, completionContext.CurrentToken)
    End Sub

    ''' <summary>
    ''' Clamps the range to the document and accepts it only when the text there equals the token
    ''' exactly. Ordinal comparison keeps this case-sensitive despite Option Compare Text. For
    ''' example, document length 10, start 8 and length 5 give length 2, so a 5-character token
    ''' cannot match. Any exception counts as no match.
    ''' </summary>
    Private Function TryCaptureAdvancedQueryAutocompleteReplacementRange(ByVal start As Integer, ByVal length As Integer, ByVal tokenText As String) As Boolean
        If length <= 0 OrElse String.IsNullOrEmpty(tokenText) Then Return False

        Try
            Dim safeStart As Integer = Math.Max(0, Math.Min(start, txtSQLAdvancedDetails.Document.Range.Length))
            Dim safeLength As Integer = Math.Max(0, Math.Min(length, txtSQLAdvancedDetails.Document.Range.Length - safeStart))
            If safeLength <= 0 Then Return False

            Dim tokenRange As DocumentRange = txtSQLAdvancedDetails.Document.CreateRange(safeStart, safeLength)
            Dim currentTokenText As String = txtSQLAdvancedDetails.Document.GetText(tokenRange)
            If Not String.Equals(currentTokenText, tokenText, StringComparison.Ordinal) Then Return False

            advancedQueryAutocompleteReplacementStart = safeStart
            advancedQueryAutocompleteReplacementLength = safeLength
            advancedQueryAutocompleteReplacementText = tokenText
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When there are no parameters, the root node is removed. Otherwise the root is created at top
    ''' level if missing and its children are rebuilt as "?name?" entries.
    ''' </summary>
    Private Sub RefreshAdvancedQueryParameterAutocompleteNodes()
        Dim parameterItems As List(Of KeyValuePair(Of String, Integer)) = GetAdvancedQueryParameterAutocompleteItems()
        Dim parameterRootNode As TreeListNode = FindAdvancedQueryParametersRootNode()

        If parameterItems.Count = 0 Then
            If parameterRootNode IsNot Nothing Then tvAdvQueryFields.DeleteNode(parameterRootNode)
            Return
        End If

        ' BeginUpdate stops repaints during the rebuild, and the Finally ensures EndUpdate runs
        ' even if appending fails.
        tvAdvQueryFields.BeginUpdate()
        Try
            Dim rootImageIndex As Integer = GetAdvancedQueryParameterImageIndex()
            If parameterRootNode Is Nothing Then
                parameterRootNode = tvAdvQueryFields.AppendNode(New Object() {AdvancedQueryParametersRootText}, CType(Nothing, TreeListNode))
                parameterRootNode.ImageIndex = rootImageIndex
                parameterRootNode.SelectImageIndex = rootImageIndex
            End If

            parameterRootNode.Nodes.Clear()
            For Each parameterItem As KeyValuePair(Of String, Integer) In parameterItems
                Dim parameterNode As TreeListNode = tvAdvQueryFields.AppendNode(New Object() {"?" & parameterItem.Key & "?"}, parameterRootNode)
                parameterNode.ImageIndex = parameterItem.Value
                parameterNode.SelectImageIndex = parameterItem.Value
            Next
        Finally
            tvAdvQueryFields.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' The SVG's index equals the collection's count before Add, which is the position the new
    ''' image takes. Without that SVG, a fixed index is used instead.
    ''' </summary>
    Private Function GetAdvancedQueryParameterImageIndex() As Integer
        If advancedQueryParameterImageIndex >= 0 Then Return advancedQueryParameterImageIndex

        If nbiParameters IsNot Nothing AndAlso nbiParameters.ImageOptions.SvgImage IsNot Nothing Then
            advancedQueryParameterImageIndex = SVGCollectionDatatypes.Count
            SVGCollectionDatatypes.Add("AdvancedQueryParameters", nbiParameters.ImageOptions.SvgImage)
        Else
            advancedQueryParameterImageIndex = 43
        End If

        Return advancedQueryParameterImageIndex
    End Function

    ''' <summary>
    ''' Returns an empty list when there is no current view or parameter list. Names are normalized
    ''' and deduplicated case-insensitively, and the first occurrence supplies the image. For
    ''' example, "?Region?" and "region" yield one item, "Region". Items are sorted
    ''' case-insensitively.
    ''' </summary>
    Private Function GetAdvancedQueryParameterAutocompleteItems() As List(Of KeyValuePair(Of String, Integer))
        Dim items As New List(Of KeyValuePair(Of String, Integer))()
        If GlobalVars.RunInfo Is Nothing OrElse GlobalVars.RunInfo.View Is Nothing OrElse GlobalVars.RunInfo.View.Parameters Is Nothing Then Return items

        Dim seenParameters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each parameter As ViewParameter In GlobalVars.RunInfo.View.Parameters
            If parameter Is Nothing Then Continue For

            Dim parameterName As String = NormalizeAdvancedQueryParameterName(parameter.Name)
            If parameterName = "" OrElse seenParameters.Contains(parameterName) Then Continue For

            seenParameters.Add(parameterName)
            items.Add(New KeyValuePair(Of String, Integer)(parameterName, GetAdvancedQueryParameterNodeImageIndex(parameter)))
        Next

        items.Sort(Function(left As KeyValuePair(Of String, Integer), right As KeyValuePair(Of String, Integer))
                       Return StringComparer.OrdinalIgnoreCase.Compare(left.Key, right.Key)
                   End Function)
        Return items
    End Function

    ''' <summary>
    ''' A blank or "None" data type gets the generic parameter image; any other type uses the
    ''' data-type image mapping.
    ''' </summary>
    Private Function GetAdvancedQueryParameterNodeImageIndex(ByVal parameter As ViewParameter) As Integer
        Dim dataType As String = If(parameter.DataType, "").Trim()
        If dataType = "" OrElse String.Equals(dataType, "None", StringComparison.OrdinalIgnoreCase) Then Return GetAdvancedQueryParameterImageIndex()

        Return SmartFilteringProcessing.ReturnImageFromDatatype(dataType)
    End Function

    ''' <summary>
    ''' Strips every leading and trailing question mark, plus surrounding spaces. For example, "
    ''' ??Start Date? " becomes "Start Date" and "? x ?" becomes "x".
    ''' </summary>
    Private Function NormalizeAdvancedQueryParameterName(ByVal parameterName As String) As String
        Dim normalized As String = If(parameterName, "").Trim()
        While normalized.StartsWith("?", StringComparison.Ordinal)
            normalized = normalized.Substring(1)
        End While
        While normalized.EndsWith("?", StringComparison.Ordinal)
            normalized = normalized.Substring(0, normalized.Length - 1)
        End While
        Return normalized.Trim()
    End Function

    ''' <summary>
    ''' Searches top-level nodes only, since the parameters root is always added at top level.
    ''' </summary>
    Private Function FindAdvancedQueryParametersRootNode() As TreeListNode
        For Each childNode As TreeListNode In tvAdvQueryFields.Nodes
            If IsAdvancedQueryAutocompleteParametersRootNode(childNode) Then Return childNode
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The text before the caret is analyzed against the whole statement around the caret. The
    ''' token positions are then converted from string indexes to document positions. ForceAll is
    ''' set on the result in every case.
    ''' </summary>
    Private Function GetAdvancedQueryCompletionContext(Optional ByVal forceAll As Boolean = False) As SqlCompletionContext
        Dim caretPosition As Integer = txtSQLAdvancedDetails.Document.CaretPosition.ToInt()
        Dim completionContext As SqlCompletionContext
        If caretPosition <= 0 Then
            completionContext = SqlCompletionContext.Empty(caretPosition)
        Else
            Dim textBeforeCaret As String = txtSQLAdvancedDetails.Document.GetText(txtSQLAdvancedDetails.Document.CreateRange(0, caretPosition))
            Dim referenceText As String = GetAdvancedQueryReferenceStatementText(textBeforeCaret)
            completionContext = SqlCompletionContextAnalyzer.Analyze(textBeforeCaret, textBeforeCaret.Length, referenceText)
            ConvertAdvancedQueryCompletionContextToDocumentPositions(completionContext, textBeforeCaret)
        End If
        completionContext.ForceAll = forceAll
        Return completionContext
    End Function

    ''' <summary>
    ''' Cuts out the statement containing the caret, bounded by the nearest semicolon or multi-query
    ''' splitter on each side. For example, in "SELECT a FROM t; SELECT b FROM u" with the caret at
    ''' index 25, this returns " SELECT b FROM u". Reversed bounds return the whole text. A
    ''' statement longer than 200000 characters returns only the text before the caret.
    ''' </summary>
    Private Function GetAdvancedQueryReferenceStatementText(ByVal textBeforeCaret As String) As String
        Dim fullText As String = If(txtSQLAdvancedDetails.Document.Text, "")
        If fullText = "" Then Return textBeforeCaret

        Dim caretTextIndex As Integer = Math.Max(0, Math.Min(If(textBeforeCaret, "").Length, fullText.Length))
        Dim statementStartIndex As Integer = FindAdvancedQueryStatementStart(fullText, caretTextIndex)
        Dim statementEndIndex As Integer = FindAdvancedQueryStatementEnd(fullText, caretTextIndex)

        If statementEndIndex < statementStartIndex Then Return fullText
        If statementEndIndex - statementStartIndex > 200000 Then Return textBeforeCaret

        Return fullText.Substring(statementStartIndex, statementEndIndex - statementStartIndex)
    End Function

    ''' <summary>
    ''' Searches only characters before the caret. When both a semicolon and a splitter are found,
    ''' the later boundary wins. The splitter is matched case-insensitively.
    ''' </summary>
    Private Function FindAdvancedQueryStatementStart(ByVal sqlText As String, ByVal caretTextIndex As Integer) As Integer
        Dim statementStart As Integer = 0
        Dim semicolonIndex As Integer = sqlText.LastIndexOf(";"c, Math.Max(0, caretTextIndex - 1))
        If semicolonIndex >= 0 Then
            statementStart = semicolonIndex + 1
        End If

        Dim multiQuerySplitter As String = GetAdvancedQueryMultiQuerySplitter()
        If multiQuerySplitter <> "" Then
            Dim splitterIndex As Integer = sqlText.LastIndexOf(multiQuerySplitter, Math.Max(0, caretTextIndex - 1), StringComparison.OrdinalIgnoreCase)
            If splitterIndex >= 0 Then
                statementStart = Math.Max(statementStart, splitterIndex + multiQuerySplitter.Length)
            End If
        End If

        Return Math.Max(0, Math.Min(statementStart, sqlText.Length))
    End Function

    ''' <summary>
    ''' Defaults to the end of the text and takes the earliest semicolon or splitter at or after the
    ''' caret.
    ''' </summary>
    Private Function FindAdvancedQueryStatementEnd(ByVal sqlText As String, ByVal caretTextIndex As Integer) As Integer
        Dim statementEnd As Integer = sqlText.Length
        Dim semicolonIndex As Integer = sqlText.IndexOf(";"c, caretTextIndex)
        If semicolonIndex >= 0 Then
            statementEnd = Math.Min(statementEnd, semicolonIndex)
        End If

        Dim multiQuerySplitter As String = GetAdvancedQueryMultiQuerySplitter()
        If multiQuerySplitter <> "" Then
            Dim splitterIndex As Integer = sqlText.IndexOf(multiQuerySplitter, caretTextIndex, StringComparison.OrdinalIgnoreCase)
            If splitterIndex >= 0 Then
                statementEnd = Math.Min(statementEnd, splitterIndex)
            End If
        End If

        Return Math.Max(0, Math.Min(statementEnd, sqlText.Length))
    End Function

    ''' <summary>
    ''' A missing view or splitter gives "", which turns off splitter boundaries.
    ''' </summary>
    Private Function GetAdvancedQueryMultiQuerySplitter() As String
        If GlobalVars.RunInfo Is Nothing OrElse GlobalVars.RunInfo.View Is Nothing Then Return ""
        Return If(GlobalVars.RunInfo.View.MultiQuerySplitter, "").Trim()
    End Function

    ''' <summary>
    ''' Changes the context in place, and only when there is a current token. Its start and length
    ''' are rewritten in document positions so that they can be used with CreateRange.
    ''' </summary>
    Private Sub ConvertAdvancedQueryCompletionContextToDocumentPositions(ByVal completionContext As SqlCompletionContext, ByVal textBeforeCaret As String)
        If completionContext Is Nothing OrElse completionContext.CurrentTokenLength <= 0 Then Return

        Dim tokenStartTextIndex As Integer = completionContext.CurrentTokenStart
        Dim tokenEndTextIndex As Integer = completionContext.CurrentTokenStart + completionContext.CurrentTokenLength
        Dim tokenStartDocumentPosition As Integer = ConvertAdvancedQueryTextIndexToDocumentPosition(textBeforeCaret, tokenStartTextIndex)
        Dim tokenEndDocumentPosition As Integer = ConvertAdvancedQueryTextIndexToDocumentPosition(textBeforeCaret, tokenEndTextIndex)

        completionContext.CurrentTokenStart = tokenStartDocumentPosition
        completionContext.CurrentTokenLength = Math.Max(0, tokenEndDocumentPosition - tokenStartDocumentPosition)
    End Sub

    ''' <summary>
    ''' Counts each CR+LF pair as one position and every other character as one. For example,
    ''' "A\r\nB" at index 4 gives 3. An index that falls between CR and LF counts the CR alone.
    ''' </summary>
    Private Function ConvertAdvancedQueryTextIndexToDocumentPosition(ByVal text As String, ByVal textIndex As Integer) As Integer
        Dim SqlText As String = If(text, "")
        Dim safeTextIndex As Integer = Math.Max(0, Math.Min(textIndex, SqlText.Length))
        Dim documentPosition As Integer = 0
        Dim position As Integer = 0

        While position < safeTextIndex
            If position + 1 < safeTextIndex AndAlso SqlText(position) = ControlChars.Cr AndAlso SqlText(position + 1) = ControlChars.Lf Then
                documentPosition += 1
                position += 2
            Else
                documentPosition += 1
                position += 1
            End If
        End While

        Return documentPosition
    End Function

    ''' <summary>
    ''' A space opens the list only in a FROM source, a select list or an expression.
    ''' </summary>
    Private Function ShouldShowAdvancedQueryAutocompleteAfterSpace(ByVal completionContext As SqlCompletionContext) As Boolean
        If completionContext Is Nothing Then Return False

        Return completionContext.Clause = SqlCompletionClause.FromSource OrElse
               completionContext.Clause = SqlCompletionClause.SelectList OrElse
               completionContext.Clause = SqlCompletionClause.Expression
    End Function

    ''' <summary>
    ''' Any parameter context opens the list, even without a token. Otherwise a non-empty token is
    ''' needed in one of the same three clauses.
    ''' </summary>
    Private Function ShouldShowAdvancedQueryAutocompleteForToken(ByVal completionContext As SqlCompletionContext) As Boolean
        If completionContext Is Nothing Then Return False
        If completionContext.CurrentToken = "" AndAlso Not completionContext.IsParameterContext Then Return False

        Return completionContext.IsParameterContext OrElse
               completionContext.Clause = SqlCompletionClause.FromSource OrElse
               completionContext.Clause = SqlCompletionClause.SelectList OrElse
               completionContext.Clause = SqlCompletionClause.Expression
    End Function

End Class
