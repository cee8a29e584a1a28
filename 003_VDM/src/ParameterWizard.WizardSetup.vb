' Builds and runs the parameter-prompt wizard for the current report. CreateWizardPages adds one
' page per parameter page, each with a skin-coloured left strip and a scrollable prompt area, and
' records it in PageInfo. InitializeWizard then places enabled parameters, in Order sequence, on
' their pages and opens the first page that received a prompt, or finishes at once if none did.
' Two helpers run queries on the selected connection, one deciding whether a parameter is shown
' and one producing default values. They share the FirstDynamic flag and the QueryDelay setting.
' Option Compare Text makes every string comparison here case-insensitive, including page names
' and Select Case on reserved words.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.Skins

Partial Public Class ParameterWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Pages are numbered from 1, and the last page is the only one that allows Finish instead of
    ''' Next. If NumberOfParameterPages is 0, no pages are created.
    ''' </summary>
    Private Sub CreateWizardPages()
        Dim pagenumber As Integer
        Dim NewPage As DevExpress.XtraWizard.WizardPage
        Dim skin As DevExpress.Skins.SkinElement
        For NextPage = 1 To CurrentReport.NumberOfParameterPages
            pagenumber = NextPage
            NewPage = New DevExpress.XtraWizard.WizardPage()
            ' GetWizardPage finds pages again only through this "PageN" name.
            NewPage.Name = "Page" & pagenumber
            With NewPage
                WizardControl1.Pages.Add(NewPage)
                .Text = "Prompt Page " & pagenumber
                .DescriptionText = "Please enter or select your parameter value(s)."
                ' The ribbon status-bar background of the default look and feel provides the
                ' colour for the left strip, so the strip follows the active skin.
                skin = RibbonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default)(DevExpress.Skins.RibbonSkins.SkinStatusBarBackground)

                Dim VisualPrompt As DevExpress.XtraEditors.PanelControl
                VisualPrompt = New DevExpress.XtraEditors.PanelControl()
                VisualPrompt.Name = "VisualPanel"
                ' The width scales with widthscale; for example, a widthscale of 1.5 gives 70 *
                ' 1.5 = 105 pixels.
                VisualPrompt.Width = 70 * widthscale
                NewPage.Controls.Add(VisualPrompt)
                VisualPrompt.Dock = DockStyle.Left
                VisualPrompt.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
                VisualPrompt.LookAndFeel.UseDefaultLookAndFeel = False
                VisualPrompt.LookAndFeel.UseWindowsXPTheme = False
                VisualPrompt.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
                VisualPrompt.BackColor = skin.Color.BackColor

                Dim PromptPanel As DevExpress.XtraEditors.XtraScrollableControl
                PromptPanel = New DevExpress.XtraEditors.XtraScrollableControl
                ' GetScrollableControl locates the prompt area by this name, so it must stay
                ' unique among the page's direct children.
                PromptPanel.Name = "ScrollControl"
                PromptPanel.Dock = DockStyle.Fill
                PromptPanel.AutoScroll = True
                NewPage.Controls.Add(PromptPanel)

                ' Each page starts with zero added controls. GetWizardPageInfo later finds this
                ' entry by page reference, not by name.
                Dim WPInfo As New WizardPageInfo
                WPInfo.Page = NewPage
                WPInfo.ControlsAdded = 0
                PageInfo.Add(WPInfo)

                If NextPage = CurrentReport.NumberOfParameterPages Then
                    .AllowFinish = True
                    .AllowNext = False
                    .AllowBack = True
                    .AllowCancel = True
                Else
                    .AllowFinish = False
                    .AllowNext = True
                    .AllowBack = True
                    .AllowCancel = True
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Pages that are not WizardPage instances are skipped. If no name matches, a new page is
    ''' returned that does not belong to WizardControl1, so callers never get Nothing, but controls
    ''' added to it are not displayed.
    ''' </summary>
    Private Function GetWizardPage(ByVal PromptPage As Integer) As DevExpress.XtraWizard.WizardPage
        For pagenumber = 0 To WizardControl1.Pages.Count - 1
            If TypeOf WizardControl1.Pages(pagenumber) Is DevExpress.XtraWizard.WizardPage Then
                Dim page As DevExpress.XtraWizard.WizardPage
                page = WizardControl1.Pages(pagenumber)
                If page.Name = "Page" & PromptPage Then
                    Return page
                End If
            End If
        Next
        Return New DevExpress.XtraWizard.WizardPage
    End Function

    ''' <summary>
    ''' Runs the parameter's EnabledByExpression as a query and reads only the first cell of the
    ''' first row. "True" or "False" in any case converts directly. A value such as "0" makes
    ''' Convert.ToBoolean throw, which lands in the Catch and yields True. An empty result or any
    ''' failure also yields True, so the parameter stays visible.
    ''' </summary>
    Private Function EnabledByExpression(ByVal parameter As ViewParameter) As Boolean
        Dim myconnection As ConnectionSchema
        myconnection = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
        Try
            Dim temporary As Object
            temporary = VDMMain.UpdateParameterQuery(parameter.EnabledByExpression)
            Dim q As String
            q = "Enabled By Expression Query sent: " & temporary
            ' With redaction on, the query text is kept out of the log entirely.
            If CurrentReport.RedactQuery = True Then
                q = "Enabled By Expression Query Redacted."
            End If
            WriteLog(ProcessID, CurrentReport.ViewName, q, False, "", "Info", 27673, myconnection)
            Dim results As DataTable
            results = New DataTable
            ' The pause applies only when QueryDelay is positive and FirstDynamic is already set,
            ' which happens after the first default-value query. QueryDelay is in seconds, so a
            ' value of 2 sleeps the calling thread for 2000 ms.
            If VDMsettings.QueryDelay > 0 Then
                If FirstDynamic = True Then
                    System.Threading.Thread.Sleep(VDMsettings.QueryDelay * 1000)
                    ' A closed connection is reopened and registered as in search. The Finally
                    ' block then closes it and deregisters it even if FillDetail throws.
                    If AppConnections.Closed(myconnection.ConnectionName) Then
                        AppConnections.ReOpenConnection(myconnection.ConnectionName)
                        AppConnections.ConnectionsInSearch.Add(myconnection)
                    End If
                    Try
                        myconnection.FillDetail(results, temporary)
                    Finally
                        myconnection.DConnection.Connection.Close()
                        AppConnections.ConnectionsInSearch.Remove(myconnection)
                        WriteLog(ProcessID, CurrentReport.ViewName, "Connection Removed from In Search: " & myconnection.ConnectionName, False, "", "Info", 27493, myconnection)
                    End Try
                Else
                    myconnection.FillDetail(results, temporary)
                End If

            Else
                myconnection.FillDetail(results, temporary)
            End If

            ' If FillDetail left the table without columns, the connection's Result table is
            ' copied instead.
            If results.Columns.Count = 0 Then
                results = myconnection.Result.Copy
            End If
            If results.Rows.Count > 0 Then
                Return Convert.ToBoolean(results.Rows(0).Item(0).ToString)
            End If
            Return True
        Catch ex As Exception
            WriteLog(ProcessID, CurrentReport.ViewName, String.Format("Error processing Enabled By Expression:{0}", ex.Message), False, "", "Info", 27593, myconnection)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' CreateWizardPages must run first, because GetWizardPage and the prompt creation depend on
    ''' the pages and PageInfo entries it makes. Only pages up to the first one that gets a prompt
    ''' are filled here. That page is selected with Back disabled, since no earlier page has
    ''' prompts.
    ''' </summary>
    Public Sub InitializeWizard()
        CreateWizardPages()
        Dim Parameters As List(Of ViewParameter)
        ' Sorting with ResetValues True clears the stored values of ResetOnSearch parameters
        ' before any prompt is built.
        Parameters = SortParameters(CurrentReport.Parameters, True)
        ' The flag is never reset, so the check after the inner loop detects the first page on
        ' which any prompt was created.
        Dim PromptActivated As Boolean = False
        For pagenumber As Integer = 1 To CurrentReport.NumberOfParameterPages
            Dim WizardPage As DevExpress.XtraWizard.WizardPage
            WizardPage = GetWizardPage(pagenumber)
            For ParameterNumber As Integer = 0 To Parameters.Count - 1
                Dim PromptParameter As ViewParameter
                PromptParameter = Parameters(ParameterNumber)
                If Not PromptParameter Is Nothing Then
                    If PromptParameter.PromptPage = pagenumber Then
                        If PromptParameter.Enabled Then
                            If PromptParameter.EnabledByExpression <> "" Then
                                If Not EnabledByExpression(PromptParameter) Then
                                    ' A parameter whose expression evaluates to False is skipped
                                    ' without creating a prompt. Later parameters on the same page
                                    ' are still considered.
                                    Continue For
                                End If
                            End If

                            CreateParameter(PromptParameter, WizardPage)
                            PromptActivated = True
                        End If
                    End If
                End If
            Next
            If PromptActivated Then
                WizardControl1.SelectedPage = WizardPage
                WizardPage.AllowBack = False
                Exit For
            End If
        Next
        If Not PromptActivated Then
            ' If no page received a prompt, there is nothing to ask, so the wizard finishes
            ' immediately with the current values.
            PerformFinish()
        End If
        ' ApplicationName is joined directly to the text, so any separator has to be part of
        ' ApplicationName.
        Me.Text = ApplicationName & "Parameters for " & CQVFileName

    End Sub

    Private Function CheckForWRWord(ByVal value As String, ByVal word As String, ByVal Parameter As ViewParameter)
        Select Case word
            Case "@WRREPORTNAME", "@WRCONNECTIONPROFILE", "@WRHOSTNAME", "@WREMAIL", "@WRROLE", "@WRUSERNAME"
                Select Case Parameter.DataType
                    Case "None"
                        Return "'" & value & "'"
                    Case "String"
                        Return (value)
                    Case "DateTime"
                        Return (value)
                    Case Else
                        Return "'" & value & "'"
                End Select
            Case Else
                Return (value)
        End Select
    End Function

    Private Sub ParameterWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' DPI scaling is set before the styling and font-scaling helpers run.
        Me.AutoScaleMode = AutoScaleMode.Dpi
        ApplyWizardNavigationButtonStyling()
        ApplyPromptFontScaling()
    End Sub

    ''' <summary>
    ''' Builds the list by looking, for each k from 1 to Count, for the first parameter whose Order
    ''' equals k. For example, Orders 2, 1, 5 give a count of 3: k=1 picks the second item, k=2
    ''' picks the first, and k=3 finds nothing. The parameter with Order 5 is dropped, and so is any
    ''' duplicate Order after the first. The reset changes the caller's parameter objects in place.
    ''' </summary>
    Private Function SortParameters(ByVal Parameters As List(Of ViewParameter), ByVal ResetValues As Boolean) As List(Of ViewParameter)
        Dim ReturnList As New List(Of ViewParameter)
        For ParameterOrderNumber As Integer = 0 To Parameters.Count - 1
            For ParameterNumber As Integer = 0 To Parameters.Count - 1
                Dim Parameter As ViewParameter
                Parameter = Parameters(ParameterNumber)
                If Parameter.Order = ParameterOrderNumber + 1 Then
                    If Parameter.ResetOnSearch = True Then
                        If ResetValues = True Then
                            Parameter.Value = ""
                            Parameter.INTempList = New List(Of String)
                            Parameter.PreviousVariableItem = ""
                        End If
                    End If
                    ReturnList.Add(Parameter)
                    Exit For
                End If
            Next
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Matches by reference. When no entry matches, a fresh WizardPageInfo is returned that is not
    ''' stored in PageInfo, so changes to it are not kept.
    ''' </summary>
    Private Function GetWizardPageInfo(ByVal ParameterPage As DevExpress.XtraWizard.WizardPage) As WizardPageInfo
        For NextPage = 0 To PageInfo.Count - 1
            Dim WizardPageInfo As WizardPageInfo = PageInfo(NextPage)
            If WizardPageInfo.Page Is ParameterPage Then
                Return WizardPageInfo
            End If
        Next
        Return New WizardPageInfo
    End Function

    ''' <summary>
    ''' Only direct children of the page are searched. If none is named ScrollControl, a new control
    ''' that is not attached to the page is returned.
    ''' </summary>
    Private Function GetScrollableControl(ByVal ParameterPage As DevExpress.XtraWizard.WizardPage) As DevExpress.XtraEditors.XtraScrollableControl
        For Each ctrl As Control In ParameterPage.Controls
            If ctrl.Name = "ScrollControl" Then
                Return ctrl
            End If
        Next
        Return New DevExpress.XtraEditors.XtraScrollableControl
    End Function

    Private Function ShowProgressPanel() As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle
        ' The overlay covers this form, and the returned handle is the only way to close it.
        Dim myhandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = DevExpress.XtraSplashScreen.SplashScreenManager.ShowOverlayForm(Me)
        Return myhandle
    End Function

    Private Sub CloseProgressPanel(ByVal handle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle)
        ' The visibility check mirrors ProcessDefaultValueQuery, which shows the overlay only
        ' while the form is visible. A Nothing handle means no overlay was shown.
        If Me.Visible Then
            If Not handle Is Nothing Then
                DevExpress.XtraSplashScreen.SplashScreenManager.CloseOverlayForm(handle)
            End If
        End If
    End Sub

    Private Function ProcessDefaultValueQuery(ByVal Parameter As ViewParameter) As List(Of String)
        'This function goes through the default query and replaces any 
        'reserved words with what it is supposed to be
        Dim handle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
        Dim DefaultValues As New List(Of String)
        ' The outer Try exists so the overlay is closed even if the inner Catch or logging throws.
        ' Errors from the query itself are logged, and whatever values were collected are
        ' returned, usually an empty list.
        Try
            If Me.Visible Then
                handle = ShowProgressPanel()
            End If
            Try
                ' Each job that has a parameter with this name switches the selected connection to
                ' the one listed for its view. The job loop is not exited, so the last matching
                ' job decides which connection is used.
                If RunInfo.IsVoV Then
                    For vovjob = 0 To RunInfo.VoV.VoVJobs.Count - 1
                        For VoVJobParameter As Integer = 0 To RunInfo.VoV.VoVJobs(vovjob).Parameters.Count - 1
                            If RunInfo.VoV.VoVJobs(vovjob).Parameters(VoVJobParameter).Name = Parameter.Name Then
                                For ViewNumber = 0 To RunInfo.VoV.ViewConnectionList.Count - 1
                                    Dim splitstring() As String
                                    ' Entries have the form "view||connection". For example,
                                    ' "A.view||Conn1" splits into "A.view" and "Conn1". An entry
                                    ' without "||" fails on splitstring(1) and ends in the Catch.
                                    splitstring = Split(RunInfo.VoV.ViewConnectionList(ViewNumber), "||")
                                    ' GetFileName strips the folder from the job's ViewName, so a
                                    ' full path compares against the bare name in the list.
                                    If splitstring(0) = System.IO.Path.GetFileName(RunInfo.VoV.VoVJobs(vovjob).ViewName) Then
                                        If AppConnections.Exists(splitstring(1)) Then
                                            AppConnections.SetConnection(splitstring(1))
                                            Exit For
                                        Else
                                            ' An unknown connection is registered and opened
                                            ' before it is selected, so the query below has a live
                                            ' connection to use.
                                            AppConnections.AddConnection(splitstring(1))
                                            AppConnections.OpenConnection(splitstring(1))
                                            AppConnections.SetConnection(splitstring(1))
                                            Exit For
                                        End If
                                    End If
                                Next
                                ' Leaves the parameter loop after the first parameter with a
                                ' matching name. The next job is still examined.
                                Exit For
                            End If
                        Next
                    Next
                End If
                Dim myconnection As ConnectionSchema
                myconnection = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
                Dim temporary As String
                temporary = Parameter.DefaultValue
                Dim NRRsvd As New GlobalVars.NonRangedReservedWords
                'Fix for reserved words repeating
                For ReservedWordNumber As Integer = 0 To NRRsvd.ReservedWords.Count - 1
                    ' Each pass replaces one occurrence through NonRangeReservedWords and then
                    ' matches again, so repeated words are all handled. This relies on the
                    ' replacement removing the matched text; otherwise the loop does not end. A
                    ' failed Regex.Match returns the shared Match.Empty instance, which is what
                    ' the comparison detects.
                    Do While Not System.Text.RegularExpressions.Regex.Match(temporary, NRRsvd.ReservedWords(ReservedWordNumber), System.Text.RegularExpressions.RegexOptions.IgnoreCase) Is System.Text.RegularExpressions.Match.Empty
                        Dim match__1 As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(temporary, NRRsvd.ReservedWords(ReservedWordNumber), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If match__1.Success Then
                            temporary = ReservedWords.NonRangeReservedWords(NRRsvd.ReservedWords(ReservedWordNumber), match__1.Value, Parameter, temporary, True, Nothing)
                        End If
                    Loop
                Next
                ' Reserved words are substituted before UpdateParameterQuery runs, and the text
                ' logged and executed is the result of both steps.
                temporary = VDMMain.UpdateParameterQuery(temporary)
                Dim q As String
                q = "Dynamic Query sent: " & temporary
                If CurrentReport.RedactQuery = True Then
                    q = "Dynamic Query Redacted."
                End If
                WriteLog(ProcessID, CurrentReport.ViewName, q, False, "", "Info", 27273, myconnection)

                Dim DefaultTable As DataTable
                DefaultTable = New DataTable
                If VDMsettings.QueryDelay > 0 Then
                    If FirstDynamic = True Then
                        System.Threading.Thread.Sleep(VDMsettings.QueryDelay * 1000)
                        If AppConnections.Closed(myconnection.ConnectionName) Then
                            AppConnections.ReOpenConnection(myconnection.ConnectionName)
                            AppConnections.ConnectionsInSearch.Add(myconnection)
                        End If
                        Try
                            myconnection.FillDetail(DefaultTable, temporary)
                        Finally
                            myconnection.DConnection.Connection.Close()
                            AppConnections.ConnectionsInSearch.Remove(myconnection)
                            WriteLog(ProcessID, CurrentReport.ViewName, "Connection Removed from In Search: " & myconnection.ConnectionName, False, "", "Info", 27893, myconnection)
                        End Try
                    Else
                        myconnection.FillDetail(DefaultTable, temporary)
                    End If

                Else
                    myconnection.FillDetail(DefaultTable, temporary)
                End If

                If DefaultTable.Columns.Count = 0 Then
                    DefaultTable = myconnection.Result.Copy
                End If
                ' Setting the flag here means later default-value and enabled-by-expression
                ' queries take the QueryDelay path.
                FirstDynamic = True
                ' PrepareValues receives the executed query text along with the table.
                DefaultTable = DynamicParameterQueryMetadata.PrepareValues(DefaultTable, temporary)

                ' Only the first column of each row becomes a default value. Rows keep their
                ' order, and DBNull becomes an empty string.
                For Each row As DataRow In DefaultTable.Rows
                    DefaultValues.Add(row(0).ToString)
                Next
            Catch ex As Exception
                WriteLog(ProcessID, CurrentReport.ViewName, "Error getting dynamic query for parameter. " & ex.Message, False, "", "Warning", 28893, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            End Try
        Finally
            CloseProgressPanel(handle)
        End Try
        Return DefaultValues
    End Function

End Class
