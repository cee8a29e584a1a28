' Builds a multi-page wizard that prompts for the current report's parameters and writes the
' entered values back into those parameters. CreateWizardPages must run first, because it adds the
' pages named "WizardPage1" to "WizardPageN" that GetCurrentPage later finds by name, and it
' records each page in Pages. InitializeWizard then sorts the parameters by Order and places the
' enabled page-1 parameters onto the first page; some parameters are enabled only if a database
' query says so. AddParametersToPage runs per control, turning its text into a parameter value,
' applying variable filters and defaults, and setting RequiredParameterMissing. Option Compare
' Text makes every string comparison here case-insensitive.
Option Compare Text

Imports DevExpress.XtraWizard

Namespace VDM
Partial Public Class ParameterWizard
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Data Members"

    ''' <summary>
    ''' Holds one entry per page created by CreateWizardPages, each starting with ControlsAdded = 0.
    ''' GetWizardPageInfo matches entries by page reference.
    ''' </summary>
    Private Pages As List(Of WizardPageInfo)
    ''' <summary>
    ''' Set to True by AddParametersToPage when a required parameter still has no value after
    ''' defaults are applied.
    ''' </summary>
    Dim RequiredParameterMissing As Boolean
    ''' <summary>
    ''' When this is True and Preferences.QueryDelay is positive, DetermineParameterEnableStatus
    ''' waits before querying and manages the connection itself.
    ''' </summary>
    Dim RunTillDone As Boolean

#End Region

