' Manages the report designer form from load to close, keeps the report's hidden view-level
' parameters in step with the current view, and keeps the view's subreport records in step with
' the designer. On load it builds a blank report if the view has none, then raises
' FinishedReportFormLoading while it applies SetDefaults and RemoveOldViewParameters. SetDefaults
' wires the active panel's component events. The changed and removed handlers update
' SubReportLinks and SubReports on RunInfo.ReturnView, and they do nothing while the loading flag
' is set. FormClosing asks about unsaved changes and saves by file extension, and FormClosed drops
' this form's registrations and undo history.
Option Compare Text

Imports System.ComponentModel.Design
Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UserDesigner

Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost

    ''' <summary>
    ''' Disabled during load when the form is opened view-only.
    ''' </summary>
    Friend WithEvents btnSave As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' Holds the chosen data table name. Load fills it from the view's FinishedReportDatatable, and
    ''' UpdateFR writes it back before reloading the report.
    ''' </summary>
    Friend WithEvents cmbDataTable As DevExpress.XtraBars.BarEditItem

#Region "Report Designer Default Settings"
    ''' <summary>
    ''' Applies designer options to whichever panel is active when called, so it follows each
    ''' OpenReport in Load and UpdateFR. It also clears SaveFinishedReport.
    ''' </summary>
    Private Sub SetDefaults()
        AddHandler ReportDesigner1.ActiveDesignPanel.ComponentAdded, AddressOf ActiveDesignPanel_ComponentAdded
        AddHandler ReportDesigner1.ActiveDesignPanel.ComponentChanged, AddressOf ActiveDesignPanel_ComponentChanged
        AddHandler ReportDesigner1.ActiveDesignPanel.ComponentRemoved, AddressOf ActiveDesignPanel_ComponentRemoved
        ' These options are set on the shared Settings.Default object, not on this panel alone.
        DevExpress.XtraReports.Configuration.Settings.Default.UserDesignerOptions.ReportLoadingRestrictionLevel = DevExpress.XtraReports.UI.RestrictionLevel.RestrictedLoading

        ' Tabs cannot be closed or floated by the user. Closing happens only through the code
        ' paths that reset ReportState first.
        ReportDesigner1.XtraTabbedMdiManager.View.DocumentProperties.AllowClose = False
        ReportDesigner1.XtraTabbedMdiManager.View.DocumentProperties.AllowFloat = False

        DevExpress.XtraReports.Configuration.Settings.Default.StorageOptions.ShouldKeepLoadingFormat = False
        DevExpress.XtraReports.Configuration.Settings.Default.AllowCodeDomLayoutDeserialization = False
        GlobalVars.SaveFinishedReport = False

        ' An exception while hiding commands is ignored. The handlers, options and flag above are
        ' already applied by then.
        Try

            ReportDesigner1.ActiveDesignPanel.Report.PrintingSystem.SetCommandVisibility(DevExpress.XtraPrinting.PrintingSystemCommand.DocumentMap, DevExpress.XtraPrinting.CommandVisibility.None)

            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(ReportCommand.ImportReport, DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(ReportCommand.OpenReport, DevExpress.XtraReports.UserDesigner.CommandVisibility.None)

            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(ReportCommand.NewSubreport, DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(ReportCommand.AboutDevExpress, DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(ReportCommand.ReportWizard, DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(ReportCommand.AddNewDataSource, DevExpress.XtraReports.UserDesigner.CommandVisibility.None)

            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(ReportCommand.ReportScript, DevExpress.XtraReports.UserDesigner.CommandVisibility.None)
            ReportDesigner1.ActiveDesignPanel.SetCommandVisibility(ReportCommand.ReportUnbound, DevExpress.XtraReports.UserDesigner.CommandVisibility.None)

        Catch ex As Exception

        End Try

    End Sub

#End Region
#Region "Form Load, Close"
    ''' <summary>
    ''' Runs before FinishedReportFormLoading is raised, so opening a blank report here is not
    ''' filtered by the component handlers' loading check.
    ''' </summary>
    Private Sub FinishedReporting2_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim CurrentReport As ViewInfo = GlobalVars.RunInfo.ReturnView
        ' With no stored finished report, a blank report is built over a copy of the filtered
        ' binding table and named after the view file without its extension.
        If CurrentReport.FinishedReport.Count = 0 Then
            Dim NullRep As New XtraReport
            Dim Dt As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Copy
            Dt.TableName = "Details"
            Dim ds As New DataSet
            ds.DataSetName = "VDMData"
            ds.Tables.Add(Dt)
            NullRep.DisplayName = Path.GetFileNameWithoutExtension(GlobalVars.CQVFileName)

            RefreshData(CurrentReport, NullRep)

            ' Matches the "Details" name given to the copied table above.
            NullRep.DataMember = "Details"
            ReportDesigner1.OpenReport(NullRep)
        End If

        ' While true, ComponentChanged, ComponentRemoved and UpdateFR do nothing, so the parameter
        ' clean-up below does not alter the view's subreport records.
        FinishedReportFormLoading = True

        ' Two product names share one icon, and any other name gets the default icon.
        Select Case System.Windows.Forms.Application.ProductName
            Case "Northwind Reports™"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select

        cmbDataTable.EditValue = CurrentReport.FinishedReportDatatable

        SetDefaults()

        GlobalVars.SaveFinishedReport = False

        If GlobalVars.ViewOnly Then btnSave.Enabled = False

        ' The parameter clean-up and the designer tweaks share one swallowed exception handler.
        ' The loading flag is still cleared after it.
        Try
            RemoveOldViewParameters()
            ' Marking the report Saved after the clean-up keeps those parameter edits from
            ' counting as unsaved changes, so FormClosing does not prompt for them.
            ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.Saved
            ' Any display name containing XTRAREPORT, in any case, is replaced with "Report".
            If ReportDesigner1.ActiveDesignPanel.Report.DisplayName.ToUpper.Contains("XTRAREPORT") Then
                ReportDesigner1.ActiveDesignPanel.Report.DisplayName = "Report"
            End If

            ReportDesigner1.AddService(GetType(DevExpress.XtraReports.UserDesigner.IMenuCreationService), New CustomMenuCreationService(ReportDesigner1))
        Catch ex As Exception
        End Try

        ' Cleared last so that user edits from here on reach the component handlers.
        FinishedReportFormLoading = False

    End Sub

    ''' <summary>
    ''' The prompt appears only when the active panel's state is neither Saved nor VSDesigner.
    ''' Cancelling at any step sets e.Cancel.
    ''' </summary>
    Private Sub FinishedReporting2_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim Ans As DialogResult = DialogResult.None
        Try
            If ReportDesigner1.ActiveDesignPanel.ReportState <> DevExpress.XtraReports.UserDesigner.ReportState.Saved And ReportDesigner1.ActiveDesignPanel.ReportState <> DevExpress.XtraReports.UserDesigner.ReportState.VSDesigner Then
                Ans = ShowSaveChangesPrompt()
                If Ans = System.Windows.Forms.DialogResult.Yes Then
                    ' Yes with a known file name backs up and saves by extension, as UpdateFR
                    ' does. Yes with an empty file name cancels the close instead.
                    If GlobalVars.CQVFileName <> "" Then
                        GlobalVars.SaveFinishedReport = True
                        GlobalVars.LastCQVFileName = GlobalVars.CQVFileName
                        VDMMain.CreateViewBackup(GlobalVars.CQVFileName)
                        If Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Then
                            CustomView.SaveCustomQuery(GlobalVars.RunInfo.View, False)
                            GlobalVars.RunInfo.View.Version = New Version(GlobalVars.AppVersion.ToString)
                        ElseIf Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Then
                            CustomView.SaveVoVQuery(GlobalVars.RunInfo.ReturnView, False, False)
                            GlobalVars.RunInfo.ReturnView.Version = New Version(GlobalVars.AppVersion.ToString)
                        End If
                        GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), False)

                    GlobalVars.ViewChangesMade = False
                    VDMMain.Text = VDMMain.GetFormText(GlobalVars.CQVFileName)

                    ' Each tab is marked Saved so the designer does not ask again as the form
                    ' closes. The tabs are left open for the form to dispose.
                    For i = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                        ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(i).Control)
                        ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.Saved
                    Next
                    Else
                        e.Cancel = True
                    End If

                ElseIf Ans = Windows.Forms.DialogResult.No Then
                    ' No discards the edits: each tab is marked Saved, then closed, and the
                    ' document list is cleared.
                    For i = 0 To ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                        ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(ReportDesigner1.XtraTabbedMdiManager.View.Documents(i).Control)
                        ReportDesigner1.ActiveDesignPanel.ReportState = DevExpress.XtraReports.UserDesigner.ReportState.Saved
                        ReportDesigner1.ActiveDesignPanel.CloseReport()
                    Next
                    ReportDesigner1.XtraTabbedMdiManager.View.Documents.Clear()
                ElseIf Ans = Windows.Forms.DialogResult.Cancel Then
                    e.Cancel = True
                End If
            End If
        Catch ex As Exception
            ' After an error, the form stays open only if the user had answered Yes. Any other
            ' answer lets the close go ahead.
            MessageBox.Show(ex.Message)
            If Ans = DialogResult.Yes Then e.Cancel = True
        End Try
        ' The standalone dock is released only when the close is going ahead.
        If Not e.Cancel Then
            ReleaseStandaloneBridgitDockIfOpen()
        End If
    End Sub


    ''' <summary>
    ''' Removes this form's entries keyed by designerChatId from the voice queue and the registry,
    ''' drops candidates and undo history, and returns the main navigation to the view item.
    ''' </summary>
    Private Sub FinishedReporting2_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        DesignerVoiceWorkflowQueue.RemoveOwner(designerChatId, Me)
        FinishedReportDesignerBridgitRegistry.Remove(designerChatId, Me)
        ClearFinishedDesignerCandidates()
        finishedDesignerUndo.Clear()
        VDMMain.NavBarMain.SelectedItem = VDMMain.NavBarItemView
    End Sub

#End Region

#Region "View Parameters"
    ''' <summary>
    ''' Adds one hidden parameter per view parameter, marked by the Description "View Level
    ''' Parameter". For example, "?Start Date" becomes "ViewParameter_Start_Date". Hyphens are kept
    ''' here, while RemoveOldViewParameters turns them into underscores.
    ''' </summary>
    Private Sub GetViewParameters(CurrentReport As ViewInfo, Report As XtraReport)
        For i = 0 To CurrentReport.Parameters.Count - 1
            Dim AlreadyAdded = False
            Dim ViewParameters = CurrentReport.Parameters(i)
            Dim Param As New Parameter
            Dim vpname = "ViewParameter_" & ViewParameters.Name.Replace("?", "")
            vpname = vpname.Replace(" ", "_")
            Param.Name = vpname

            ' Single quotes are stripped only for these three data types. For example, 'abc'
            ' becomes abc.
            If ViewParameters.DataType = "DateTime" Or ViewParameters.DataType = "Date" Or ViewParameters.DataType = "None" Then
                Param.Value = ViewParameters.Value.Replace("'", "")
            Else
                Param.Value = ViewParameters.Value
            End If
            Param.Description = "View Level Parameter"
            Param.Visible = False
            ' Scans for an existing view-level parameter with the same normalized name. The Exit
            ' For on a match means the Else reset can only clear the flag before a match is found.
            For n = 0 To Report.Parameters.Count - 1
                If Report.Parameters(n).Description = "View Level Parameter" Then
                    If ViewParameters.Name.Replace("?", "").Replace(" ", "_") = Report.Parameters(n).Name.Replace("ViewParameter_", "") Then
                        AlreadyAdded = True
                        Exit For
                    End If
                Else
                    AlreadyAdded = False
                End If
            Next
            If Not AlreadyAdded Then
                Report.Parameters.Add(Param)
            End If
        Next
    End Sub
    Private Sub RemoveOldViewParameters()
        Try
            Dim CurrentView As ViewInfo = GlobalVars.RunInfo.ReturnView
            Dim ver As New Version("11.0.0.0")
            If CurrentView.Version > ver Then
                ' Iterates backwards so that RemoveAt does not shift the indices not yet visited.
                For i = ReportDesigner1.ActiveDesignPanel.Report.Parameters.Count - 1 To 0 Step -1
                    ' Parameters not marked view-level start as kept. A view-level one is kept
                    ' only if a view parameter normalizes to its name. For example,
                    ' "ViewParameter_Region" survives while the view has "?Region" and is removed
                    ' once it does not. With no view parameters, every view-level one is removed.
                    Dim isview As Boolean = ReportDesigner1.ActiveDesignPanel.Report.Parameters(i).Description <> "View Level Parameter"
                    For n = 0 To CurrentView.Parameters.Count - 1
                        Dim ViewParameters = CurrentView.Parameters(n)
                        If ReportDesigner1.ActiveDesignPanel.Report.Parameters(i).Description = "View Level Parameter" Then
                            If ViewParameters.Name.Replace("?", "").Replace(" ", "_") = ReportDesigner1.ActiveDesignPanel.Report.Parameters(i).Name.Replace("ViewParameter_", "") Then
                                isview = True
                                Exit For
                            End If
                        Else
                            isview = True
                        End If
                    Next
                    If Not isview Then
                        ReportDesigner1.ActiveDesignPanel.Report.Parameters.RemoveAt(i)
                    End If
                Next
            Else
                ' Labels bound to a ViewParameter member are recorded with their binding member
                ' and format before the parameters are removed, so they can be rebound to the
                ' recreated ones.
                Dim labels As New List(Of Object)
                Dim bindings As New List(Of String)
                Dim formats As New List(Of Object)
                For i = 0 To ReportDesigner1.ActiveDesignPanel.Report.Container.Components.Count - 1
                    If TypeOf ReportDesigner1.ActiveDesignPanel.Report.Container.Components(i) Is XRLabel Then
                        Dim currli As XRLabel = ReportDesigner1.ActiveDesignPanel.Report.Container.Components(i)
                        If (currli).DataBindings.Count > 0 Then
                            If (currli).DataBindings(0).DataMember.Contains("ViewParameter") Then
                                labels.Add(currli)
                                bindings.Add((currli).DataBindings(0).DataMember.ToString)
                                formats.Add((currli).DataBindings(0).FormatString)
                            End If
                        End If
                    End If
                Next

                ' Removes all parameters, not only view-level ones, and then removes their
                ' components from the designer container.
                For i = ReportDesigner1.ActiveDesignPanel.Report.Parameters.Count - 1 To 0 Step -1
                    ReportDesigner1.ActiveDesignPanel.Report.Parameters.RemoveAt(i)
                Next

                For i = ReportDesigner1.ActiveDesignPanel.Report.Container.Components.Count - 1 To 0 Step -1
                    If TypeOf ReportDesigner1.ActiveDesignPanel.Report.Container.Components(i) Is Parameter Then
                        ReportDesigner1.ActiveDesignPanel.Report.Container.Remove(ReportDesigner1.ActiveDesignPanel.Report.Container.Components(i))
                    End If
                Next

                ' Recreates each view parameter. For None, String and DateTime, the
                ' ObjectIdentifier text is removed from the value. Decimal and Integer keep the
                ' raw value. Only DateTime, Decimal and Integer set Type, and any other data type
                ' keeps the raw value and the default type.
                For i = 0 To CurrentView.Parameters.Count - 1
                    Dim ViewParameter = CurrentView.Parameters(i)
                    Dim newparam As New Parameter
                    Dim objvalue As String = ViewParameter.Value
                    Dim objtype As String = ViewParameter.DataType
                    Select Case objtype
                        Case "None"
                            If ViewParameter.ObjectIdentifier <> "" Then
                                objvalue = ViewParameter.Value.Replace(ViewParameter.ObjectIdentifier, "")
                            Else
                                objvalue = ViewParameter.Value
                            End If
                        Case "String"
                            If ViewParameter.ObjectIdentifier <> "" Then
                                objvalue = ViewParameter.Value.Replace(ViewParameter.ObjectIdentifier, "")
                            Else
                                objvalue = ViewParameter.Value
                            End If
                        Case "DateTime"
                            If ViewParameter.ObjectIdentifier <> "" Then
                                objvalue = ViewParameter.Value.Replace(ViewParameter.ObjectIdentifier, "")
                            Else
                                objvalue = ViewParameter.Value
                            End If
                            newparam.Type = GetType(DateTime)
                        Case "Decimal"
                            objvalue = ViewParameter.Value
                            newparam.Type = GetType(Decimal)
                        Case "Integer"
                            objvalue = ViewParameter.Value
                            newparam.Type = GetType(Integer)
                    End Select
                    ' Name normalization drops "?" and maps spaces and hyphens to "_". For
                    ' example, "?Due-Date X" becomes "ViewParameter_Due_Date_X".
                    newparam.Name = "ViewParameter_" & ViewParameter.Name.Replace("?", "")
                    newparam.Name = newparam.Name.Replace(" ", "_")
                    newparam.Name = newparam.Name.Replace("-", "_")
                    newparam.Description = "View Level Parameter"
                    newparam.Value = objvalue
                    newparam.Visible = False
                    ReportDesigner1.ActiveDesignPanel.Report.Parameters.Add(newparam)
                Next


                ' New parameters with no container are sited in the report's container under their
                ' name, so the designer lists them.
                For i = ReportDesigner1.ActiveDesignPanel.Report.Parameters.Count - 1 To 0 Step -1
                    If ReportDesigner1.ActiveDesignPanel.Report.Parameters(i).Container Is Nothing Then
                        ReportDesigner1.ActiveDesignPanel.Report.Container.Add(ReportDesigner1.ActiveDesignPanel.Report.Parameters(i), ReportDesigner1.ActiveDesignPanel.Report.Parameters(i).Name.Replace(" ", "_"))
                    End If
                Next

                If labels.Count > 0 Then
                    For i = 0 To labels.Count - 1
                        If TypeOf labels(i) Is XRLabel Then
                            Dim label As XRControl = labels(i)
                            ' The recorded DataMember string is used as the name to look up the
                            ' recreated parameter.
                            Dim param As Parameter = ReportDesigner1.ActiveDesignPanel.Report.Parameters(bindings(i))
                            label.DataBindings.Add(New XRBinding(param, "Text", ""))
                            label.DataBindings(0).FormatString = formats(i)
                        End If
                    Next
                End If

                ' Prefixes parameter references in formatting rule conditions. For example, with
                ' parameter "ViewParameter_Region", "[Parameters.Region]" becomes
                ' "[Parameters.ViewParameter_Region]".
                For i = 0 To ReportDesigner1.ActiveDesignPanel.Report.FormattingRuleSheet.Count - 1
                    Dim currfr As FormattingRule = ReportDesigner1.ActiveDesignPanel.Report.FormattingRuleSheet(i)
                    For n = 0 To ReportDesigner1.ActiveDesignPanel.Report.Parameters.Count - 1
                        Dim replacestring As String = ReportDesigner1.ActiveDesignPanel.Report.Parameters(n).Name.Replace("ViewParameter_", "")
                        If currfr.Condition.Contains("Parameters." & replacestring) Then
                            currfr.Condition = currfr.Condition.Replace("Parameters." & replacestring, "Parameters." & ReportDesigner1.ActiveDesignPanel.Report.Parameters(n).Name)
                        End If
                    Next
                Next
                ' Applies the same reference rewrite to calculated field expressions.
                For i = 0 To ReportDesigner1.ActiveDesignPanel.Report.CalculatedFields.Count - 1
                    Dim currcf As CalculatedField = ReportDesigner1.ActiveDesignPanel.Report.CalculatedFields(i)
                    For n = 0 To ReportDesigner1.ActiveDesignPanel.Report.Parameters.Count - 1
                        Dim replacestring As String = ReportDesigner1.ActiveDesignPanel.Report.Parameters(n).Name.Replace("ViewParameter_", "")
                        If currcf.Expression.Contains("Parameters." & replacestring) Then
                            currcf.Expression = currcf.Expression.Replace("Parameters." & replacestring, "Parameters." & ReportDesigner1.ActiveDesignPanel.Report.Parameters(n).Name)
                        End If
                    Next
                Next

            End If
        Catch ex As Exception
            ' Failures are logged as a warning and not rethrown, so Load continues.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error clearing old view parameters. " & ex.Message, False, "", "Warning", 3226, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' When a subreport control is deleted after loading, removes the first link whose SubReport
    ''' matches its name, then the view's SubReports entry named by that link's Report. It then
    ''' removes the designer's report component of that name and the control itself from the
    ''' designer container.
    ''' </summary>
    Private Sub ActiveDesignPanel_ComponentRemoved(sender As Object, e As ComponentEventArgs)
        If FinishedReportFormLoading = False Then
            Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView
            Dim removedSubreport As XRSubreport = TryCast(e.Component, XRSubreport)
            If removedSubreport IsNot Nothing Then
                Dim linkedReportName As String = ""
                For i = 0 To view.SubReportLinks.Count - 1
                    If removedSubreport.Name = view.SubReportLinks(i).SubReport Then
                        linkedReportName = view.SubReportLinks(i).Report
                        view.SubReportLinks.RemoveAt(i)
                        Exit For
                    End If
                Next
                For i = 0 To view.SubReports.Count - 1
                    If linkedReportName = view.SubReports(i).Name Then
                        view.SubReports.RemoveAt(i)
                        Exit For
                    End If
                Next
                ' The designer host comes from the panel that raised the event, so removals act on
                ' that panel's container.
                Dim ReportDesignerHost As IDesignerHost = TryCast(DirectCast(sender, XRDesignPanel).GetService(GetType(IDesignerHost)), IDesignerHost)
                For i = 0 To ReportDesignerHost.Container.Components.Count - 1
                    Dim designerReport As XtraReport = TryCast(ReportDesignerHost.Container.Components(i), XtraReport)
                    If designerReport IsNot Nothing AndAlso designerReport.Name = linkedReportName Then
                        ReportDesignerHost.Container.Remove(ReportDesignerHost.Container.Components(i))
                        Exit For
                    End If
                Next
                ReportDesignerHost.Container.Remove(removedSubreport)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Treats a change whose new value is a string equal to the subreport's current Name as a
    ''' rename. The first link holding the old name is updated, so renaming "subreport1" to "Sales"
    ''' moves that link's SubReport to "Sales".
    ''' </summary>
    Private Sub ActiveDesignPanel_ComponentChanged(sender As Object, e As ComponentChangedEventArgs)
        If FinishedReportFormLoading = False Then
            Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView
            Dim changedSubreport As XRSubreport = TryCast(e.Component, XRSubreport)
            If changedSubreport IsNot Nothing AndAlso TypeOf e.NewValue Is String AndAlso e.NewValue = changedSubreport.Name Then
                For i = 0 To view.SubReportLinks.Count - 1
                    If view.SubReportLinks(i).SubReport = e.OldValue Then
                        view.SubReportLinks(i).SubReport = e.NewValue
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reduces a raw name to word characters: anything other than letters, digits or underscores is
    ''' removed, hyphens included. Null or nothing left gives "FinishedReport". A name not starting
    ''' with a letter or underscore gets "FR_", so "9 Sales-Q1!" becomes "FR_9SalesQ1".
    ''' </summary>
    Private Function NormalizeFinishedReportComponentName(rawName As String) As String
        Dim normalized = Regex.Replace(If(rawName, ""), "[^\w-]", "").Replace("-", "")
        If String.IsNullOrWhiteSpace(normalized) Then
            normalized = "FinishedReport"
        End If
        If Not Char.IsLetter(normalized(0)) AndAlso normalized(0) <> "_"c Then
            normalized = "FR_" & normalized
        End If
        Return normalized
    End Function

#End Region


End Class
