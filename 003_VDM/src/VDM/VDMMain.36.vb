' Rebuilds an account summary from the last selected accounts, keeps the chart option controls in
' step with the chosen chart type, and splits a DataTable into fixed-size pages held in a DataSet.
' The summary routine reads the shared gnLastAccount list and the PrefixSchema setting, picks one
' dot-separated segment of each account value, and hands it to PopulateSummary after ArrSummary
' has been emptied. The chart-type handler runs on every text change of cmbChartType and toggles
' the trend, average, smart-label and Bollinger checkboxes plus the five ML text boxes. Option
' Compare Text makes the = tests and Select Case matches below ignore case, while the String
' methods StartsWith, Contains and .Replace keep their own case-sensitive rules.
Option Compare Text

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    ''' <summary>
    ''' Takes no arguments and handles no event, so it runs only when called. It rebuilds ArrSummary
    ''' from every entry of gnLastAccount: each entry's Value is split on dots and one segment is
    ''' chosen as the account. PopulateSummary then gets a mode ("Budget" for Balance, otherwise
    ''' FPTD or FYTD), that account and "Budget".
    ''' </summary>
    Private Sub dvgSumDetail_CellValueChanged()

        ' Any failure, such as an index beyond the segments Split returned, ends the loop at that
        ' entry. Entries already passed to PopulateSummary stay in ArrSummary and the rest are
        ' skipped.
        Try
            ' The grid is detached and the summary list emptied first, so each call starts from
            ' nothing instead of adding to earlier results.
            dvgSumDetail.DataSource = Nothing
            ArrSummary.Clear()

            For n = 0 To gnLastAccount.Count - 1

                ' Split on "." yields one segment per dot-separated part. A value with no dot
                ' gives a one-element array, and any later index past it throws and is caught
                ' below.
                Dim sSelectedAccount() As String = gnLastAccount(n).Value.Split(".")
                'Fix the Balance Select acct
                If gnLastAccount(n).SelectedFunction = "Balance" Then
                    ' Only Balance entries get this PTD rewrite: segment 0 is joined back onto
                    ' segment 1. For example, Value "PTD.4000" gives segments "PTD" and "4000",
                    ' and segment 1 becomes "PTD.4000". This only reaches PopulateSummary when
                    ' segment 1 is the one chosen below.
                    If gnLastAccount(n).Value.StartsWith("PTD") Then
                        sSelectedAccount(0) = sSelectedAccount(0).Replace("Balance.", "")
                        sSelectedAccount(1) = sSelectedAccount(0) & "." & sSelectedAccount(1)
                    End If
                    ' This segment choice is repeated in all three branches. With PrefixSchema on,
                    ' a first segment containing "LC_" selects segment 1 and any other selects
                    ' segment 2; with it off, segment 1 is used. For example, "A.B.4000" under
                    ' PrefixSchema yields "4000".
                    If g_chart_SpecialExpressions.PrefixSchema = True Then
                        If sSelectedAccount(0).Contains("LC_") Then
                            PopulateSummary("Budget", Replace(sSelectedAccount(1), "Balance.", ""), "Budget")
                        Else
                            PopulateSummary("Budget", Replace(sSelectedAccount(2), "Balance.", ""), "Budget")
                        End If

                    Else

                        PopulateSummary("Budget", Replace(sSelectedAccount(1), "Balance.", ""), "Budget")

                    End If

                End If

                ' Unlike the Balance branch, FPTD values get no PTD rewrite, so segment 1 is used
                ' exactly as Split produced it.
                If gnLastAccount(n).SelectedFunction = "FPTD" Then
                    If g_chart_SpecialExpressions.PrefixSchema = True Then
                        If sSelectedAccount(0).Contains("LC_") Then
                            PopulateSummary("FPTD", Replace(sSelectedAccount(1), "Balance.", ""), "Budget")
                        Else
                            PopulateSummary("FPTD", Replace(sSelectedAccount(2), "Balance.", ""), "Budget")
                        End If

                    Else

                        PopulateSummary("FPTD", Replace(sSelectedAccount(1), "Balance.", ""), "Budget")

                    End If

                End If

                ' FYTD follows the same segment rules as FPTD; only the first argument to
                ' PopulateSummary differs. A SelectedFunction matching none of the three adds
                ' nothing to the summary.
                If gnLastAccount(n).SelectedFunction = "FYTD" Then
                    If g_chart_SpecialExpressions.PrefixSchema = True Then
                        If sSelectedAccount(0).Contains("LC_") Then
                            PopulateSummary("FYTD", Replace(sSelectedAccount(1), "Balance.", ""), "Budget")
                        Else
                            PopulateSummary("FYTD", Replace(sSelectedAccount(2), "Balance.", ""), "Budget")
                        End If
                    Else

                        PopulateSummary("FYTD", Replace(sSelectedAccount(1), "Balance.", ""), "Budget")

                    End If

                End If

            Next
        Catch ex As Exception
            ' Errors are reported here rather than rethrown, so the caller sees the method return
            ' normally even when the summary was only partly rebuilt.
            GlobalErrorHandler(g_ErrorLog, ObjectView.View.ViewName, "Unable to summarize data: " & ex.Message, False, "dvgSummary_CellValueChanged", "Data", 1551, g_chart_SpecialExpressions.ReturnConnection(g_chart_SpecialExpressions.SelectedConnection))
        End Try

    End Sub


    ''' <summary>
    ''' Sets which chart options the user may touch for the selected type. Enabling a control never
    ''' re-checks it, so options cleared by an earlier type stay off until the user ticks them
    ''' again.
    ''' </summary>
    Private Sub cmbChartType_TextChanged_1(sender As Object, e As EventArgs) Handles cmbChartType.TextChanged

        ' The 3D view angles are reset to 30 degrees on every change, whatever type is picked, so
        ' any rotation set elsewhere is lost when the type changes.
        chtVDM1.ChartAreas("ChartArea1").Area3DStyle.Rotation = 30
        chtVDM1.ChartAreas("ChartArea1").Area3DStyle.Inclination = 30

        ' Matches are on the exact caption, ignoring case. Text matching no case, including an
        ' empty box, goes to Case Else.
        Select Case cmbChartType.Text


            ' Both bar types turn off trend, average, smart labels and Bollinger bands and clear
            ' three of those ticks. chkSmartLabels is disabled but keeps whatever Checked state it
            ' had.
            Case "Bar - Stacked"
                chkShowTrend.Enabled = False
                chkShowAvg.Enabled = False
                chkSmartLabels.Enabled = False
                chkChart1BollingerBands.Enabled = False

                chkChart1BollingerBands.Checked = False
                chkShowTrend.Checked = False
                chkShowAvg.Checked = False

                txtChart1ML1.Enabled = False
                txtChart1ML2.Enabled = False
                txtChart1ML3.Enabled = False
                txtChart1ML4.Enabled = False
                txtChart1ML5.Enabled = False


            Case "Bar - Overlap"
                chkShowTrend.Enabled = False
                chkShowAvg.Enabled = False
                chkSmartLabels.Enabled = False
                chkChart1BollingerBands.Enabled = False

                chkChart1BollingerBands.Checked = False
                chkShowTrend.Checked = False
                chkShowAvg.Checked = False

                txtChart1ML1.Enabled = False
                txtChart1ML2.Enabled = False
                txtChart1ML3.Enabled = False
                txtChart1ML4.Enabled = False
                txtChart1ML5.Enabled = False


            ' Both plain stacked column types enable every option and all five ML boxes, leaving
            ' Checked states as they were.
            Case "Column - Stacked"
                chkShowTrend.Enabled = True
                chkShowAvg.Enabled = True
                chkSmartLabels.Enabled = True
                chkChart1BollingerBands.Enabled = True

                txtChart1ML1.Enabled = True
                txtChart1ML2.Enabled = True
                txtChart1ML3.Enabled = True
                txtChart1ML4.Enabled = True
                txtChart1ML5.Enabled = True


            Case "Column - Stacked by Division"
                chkShowTrend.Enabled = True
                chkShowAvg.Enabled = True
                chkSmartLabels.Enabled = True
                chkChart1BollingerBands.Enabled = True

                txtChart1ML1.Enabled = True
                txtChart1ML2.Enabled = True
                txtChart1ML3.Enabled = True
                txtChart1ML4.Enabled = True
                txtChart1ML5.Enabled = True


            ' This type and the following ones through Chart Type 9 disable and untick trend,
            ' average and Bollinger bands. They keep smart labels available and lock the ML boxes.
            Case "Column - Stacked 100% Jordan"
                chkShowTrend.Enabled = False
                chkShowTrend.Checked = False
                chkShowAvg.Enabled = False
                chkShowAvg.Checked = False
                chkSmartLabels.Enabled = True
                chkChart1BollingerBands.Enabled = False
                chkChart1BollingerBands.Checked = False

                txtChart1ML1.Enabled = False
                txtChart1ML2.Enabled = False
                txtChart1ML3.Enabled = False
                txtChart1ML4.Enabled = False
                txtChart1ML5.Enabled = False


            Case "Column - Stacked 100%"
                chkShowTrend.Enabled = False
                chkShowTrend.Checked = False
                chkShowAvg.Enabled = False
                chkShowAvg.Checked = False
                chkChart1BollingerBands.Enabled = False
                chkChart1BollingerBands.Checked = False
                chkSmartLabels.Enabled = True

                txtChart1ML1.Enabled = False
                txtChart1ML2.Enabled = False
                txtChart1ML3.Enabled = False
                txtChart1ML4.Enabled = False
                txtChart1ML5.Enabled = False


            Case "Column - Stacked by Entity"
                chkShowTrend.Enabled = False
                chkShowTrend.Checked = False
                chkShowAvg.Enabled = False
                chkShowAvg.Checked = False
                chkChart1BollingerBands.Enabled = False
                chkChart1BollingerBands.Checked = False
                chkSmartLabels.Enabled = True

                txtChart1ML1.Enabled = False
                txtChart1ML2.Enabled = False
                txtChart1ML3.Enabled = False
                txtChart1ML4.Enabled = False
                txtChart1ML5.Enabled = False


            Case "Line - Concord"
                chkShowTrend.Enabled = False
                chkShowTrend.Checked = False
                chkShowAvg.Enabled = False
                chkShowAvg.Checked = False
                chkChart1BollingerBands.Enabled = False
                chkChart1BollingerBands.Checked = False
                chkSmartLabels.Enabled = True

                txtChart1ML1.Enabled = False
                txtChart1ML2.Enabled = False
                txtChart1ML3.Enabled = False
                txtChart1ML4.Enabled = False
                txtChart1ML5.Enabled = False


            Case "Chart Type 9"
                chkShowTrend.Enabled = False
                chkShowTrend.Checked = False
                chkShowAvg.Enabled = False
                chkShowAvg.Checked = False
                chkChart1BollingerBands.Enabled = False
                chkChart1BollingerBands.Checked = False
                chkSmartLabels.Enabled = True

                txtChart1ML1.Enabled = False
                txtChart1ML2.Enabled = False
                txtChart1ML3.Enabled = False
                txtChart1ML4.Enabled = False
                txtChart1ML5.Enabled = False


            ' Plain Bollinger Bands is the one case that locks and unticks the Bollinger checkbox
            ' yet leaves the five ML boxes enabled.
            Case "Statistical Line - Bollinger Bands"
                chkShowTrend.Enabled = False
                chkShowTrend.Checked = False
                chkShowAvg.Enabled = False
                chkShowAvg.Checked = False
                chkChart1BollingerBands.Enabled = False
                chkChart1BollingerBands.Checked = False
                chkSmartLabels.Enabled = True

                txtChart1ML1.Enabled = True
                txtChart1ML2.Enabled = True
                txtChart1ML3.Enabled = True
                txtChart1ML4.Enabled = True
                txtChart1ML5.Enabled = True


            ' The Monthly, Cumulative and Values variants and Chart Type 14 enable every option
            ' and ML box, like the plain stacked columns.
            Case "Statistical Line - Bollinger Bands - Monthly"
                chkShowTrend.Enabled = True
                chkShowAvg.Enabled = True
                chkSmartLabels.Enabled = True
                chkChart1BollingerBands.Enabled = True

                txtChart1ML1.Enabled = True
                txtChart1ML2.Enabled = True
                txtChart1ML3.Enabled = True
                txtChart1ML4.Enabled = True
                txtChart1ML5.Enabled = True


            Case "Statistical Line - Bollinger Bands - Cumulative"
                chkShowTrend.Enabled = True
                chkShowAvg.Enabled = True
                chkSmartLabels.Enabled = True
                chkChart1BollingerBands.Enabled = True

                txtChart1ML1.Enabled = True
                txtChart1ML2.Enabled = True
                txtChart1ML3.Enabled = True
                txtChart1ML4.Enabled = True
                txtChart1ML5.Enabled = True


            Case "Statistical Line - Bollinger Bands - Values"
                chkShowTrend.Enabled = True
                chkShowAvg.Enabled = True
                chkSmartLabels.Enabled = True
                chkChart1BollingerBands.Enabled = True

                txtChart1ML1.Enabled = True
                txtChart1ML2.Enabled = True
                txtChart1ML3.Enabled = True
                txtChart1ML4.Enabled = True
                txtChart1ML5.Enabled = True


            Case "Chart Type 14"
                chkShowTrend.Enabled = True
                chkShowAvg.Enabled = True
                chkSmartLabels.Enabled = True
                chkChart1BollingerBands.Enabled = True

                txtChart1ML1.Enabled = True
                txtChart1ML2.Enabled = True
                txtChart1ML3.Enabled = True
                txtChart1ML4.Enabled = True
                txtChart1ML5.Enabled = True


            ' Pie - Decomp and Chart Type 16 apply the same settings as the stacked 100% group,
            ' only in a different order.
            Case "Pie - Decomp"
                chkShowTrend.Enabled = False
                chkShowAvg.Enabled = False
                chkChart1BollingerBands.Enabled = False
                chkChart1BollingerBands.Checked = False

                chkSmartLabels.Enabled = True

                chkShowAvg.Checked = False
                chkShowTrend.Checked = False

                txtChart1ML1.Enabled = False
                txtChart1ML2.Enabled = False
                txtChart1ML3.Enabled = False
                txtChart1ML4.Enabled = False
                txtChart1ML5.Enabled = False


            Case "Chart Type 16"
                chkShowTrend.Enabled = False
                chkShowAvg.Enabled = False
                chkChart1BollingerBands.Enabled = False
                chkChart1BollingerBands.Checked = False

                chkSmartLabels.Enabled = True

                chkShowAvg.Checked = False
                chkShowTrend.Checked = False

                txtChart1ML1.Enabled = False
                txtChart1ML2.Enabled = False
                txtChart1ML3.Enabled = False
                txtChart1ML4.Enabled = False
                txtChart1ML5.Enabled = False

            ' Unlisted types only enable the ML boxes. Checkbox Enabled and Checked states are
            ' left from whichever type was selected before.
            Case Else
                txtChart1ML1.Enabled = True
                txtChart1ML2.Enabled = True
                txtChart1ML3.Enabled = True
                txtChart1ML4.Enabled = True
                txtChart1ML5.Enabled = True

        End Select

    End Sub

    ''' <summary>
    ''' Splits dt into tables of at most Pagesize rows each, in row order, inside a new DataSet
    ''' named datasetname. For example, 5 rows with Pagesize 2 give tables of 2, 2 and 1 rows. 4
    ''' rows give exactly 2 and 2, because a page is flushed only when another row arrives.
    ''' </summary>
    Private Function PaginateDataTable(Pagesize As Integer, dt As DataTable, datasetname As String) As DataSet

        'datatable to paginate

        Dim dsCollection As DataSet = New DataSet(datasetname)
        ' Clone copies dt's columns, constraints and TableName but no rows, so the first page
        ' keeps dt's name and every page shares its schema.
        Dim oPage As DataTable = dt.Clone
        Dim PageCount As Integer = 0

        For x = 0 To dt.Rows.Count - 1
            ' A full page is flushed just before the next row is added. With Pagesize 0 the test
            ' is true at the first row, giving an empty first table followed by one table with all
            ' rows. A negative Pagesize never matches and gives a single table.
            If PageCount = Pagesize Then
                ' A copy is added because oPage is reused. Clearing it would otherwise empty the
                ' table just stored, and the same table cannot be added to the collection twice.
                dsCollection.Tables.Add(oPage.Copy)
                ' Later pages take a default name from the DataSet, so names stay unique.
                oPage.TableName = ""
                oPage.Clear()
                PageCount = 0
            End If
            ' ImportRow copies the row's values and state into the page, leaving dt unchanged.
            oPage.ImportRow(dt.Rows(x))
            PageCount += 1
        Next
        ' The last, possibly partial page is always added, so even an empty dt returns one empty
        ' table with dt's schema.
        dsCollection.Tables.Add(oPage.Copy)

        Return dsCollection

    End Function


End Class
End Namespace
