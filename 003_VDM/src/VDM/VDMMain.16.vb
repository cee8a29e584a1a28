' Handles the report field list's filter editing: a drop with a field in hand opens the filter
' popup menu, the token routines resolve the dragged field name against the list's entries, and
' deletion removes the selected field from the current view and the list. Text comparison makes
' the empty-string and InStr checks case-insensitive.
Option Compare Text

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Dropdown Field Filtering"
    Dim dragField As String = ""
    Dim InsertMode As Boolean
    Private Sub lstReportFields_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs)
        ' A drop without a dragged field name only shows an error.
        If dragField <> "" Then
            InsertMode = False
            Me.Cursor = Cursors.Arrow
            lstFilterMenuStrip.ShowPopup(MousePosition)
        Else
            DevExpress.XtraEditors.XtraMessageBox.Show(My.Resources.SysMsg14, My.Resources.ErrorString)
        End If
    End Sub

    ''' <summary>
    ''' Each token routine passes its own constant to Change_FieldText.
    ''' </summary>
    Private Sub InsertLayoutGuts()
        Change_FieldText(VDMMain.Layout)
    End Sub

    Private Sub AndLayoutGuts()
        Change_FieldText(VDMMain.And)
    End Sub


    Private Sub OrLayoutGuts()
        Change_FieldText(VDMMain.Or)
    End Sub

    Private Sub NotLayoutGuts()
        Change_FieldText(VDMMain.Not)
    End Sub


    Private Sub LeftParenLayoutGuts()
        Change_FieldText(VDMMain.LeftParen)
    End Sub

    Private Sub RightParenLayoutGuts()
        Change_FieldText(VDMMain.RightParen)
    End Sub

    ''' <summary>
    ''' dragField is replaced by the Val of any entry whose text ends with its qualified form, e.g.
    ''' dragField "[Total" with brackets matches a suffix "Val.[Total].". Later entries are then
    ''' tested against the replaced value.
    ''' </summary>
    Private Sub Change_FieldText(ByVal NewValue As String)

        For i As Integer = 0 To Me.lstReportFields.Items.Count - 1
            If InStr(dragField, "[") <> 0 Or AppOptions.SpecialCharacterSupport = True Then
                If AppOptions.SCSBrackets = True Then
                    If lstReportFields.Items(i).Value.ToString.EndsWith("Val." & dragField & "].") Then
                        dragField = lstReportFields.Items(i).Value.Val
                    End If
                Else
                    If lstReportFields.Items(i).Value.ToString.EndsWith("Val.""" & dragField & """.") Then
                        dragField = lstReportFields.Items(i).Value.Val
                    End If
                End If
            Else
                If lstReportFields.Items(i).Value.ToString.EndsWith("Val." & dragField) Then
                    dragField = lstReportFields.Items(i).Value.Val
                End If
            End If
        Next
    End Sub

    Private Sub DeleteFilterField()
        Try
            Dim CurrentView As ViewInfo = Nothing
            CurrentView = CurrentLayout.ReturnView
            ResetSaveSel()
            RemoveField(lstReportFields.SelectedItem.ToString, CurrentView)
            lstReportFields.Items.Remove(lstReportFields.SelectedItem)
            wasSelected = False
        Catch ex As Exception
            ' Failures go to the error file with the current view's name.
            DisplayError(ErrorFile, CurrentLayout.View.ViewName, My.Resources.DropdownFieldFilteringException1 & ex.Message, False, My.Resources.NoReply, "Parameters", 400, Connections.ReturnConnection(Connections.SelectedConnection))
        End Try
    End Sub

#End Region

End Class
End Namespace
