' Substitutes report parameter values into SQL text and drives the per-parameter value-list editor
' of the wizard. UpdateParameterQuery looks up each parameter's operator with ReturnParameterType,
' turns it into a quoted wildcard pattern through ReturnParameterWithOperator and StandardLike,
' strips literal delimiters when the value matches a reserved word, and then replaces user defined
' field placeholders. The list-editing handlers find their controls by name (IndividualValue,
' SelectedList, ValueList) under the sender's Parent, and match that parent's Name to a report
' parameter whose name has its question marks removed. Option Compare Text makes the string =
' comparisons and Select Case labels here case-insensitive, while Replace, Contains and EndsWith
' stay case-sensitive.
Option Compare Text

Imports System.Text
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraLayout
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes

Partial Public Class SchedulerWizard
    Inherits XtraForm

#Region "Parameters"

    ''' <summary>
    ''' Scans ParametersWithTypes in order and returns the POperator of the first entry whose Name
    ''' matches (case-insensitively). It returns an empty string when nothing matches, and
    ''' UpdateParameterQuery reads that as "leave the value as typed".
    ''' </summary>
    Private Function ReturnParameterType(ByVal Name As String) As String

        For c As Integer = 0 To ParametersWithTypes.Count - 1
            If Name = ParametersWithTypes(c).Name Then Return ParametersWithTypes(c).POperator
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Strips every % and single quote from the value and then re-wraps it as a quoted LIKE
    ''' pattern. For example, O'Br%ien with "Front" becomes 'OBrien%', with "End" becomes '%OBrien',
    ''' and with "Contains" becomes '%OBrien%'. Any other Location returns the value untouched,
    ''' quotes included.
    ''' </summary>
    Private Function StandardLike(value As String, Location As String) As String

        Select Case Location
            Case "Front"
                value = value.Replace("%", "")
                Return "'" & value.Replace("'", "") & "%'"
            Case "End"
                value = value.Replace("%", "")
                Return "'%" & value.Replace("'", "") & "'"
            Case "Contains"
                value = value.Replace("%", "")
                Return "'%" & value.Replace("'", "") & "%'"
            Case Else
                Return value
        End Select

    End Function

    ''' <summary>
    ''' Maps operator captions to StandardLike positions. Each negated caption yields exactly the
    ''' same pattern as its positive form, and nothing here adds a NOT. Captions not listed, such as
    ''' an equality operator, pass the value through unchanged.
    ''' </summary>
    Private Function ReturnParameterWithOperator(ByVal Value As String, ByVal Op As String) As String

        Select Case Op
            Case "Starts with"
                Return StandardLike(Value, "Front")
            Case "Ends with"
                Return StandardLike(Value, "End")
            Case "Contains"
                Return StandardLike(Value, "Contains")
            Case "Does not start with"
                Return StandardLike(Value, "Front")
            Case "Does not end with"
                Return StandardLike(Value, "End")
            Case "Does not contain"
                Return StandardLike(Value, "Contains")
            Case Else
                Return Value
        End Select

    End Function

#End Region

