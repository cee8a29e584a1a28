' Handles closing and parameter upkeep for a report-designer ribbon form. On closing, when the
' active design panel shows unsaved edits, the user picks Yes, No or Cancel. Yes backs up the
' file, saves it by its extension and then to the selected connection. No closes every open report
' unsaved. Cancel keeps the form open. Two helpers keep hidden "Dataset Parameter" report
' parameters in step with the view's parameters: one adds missing copies to a cloned report, the
' other reconciles the active report. Option Compare Text makes each = and <> string test here
' case-insensitive, while String methods such as Replace and Contains stay case-sensitive.
Option Compare Text

Namespace PELLANIA
Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Design controller whose active design panel and tabbed MDI documents drive both the close
    ''' prompt and the parameter reconciliation.
    ''' </summary>
    Friend WithEvents ReportDesigner1 As DevExpress.XtraReports.UserDesigner.XRDesignMdiController

    ''' <summary>
    ''' Prompts only when the active panel's state is neither None nor Opened, so a report that was
    ''' just opened and left unchanged closes without a question.
    ''' </summary>
    Private Sub FinishedReporting_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim response As String = ""
        Try
            If ReportDesigner1.ActiveDesignPanel.ReportState <> DevExpress.XtraReports.UserDesigner.ReportState.None AndAlso ReportDesigner1.ActiveDesignPanel.ReportState <> DevExpress.XtraReports.UserDesigner.ReportState.Opened Then
                ' Select Case True with only Case Else always runs its body; it builds the prompt,
                ' naming the file when a path is known.
                Select Case True
                    Case Else
                        Dim dfrmDialogs As New PELLANIAYesNoCancel
                        If FReportProperty.FilePath = "" Then
                            dfrmDialogs.LabelControl1.Text = "Save changes to the report before exiting?"
                        Else
                            dfrmDialogs.LabelControl1.Text = "Save changes to " & IO.Path.GetFileName(FReportProperty.FilePath) & " before exiting?"
                        End If
                        dfrmDialogs.YesNoType = "YesNoCancel"
                        dfrmDialogs.ShowDialog()
                        response = dfrmDialogs.Response
                End Select
                Select Case response
                    Case "Yes"
                        ' With no file path nothing is written, and the form stays open with
                        ' its changes.
                        If FReportProperty.FilePath = "" Then
                            e.Cancel = True
                            Exit Sub
                        Else
                            ' AutoSave and ActiveFile are set and CreateViewBackup is called with
                            ' the path before either save runs.
                            FReportProperty.AutoSave = True
                            FReportProperty.ActiveFile = FReportProperty.FilePath
                            PELLANIAMain.CreateViewBackup(FReportProperty.FilePath)
                            ' The extension picks the save route: .ARX goes through Save2View on
                            ' View, .RPRT through Save2Report on ReturnView, and both stamp the
                            ' application's product version. With any other extension neither
                            ' runs, but the connection save below still does.
                            If System.IO.Path.GetExtension(FReportProperty.FilePath).ToUpper = ".ARX" Then
                                Save2View(FReportProperty.Report.View)
                                FReportProperty.Report.View.Version = New Version(Application.ProductVersion)
                            ElseIf System.IO.Path.GetExtension(FReportProperty.FilePath).ToUpper = ".RPRT" Then
                                Save2Report(FReportProperty.Report.ReturnView, False)
                                FReportProperty.Report.ReturnView.Version = New Version(Application.ProductVersion)
                            End If
                            FReportProperty.SaveToConnection(FReportProperty.ReportConnection.ReturnConnection(FReportProperty.ReportConnection.SelectedConnection), False)
                        End If
                        FReportProperty.FReportLoading = False
                        PELLANIAMain.Text = PELLANIAMain.GetFormText(FReportProperty.FilePath)
                        ' Each tab is activated in turn because ActiveDesignPanel only reaches the
                        ' active document; setting every state to None leaves no document flagged
                        ' as changed.
                        For i1 As Integer = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                            ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(i1).Control)
                            ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.None
                        Next
                    Case "No"
                        ' Same walk as after Yes, but each report is also closed unsaved, and
                        ' afterwards the document list is emptied.
                        For i1 As Integer = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                            ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(i1).Control)
                            ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.None
                            ReportDesigner1.ActiveDesignPanel.CloseReport()
                        Next
                        ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                    Case "Cancel"
                        e.Cancel = True
                End Select
            End If
        Catch ex As Exception
            ' On failure the error is shown, and if the user had chosen Yes the close is cancelled
            ' so edits whose save failed stay in the open designer; after No the form still
            ' closes.
            MessageBox.Show(ex.Message)
            If response = "Yes" Then e.Cancel = True
        End Try
    End Sub

    ''' <summary>
    ''' After the form has closed, the main window's navigation bar is moved to its view item.
    ''' </summary>
    Private Sub FinishedReporting_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        PELLANIAMain.NavBarMain.SelectedItem = PELLANIAMain.NavBarItemView
    End Sub

    Private Sub CreateClonedDSParameters(ByVal ViewInfo As ViewInfo, ByVal oClone As DevExpress.XtraReports.UI.XtraReport)
        For i3 As Integer = 0 To ViewInfo.Parameters.Count - 1
            Dim Exists As Boolean = False
            Dim oLocalParam As ViewParameter = ViewInfo.Parameters(i3)
            Dim oDupeParam As New DevExpress.XtraReports.Parameters.Parameter
            Dim sParamName As String = "Dataset." & oLocalParam.Name.Replace("@", "")
            sParamName = sParamName.Replace("-", "_")
            oDupeParam.Name = sParamName
            ' For date and time types the text "Format(" is removed from the stored value; other
            ' values are copied unchanged.
            If oLocalParam.DataType = "System.DateTime" Or oLocalParam.DataType = "System.TimeSpan" Or oLocalParam.DataType = "System.Date" Then
                oDupeParam.Value = oLocalParam.Value.Replace("Format(", "")
            Else
                oDupeParam.Value = oLocalParam.Value
            End If
            oDupeParam.Description = "Dataset Parameter"
            oDupeParam.Visible = False
            ' Only Dataset Parameter entries are compared, ignoring the "Dataset." prefix and,
            ' under Option Compare Text, letter case, so "Dataset.START_DATE" blocks adding
            ' "@Start-Date". Exit For stops at the first match, so the Else branch can only reset
            ' Exists before a match is found.
            For i2 As Integer = 0 To oClone.Parameters.Count - 1
                If oClone.Parameters(i2).Description = "Dataset Parameter" Then
                    Dim sExistProc As String = oLocalParam.Name.Replace("@", "")
                    sExistProc = sExistProc.Replace("-", "_")
                    If sExistProc = oClone.Parameters(i2).Name.Replace("Dataset.", "") Then
                        Exists = True
                        Exit For
                    End If
                Else
                    Exists = False
                End If
            Next
            If Exists = False Then
                oClone.Parameters.Add(oDupeParam)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Brings the active design panel's report parameters in line with the view's parameters, with
    ''' the strategy chosen by the view's version.
    ''' </summary>
    Private Sub ReconcileDSParameters()
        Try
            Dim oView As ViewInfo = FReportProperty.Report.ReturnView
            Dim Check As New Version("12.0.05.01")
            If oView.Version > Check Then
                ' Walks backwards because RemoveAt shifts every later index down by one. If the
                ' view has no parameters, the inner loop never runs, and every "Dataset Parameter"
                ' is removed; the others are kept.
                For i1 As Integer = ReportDesigner1.ActiveDesignPanel.Report.Parameters.Count - 1 To 0 Step -1
                    Dim Exists As Boolean = ReportDesigner1.ActiveDesignPanel.Report.Parameters(i1).Description <> "Dataset Parameter"
                    For i2 As Integer = 0 To oView.Parameters.Count - 1
                        Dim oViewParam As ViewParameter = oView.Parameters(i2)
                        If ReportDesigner1.ActiveDesignPanel.Report.Parameters(i1).Description = "Dataset Parameter" Then
                            Dim DBParamName As String = oViewParam.Name.Replace("@", "")
                            DBParamName = DBParamName.Replace("-", "_")
                            If DBParamName = ReportDesigner1.ActiveDesignPanel.Report.Parameters(i1).Name.Replace("Dataset.", "") Then
                                Exists = True
                                Exit For
                            End If
                        Else
                            Exists = True
                        End If
                    Next
                    If Exists = False Then
                        ReportDesigner1.ActiveDesignPanel.Report.Parameters.RemoveAt(i1)
                    End If
                Next
            Else
                ' Labels bound to a "Dataset." member are recorded, along with that member name
                ' and its format string, before the parameters they point at are deleted, so they
                ' can be rebound afterwards; the three lists share one index.
                Dim oLabelBoundFld As New List(Of Object)
                Dim sLabelBoundFlds As New List(Of String)
                Dim oLabelBoundFmt As New List(Of Object)
                For i3 As Integer = 0 To ReportDesigner1.ActiveDesignPanel.Report.Container.Components.Count - 1
                    If TypeOf (ReportDesigner1.ActiveDesignPanel.Report.Container.Components(i3)) Is DevExpress.XtraReports.UI.XRLabel Then
                        Dim oLabel As DevExpress.XtraReports.UI.XRLabel = ReportDesigner1.ActiveDesignPanel.Report.Container.Components(i3)
                        If oLabel.DataBindings.Count > 0 Then
                            If oLabel.DataBindings.Item(0).DataMember.Contains("Dataset.") Then
                                oLabelBoundFld.Add(oLabel)
                                sLabelBoundFlds.Add(oLabel.DataBindings.Item(0).DataMember.ToString)
                                oLabelBoundFmt.Add(oLabel.DataBindings.Item(0).FormatString)
                            End If
                        End If
                    End If
                Next
                ' All report parameters are removed, not only dataset ones, walking backwards
                ' because RemoveAt shifts later indexes; the next loop also takes every Parameter
                ' component out of the designer container.
                For i2 As Integer = ReportDesigner1.ActiveDesignPanel.Report.Parameters.Count - 1 To 0 Step -1
                    ReportDesigner1.ActiveDesignPanel.Report.Parameters.RemoveAt(i2)
                Next
                For i4 As Integer = ReportDesigner1.ActiveDesignPanel.Report.Container.Components.Count - 1 To 0 Step -1
                    Dim Exists As Boolean = False
                    If TypeOf (ReportDesigner1.ActiveDesignPanel.Report.Container.Components(i4)) Is DevExpress.XtraReports.Parameters.Parameter Then
                        ReportDesigner1.ActiveDesignPanel.Report.Container.Remove(ReportDesigner1.ActiveDesignPanel.Report.Container.Components(i4))
                    End If
                Next
                For i3 As Integer = 0 To oView.Parameters.Count - 1
                    Dim oViewParam As ViewParameter = oView.Parameters(i3)
                    Dim oDupeParam As New DevExpress.XtraReports.Parameters.Parameter
                    Dim oViewValues As ViewParameter = oViewParam
                    Dim sViewValue As String = oViewParam.Value
                    ' DateTime, TimeSpan and Date values lose the parameter's ObjectIdentifier
                    ' text when it is non-empty. Only Date, Decimal and Int32 set the parameter
                    ' Type; any other data type keeps the raw value and the default Type.
                    Select Case oViewValues.DataType
                        Case "System.DateTime"
                            If oViewParam.ObjectIdentifier <> "" Then
                                sViewValue = oViewParam.Value.Replace(oViewParam.ObjectIdentifier, "")
                            Else
                                sViewValue = oViewParam.Value
                            End If
                        Case "System.TimeSpan"
                            If oViewParam.ObjectIdentifier <> "" Then
                                sViewValue = oViewParam.Value.Replace(oViewParam.ObjectIdentifier, "")
                            Else
                                sViewValue = oViewParam.Value
                            End If
                        Case "System.Date"
                            If oViewParam.ObjectIdentifier <> "" Then
                                sViewValue = oViewParam.Value.Replace(oViewParam.ObjectIdentifier, "")
                            Else
                                sViewValue = oViewParam.Value
                            End If
                            oDupeParam.Type = GetType(Date)
                        Case "System.Decimal"
                            sViewValue = oViewParam.Value
                            oDupeParam.Type = GetType(Decimal)
                        Case "System.Int32"
                            sViewValue = oViewParam.Value
                            oDupeParam.Type = GetType(Integer)
                    End Select
                    ' Unlike CreateClonedDSParameters, spaces also become "_", so "@Due Date"
                    ' becomes "Dataset.Due_Date".
                    oDupeParam.Name = "Dataset." & oViewParam.Name.Replace("@", "")
                    oDupeParam.Name = oDupeParam.Name.Replace("-", "_")
                    oDupeParam.Name = oDupeParam.Name.Replace(" ", "_")
                    oDupeParam.Description = "Dataset Parameter"
                    oDupeParam.Value = sViewValue
                    oDupeParam.Visible = False
                    ReportDesigner1.ActiveDesignPanel.Report.Parameters.Add(oDupeParam)
                Next

                ' Parameters that have no container are added to the report's container under
                ' their own name.
                For i3 As Integer = ReportDesigner1.ActiveDesignPanel.Report.Parameters.Count - 1 To 0 Step -1
                    If ReportDesigner1.ActiveDesignPanel.Report.Parameters.Item(i3).Container Is Nothing Then
                        ReportDesigner1.ActiveDesignPanel.Report.Container.Add(ReportDesigner1.ActiveDesignPanel.Report.Parameters.Item(i3), ReportDesigner1.ActiveDesignPanel.Report.Parameters.Item(i3).Name.Replace("-", "_"))
                    End If
                Next
                ' Each recorded label gets a new Text binding to the rebuilt parameter found by
                ' its old member name, for example "Dataset.Start_Date", and the recorded format
                ' string is put back on its first binding.
                If oLabelBoundFld.Count > 0 Then
                    For i2 As Integer = 0 To oLabelBoundFld.Count - 1
                        If TypeOf (oLabelBoundFld.Item(i2)) Is DevExpress.XtraReports.UI.XRLabel Then
                            With CType(oLabelBoundFld.Item(i2), DevExpress.XtraReports.UI.XRLabel)
                                Dim oThisLabel As DevExpress.XtraReports.Parameters.Parameter = ReportDesigner1.ActiveDesignPanel.Report.Parameters.Item(sLabelBoundFlds.Item(i2))
                                .DataBindings.Add(New DevExpress.XtraReports.UI.XRBinding(oThisLabel, "Text", ""))
                                .DataBindings.Item(0).FormatString = oLabelBoundFmt.Item(i2)
                            End With
                        End If
                    Next
                End If
                ' Formatting-rule conditions that refer to a bare parameter, such as "?Limit", are
                ' rewritten to "?Dataset.Limit"; Contains and Replace match case-sensitively
                ' despite Option Compare Text.
                For i3 As Integer = 0 To ReportDesigner1.ActiveDesignPanel.Report.FormattingRuleSheet.Count - 1
                    Dim oFormattingRule As DevExpress.XtraReports.UI.FormattingRule = ReportDesigner1.ActiveDesignPanel.Report.FormattingRuleSheet.Item(i3)
                    For i2 As Integer = 0 To ReportDesigner1.ActiveDesignPanel.Report.Parameters.Count - 1
                        Dim sParamName As String = ReportDesigner1.ActiveDesignPanel.Report.Parameters.Item(i2).Name.Replace("Dataset.", "")
                        If oFormattingRule.Condition.Contains("?" & sParamName) = True Then
                            oFormattingRule.Condition = oFormattingRule.Condition.Replace("?" & sParamName, "?" & ReportDesigner1.ActiveDesignPanel.Report.Parameters.Item(i2).Name)
                        End If
                    Next
                Next
                ' Calculated-field expressions get the same "?Name" to "?Dataset.Name" rewrite.
                For i3 As Integer = 0 To ReportDesigner1.ActiveDesignPanel.Report.CalculatedFields.Count - 1
                    Dim oCalculatedField As DevExpress.XtraReports.UI.CalculatedField = ReportDesigner1.ActiveDesignPanel.Report.CalculatedFields.Item(i3)
                    For i2 As Integer = 0 To ReportDesigner1.ActiveDesignPanel.Report.Parameters.Count - 1
                        Dim sParamName As String = ReportDesigner1.ActiveDesignPanel.Report.Parameters.Item(i2).Name.Replace("Dataset.", "")
                        If oCalculatedField.Expression.Contains("?" & sParamName) = True Then
                            oCalculatedField.Expression = oCalculatedField.Expression.Replace("?" & sParamName, "?" & ReportDesigner1.ActiveDesignPanel.Report.Parameters.Item(i2).Name)
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            ' A failure in either branch is logged against the view name and the selected
            ' connection rather than shown to the user; changes made before the failure stay in
            ' place.
            WriteProgramLogs(ProgramLogPath, FReportProperty.Report.View.ViewName, "There was an error restoring the dataset parameters to all of their fields. ERROR: " & ex.Message, False, "", "FinishedReporting", 3226, FReportProperty.ReportConnection.ReturnConnection(FReportProperty.ReportConnection.SelectedConnection))
        End Try
    End Sub

End Class
End Namespace
