' Drives an autocomplete popup for a SQL editor through a host interface that does the actual
' showing, filtering and inserting. Key handlers for the editor and the popup return True when
' they consume a key, and the content-change handler decides from the last inserted text whether
' to open, refilter or close the popup. A commit raises programmaticEditDepth so the host's own
' edits are not mistaken for typing, then sets a suppressed state that keeps the popup hidden
' until a character key is typed. Escape leads to the same suppressed state. The Committing state
' lasts only while a commit runs; Close leaves it alone so the commit code decides what comes
' next.
Option Compare Text

Imports System.Windows.Forms
Imports DevExpress.XtraTreeList.Nodes

Friend NotInheritable Class AdvancedQueryAutocompleteController
    Private ReadOnly host As IAdvancedQueryAutocompleteHost
    Private state As AdvancedQueryAutocompleteState = AdvancedQueryAutocompleteState.Closed
    ''' <summary>
    ''' Counts programmatic edits in progress; HandleEditorContentChanged ignores every change while
    ''' it is above zero, and IsProgrammaticEdit exposes it to the host.
    ''' </summary>
    Private programmaticEditDepth As Integer = 0
    ''' <summary>
    ''' Set on the Back key because the content-change event carries no sign of a deletion; the next
    ''' content change consumes it.
    ''' </summary>
    Private pendingBackspace As Boolean = False
    ''' <summary>
    ''' True once the user has deliberately picked a suggestion (Ctrl+Space or navigation keys).
    ''' Enter commits only when this is set or ShouldCommitPassiveSelection agrees, and each Open
    ''' resets it.
    ''' </summary>
    Private suggestionSelectionArmed As Boolean = False

    Public Sub New(host As IAdvancedQueryAutocompleteHost)
        Me.host = host
    End Sub

    ''' <summary>
    ''' Ctrl+Space and Back are handled before the suppression check, so they work even while the
    ''' popup is suppressed.
    ''' </summary>
    Public Function HandleEditorKeyDown(e As KeyEventArgs) As Boolean
        If e Is Nothing Then Return False

        If e.Control AndAlso e.KeyCode = Keys.Space Then
            Open("", host.GetCompletionContext(True))
            suggestionSelectionArmed = True
            SuppressKey(e)
            Return True
        End If

        If e.KeyCode = Keys.Back Then
            pendingBackspace = True
            Return False
        End If

        ' While suppressed, a character key ends the suppression and falls through to the popup
        ' checks, Escape keeps it in force, and any other key is left to the editor.
        If state = AdvancedQueryAutocompleteState.SuppressedUntilTypedCharacter Then
            If IsTypedCharacterKey(e) Then
                state = AdvancedQueryAutocompleteState.Closed
            ElseIf e.KeyCode = Keys.Escape Then
                SuppressAutocompleteUntilTypedCharacter()
                SuppressKey(e)
                Return True
            Else
                Return False
            End If
        End If

        If Not host.IsPopupVisible Then Return False

        Select Case e.KeyCode
            Case Keys.Enter
                ' Enter on a suggestion nobody navigated to commits only if the context shows a
                ' completion in progress; otherwise the popup closes and the key passes through to
                ' the editor.
                If Not suggestionSelectionArmed AndAlso Not ShouldCommitPassiveSelection() Then
                    Close()
                    Return False
                End If
                CommitFocusedSelection()
                SuppressKey(e)
                Return True
            Case Keys.Tab
                CommitFocusedSelection()
                SuppressKey(e)
                Return True
            Case Keys.Up
                suggestionSelectionArmed = True
                host.MoveSuggestionSelection(-1)
                ' Focus returns to the editor after each navigation so that typing continues there
                ' while the popup stays open.
                host.FocusSqlEditor()
                SuppressKey(e)
                Return True
            Case Keys.Down
                suggestionSelectionArmed = True
                host.MoveSuggestionSelection(1)
                host.FocusSqlEditor()
                SuppressKey(e)
                Return True
            Case Keys.Escape
                SuppressAutocompleteUntilTypedCharacter()
                SuppressKey(e)
                Return True
            Case Keys.Right
                suggestionSelectionArmed = True
                host.ExpandFocusedSuggestion()
                host.FocusSqlEditor()
                SuppressKey(e)
                Return True
            Case Keys.Left
                suggestionSelectionArmed = True
                host.CollapseFocusedSuggestion()
                host.FocusSqlEditor()
                SuppressKey(e)
                Return True
            ' Space closes the popup but is not consumed, so the editor still receives the space.
            Case Keys.Space
                Close()
                Return False
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Returns False only when the change is ignored, either because it is a programmatic edit or
    ''' because autocomplete is disabled.
    ''' </summary>
    Public Function HandleEditorContentChanged() As Boolean
        If programmaticEditDepth > 0 OrElse Not host.IsAutocompleteEnabled Then Return False

        Dim inserted = host.GetLastInsertedText()
        Dim context = host.GetCompletionContext(False)

        ' A character keydown has already cleared this state, so only changes from other keys
        ' reach here; they hide the popup and keep it suppressed.
        If state = AdvancedQueryAutocompleteState.SuppressedUntilTypedCharacter Then
            HideAutocompleteDuringSuppression()
            Return True
        End If

        ' "?" opens the popup filtered by the current token, "." opens it unfiltered, and a space
        ' opens it only when the host's rule for the context allows.
        If inserted = "?" Then
            Open(context.CurrentToken, context)
        ElseIf inserted = "." Then
            Open("", context)
        ElseIf inserted = " " Then
            If host.ShouldOpenAfterSpace(context) Then
                Open("", context)
            Else
                Close()
            End If
        ElseIf pendingBackspace Then
            pendingBackspace = False
            If context.CurrentToken <> "" OrElse context.IsAfterDot Then
                Open(context.CurrentToken, context)
            Else
                Close()
            End If
        ElseIf host.IsPopupVisible Then
            Open(context.CurrentToken, context)
        ElseIf host.ShouldOpenForToken(context) Then
            Open(context.CurrentToken, context)
        Else
            Close()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Handles keys while the popup has focus. Unlike the editor path, Enter commits regardless of
    ''' the armed flag, and Space is inserted into the editor by hand because the popup would
    ''' otherwise consume it.
    ''' </summary>
    Public Function HandlePopupKeyDown(e As KeyEventArgs) As Boolean
        If e Is Nothing Then Return False

        Select Case e.KeyCode
            Case Keys.Tab, Keys.Enter
                CommitFocusedSelection()
                SuppressKey(e)
                Return True
            Case Keys.Escape
                SuppressAutocompleteUntilTypedCharacter()
                host.FocusSqlEditor()
                SuppressKey(e)
                Return True
            Case Keys.Up
                suggestionSelectionArmed = True
                host.MoveSuggestionSelection(-1)
                host.FocusSqlEditor()
                SuppressKey(e)
                Return True
            Case Keys.Down
                suggestionSelectionArmed = True
                host.MoveSuggestionSelection(1)
                host.FocusSqlEditor()
                SuppressKey(e)
                Return True
            Case Keys.Right
                suggestionSelectionArmed = True
                host.ExpandFocusedSuggestion()
                host.FocusSqlEditor()
                SuppressKey(e)
                Return True
            Case Keys.Left
                suggestionSelectionArmed = True
                host.CollapseFocusedSuggestion()
                host.FocusSqlEditor()
                SuppressKey(e)
                Return True
            Case Keys.Space
                Close()
                host.FocusSqlEditor()
                host.InsertTextAtCaret(" ")
                SuppressKey(e)
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Printable characters typed while the popup has focus close it and are forwarded to the
    ''' editor caret; control characters are left to the popup.
    ''' </summary>
    Public Function HandlePopupKeyPress(e As KeyPressEventArgs) As Boolean
        If e Is Nothing OrElse Char.IsControl(e.KeyChar) Then Return False
        Close()
        host.FocusSqlEditor()
        host.InsertTextAtCaret(e.KeyChar.ToString())
        e.Handled = True
        Return True
    End Function

    ''' <summary>
    ''' Returns True only if the host commits the node. On success FinishCommit leaves the state
    ''' suppressed, so the Finally block skips it. On failure the Finally block turns Committing
    ''' back into Open or Closed first, and then the host loads the node.
    ''' </summary>
    Public Function CommitNode(node As TreeListNode) As Boolean
        If node Is Nothing Then Return False

        state = AdvancedQueryAutocompleteState.Committing
        suggestionSelectionArmed = True
        programmaticEditDepth += 1
        Try
            If host.CommitSuggestionNode(node) Then
                FinishCommit()
                Return True
            End If
        Finally
            programmaticEditDepth -= 1
            If state = AdvancedQueryAutocompleteState.Committing Then
                state = If(host.IsPopupVisible, AdvancedQueryAutocompleteState.Open, AdvancedQueryAutocompleteState.Closed)
            End If
        End Try

        host.LoadSuggestionNode(node)
        If host.IsPopupVisible Then state = AdvancedQueryAutocompleteState.Open
        Return False
    End Function

    ''' <summary>
    ''' State is set to Open before the host shows suggestions and falls back to Closed if no popup
    ''' appears; nothing happens while autocomplete is disabled.
    ''' </summary>
    Public Sub Open(filter As String, completionContext As SqlCompletionContext)
        If Not host.IsAutocompleteEnabled Then Return
        state = AdvancedQueryAutocompleteState.Open
        suggestionSelectionArmed = False
        host.ShowSuggestions(filter, completionContext)
        If Not host.IsPopupVisible Then state = AdvancedQueryAutocompleteState.Closed
    End Sub

    Public Sub Refresh(filter As String, completionContext As SqlCompletionContext)
        Open(filter, completionContext)
    End Sub

    Public Sub Cancel()
        Close()
    End Sub

    Public Sub Close()
        host.HideSuggestions()
        pendingBackspace = False
        suggestionSelectionArmed = False
        ' Close keeps the Committing state so that a close during a commit does not override the
        ' commit's final state.
        If state <> AdvancedQueryAutocompleteState.Committing Then state = AdvancedQueryAutocompleteState.Closed
    End Sub

    Public Sub MoveSelection(delta As Integer)
        If Not host.IsPopupVisible Then Return
        suggestionSelectionArmed = True
        host.MoveSuggestionSelection(delta)
        state = AdvancedQueryAutocompleteState.Open
    End Sub

    Public ReadOnly Property IsProgrammaticEdit As Boolean
        Get
            Return programmaticEditDepth > 0
        End Get
    End Property

    ''' <summary>
    ''' Like CommitNode, but for the focused suggestion. If the commit fails, the state follows
    ''' whether the popup is still visible.
    ''' </summary>
    Private Sub CommitFocusedSelection()
        state = AdvancedQueryAutocompleteState.Committing
        suggestionSelectionArmed = True
        programmaticEditDepth += 1
        Try
            If host.CommitFocusedSuggestion() Then
                FinishCommit()
            Else
                state = If(host.IsPopupVisible, AdvancedQueryAutocompleteState.Open, AdvancedQueryAutocompleteState.Closed)
            End If
        Finally
            programmaticEditDepth -= 1
        End Try
    End Sub

    Private Sub FinishCommit()
        host.FocusSqlEditor()
        host.MarkAdvancedQueryChanged()
        ' Suppressing after a commit keeps the inserted text's change event from reopening the
        ' popup until the user types another character.
        SuppressAutocompleteUntilTypedCharacter()
    End Sub

    Private Sub SuppressAutocompleteUntilTypedCharacter()
        host.HideSuggestions()
        pendingBackspace = False
        suggestionSelectionArmed = False
        state = AdvancedQueryAutocompleteState.SuppressedUntilTypedCharacter
    End Sub

    ''' <summary>
    ''' Clears the popup and pending flags but leaves the state as SuppressedUntilTypedCharacter.
    ''' </summary>
    Private Sub HideAutocompleteDuringSuppression()
        host.HideSuggestions()
        pendingBackspace = False
        suggestionSelectionArmed = False
    End Sub

    ''' <summary>
    ''' Enter commits a selection nobody navigated to only after a dot, inside a parameter context,
    ''' or with a non-blank partial token; with no context it never commits.
    ''' </summary>
    Private Function ShouldCommitPassiveSelection() As Boolean
        Dim context = host.GetCompletionContext(False)
        If context Is Nothing Then Return False
        Return context.IsAfterDot OrElse context.IsParameterContext OrElse Not String.IsNullOrWhiteSpace(context.CurrentToken)
    End Function

    Private Shared Sub SuppressKey(e As KeyEventArgs)
        e.SuppressKeyPress = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Letters, top-row and numpad digits, and a few punctuation keys count as typed characters,
    ''' while Ctrl or Alt combinations do not. Shift is not excluded, so Shift+OemQuestion counts as
    ''' well.
    ''' </summary>
    Private Shared Function IsTypedCharacterKey(e As KeyEventArgs) As Boolean
        If e.Control OrElse e.Alt Then Return False

        If e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z Then Return True
        If e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9 Then Return True
        If e.KeyCode >= Keys.NumPad0 AndAlso e.KeyCode <= Keys.NumPad9 Then Return True

        Select Case e.KeyCode
            Case Keys.Decimal, Keys.OemPeriod, Keys.OemQuestion, Keys.OemOpenBrackets, Keys.OemQuotes
                Return True
        End Select

        Return False
    End Function
End Class