#Region "Query"

    ''' <summary>
    ''' The Access flag comes from the global connection unless a connection with a DConnection is
    ''' passed in, in which case its Type decides (compared case-insensitively with "MS Access").
    ''' </summary>
    Private Function UpdateParameterQuery(ByVal Query As String, Optional QueryConnection As ConnectionSchema = Nothing)

        Dim IsAccess As Boolean = AppConnections.IsAccess
        If QueryConnection IsNot Nothing AndAlso QueryConnection.DConnection IsNot Nothing Then
            IsAccess = String.Equals(QueryConnection.DConnection.Type, "MS Access", StringComparison.OrdinalIgnoreCase)
        End If

        ' Parameters are handled in collection order, and each Replace hits every occurrence of
        ' the parameter name as a plain substring. The rewritten value is assigned back to p.Value
        ' before substitution.
        For i As Integer = 0 To Report.Parameters.Count - 1
            Dim p As ViewParameter = Report.Parameters.Item(i)
            Dim t As String = ReturnParameterType(p.Name)
            If t <> "" Then
                p.Value = ReturnParameterWithOperator(p.Value, t)
            End If
            ' Each reserved word entry is used as a case-insensitive regular expression against
            ' the value. On the first match, the dialect's literal delimiter is stripped: single
            ' quotes outside Access, or the # that Access puts around date literals. The loop then
            ' stops, so at most one stripping pass is made.
            Dim nonRangeWords As New NonRangedReservedWords
            For j As Integer = 0 To nonRangeWords.ReservedWords.Count - 1
                If System.Text.RegularExpressions.Regex.Match(p.Value, nonRangeWords.ReservedWords(j), System.Text.RegularExpressions.RegexOptions.IgnoreCase).Success = True Then
                    If Not IsAccess Then
                        p.Value = p.Value.Replace("'", "")
                    Else
                        p.Value = p.Value.Replace("#", "")
                    End If
                    Exit For
                End If
            Next

            ' If the parameter can suppress SQL and its value equals SuppressValue, the
            ' placeholder is removed entirely. Otherwise the placeholder is first expanded to
            ' SQLStatement, and the second Replace then fills any occurrence of the name,
            ' including one inside that statement. For example, ?Region with SQLStatement "AND
            ' Region = ?Region" and value 'West' gives "AND Region = 'West'".
            If p.AllowSuppressSQL Then
                If p.Value = p.SuppressValue Then
                    Query = Query.Replace(p.Name, "")
                Else
                    Query = Query.Replace(p.Name, p.SQLStatement)
                    Query = Query.Replace(p.Name, p.Value)
                End If
            Else
                Query = Query.Replace(p.Name, p.Value)
            End If
        Next

        'Also update UDFs
        Try
            ' User defined fields come from the passed connection, or from the selected one when
            ' none is given. They are only substituted when the connection type is "QuaneVo".
            Dim udfConn As ConnectionSchema = QueryConnection
            If udfConn Is Nothing Then udfConn = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
            If udfConn.DConnection.Type = "QuaneVo" Then
                Dim UDFs As List(Of VDMDefinedField) = WRServices.WRViewUserUDFS(udfConn)
                For Each udf As VDMDefinedField In UDFs
                    If Query.Contains(udf.QueryValue) Then
                        Query = Query.Replace(udf.QueryValue, udf.Value)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure while fetching or replacing UDFs is logged as a warning rather than
            ' thrown. The query is still returned with its parameter substitutions and with
            ' whatever UDF replacements finished before the error.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error retrieving user defined fields. " & ex.Message, False, "", "Warning", 28896, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

        Return Query

    End Function

