' Handles ribbon commands on the main form: it saves a summary grid's unbound column expression to
' a .vdmf formula file, downloads and launches an installer, toggles view options, sets chart
' tooltip patterns, switches the pivot grid's data source and copies formula-file expressions into
' the current view. The handlers share the UnboundField field and CurrentSession.View. The three
' summary type buttons act only when UnboundField holds a column name that starts with "test_".
' Option Compare Text makes = and Select Case string tests in this file case-insensitive, but not
' StartsWith or Replace.
Option Compare Text

Imports System.IO
Imports DevExpress.DataAccess.Excel
Imports DevExpress.Data
Imports DevExpress.XtraBars
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraEditors
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports StreamWriter = System.IO.StreamWriter

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Grid column name that the summary type buttons act on. Column names with the "test_" prefix
    ''' are unbound formula columns.
    ''' </summary>
    Dim UnboundField As String


    ''' <summary>
    ''' Clears the column's display format, then overwrites the formula file with "Expression:", the
    ''' column's unbound expression, a CRLF and "---". For "test_Margin" the file is the formulas
    ''' directory plus the database folder plus "\Margin.vdmf". RefreshFormulasTV runs after the
    ''' writer is closed, so the tree reads the finished file.
    ''' </summary>
    Private Sub btnSummaryBooleanType_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSummaryBooleanType.ItemClick

        If UnboundField.StartsWith("test_") Then

            DbSchema.DvgSummaryView.Columns(UnboundField).DisplayFormat.FormatType = DevExpress.Utils.FormatType.None
            ' Replace removes every "test_" in the name, not only the prefix, so "test_a_test_b"
            ' becomes "a_b".
            Dim UnboundFieldTrimmed As String = UnboundField.Replace("test_", "")
            Dim sw As StreamWriter = New StreamWriter(DbSchema.Connection.DefaultFormulasDirectory & CurrentDBSchema.ReturnDatabase(ReturnViewForField(CurrentSession.View, UnboundFieldTrimmed)) & "\" & UnboundFieldTrimmed & ".vdmf")
            sw.Write("Expression:" & DbSchema.DvgSummaryView.Columns(UnboundField).UnboundExpression & vbCrLf & "---")
            sw.Close()
            RefreshFormulasTV()
        End If

    End Sub

    ''' <summary>
    ''' Does the same as the Boolean handler, except that it gives the column a Numeric display
    ''' format before the file is rewritten.
    ''' </summary>
    Private Sub btnSummaryIntegerType_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSummaryIntegerType.ItemClick

        If UnboundField.StartsWith("test_") Then

            DbSchema.DvgSummaryView.Columns(UnboundField).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            Dim UnboundFieldTrimmed As String = UnboundField.Replace("test_", "")
            Dim sw As StreamWriter = New StreamWriter(DbSchema.Connection.DefaultFormulasDirectory & CurrentDBSchema.ReturnDatabase(ReturnViewForField(CurrentSession.View, UnboundFieldTrimmed)) & "\" & UnboundFieldTrimmed & ".vdmf")
            sw.Write("Expression:" & DbSchema.DvgSummaryView.Columns(UnboundField).UnboundExpression & vbCrLf & "---")
            sw.Close()
            RefreshFormulasTV()
        End If
    End Sub

    ''' <summary>
    ''' Matches the Integer handler line for line. A decimal column also gets the Numeric format
    ''' type, and the same formula file is overwritten.
    ''' </summary>
    Private Sub btnSummaryDecimalType_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSummaryDecimalType.ItemClick

        If UnboundField.StartsWith("test_") Then

            DbSchema.DvgSummaryView.Columns(UnboundField).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            Dim UnboundFieldTrimmed As String = UnboundField.Replace("test_", "")
            Dim sw As StreamWriter = New StreamWriter(DbSchema.Connection.DefaultFormulasDirectory & CurrentDBSchema.ReturnDatabase(ReturnViewForField(CurrentSession.View, UnboundFieldTrimmed)) & "\" & UnboundFieldTrimmed & ".vdmf")
            sw.Write("Expression:" & DbSchema.DvgSummaryView.Columns(UnboundField).UnboundExpression & vbCrLf & "---")
            sw.Close()
            RefreshFormulasTV()
        End If
    End Sub

    Private Sub btnReleaseNotes_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnReleaseNotes.ItemClick
        Process.Start(DbSchema.VDMReleaseNotesWebURL)
    End Sub

    ''' <summary>
    ''' Downloads the installer that matches the product name into AppData, starts it, then closes
    ''' the form. Any exception is logged with code 3255 and shown in a message box.
    ''' </summary>
    Private Sub btnUpdateNow_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnUpdateNow.ItemClick

        Try
            ' The update counter is raised and saved before the user level check, so a refused
            ' attempt is still counted.
            DbSchema.LicUsage.Updated += 1
            SaveLicense()

            ' Any user type above 1 is refused. Only 0 and 1 continue.
            If DbSchema.VDMUserType > 1 Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Only Admin users can update.", "User Level")
                Return
            End If

            DbSchema.Connection.UpdateAvailable = False
            VDM.Formulas.CheckViewFormulaTableCommands()

            Dim WebClient As System.Net.WebClient = New System.Net.WebClient
            Dim url As String = "https://updates.example/"

            Dim FileToDownload As String = ""
            ' Because of Option Compare Text, "vdm16" also matches. Any name other than the 16 and
            ' 32 variants gets the 64 installer.
            Select Case System.Windows.Forms.Application.ProductName
                Case "VDM16" : FileToDownload = "BelmeTraRunTime16.msi"
                Case "VDM32" : FileToDownload = "BelmeTraRunTime32.msi"
                Case Else : FileToDownload = "BelmeTraRunTime64.msi"
            End Select

            Dim SetupURL As String = url & FileToDownload

            ' Setting Proxy to Nothing makes WebClient connect directly, without the system's
            ' default proxy.
            WebClient.Proxy = Nothing
            Dim SplashHandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
            Try
                SplashHandle = ShowSplashScreen()
                WebClient.DownloadFile(New Uri(SetupURL), DbSchema.Connection.AppData & "\" & FileToDownload)
            Finally
                CloseSplashScreen(SplashHandle)
            End Try

            Dim setupProc As ProcessStartInfo = New ProcessStartInfo()

            setupProc.FileName = DbSchema.Connection.AppData & "\" & FileToDownload
            ' Passes the current startup folder to the installer as APPDIR, quoted so that a path
            ' with spaces stays one value.
            setupProc.Arguments = " APPDIR=""" & System.Windows.Forms.Application.StartupPath & """"
            Dim x As Process = Process.Start(setupProc)

            ' SkipClose is set before Me.Close, so it is already in place when the closing
            ' handlers run.
            DbSchema.SkipClose = True
            Me.Close()

        Catch ex As Exception
            LogVDMError(Errormsg, CurrentSession.View.ViewName, "Error with automatic update:" & ex.Message, False, "", "VDM", 3255, CurrentDBSchema.ReturnConnection(CurrentDBSchema.SelectedConnection))
            Dim dr As DialogResult = XtraMessageBox.Show("Error with automatic update:" & ex.Message, "VDM")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the checkbox state into the view's ExpandableGroups flag, then calls the formula
    ''' table command check.
    ''' </summary>
    Private Sub chkExpandableExcelGroups_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkExpandableExcelGroups.CheckedChanged

        If chkExpandableExcelGroups.Checked Then
            CurrentSession.View.ExpandableGroups = True
        Else
            CurrentSession.View.ExpandableGroups = False
        End If

        VDM.Formulas.CheckViewFormulaTableCommands()
    End Sub

    ''' <summary>
    ''' With more than one series, the pattern is built from the value editor alone. Otherwise it is
    ''' built from both the argument and value editors, for example "{A}:X{}:Y{}" for the inputs X
    ''' and Y. Any exception is swallowed, so a bad series selection leaves the chart unchanged and
    ''' shows no message.
    ''' </summary>
    Private Sub btnApplyToolTipFormat_ItemClick(ByVal sender As System.Object, ByVal e As ItemClickEventArgs) Handles btnApplyToolTipFormat.ItemClick


        Try

            If ChartControl1.Series.Count > 1 Then

                Dim FormatString As String = "{A}:" & editItemValue.EditValue & "{}"

                ChartControl1.Series(editItemSeries.EditValue).ToolTipPointPattern = FormatString

                ChartControl1.Refresh()


            Else

                Dim FormatString As String = "{A}:" & editItemArgument.EditValue & "{}:" & editItemValue.EditValue & "{}"

                ChartControl1.Series(editItemSeries.EditValue).ToolTipPointPattern = FormatString

                ChartControl1.Refresh()

            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Switches the pivot grid between the summary table and the filtered detail table.
    ''' RetrieveFields then rebuilds the pivot fields from the new source's columns.
    ''' </summary>
    Private Sub chkUseSummaryData_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkUseSummaryData.CheckedChanged
        If chkUseSummaryData.Checked Then
            CurrentSession.View.SummaryPivotTable = True
            pvtDetails.DataSource = SummaryBindingTable
            pvtDetails.RetrieveFields()
        Else
            CurrentSession.View.SummaryPivotTable = False
            pvtDetails.DataSource = CurrentDBSchema.BindingTableFiltered
            pvtDetails.RetrieveFields()
        End If

    End Sub

    ''' <summary>
    ''' When checked, it also needs EmbedOnlySelectedFields. And does not short-circuit, so both
    ''' operands are always evaluated. It copies the formula of each selected "test_" field into the
    ''' view's embedded expression list.
    ''' </summary>
    Private Sub chkEmbedExpressions_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles chkEmbedExpressions.CheckedChanged

        'set this to true when we are creating a new view and want to populate the embed formula table with the formulas of the selected fields.
        If chkEmbedExpressions.Checked And EmbedOnlySelectedFields Then
            CurrentSession.View.EmbedExpressions = True

            For d As Integer = 0 To lstReportFields.Items.Count - 1

                'Is this column a virtual column or a regular column
                If CBool(lstReportFields.Items(d).Value.StartsWith("test_")) Then

                    Dim FormulaLines() As String = File.ReadAllLines(DbSchema.Connection.DefaultFormulasDirectory & CurrentDBSchema.ReturnDatabase(ReturnViewForField(CurrentSession.View, CStr(lstReportFields.Items(d).Value))) & "\" & lstReportFields.Items(d).Value.ToString.Replace("test_", "") & ".vdmf")
                    ' The first line is split on ":". For "Expression:True:False:[A]*2:Decimal",
                    ' the items are the detail flag True, the summary flag False, the expression
                    ' [A]*2 and the type Decimal. An expression that contains ":" keeps only the
                    ' text up to its first colon.
                    Dim Temp() As String = Split(FormulaLines(0), ":", , vbTextCompare)

                    If CurrentSession.View.EmbedExpressions Then
                        Dim eP As New VDMExpression
                        eP.Name = lstReportFields.Items(d).Value.ToString.Replace("test_", "")
                        eP.DetailExpression = CBool(Temp(1))
                        eP.SummaryExpression = CBool(Temp(2))
                        eP.Expression = Temp(3)
                        eP.DataType = Temp(4)

                        ' An expression is added only when no existing entry has the same name.
                        ' Under Option Compare Text, that name test ignores case.
                        If CurrentSession.View.EmbededExpressions.Count > 0 Then
                            Dim Exists As Boolean = False
                            For f As Integer = 0 To CurrentSession.View.EmbededExpressions.Count - 1
                                Dim a As VDMExpression = CurrentSession.View.EmbededExpressions(f)
                                If a.Name = eP.Name Then
                                    Exists = True
                                    Exit For
                                End If
                            Next

                            If Not Exists Then
                                CurrentSession.View.EmbededExpressions.Add(eP)
                            End If
                        Else
                            CurrentSession.View.EmbededExpressions.Add(eP)
                        End If
                    End If
                End If

            Next
        Else
            ' Unchecking always sets the flag to False, discards every embedded expression and
            ' logs the change. The log code is 6194 if the list held entries and 6196 if it was
            ' already empty.
            If CurrentSession.View.EmbededExpressions.Count > 0 Then
                CurrentSession.View.EmbedExpressions = False
                CurrentSession.View.EmbededExpressions = New ArrayList
                LogVDMError(Errormsg, CurrentSession.View.ViewName, "Disabling Embeding Expression on View", False, "", "", 6194, CurrentDBSchema.ReturnConnection(CurrentDBSchema.SelectedConnection))
            Else
                LogVDMError(Errormsg, CurrentSession.View.ViewName, "Disabling Embeding Expression on View", False, "", "", 6196, CurrentDBSchema.ReturnConnection(CurrentDBSchema.SelectedConnection))
                CurrentSession.View.EmbedExpressions = False
                CurrentSession.View.EmbededExpressions = New ArrayList
            End If
        End If

    End Sub
End Class
End Namespace