#Region "Methods"

    Private Sub AddParametersToPage(ByVal pageControl As Control)

        For r = 0 To CurrentReport.Parameters.Count - 1
            Dim parameter As ViewParameter = CurrentReport.Parameters(r)
            If parameter.Name.Replace("@", "") = pageControl.Name Then
                If pageControl.Text <> "" Then
                    Select Case parameter.DataType
                        Case "Date"

                            If TypeOf pageControl Is DevExpress.XtraEditors.DateEdit Then
                                parameter.Value = GetFormattedDate(parameter, CType(CType(pageControl, DevExpress.XtraEditors.DateEdit).EditValue, DateTime))
                            Else
                                parameter.Value = pageControl.Text
                            End If
                        Case "Model"
                            ' Wraps the text in ObjectIdentifier and doubles any identifier inside
                            ' it. With an identifier of ' the text O'Brien becomes 'O''Brien'. A
                            ' date from a DateEdit is formatted and wrapped without doubling.
                            parameter.Value = parameter.ObjectIdentifier & If(TypeOf pageControl Is DevExpress.XtraEditors.DateEdit,
                                                                               GetFormattedDate(parameter, CType(CType(pageControl, DevExpress.XtraEditors.DateEdit).EditValue, DateTime)),
                                                                               Replace(pageControl.Text, parameter.ObjectIdentifier, parameter.ObjectIdentifier & parameter.ObjectIdentifier)) & parameter.ObjectIdentifier
                        Case "Object"
                            parameter.Value = parameter.ObjectIdentifier & If(TypeOf pageControl Is DevExpress.XtraEditors.DateEdit,
                                                                               GetFormattedDate(parameter, CType(CType(pageControl, DevExpress.XtraEditors.DateEdit).EditValue, DateTime)),
                                                                               Replace(pageControl.Text, parameter.ObjectIdentifier, parameter.ObjectIdentifier & parameter.ObjectIdentifier)) & parameter.ObjectIdentifier
                        Case Else

                            If TypeOf pageControl Is DevExpress.XtraEditors.DateEdit Then
                                parameter.Value = GetFormattedDate(parameter, CType(CType(pageControl, DevExpress.XtraEditors.DateEdit).EditValue, DateTime))
                            Else
                                parameter.Value = pageControl.Text
                            End If
                    End Select

                End If
                ' If the control text names a variable filter, the typed or wrapped value is kept
                ' in PreviousVariableItem and replaced by that filter's Statement. The first
                ' matching name wins.
                If parameter.VariableFilter = True Then
                    For vf = 0 To CurrentReport.VariableFilters.Count - 1
                        If pageControl.Text = CurrentReport.VariableFilters(vf).Name Then
                            parameter.PreviousVariableItem = parameter.Value
                            parameter.Value = CurrentReport.VariableFilters(vf).Statement
                            Exit For
                        End If
                    Next
                End If

                ' An empty value and a bare identifier pair such as '' both count as missing here,
                ' so either one takes DefaultQueryValue when a default exists.
                If parameter.Value = "" Or parameter.Value = parameter.ObjectIdentifier & parameter.ObjectIdentifier Then
                    If parameter.DefaultQueryValue <> "" Then
                        parameter.Value = parameter.DefaultQueryValue
                    End If
                End If
                ' Checked after the default fallback, so a parameter with a non-empty default is
                ' never reported as missing.
                If parameter.Required = True Then
                    If parameter.Value = "" Or parameter.Value = parameter.ObjectIdentifier & parameter.ObjectIdentifier Then
                        RequiredParameterMissing = True
                    End If
                End If

                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates NumberOfParameterPages pages, or none if that count is below 1. Each page gets a
    ''' left decorative panel and a fill-docked scroll panel.
    ''' </summary>
    Private Sub CreateWizardPages()

        For p = 1 To CurrentReport.NumberOfParameterPages
            Dim page As DevExpress.XtraWizard.WizardPage = New DevExpress.XtraWizard.WizardPage With {.Name = "WizardPage" & p}
            WizardControl1.Pages.Add(page)
            page.Text = "Page " & p
            page.DescriptionText = "Description"

            ' The left panel takes its colour from the current ribbon skin's status-bar
            ' background, so it follows the active look and feel.
            Dim skin As DevExpress.Skins.Skin = DevExpress.Skins.RibbonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default)

            Dim element As DevExpress.Skins.SkinElement = skin(DevExpress.Skins.RibbonSkins.SkinStatusBarBackground)

            Dim LeftPanelControl = New DevExpress.XtraEditors.PanelControl()
            LeftPanelControl.Name = "PanelLeft"
            LeftPanelControl.Width = 70 * HSize
            Dim pc As DevExpress.XtraEditors.PanelControl = LeftPanelControl
            page.Controls.Add(pc)
            pc.Dock = DockStyle.Left
            pc.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
            pc.LookAndFeel.UseDefaultLookAndFeel = False
            pc.LookAndFeel.UseWindowsXPTheme = False
            pc.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
            pc.BackColor = element.Color.BackColor
            ' The name "scrollPanel" is what GetPageScrollPanel searches for.
            Dim scrollPanel As DevExpress.XtraEditors.XtraScrollableControl = New DevExpress.XtraEditors.XtraScrollableControl() With {.Name = "scrollPanel", .Dock = DockStyle.Fill, .AutoScroll = True}
            page.Controls.Add(scrollPanel)

            Dim pageInfo As WizardPageInfo = New WizardPageInfo() With {.Page = page, .ControlsAdded = 0}
            Pages.Add(pageInfo)

            ' Only the last page offers Finish instead of Next. Back is enabled on every page
            ' here, and InitializeWizard later disables it on the first page.
            If p = CurrentReport.NumberOfParameterPages Then
                page.AllowFinish = True
                page.AllowNext = False
                page.AllowBack = True
                page.AllowCancel = True
            Else
                page.AllowFinish = False
                page.AllowNext = True
                page.AllowBack = True
                page.AllowCancel = True
            End If

        Next
    End Sub

    ''' <summary>
    ''' Returns a new WizardPage that is not in the wizard when no page has the name, so callers
    ''' never get Nothing, but anything added to that page is not shown.
    ''' </summary>
    Private Function GetCurrentPage(ByVal pageNumber As Integer) As WizardPage
        For wp = 0 To WizardControl1.Pages.Count - 1
            If TypeOf WizardControl1.Pages(wp) Is WizardPage Then
                Dim page As WizardPage = CType(WizardControl1.Pages(wp), WizardPage)
                If page.Name = "WizardPage" & pageNumber Then
                    Return page
                End If
            End If
        Next

        Return New WizardPage

    End Function

    ''' <summary>
    ''' Runs EnabledByExpression as a query and reads the first cell of the first row as a Boolean.
    ''' It returns True when there are no rows or when anything throws.
    ''' </summary>
    Private Function DetermineParameterEnableStatus(ByVal parameter As ViewParameter) As Boolean
        Dim schema As ConnectionSchema = Main.DBConnections.ReturnConnection(Main.DBConnections.SelectedConnection)

        Try
            Dim query As Object = My.Forms.VDMMain.UpdateParameterQuery(parameter.EnabledByExpression)
            ' This "SELECT " text is passed only to SystemTracking; FillDetail receives query
            ' itself.
            Dim selectStatement As String = "SELECT " & query

            If CurrentReport.RedactQuery Then
                selectStatement = "SELECT [Redacted]"
            End If

            Main.SystemTracking(Main.TrackingLevel, CurrentReport.ViewName, selectStatement, False, "", "DetermineParameterEnableStatus", 27673, schema)
            Dim dt As DataTable = New System.Data.DataTable()

            ' With QueryDelay = 2 the thread sleeps 2000 ms. The Finally block closes the
            ' connection and removes the schema from ConnectionsInSearch even if FillDetail
            ' throws.
            If Main.Preferences.QueryDelay > 0 AndAlso RunTillDone Then
                System.Threading.Thread.Sleep(Main.Preferences.QueryDelay * 1000)

                If Main.DBConnections.Closed(schema.ConnectionName) Then
                    Dim reOpened As Boolean = Main.DBConnections.ReOpenConnection(schema.ConnectionName)
                    Main.DBConnections.ConnectionsInSearch.Add(schema)
                End If

                Try
                    schema.FillDetail(dt, query)
                Finally
                    schema.DConnection.Connection.Close()
                    Main.DBConnections.ConnectionsInSearch.Remove(schema)
                End Try
                Main.SystemTracking(Main.TrackingLevel, CurrentReport.ViewName, "Closing Connection- " & schema.ConnectionName, False, "", "DetermineParameterEnableStatus", 27493, schema)
            Else
                schema.FillDetail(dt, query)
            End If

            ' A table with no columns means FillDetail put nothing in dt, so the schema's last
            ' Result is copied instead.
            If dt.Columns.Count = 0 Then
                dt = schema.Result.Copy
            End If

            If dt.Rows.Count > 0 Then
                ' Convert.ToBoolean on a string accepts only "True" or "False" in any case. A
                ' result of "1" throws FormatException, which the Catch turns into True.
                Return Convert.ToBoolean(dt.Rows(0).Item(0).ToString())
            Else
                Return True
            End If

        Catch ex As Exception
            Call Main.SystemTracking(Main.TrackingLevel, CurrentReport.ViewName, String.Format("Unable to retrieve Enabled by value - Error: {0}", ex.Message), False, "", "DetermineParameterEnableStatus", 27593, schema)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Only parameters with PromptPage = 1 are placed here. lastPage records whether any control
    ''' was added. If none was added by the last sorted parameter, the wizard either moves to the
    ''' next page or shows the finish controls.
    ''' </summary>
    Public Sub InitializeWizard()

        CreateWizardPages()
        Dim sortedList As List(Of ViewParameter) = SortParameters(CurrentReport.Parameters, True)
        Dim lastPage As Boolean = False
        For p = 0 To sortedList.Count - 1
            Dim parm As ViewParameter = sortedList(p)

            If parm Is Nothing Then
                Dim newParm As ViewParameter = New ViewParameter() With {.Name = parm.Name, .PromptPage = 1}
                parm = newParm

            End If
            If parm.PromptPage = 1 Then
                Dim page As WizardPage = GetCurrentPage(parm.PromptPage)

                If parm.Enabled Then
                    If parm.EnabledByExpression <> "" Then
                        If (DetermineParameterEnableStatus(parm)) Then
                            AddControlToPage(parm, page)

                            lastPage = True

                        End If
                    Else
                        AddControlToPage(parm, page)

                        lastPage = True

                    End If

                End If

                ' Selects the first page and disables Back on it. This repeats for every page-1
                ' parameter, so the result is the same each time.
                If page.Name = "WizardPage1" Then
                    WizardControl1.SelectedPage = page
                    page.AllowBack = False
                End If

                Dim currentPage As Integer = 2

                ' Runs only on the last sorted parameter and only when no control was placed. The
                ' wizard then skips ahead so the user never lands on an empty first page.
                If Not lastPage AndAlso p = (sortedList.Count - 1) Then
                    If page.AllowNext = True Then
                        WizardControl1.SelectedPageIndex = WizardControl1.SelectedPageIndex + 1
                        ResetControlsAcordingToCurrentPage(currentPage)
                    Else
                        ShowFinishControls()

                    End If

                End If
            End If
        Next

        Me.Text = Main.SelectedConnectionName & " Connection - " & Main.CurrentDatabaseName
    End Sub

    ''' <summary>
    ''' Builds the list by selection: for Order 1 through Count it takes the first parameter with
    ''' that Order. With orders 2, 1 and 5 among three parameters, the result is [order 1, order 2].
    ''' Order 5 and any duplicate orders are dropped.
    ''' </summary>
    Private Function SortParameters(ByVal lstParameters As List(Of ViewParameter), ByVal resetParams As Boolean) As List(Of ViewParameter)
        Dim sortedList As List(Of ViewParameter) = New List(Of ViewParameter)

        For i = 0 To lstParameters.Count - 1
            For p = 0 To lstParameters.Count - 1
                Dim parameter As ViewParameter = lstParameters(p)

                If parameter.Order = i + 1 Then
                    ' Clearing Value, INTempList and PreviousVariableItem here means the prompts
                    ' start empty, because the controls are built from the sorted list afterwards.
                    If parameter.ResetOnSearch AndAlso resetParams Then
                        parameter.Value = ""
                        parameter.INTempList = New List(Of String)
                        parameter.PreviousVariableItem = ""
                    End If

                    sortedList.Add(parameter)

                    Exit For
                End If
            Next
        Next

        Return sortedList
    End Function

    ''' <summary>
    ''' When no entry matches, returns a new WizardPageInfo that is not added to Pages, so changes
    ''' to it are not kept.
    ''' </summary>
    Private Function GetWizardPageInfo(ByVal page As WizardPage) As WizardPageInfo
        For wp = 0 To Pages.Count - 1
            Dim pageInfo As WizardPageInfo = Pages(wp)

            If pageInfo.Page Is page Then
                Return pageInfo
            End If
        Next

        Return New WizardPageInfo
    End Function

    ''' <summary>
    ''' Searches only the page's direct children. When nothing matches, returns a new, unattached
    ''' scroll control.
    ''' </summary>
    Private Function GetPageScrollPanel(ByVal page As WizardPage) As DevExpress.XtraEditors.XtraScrollableControl
        For Each pageControl As Control In page.Controls
            If pageControl.Name = "scrollPanel" Then
                Return CType(pageControl, DevExpress.XtraEditors.XtraScrollableControl)
            End If
        Next

        Return New DevExpress.XtraEditors.XtraScrollableControl
    End Function

    ''' <summary>
    ''' The returned handle must be passed to CloseProgressPanel to remove the overlay.
    ''' </summary>
    Private Function ShowProgressPanel() As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle
        Dim handle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = DevExpress.XtraSplashScreen.SplashScreenManager.ShowOverlayForm(Me)
        Return handle
    End Function

    ''' <summary>
    ''' Closes the overlay only while the form is visible and the handle is not Nothing. Otherwise
    ''' the overlay is left as it is.
    ''' </summary>
    Private Sub CloseProgressPanel(ByVal handle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle)
        If Me.Visible Then
            If handle IsNot Nothing Then
                DevExpress.XtraSplashScreen.SplashScreenManager.CloseOverlayForm(handle)
            End If
        End If
    End Sub

#Region "Sub Routines"

    Private Sub ParameterWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

#End Region

#End Region

End Class
End Namespace
