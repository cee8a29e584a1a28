' Once registered as a message filter, it sees key-down messages and, while a modal dialog is
' active, performs Ctrl+C, Ctrl+V, Ctrl+X and Ctrl+A on the focused editor itself.
' PreFilterMessage finds the focused control by following ActiveControl through nested containers
' and checks the modifier keys. It then lets certain forms keep their own paste handling and hands
' the key to a helper chosen by editor type. A helper returning True consumes the message; False
' lets normal dispatch continue.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit

Public Class DialogClipboardMessageFilter
    Implements IMessageFilter

    Private Const WM_KEYDOWN As Integer = &H100

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' Other messages, including WM_SYSKEYDOWN, pass through untouched.
        If m.Msg <> WM_KEYDOWN Then Return False

        ' 只處理對話框內的快捷鍵
        Dim activeForm = Form.ActiveForm
        ' Non-modal forms keep their normal key handling.
        If activeForm Is Nothing OrElse Not activeForm.Modal Then Return False

        ' 取得實際有焦點的控制項
        Dim focusedControl = GetFocusedControl(activeForm)
        If focusedControl Is Nothing Then Return False

        ' This reads the live keyboard state, not the message. Control must be down and Alt up
        ' (AltGr reports as Ctrl+Alt); Shift is ignored, so Ctrl+Shift+C is handled like Ctrl+C.
        Dim isCtrl As Boolean = (Control.ModifierKeys And (Keys.Control Or Keys.Alt)) = Keys.Control
        If Not isCtrl Then Return False

        ' For WM_KEYDOWN the low 16 bits of WParam are the virtual-key code, which the letter Keys
        ' values share, so C arrives as Keys.C.
        Dim keyCode = CType(m.WParam.ToInt32() And &HFFFF, Keys)

        ' 讓表單的 KeyPreview 處理 Ctrl+V（防止重複貼上）
        If ShouldLetFormHandlePaste(activeForm, focusedControl, keyCode) Then Return False

        ' 處理常見控制項
        If TypeOf focusedControl Is TextEdit Then
            Return HandleTextEditShortcut(DirectCast(focusedControl, TextEdit), keyCode)
        ElseIf TypeOf focusedControl Is MemoEdit Then
            Return HandleMemoEditShortcut(DirectCast(focusedControl, MemoEdit), keyCode)
        ElseIf TypeOf focusedControl Is TextBoxBase Then
            Return HandleWinFormsTextShortcut(DirectCast(focusedControl, TextBoxBase), keyCode)
        ElseIf TypeOf focusedControl Is RichEditControl Then
            Return HandleRichEditShortcut(DirectCast(focusedControl, RichEditControl), keyCode)
        End If

        Return False

    End Function

    ''' <summary>
    ''' Descends from the form through each container's ActiveControl until it reaches a
    ''' non-container, or a container with no distinct active child, so an editor nested inside user
    ''' controls is found. If the form has no active control, the form itself is returned and no
    ''' editor branch matches.
    ''' </summary>
    Private Shared Function GetFocusedControl(control As Control) As Control
        Dim current = control
        While current IsNot Nothing
            If TypeOf current IsNot ContainerControl Then
                Exit While
            End If

            Dim container = DirectCast(current, ContainerControl)
            Dim active = container.ActiveControl
            ' Stopping when ActiveControl is the container itself prevents an endless loop.
            If active Is Nothing OrElse active Is current Then
                Exit While
            End If

            current = active
        End While

        Return current
    End Function

    ''' <summary>
    ''' True only for V on one of the three text-editor types inside a form whose type name is
    ''' listed, compared case-insensitively under Option Compare Text. The caller then returns False
    ''' so the key reaches the form.
    ''' </summary>
    Private Shared Function ShouldLetFormHandlePaste(activeForm As Form, focusedControl As Control, keyCode As Keys) As Boolean
        If keyCode <> Keys.V Then Return False
        If Not (TypeOf focusedControl Is TextEdit OrElse TypeOf focusedControl Is MemoEdit OrElse TypeOf focusedControl Is TextBoxBase) Then
            Return False
        End If

        Select Case activeForm.GetType().Name
            Case "CustomList", "ParameterWizard", "SchedulerWizard"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Returns True for the four handled letters so the message is swallowed after the editor acts;
    ''' any other letter goes on unchanged.
    ''' </summary>
    Private Shared Function HandleTextEditShortcut(editor As TextEdit, keyCode As Keys) As Boolean
        Select Case keyCode
            Case Keys.C
                editor.Copy()
                Return True
            Case Keys.V
                editor.Paste()
                Return True
            Case Keys.X
                editor.Cut()
                Return True
            Case Keys.A
                editor.SelectAll()
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function HandleMemoEditShortcut(editor As MemoEdit, keyCode As Keys) As Boolean
        Select Case keyCode
            Case Keys.C
                CType(editor, TextEdit).Copy()
                Return True
            Case Keys.V
                CType(editor, TextEdit).Paste()
                Return True
            Case Keys.X
                CType(editor, TextEdit).Cut()
                Return True
            Case Keys.A
                CType(editor, TextEdit).SelectAll()
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function HandleWinFormsTextShortcut(editor As TextBoxBase, keyCode As Keys) As Boolean
        Select Case keyCode
            Case Keys.C
                editor.Copy()
                Return True
            Case Keys.V
                editor.Paste()
                Return True
            Case Keys.X
                editor.Cut()
                Return True
            Case Keys.A
                editor.SelectAll()
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Copy puts only the selection's plain text on the clipboard. The key is consumed even when
    ''' the selection is empty, leaving the clipboard as it was. X and V return False, so they reach
    ''' the control's own handling.
    ''' </summary>
    Private Shared Function HandleRichEditShortcut(editor As RichEditControl, keyCode As Keys) As Boolean
        Select Case keyCode
            Case Keys.C
                Dim selectedText = editor.Document.GetText(editor.Document.Selection)
                If Not String.IsNullOrEmpty(selectedText) Then
                    Clipboard.SetText(selectedText)
                End If
                Return True
            Case Keys.A
                editor.SelectAll()
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