#End Region

    ''' <summary>
    ''' Draws a right-pointing arrow on a 20-unit design grid scaled by widthscale and heightscale.
    ''' The shaft runs from (4,10) to the tip at (16,10), and the head strokes run back to (10,5)
    ''' and (10,15). Pen width scales with heightscale only.
    ''' </summary>
    Private Sub AddIndividualButtonPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim myPen As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality

        e.Graphics.DrawLine(myPen, New Point(16 * widthscale, 10 * heightscale), New Point(10 * widthscale, 5 * heightscale))
        e.Graphics.DrawLine(myPen, New Point(16 * widthscale, 10 * heightscale), New Point(10 * widthscale, 15 * heightscale))
        e.Graphics.DrawLine(myPen, New Point(16 * widthscale, 10 * heightscale), New Point(4 * widthscale, 10 * heightscale))
        myPen.Dispose()


    End Sub

    ''' <summary>
    ''' Handles Ctrl+V only when Control is the sole modifier, and suppresses the default paste so
    ''' the cleaned clipboard text replaces the whole IndividualValue box instead of being inserted
    ''' at the caret.
    ''' </summary>
    Private Sub TxtItems_KeyDown(sender As Object, e As KeyEventArgs)

        Dim txt As DevExpress.XtraEditors.TextEdit = sender.Parent.Controls("IndividualValue")

        If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.V Then
            e.SuppressKeyPress = True
            Dim Text As String = Clipboard.GetText(TextDataFormat.Text)

            ' For multi-line text, commas are removed before CRLF becomes the separator. For
            ' example, "'A',\r\n'B',\r\n" becomes "A\r\nB\r\n", then "A,B,", and the trailing
            ' comma is trimmed to give "A,B". Single-line text keeps its commas, so "('A','B')"
            ' becomes "A,B". Lines separated by a bare LF are not split.
            If Text.Contains(vbCrLf) Then
                Text = Text.Replace("(", "")
                Text = Text.Replace(")", "")
                Text = Text.Replace("'", "")
                Text = Text.Replace(",", "")
                Text = Text.Replace(vbCrLf, ",")
            Else
                Text = Text.Replace("(", "")
                Text = Text.Replace(")", "")
                Text = Text.Replace("'", "")
            End If

            If Text.EndsWith(",") Then
                Text = Text.Substring(0, Text.Length - 1)
            End If

            txt.Text = Text

        End If

    End Sub

    ''' <summary>
    ''' Only the Enter key (character 13) adds the typed text. It follows the same rules as the
    ''' AddIndividualItem click handler.
    ''' </summary>
    Private Sub AddIndividualItemKeyPress(sender As Object, e As KeyPressEventArgs)

        If Asc(e.KeyChar) = 13 Then

            Dim ListBox As ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim txt As DevExpress.XtraEditors.TextEdit = sender.Parent.Controls("IndividualValue")
            Dim vw As ColumnView = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView

            ' If no parameter matches the parent panel's name, p stays a fresh ViewParameter, and
            ' its default RestrictList decides whether restriction applies.
            Dim p As New ViewParameter
            For Each prm As ViewParameter In Report.Parameters
                If prm.Name.Replace("?", "") = sender.Parent.Name.ToString Then
                    p = prm
                    Exit For
                End If
            Next
            Dim Restrict As Boolean = p.RestrictList

            ' An empty box, or text already in the list (exact, case-sensitive item match), only
            ' refocuses the box. Nothing is added and no message is shown.
            If ListBox.Items.Contains(txt.Text) Or txt.Text = "" Then
                txt.Focus()
                Exit Sub
            End If

            ' Comma-separated input is split, and each piece is trimmed. Blank pieces and pieces
            ' already listed are skipped. When the list is restricted, a piece is added only if
            ' some grid row's first column equals it ignoring case, and the user's own casing is
            ' what gets added.
            If txt.Text.Contains(",") Then

                Dim values As String() = txt.Text.Split(",")
                Dim removed As New List(Of String)

                For Each v As String In values
                    If v.Trim() <> "" AndAlso Not ListBox.Items.Contains(v.Trim()) Then
                        If Restrict Then
                            Dim IsPresent As Boolean = False

                            For i As Integer = 0 To vw.RowCount - 1
                                If vw.GetDataRow(i)(0).ToString().ToUpper() = v.Trim().ToUpper() Then
                                    IsPresent = True
                                    Exit For
                                End If
                            Next

                            If IsPresent Then
                                ListBox.Items.Add(v.Trim())
                            Else
                                removed.Add(v.Trim())
                            End If
                        Else
                            ListBox.Items.Add(v.Trim())
                        End If
                    End If
                Next

                ' Builds the rejected-value summary. Items 0 to 8 are joined with commas, and at
                ' index 9 the tenth is appended and the loop stops. So 12 rejections show 10
                ' names, while 3 rejections show "a,b,c".
                If removed.Count > 0 Then
                    Dim rvs As String = ""
                    For i As Integer = 0 To removed.Count - 1
                        If i > 8 Then
                            rvs = rvs & removed(i)
                            Exit For
                        Else
                            If i >= removed.Count - 1 Then
                                rvs = rvs & removed(i)
                            Else
                                rvs = rvs & removed(i) & ","
                            End If
                        End If
                    Next

                    Dim Msg As String = String.Format("There were {0} values restricted. Up to 10 of the values will be shown: {1}.", removed.Count, rvs)
                    XtraMessageBox.Show(Msg, "Restricted")

                End If

            Else

                ' A single value is checked and added without trimming, unlike the comma-separated
                ' pieces.
                If Restrict Then
                    Dim IsPresent As Boolean = False

                    For i As Integer = 0 To vw.RowCount - 1
                        If vw.GetDataRow(i)(0).ToString().ToUpper() = txt.Text.ToUpper() Then
                            IsPresent = True
                            Exit For
                        End If
                    Next

                    If IsPresent Then
                        ListBox.Items.Add(txt.Text)
                    Else
                        XtraMessageBox.Show(String.Format("{0} is restricted, it is not present in the available values.", txt.Text), "Restricted")
                    End If
                Else
                    ListBox.Items.Add(txt.Text)
                End If

            End If

            ' The box is cleared and refocused after every attempt, including a rejected single
            ' value.
            txt.Text = ""
            txt.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Applies the same duplicate, split, restriction and summary rules as
    ''' AddIndividualItemKeyPress, but is triggered by a click instead of the Enter key.
    ''' </summary>
    Private Sub AddIndividualItem(sender As Object, e As EventArgs)

        Dim ListBox As ListBoxControl = sender.Parent.Controls("SelectedList")
        Dim txt As DevExpress.XtraEditors.TextEdit = sender.Parent.Controls("IndividualValue")
        Dim vw As ColumnView = CType(sender.Parent.Controls("ValueList"), DevExpress.XtraGrid.GridControl).MainView
        Dim p As New ViewParameter
        For Each prm As ViewParameter In Report.Parameters
            If prm.Name.Replace("?", "") = sender.Parent.Name.ToString Then
                p = prm
                Exit For
            End If
        Next
        Dim Restrict As Boolean = p.RestrictList

        If ListBox.Items.Contains(txt.Text) Or txt.Text = "" Then
            txt.Focus()
            Exit Sub
        End If

        If txt.Text.Contains(",") Then

            Dim values As String() = txt.Text.Split(",")
            Dim removed As New List(Of String)

            For Each v As String In values
                If v.Trim() <> "" AndAlso Not ListBox.Items.Contains(v.Trim()) Then
                    If Restrict Then
                        Dim IsPresent As Boolean = False

                        For i As Integer = 0 To vw.RowCount - 1
                            If vw.GetDataRow(i)(0).ToString().ToUpper() = v.Trim().ToUpper() Then
                                IsPresent = True
                                Exit For
                            End If
                        Next

                        If IsPresent Then
                            ListBox.Items.Add(v.Trim())
                        Else
                            removed.Add(v.Trim())
                        End If
                    Else
                        ListBox.Items.Add(v.Trim())
                    End If
                End If
            Next

            If removed.Count > 0 Then
                Dim rvs As String = ""
                For i As Integer = 0 To removed.Count - 1
                    If i > 8 Then
                        rvs = rvs & removed(i)
                        Exit For
                    Else
                        If i >= removed.Count - 1 Then
                            rvs = rvs & removed(i)
                        Else
                            rvs = rvs & removed(i) & ","
                        End If
                    End If
                Next

                Dim Msg As String = String.Format("There were {0} values restricted. Up to 10 of the values will be shown: {1}.", removed.Count, rvs)
                XtraMessageBox.Show(Msg, "Restricted")

            End If

        Else

            If Restrict Then
                Dim IsPresent As Boolean = False

                For i As Integer = 0 To vw.RowCount - 1
                    If vw.GetDataRow(i)(0).ToString().ToUpper() = txt.Text.ToUpper() Then
                        IsPresent = True
                        Exit For
                    End If
                Next

                If IsPresent Then
                    ListBox.Items.Add(txt.Text)
                Else
                    XtraMessageBox.Show(String.Format("{0} is restricted, it is not present in the available values.", txt.Text), "Restricted")
                End If
            Else
                ListBox.Items.Add(txt.Text)
            End If

        End If

        txt.Text = ""
        txt.Focus()

    End Sub

    ''' <summary>
    ''' Draws a single right-pointing chevron with its tip at (16,12) and arms to (6,4) and (6,20),
    ''' scaled like the other button glyphs.
    ''' </summary>
    Private Sub AddButtonPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim myPen As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality

        e.Graphics.DrawLine(myPen, New Point(16 * widthscale, 12 * heightscale), New Point(6 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(myPen, New Point(16 * widthscale, 12 * heightscale), New Point(6 * widthscale, 20 * heightscale))
        myPen.Dispose()

    End Sub

    ''' <summary>
    ''' Mirror of AddButtonPaint: a left-pointing chevron with its tip at (6,12) and arms to (16,4)
    ''' and (16,20).
    ''' </summary>
    Private Sub RemoveButtonPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim myPen As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality

        e.Graphics.DrawLine(myPen, New Point(6 * widthscale, 12 * heightscale), New Point(16 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(myPen, New Point(6 * widthscale, 12 * heightscale), New Point(16 * widthscale, 20 * heightscale))
        myPen.Dispose()

    End Sub

    ''' <summary>
    ''' Draws two right-pointing chevrons offset by 6 design units, with tips at (14,12) and
    ''' (20,12), to mark the add-all action.
    ''' </summary>
    Private Sub AddAllButtonPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim myPen As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality

        e.Graphics.DrawLine(myPen, New Point(14 * widthscale, 12 * heightscale), New Point(4 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(myPen, New Point(14 * widthscale, 12 * heightscale), New Point(4 * widthscale, 20 * heightscale))

        e.Graphics.DrawLine(myPen, New Point(20 * widthscale, 12 * heightscale), New Point(10 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(myPen, New Point(20 * widthscale, 12 * heightscale), New Point(10 * widthscale, 20 * heightscale))
        myPen.Dispose()

    End Sub

End Class
