' Lets the user pair a reserved date word with a standard .NET format string, shows a live sample,
' and on OK hands back a DateFormat(...) expression. Each list's change handler stores its
' selection in a field. Once the other list also has a value, it expands the word with
' GetReservedWord and rewrites any reserved words still in it through the query-builder
' replacement routine. It then parses the result as a date and formats it into the sample label.
' The OK button uses the same expansion to build ReturnedValue, which the caller reads after the
' form closes. Option Compare Text makes the = and <> string tests and the Select Case in
' GetReservedWord case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports System.Text.RegularExpressions

Namespace VDM
''' <summary>
''' Small form for selecting optional formatting for reserved words.
''' </summary>
Public Class ReservedWordFormatting

    ''' <summary>
    ''' Stays empty unless OK is pressed with both lists selected, so callers can treat empty as
    ''' cancelled or incomplete.
    ''' </summary>
    Public ReturnedValue As String = ""
    ''' <summary>
    ''' These two fields hold the last selection from each list, so either change handler can render
    ''' the sample only once the other list has a value.
    ''' </summary>
    Dim ReservedWordSelected As String = ""
    Dim FormatSelected As String = ""

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ' A SelectedItem of Nothing compares equal to an empty string, so an unselected list
            ' fails this test. For example, Month MM with MMM yields DateFormat(Month MM,MMM),
            ' because that word passes through GetReservedWord unchanged.
            If Me.lstReservedWords.SelectedItem <> "" And Me.lstStandardFormats.SelectedItem <> "" Then
                ReturnedValue = "DateFormat(" & GetReservedWord(Me.lstReservedWords.SelectedItem) & "," & Me.lstStandardFormats.SelectedItem.ToString & ")"
            End If
        Catch ex As Exception

        End Try
        ' Runs even after a swallowed exception, so a failure still closes the form, with
        ' ReturnedValue left as it was.
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub lstStandardFormats_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstStandardFormats.SelectedValueChanged
        Try
            FormatSelected = Me.lstStandardFormats.SelectedItem

            ' Expanded before the guard, but only used once a reserved word has been chosen.
            Dim sString As String = GetReservedWord(ReservedWordSelected)

            If ReservedWordSelected <> "" Then
                Dim objDateFormats As New VDM.Formatting.DateFormats
                Dim pattern As String = ""

                ' Each reserved-word pattern is applied repeatedly. The Do loop re-runs the regex
                ' until Regex.Match returns the shared Match.Empty instance, meaning no occurrence
                ' remains, and each pass rewrites the matched text in sString.
                For j As Integer = 0 To objDateFormats.ReservedWords.Count - 1

                    ' Keep going until we've parsed out all occurences of the substring
                    Do While Not (Match.Empty Is System.Text.RegularExpressions.Regex.Match(sString, objDateFormats.ReservedWords(j), System.Text.RegularExpressions.RegexOptions.IgnoreCase))

                        Dim reg2 As Match = System.Text.RegularExpressions.Regex.Match(sString, objDateFormats.ReservedWords(j), System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                        If reg2.Success Then
                            ' Perform the replacement
                            sString = mdlFunctions.ReplaceStringForQueryBuilderCapsReplacement(objDateFormats.ReservedWords(j), reg2.Value, New ViewParameter(), sString, True)
                        End If
                    Loop
                Next

                Dim newDte As Date
                ' Quotes from the CDATE('...') literals are removed first. If parsing still fails,
                ' newDte keeps its default of 1/1/0001 00:00, so the sample shows that date in the
                ' chosen format, e.g. Jan for MMM under an English culture.
                Date.TryParse(sString.Replace("'", ""), newDte)
                ' A custom format string that .NET rejects throws FormatException; the empty Catch
                ' hides it and the label keeps its previous sample.
                Me.lblSample.Text = newDte.ToString(FormatSelected)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lstReservedWords_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstReservedWords.SelectedValueChanged
        Try
            ReservedWordSelected = Me.lstReservedWords.SelectedItem

            Dim sString As String = GetReservedWord(ReservedWordSelected)

            ' Mirrors the format-list handler with the guard reversed: the sample is drawn only
            ' after a format has been picked.
            If FormatSelected <> "" Then
                Dim objDateFormats As New VDM.Formatting.DateFormats
                Dim pattern As String = ""


                For j As Integer = 0 To objDateFormats.ReservedWords.Count - 1

                    ' Keep going until we've parsed out all occurences of the substring
                    Do While Not (Match.Empty Is System.Text.RegularExpressions.Regex.Match(sString, objDateFormats.ReservedWords(j), System.Text.RegularExpressions.RegexOptions.IgnoreCase))

                        Dim reg2 As Match = System.Text.RegularExpressions.Regex.Match(sString, objDateFormats.ReservedWords(j), System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                        If reg2.Success Then
                            ' Perform the replacement
                            sString = mdlFunctions.ReplaceStringForQueryBuilderCapsReplacement(objDateFormats.ReservedWords(j), reg2.Value, New ViewParameter(), sString, True)
                        End If
                    Loop
                Next

                Dim newDte As Date
                Date.TryParse(sString.Replace("'", ""), newDte)
                Me.lblSample.Text = newDte.ToString(FormatSelected)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The parameter has no type, so rsvWord is an Object compared as text. Words without a case,
    ''' and the Month MM to MMMMM group whose case body is empty, come back unchanged. The others
    ''' become expressions that wrap the txtX text in a CDATE('...') literal.
    ''' </summary>
    Private Function GetReservedWord(ByVal rsvWord) As String

        Select Case rsvWord
            Case "Month MM", "Month MMM", "Month MMMM", "Month MMMMM"
            Case "Month N"
                rsvWord = " Cint(Format(Month(CDATE('" + Me.txtX.Text + "')))"
            Case "Month NN"
                rsvWord = " Cint(Format(Month(CDATE('" + Me.txtX.Text + "')),'00')"
            Case "Month NNN"
                rsvWord = " ShortMonthName(Format(Cint(Month(CDATE('" + Me.txtX.Text + "')))" + "))"
            Case "Era GG"
                rsvWord = " Year(CDATE('" + Me.txtX.Text + "'))"
            Case "Day D"
                rsvWord = " Day(CDATE('" + Me.txtX.Text + "'))"
            Case "Day DD"
                rsvWord = " Format(Day(CDATE('" + Me.txtX.Text + "')),'00')"
            Case "Day DDD"
                rsvWord = " Format(CDATE('" + Me.txtX.Text + "'),'ddd')"
            Case "Day DDDD"
                rsvWord = " Format(CDATE('" + Me.txtX.Text + "'),'dddd')"
            Case "Hour 12 H"
                ' Converts a 24-hour value to 12-hour: hour 0 gives (11 Mod 12)+1 = 12, hour 12
                ' gives (23 Mod 12)+1 = 12, and hour 13 gives (24 Mod 12)+1 = 1.
                rsvWord = " ((Hour(CDATE('" + Me.txtX.Text + "')) + 11) Mod 12) + 1"
            Case "Hour 12 HH"
                rsvWord = " Format(((Hour(CDATE('" + Me.txtX.Text + "')) + 11) Mod 12) + 1,'00')"
            Case "Hour 24 H"
                rsvWord = " Hour(CDATE('" + Me.txtX.Text + "'))"
            Case "Hour 24 HH"
                rsvWord = " Format(Hour(CDATE('" + Me.txtX.Text + "')),'00')"
            Case "Minute m"
                rsvWord = " Minute(CDATE('" + Me.txtX.Text + "'))"
            Case "Minute mm"
                rsvWord = " Format(Minute(CDATE('" + Me.txtX.Text + "')),'00')"
            Case "Second s"
                rsvWord = " Second(CDATE('" + Me.txtX.Text + "'))"
            Case "Second ss"
                rsvWord = " Format(Second(CDATE('" + Me.txtX.Text + "')),'00')"
            Case "Year y"
                rsvWord = " Year(CDATE('" + Me.txtX.Text + "'))),1,"
            Case "Year yy"
                rsvWord = " Year(CDATE('" + Me.txtX.Text + "'))),1,"
            Case "Year yyy"
                rsvWord = " Year(CDATE('" + Me.txtX.Text + "'))),1,"
            Case "Year yyyy"
                rsvWord = " Year(CDATE('" + Me.txtX.Text + "'))"")"
            Case "Year yyyyy"
                rsvWord = " Year(CDATE('" + Me.txtX.Text + ")""')"
            Case ""
                rsvWord = " Year(CDATE('" + Me.txtX.Text + "),'00')"
            Case ""
                rsvWord = " Year(CDATE('" + Me.txtX.Text + "),'00')"
        End Select
        Return rsvWord
    End Function

    Private Sub ReservedWordFormatting_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The icon is chosen by the running application's product name: one name keeps the
        ' designer icon, another uses its own resource, and any other falls back to the VDMv7
        ' resource.
        Dim vers As String = Windows.Forms.Application.ProductName
        Select Case True
            ' The BRATAREX product keeps the icon set in the designer.
            Case vers = "BRATAREX"
            Case vers = "zaldatro"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = My.Resources.VDMv7
        End Select

        ' Preselects a default reserved word and format so the sample and the OK result start from
        ' a known pair.
        Me.lstReservedWords.SelectedValue = "Month MM"
        Me.lstStandardFormats.SelectedValue = "MMM"
    End Sub
End Class
End Namespace
