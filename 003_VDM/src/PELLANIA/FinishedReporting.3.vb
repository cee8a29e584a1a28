' Builds a small preview DataSet for a finished report and copies the active view's parameter
' values into the report's parameters. RefreshDataPreview chooses source tables by the view's
' FinishedReportDatatable, copies at most 100 rows of each into FillDS, and hands that DataSet to
' UpdateReportDatasources. It then matches each report parameter to a view parameter by name.
' AssignValuesToParameters does the same matching against _MainMenu.ActiveReport's view and also
' sets the parameter Type for dates, currency and integers. Option Compare Text makes every =
' comparison and Select Case here case-insensitive, but String.Replace still matches case exactly.
Option Compare Text

Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI

Namespace PELLANIA
Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Preview DataSet named "TDS1". RefreshDataPreview replaces it on every call, so tables from
    ''' an earlier preview never carry over.
    ''' </summary>
    Private FillDS As DataSet

    ''' <summary>
    ''' Loops over every report parameter and takes the first view parameter whose name matches.
    ''' Exit For leaves only the inner loop, so the scan goes on to the next report parameter.
    ''' Report parameters with no match keep their current value.
    ''' </summary>
    Private Sub AssignValuesToParameters(ByVal Report As DevExpress.XtraReports.UI.XtraReport)
        Dim CurrentReportView As ViewInfo = _MainMenu.ActiveReport.ReturnView
        For i As Integer = 0 To Report.Parameters.Count - 1
            For j As Integer = 0 To CurrentReportView.Parameters.Count - 1
                Dim cP As ViewParameter = CurrentReportView.Parameters.Item(j)
                ' A description of "Parameter (...)" selects normalised matching. "(...)" is
                ' removed from the view name and "[param " becomes "Parameter ". The result is
                ' compared with the report name after "?" is removed, so a view name "[param
                ' Start(...)" matches a report parameter "Parameter Start?".
                If Report.Parameters(i).Description = "Parameter (...)" Then
                    Dim cleanParam As String = cP.Name.Replace("(...)", "")
                    cleanParam = cleanParam.Replace("[param ", "Parameter ")
                    If cleanParam = Report.Parameters(i).Name.Replace("?", "") Then
                        Dim cP_Value As String = cP.Value
                        ' Numbers, strings and dates have the ObjectIdentifier text removed from
                        ' the value. Currency and integer values pass through unchanged. Any other
                        ' data type matches no case and also keeps the raw value.
                        Select Case cP.DataType
                            Case "Numbers Only"
                                If cP.ObjectIdentifier <> "" Then cP_Value = cP.Value.Replace(cP.ObjectIdentifier, "")
                            Case "String"
                                If cP.ObjectIdentifier <> "" Then cP_Value = cP.Value.Replace(cP.ObjectIdentifier, "")
                            Case "Date Field"
                                If cP.ObjectIdentifier <> "" Then cP_Value = cP.Value.Replace(cP.ObjectIdentifier, "")
                                ' The Type is set here, before Value is assigned below, and it
                                ' stays on the report parameter after this call.
                                Report.Parameters(i).Type = GetType(System.DateTime)
                            Case "Currency Field"
                                cP_Value = cP.Value
                                Report.Parameters(i).Type = GetType(System.Decimal)
                            Case "Integer"
                                cP_Value = cP.Value
                                Report.Parameters(i).Type = GetType(System.Int32)
                        End Select
                        Report.Parameters(i).Value = cP_Value
                        Exit For
                    End If
                Else
                    ' Parameters without the "Parameter (...)" description need the exact name,
                    ' compared case-insensitively, and get the raw value.
                    If cP.Name = Report.Parameters(i).Name Then
                        Report.Parameters(i).Value = cP.Value
                        Exit For
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Uses two separate Try blocks, so parameter values are still copied when the data load fails.
    ''' Errors in the parameter step are swallowed without any message.
    ''' </summary>
    Public Sub RefreshDataPreview(ByVal CurrentReport As ViewInfo, ByVal Report As DevExpress.XtraReports.UI.XtraReport)
        Try
            FillDS = New DataSet With {.DataSetName = "TDS1"}

            Select Case CurrentReport.FinishedReportDatatable
                Case "AllocatedTable"
                    ' Clone copies only the schema. Rows are copied by index, and the check after
                    ' each Add stops once index 99 is added. That caps the preview at 100 rows:
                    ' 250 source rows give 100, and 30 give 30.
                    Dim NewTable = _MainMenu.DT_Allocated.BindingTableFiltered.Clone
                    NewTable.TableName = "AllocatedTable"
                    For i = 0 To _MainMenu.DT_Allocated.BindingTableFiltered.Rows.Count - 1
                        Dim NewRow = NewTable.NewRow
                        Dim OldRow = _MainMenu.DT_Allocated.BindingTableFiltered.Rows(i)
                        For j = 0 To _MainMenu.DT_Allocated.BindingTableFiltered.Columns.Count - 1
                            NewRow(j) = OldRow(j)
                        Next
                        NewTable.Rows.Add(NewRow)
                        If i >= 99 Then Exit For
                    Next
                    ' Non-VoV views and union-all views get the single filtered table. A VoV view
                    ' using "Separate Queries" instead gets one capped copy of each
                    ' Dataset_Allocated table under that table's own name, and NewTable is
                    ' dropped. Any other VoV option falls back to NewTable.
                    If CurrentReport.IsVoV = False Or CurrentReport.VoVSettings.UnionAll = True Then
                        FillDS.Tables.Add(NewTable)
                    Else
                        If CurrentReport.VoVOption = "Separate Queries" Then
                            For t = 0 To _MainMenu.Dataset_Allocated.Tables.Count - 1
                                Dim NewTable2 = _MainMenu.Dataset_Allocated.Tables(t).Clone
                                For i = 0 To _MainMenu.Dataset_Allocated.Tables(t).Rows.Count - 1
                                    Dim NewRow = NewTable2.NewRow
                                    Dim OldRow = _MainMenu.Dataset_Allocated.Tables(t).Rows(i)
                                    For j = 0 To _MainMenu.Dataset_Allocated.Tables(t).Columns.Count - 1
                                        NewRow(j) = OldRow(j)
                                    Next
                                    NewTable2.Rows.Add(NewRow)
                                    If i >= 99 Then Exit For
                                Next
                                FillDS.Tables.Add(NewTable2)
                            Next
                        Else
                            FillDS.Tables.Add(NewTable)
                        End If
                    End If

                    ' The key passed here is the same string that chose this branch.
                    Call UpdateReportDatasources(FillDS, "AllocatedTable", Report, CurrentReport)
                Case "ContributionTables"
                    ' Copy takes every row, so unlike the allocated branch this table has no
                    ' 100-row cap.
                    Dim CopyTable = _MainMenu.DT_ContributionsList.Copy()
                    CopyTable.TableName = "ContributionTables"
                    If CurrentReport.IsVoV = False Or CurrentReport.VoVSettings.UnionAll = True Then
                        FillDS.Tables.Add(CopyTable)
                    Else
                        If CurrentReport.VoVOption = "Separate Queries" Then
                            ' In this branch, full copies of the Dataset_Allocated tables (no row
                            ' cap) stand in for the contributions list.
                            For t = 0 To _MainMenu.Dataset_Allocated.Tables.Count - 1
                                Dim NewTable = _MainMenu.Dataset_Allocated.Tables(t).Copy
                                FillDS.Tables.Add(NewTable)
                            Next
                        Else
                            FillDS.Tables.Add(CopyTable)
                        End If
                    End If

                    Call UpdateReportDatasources(FillDS, "ContributionTables", Report, CurrentReport)
                Case Else
                    ' Any other FinishedReportDatatable value adds nothing to FillDS, and
                    ' UpdateReportDatasources is not called for it.
                    If CurrentReport.FinishedReportDatatable = "Allocated Analysis Output" Then
                        'Allocated
                        Dim NewTable = _MainMenu.DT_Allocated.BindingTableFiltered.Clone

                        NewTable.TableName = "AllocatedTable"
                        For i = 0 To _MainMenu.DT_Allocated.BindingTableFiltered.Rows.Count - 1
                            Dim NewRow = NewTable.NewRow
                            Dim OldRow = _MainMenu.DT_Allocated.BindingTableFiltered.Rows(i)
                            For j = 0 To _MainMenu.DT_Allocated.BindingTableFiltered.Columns.Count - 1
                                NewRow(j) = OldRow(j)
                            Next
                            NewTable.Rows.Add(NewRow)
                            If i >= 99 Then Exit For
                        Next

                        ' Here the contributions list is capped at 100 rows, unlike in the
                        ' "ContributionTables" branch.
                        Dim CopyTable = _MainMenu.DT_ContributionsList.Clone()
                        CopyTable.TableName = "ContributionTables"
                        For i = 0 To _MainMenu.DT_ContributionsList.Rows.Count - 1
                            Dim NewRow = CopyTable.NewRow
                            Dim OldRow = _MainMenu.DT_ContributionsList.Rows(i)
                            For j = 0 To _MainMenu.DT_ContributionsList.Columns.Count - 1
                                NewRow(j) = OldRow(j)
                            Next
                            CopyTable.Rows.Add(NewRow)
                            If i >= 99 Then Exit For
                        Next

                        ' "Date Range" VoV views are treated like non-VoV views here. When
                        ' _MainMenu.ActiveReport is multi-query, each table of its MultiQueryDS is
                        ' added instead (capped at 100 rows), and both tables built above go
                        ' unused.
                        If CurrentReport.IsVoV = False Or CurrentReport.VoVSettings.UnionAll = True Or CurrentReport.VoVOption = "Date Range" Then
                            If _MainMenu.ActiveReport.MultiQuery = True Then
                                For t = 0 To _MainMenu.ActiveReport.MultiQueryDS.Tables.Count - 1
                                    Dim NewTable2 = _MainMenu.ActiveReport.MultiQueryDS.Tables(t).Clone
                                    For i = 0 To _MainMenu.ActiveReport.MultiQueryDS.Tables(t).Rows.Count - 1
                                        Dim NewRow = NewTable2.NewRow
                                        Dim OldRow = _MainMenu.ActiveReport.MultiQueryDS.Tables(t).Rows(i)
                                        For j = 0 To _MainMenu.ActiveReport.MultiQueryDS.Tables(t).Columns.Count - 1
                                            NewRow(j) = OldRow(j)
                                        Next
                                        NewTable2.Rows.Add(NewRow)
                                        If i >= 99 Then Exit For
                                    Next
                                    FillDS.Tables.Add(NewTable2)
                                Next
                            Else
                                ' The allocated table is added before the contributions table, so
                                ' FillDS holds them at indices 0 and 1.
                                FillDS.Tables.Add(NewTable)
                                FillDS.Tables.Add(CopyTable)
                            End If
                        Else
                            ' Other VoV cases use capped copies of every Dataset_Allocated table,
                            ' and the two tables built above are not added.
                            For t = 0 To _MainMenu.Dataset_Allocated.Tables.Count - 1
                                Dim NewTable2 = _MainMenu.Dataset_Allocated.Tables(t).Clone
                                For i = 0 To _MainMenu.Dataset_Allocated.Tables(t).Rows.Count - 1
                                    Dim NewRow = NewTable2.NewRow
                                    Dim OldRow = _MainMenu.Dataset_Allocated.Tables(t).Rows(i)
                                    For j = 0 To _MainMenu.Dataset_Allocated.Tables(t).Columns.Count - 1
                                        NewRow(j) = OldRow(j)
                                    Next
                                    NewTable2.Rows.Add(NewRow)
                                    If i >= 99 Then Exit For
                                Next
                                FillDS.Tables.Add(NewTable2)
                            Next
                        End If

                        Call UpdateReportDatasources(FillDS, "Allocated Analysis Output", Report, CurrentReport)
                    End If
            End Select
        Catch ex As Exception
            ' After the message, execution goes on to the parameter step with whatever FillDS
            ' holds.
            MessageBox.Show("The report data could not be loaded: " & ex.Message)
        End Try
        Try
            ' Like AssignValuesToParameters, but it matches against CurrentReport rather than the
            ' active report and never changes parameter types.
            For i As Integer = 0 To Report.Parameters.Count - 1
                For j As Integer = 0 To CurrentReport.Parameters.Count - 1
                    Dim cP As ViewParameter = CurrentReport.Parameters.Item(j)
                    ' And evaluates both sides, so CheckFRVersion runs for every parameter pair. A
                    ' blank description is written back as "Parameter (...)", which moves that
                    ' parameter into normalised matching for this scan and for every later call.
                    If Report.Parameters(i).Description = "" And PELLANIAMain.CheckFRVersion() Then
                        Report.Parameters(i).Description = "Parameter (...)"
                    End If
                    If Report.Parameters(i).Description = "Parameter (...)" Then
                        Dim cleanParam As String = cP.Name.Replace("(...)", "")
                        cleanParam = cleanParam.Replace("[param ", "Parameter ")
                        If cleanParam = Report.Parameters(i).Name.Replace("?", "") Then
                            Dim cP_Type As String = cP.DataType
                            ' Here Currency, Case Else and the identifier-free cases all assign
                            ' cP.Value as it is. Only Numbers, String and Date strip
                            ' ObjectIdentifier.
                            Select Case cP_Type
                                Case "Numbers Only"
                                    If cP.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = cP.Value.Replace(cP.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = cP.Value
                                    End If
                                Case "String"
                                    If cP.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = cP.Value.Replace(cP.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = cP.Value
                                    End If
                                Case "Date Field"
                                    If cP.ObjectIdentifier <> "" Then
                                        Report.Parameters(i).Value = cP.Value.Replace(cP.ObjectIdentifier, "")
                                    Else
                                        Report.Parameters(i).Value = cP.Value
                                    End If

                                Case "Currency Field"
                                    Report.Parameters(i).Value = cP.Value
                                Case Else
                                    Report.Parameters(i).Value = cP.Value
                            End Select

                            Exit For
                        End If
                    Else
                        If cP.Name = Report.Parameters(i).Name Then
                            ' Only plain-name parameters get the date conversion. Normalised "Date
                            ' Field" parameters receive text.
                            If cP.DataType = "Date Field" Then
                                ' The value is converted from String to Date using the current
                                ' culture, after "'No Value'" is removed. Text that does not
                                ' convert is reported, and that parameter keeps its old value.
                                Try
                                    Dim newd As Date = cP.Value.Replace("'No Value'", "")
                                    Report.Parameters(i).Value = newd
                                Catch exDate As InvalidCastException
                                    MessageBox.Show("The value of parameter " & cP.Name & " is not a valid date.")
                                End Try
                            Else
                                Report.Parameters(i).Value = cP.Value
                            End If
                            ' Stops at the first match. Because this is inside the Try, a later
                            ' duplicate name never overwrites the value.
                            Exit For
                        End If
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only delegates to Refresh_Reports. It does not rebuild FillDS or touch any report
    ''' parameters.
    ''' </summary>
    Public Sub RefreshFinishedReportData()
        'Populate data
        Call Refresh_Reports()
    End Sub

End Class
End Namespace
