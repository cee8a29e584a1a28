' Lets the user pick a date reserved word and a date format, shows a sample date, and returns a
' token built from both. The two list handlers each store their own choice in a field and redraw
' the sample only once the other field is also set. CheckReservedWord puts the X and Y text box
' values into the chosen word. The OK button uses it to build ReturnedValue, which the caller
' reads after the form closes. Option Compare Text makes every string comparison here
' case-insensitive, including the Select Case matches.
Option Compare Text
Option Explicit On

Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors

Public Class ReservedWordFormatting

    ''' <summary>
    ''' Both selection fields start empty, so no sample is drawn until each list has fired its
    ''' changed event at least once.
    ''' </summary>
    Dim SelectedReserveWord As String = ""
    Dim SelectedFormat As String = ""
    ''' <summary>
    ''' Stays empty if the user cancels or OK is pressed without both selections.
    ''' </summary>
    Public ReturnedValue As String = ""


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ' Example: "@XDaysAgo" with txtX "5" and format "Mdyyyy" gives "{@5DaysAgo[Mdyyyy]}".
            ' Any exception is swallowed, and the form still closes.
            If lstReservedWords.SelectedItem <> "" And lstStandardFormats.SelectedItem <> "" Then
                ReturnedValue = "{" & CheckReservedWord(lstReservedWords.SelectedItem) & "[" & lstStandardFormats.SelectedItem.ToString & "]}"
            End If
        Catch ex As Exception
        End Try
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub lstStandardFormats_SelectedValueChanged(sender As Object, e As EventArgs) Handles lstStandardFormats.SelectedValueChanged
        Try
            SelectedFormat = CStr(lstStandardFormats.SelectedItem)
            ' The placeholders are filled first, so the sample reflects the current X and Y
            ' values.
            Dim temp = CheckReservedWord(SelectedReserveWord)
            If SelectedReserveWord <> "" Then
                Dim ReservedWords As New NonRangedReservedWords()
                Dim TestDate As Date
                For i = 0 To (ReservedWords.ReservedWords.Count - 1)
                    ' Each pattern is matched again after every substitution, so the loop ends
                    ' only once NonRangeReservedWords has left no match of that pattern in temp.
                    While Regex.Match(temp, ReservedWords.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                        Dim TestCase = Regex.Match(temp, ReservedWords.ReservedWords(i), RegexOptions.IgnoreCase)
                        If TestCase.Success = True Then
                            temp = NonRangeReservedWords(ReservedWords.ReservedWords(i), TestCase.Value, New ViewParameter, temp, True, Nothing)

                        End If
                    End While
                Next
                ' Quotes are stripped before parsing. If parsing fails, TestDate keeps the default
                ' Date value, and that value is what the label shows.
                Date.TryParse(temp.Replace("'", ""), TestDate)
                lblSample.Text = TestDate.ToString(SelectedFormat)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lstReservedWords_SelectedValueChanged(sender As Object, e As EventArgs) Handles lstReservedWords.SelectedValueChanged
        Try
            ' Mirrors the format handler, with the roles swapped: this stores the word and waits
            ' for a format.
            SelectedReserveWord = CStr(lstReservedWords.SelectedItem)
            Dim temp = CheckReservedWord(SelectedReserveWord)
            If SelectedFormat <> "" Then
                Dim ReservedWords As New NonRangedReservedWords()
                Dim TestDate As Date
                For i = 0 To (ReservedWords.ReservedWords.Count - 1)
                    While Regex.Match(temp, ReservedWords.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                        Dim TestCase = Regex.Match(temp, ReservedWords.ReservedWords(i), RegexOptions.IgnoreCase)
                        If TestCase.Success = True Then
                            temp = NonRangeReservedWords(ReservedWords.ReservedWords(i), TestCase.Value, New ViewParameter, temp, True, Nothing)
                        End If
                    End While
                Next
                Date.TryParse(temp.Replace("'", ""), TestDate)
                lblSample.Text = TestDate.ToString(SelectedFormat)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Function CheckReservedWord(ReservedWord As Object) As String
        Select Case ReservedWord
            Case "@Date"
            Case "@FirstDayThisMonth"
            Case "@LastDayofLastMonth"
            Case "@LastDayThisMonth"
            Case "@LastDayXMonthsAgo"
                ReservedWord = "@LastDay" & txtX.Text & "MonthsAgo"
            Case "@LastDayXMonthsOut"
                ReservedWord = "@LastDay" & txtX.Text & "MonthsOut"
            Case "@TodayXYearsAgo"
                ReservedWord = "@Today" & txtX.Text & "YearsAgo"

            Case "@XDaysAgo"
                ReservedWord = "@" & txtX.Text & "DaysAgo"
            Case "@XDaysOut"
                ReservedWord = "@" & txtX.Text & "DaysOut"
            Case "@XDayYMonthsAgo"
                ReservedWord = "@" & txtX.Text & "Day" & txtY.Text & "MonthsAgo"
            Case "@XDayYMonthsOut"
                ReservedWord = "@" & txtX.Text & "Day" & txtY.Text & "MonthsOut"

            Case "@XQuarterYYearsAgoStartDate"
                ReservedWord = "@" & txtX.Text & "Quarter" & txtY.Text & "YearsAgoStartDate"
            Case "@XQuarterYYearsAgoEndDate"
                ReservedWord = "@" & txtX.Text & "Quarter" & txtY.Text & "YearsAgoEndDate"
            Case "@XQuarterYYearsOutStartDate"
                ReservedWord = "@" & txtX.Text & "Quarter" & txtY.Text & "YearsOutStartDate"
            Case "@XQuarterYYearsOutEndDate"
                ReservedWord = "@" & txtX.Text & "Quarter" & txtY.Text & "YearsOutEndDate"


            Case "@XMonthsAgoStartDate"
                ReservedWord = "@" & txtX.Text & "MonthsAgoStartDate"
            Case "@XMonthsAgoEndDate"
                ReservedWord = "@" & txtX.Text & "MonthsAgoEndDate"
            Case "@XMonthsOutStartDate"
                ReservedWord = "@" & txtX.Text & "MonthsOutStartDate"
            Case "@XMonthsOutEndDate"
                ReservedWord = "@" & txtX.Text & "MonthsOutEndDate"

            Case "@XWeeksAgoStartDate"
                ReservedWord = "@" & txtX.Text & "WeeksAgoStartDate"
            Case "@XWeeksAgoEndDate"
                ReservedWord = "@" & txtX.Text & "WeeksAgoEndDate"
            Case "@XWeeksOutStartDate"
                ReservedWord = "@" & txtX.Text & "WeeksOutStartDate"
            Case "@XWeeksOutEndDate"
                ReservedWord = "@" & txtX.Text & "WeeksOutEndDate"

            Case "@XYearsAgoStartDate"
                ReservedWord = "@" & txtX.Text & "YearsAgoStartDate"
            Case "@XYearsAgoEndDate"
                ReservedWord = "@" & txtX.Text & "YearsAgoEndDate"
            Case "@XYearsOutStartDate"
                ReservedWord = "@" & txtX.Text & "YearsOutStartDate"
            Case "@XYearsOutEndDate"
                ReservedWord = "@" & txtX.Text & "YearsOutEndDate"
        End Select
        Return ReservedWord
    End Function
    Private Sub ReservedWordFormatting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The first product-name case is empty, so that product keeps the form's existing icon.
        Select Case Application.ProductName
            Case "Elreria Reports™"
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select
        ' Sets the initial selections of both lists to the "@Date" word and the "Mdyyyy" format.
        lstReservedWords.SelectedValue = "@Date"
        lstStandardFormats.SelectedValue = "Mdyyyy"
    End Sub
End Class
