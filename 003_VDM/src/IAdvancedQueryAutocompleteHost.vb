' Declares the states of an SQL autocomplete popup and what a host editor offers it: reading the
' completion context, deciding when to open, and showing, navigating and committing tree-list
' suggestions.
Imports DevExpress.XtraTreeList.Nodes

''' <summary>
''' Friend, like the interface below, so only code in this assembly can use it.
''' </summary>
Friend Enum AdvancedQueryAutocompleteState
    Closed
    Open
    Committing
    SuppressedUntilTypedCharacter
End Enum

Friend Interface IAdvancedQueryAutocompleteHost
    ReadOnly Property IsAutocompleteEnabled As Boolean
    ReadOnly Property IsPopupVisible As Boolean

    Function GetLastInsertedText() As String
    Function GetCompletionContext(Optional forceAll As Boolean = False) As SqlCompletionContext

    Function ShouldOpenAfterSpace(completionContext As SqlCompletionContext) As Boolean
    Function ShouldOpenForToken(completionContext As SqlCompletionContext) As Boolean
    Function CommitFocusedSuggestion() As Boolean
    Function CommitSuggestionNode(node As TreeListNode) As Boolean

    Sub ShowSuggestions(filter As String, completionContext As SqlCompletionContext)
    Sub HideSuggestions()
    Sub MoveSuggestionSelection(delta As Integer)
    Sub ExpandFocusedSuggestion()
    Sub CollapseFocusedSuggestion()
    Sub LoadSuggestionNode(node As TreeListNode)

    Sub FocusSqlEditor()
    ''' <summary>
    ''' Text inserted through the host goes in at the caret.
    ''' </summary>
    Sub InsertTextAtCaret(text As String)
    Sub MarkAdvancedQueryChanged()
End Interface
