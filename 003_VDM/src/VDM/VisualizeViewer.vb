' Shows the current view's saved dashboard layout in a DevExpress DashboardViewer. It binds the
' dashboard to copies of the view's result tables, rebuilds its parameters from the view's
' parameters, and can refresh the data or cycle through items on timers. Load and StartUpdateData
' follow the same path: write the view's Visualize lines to a temporary file, load the dashboard
' XML from it and delete it, attach data sources through VoVInitAndLoad, replace matching
' parameters, then assign the dashboard to the viewer. FirstRefresh is shared state that tells
' VoVInitAndLoad whether to rebind named sources that already exist or to add new ones. Option
' Compare Text makes every = and Select Case string match below case-insensitive, including
' parameter and data source names.
Option Compare Text
Option Explicit On

Imports System.IO
Imports DevExpress.DashboardCommon
Imports DevExpress.DataAccess.ObjectBinding

Namespace VDM
Public Class VisualizeViewer

    ''' <summary>
    ''' Set to True once a saved layout has been loaded, in Load or in StartUpdateData, and never
    ''' set back to False here. VoVInitAndLoad reads it to choose between rebinding existing sources
    ''' by name and adding new ones.
    ''' </summary>
    Private FirstRefresh As Boolean = False
    ''' <summary>
    ''' Index into Dashboard.Items of the next item the slideshow maximizes. It wraps to 0 when it
    ''' reaches Items.Count.
    ''' </summary>
    Private SlideshowCounter As Integer = 0
    ''' <summary>
    ''' Alternates on each slideshow tick: True means this tick maximizes an item, False means this
    ''' tick restores. It starts True, so the first tick maximizes.
    ''' </summary>
    Private SlideshowPreventAutoMaximize As Boolean = True

    ''' <summary>
    ''' The timer is stopped and the viewer detached and disposed inside a Try whose errors are
    ''' ignored, so the navigation step below always runs.
    ''' </summary>
    Private Sub VisualizeViewer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        Try
            TmrVisualizeRefresh.Stop()
            DashboardViewer1.Dashboard = Nothing
            DashboardViewer1.Dispose()
            DashboardViewer1 = Nothing

        Catch ex As Exception

        End Try

        ' When the application is shutting down, ClosePressed is set before the main form is
        ' closed. Otherwise the main navigation returns to the view item.
        If SystemClosing = True Then
            ClosePressed = True
            VDMMain.Close()
        Else
            VDMMain.NavBarMain.SelectedItem = VDMMain.NavBarItemView
        End If

    End Sub

    ''' <summary>
    ''' Builds and shows the dashboard once when the form opens, then starts the refresh and
    ''' slideshow timers. Any exception is reported as error 3318, and whatever the viewer already
    ''' holds stays in place.
    ''' </summary>
    Private Sub VisualizeViewer_Load(sender As Object, e As EventArgs) Handles Me.Load

        Try

            ' Usage counter for this form, incremented once per load.
            VDMUsage.VisualizeViewer += 1

            'Set Icon

            Select Case Application.ProductName
                ' Both product names use the same icon. Any other product name falls back to the
                ' VDMv7 icon.
                Case My.Resources.L_Zaldatro
                    Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                Case My.Resources.L_VDMBI
                    Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                Case Else
                    Me.Icon = My.Resources.VDMv7
            End Select

            ''Get Current View

            Dim CurrentView As ViewInfo = View.ReturnView()

            ''Load Dashboard

            Dim VisualizeDashboard As New Dashboard

            ' Printing and the aggregated and raw data inspection options are enabled only in
            ' Load. StartUpdateData sets only the print option.
            DashboardViewer1.AllowPrintDashboardItems = True
            DashboardViewer1.AllowInspectAggregatedData = True ' allows you to view the Detailed Grid
            DashboardViewer1.AllowInspectRawData = True ' allows you to view the Detailed Grid
            DashboardViewer1.AsyncMode = True

            ' A layout is loaded only when the view has saved Visualize lines. Otherwise the
            ' dashboard starts empty, and FirstRefresh keeps its value, so VoVInitAndLoad adds
            ' fresh data sources.
            If CurrentView.Visualize.Count > 0 Then

                ' LoadFromXml reads from a path, so the saved lines are written one per line to a
                ' file in AppData named after ViewID. The same name is reused on every load.
                Dim sw As New System.IO.StreamWriter(Libraries.AppData & My.Resources.L_BackSlashText & ViewID & My.Resources.L_VDR)

                For i As Integer = 0 To CurrentView.Visualize.Count - 1
                    sw.WriteLine(CurrentView.Visualize(i))
                Next

                sw.Close()

                ' Sets how object data sources in the loaded document are treated by the viewer.
                Me.DashboardViewer1.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadSafely


                ' The load runs through DevExpress trusted deserialization. The Finally deletes
                ' the temporary file even if loading throws, and that exception then reaches the
                ' outer Catch.
                Try
                    DevExpress.Utils.DeserializationSettings.InvokeTrusted(
                    New System.Action(Sub() VisualizeDashboard.LoadFromXml(Libraries.AppData & My.Resources.L_BackSlashText & ViewID & My.Resources.L_VDR)))
                Finally
                    Kill(Libraries.AppData & My.Resources.L_BackSlashText & ViewID & My.Resources.L_VDR)
                End Try

                Me.FirstRefresh = True

            End If

            'Get Data for Dashboard Parameters  

            Select Case Path.GetExtension(SearchTable).ToUpper
                ' The search table's extension is upper-cased before matching. .TXT and .VENMN
                ' take the non-prompt branch. .NET and .LCL take the prompt branch, with VoVOption
                ' choosing the VoV path. Any other extension adds no data sources at all.
                Case L_DotTXT, L_DotVENMN
                    VisualizeDashboard = VoVInitAndLoad(False, False, VisualizeDashboard)
                Case L_Dot_NET, L_DotLCL
                    If CurrentView.VoVOption = My.Resources.L_Yes Then
                        VisualizeDashboard = VoVInitAndLoad(True, True, VisualizeDashboard)
                    Else
                        VisualizeDashboard = VoVInitAndLoad(True, False, VisualizeDashboard)
                    End If
            End Select

            ' Runs backwards so that RemoveAt(i) cannot shift parameters not yet visited. Every
            ' dashboard parameter whose name equals a normalized view parameter name is removed,
            ' so the loop below re-adds it with the current value instead of creating a duplicate.
            For i As Integer = VisualizeDashboard.Parameters.Count - 1 To 0 Step -1
                For j As Integer = 0 To CurrentView.Parameters.Count - 1

                    ' Normalization removes the at-sign, dot and comma resources and turns spaces
                    ' into underscores. It must stay identical to the one in the loop below, or
                    ' the names will no longer match.
                    Dim StripChar As String = CurrentView.Parameters(j).Name.Replace(My.Resources.L_AtSymbol, "")
                    StripChar = StripChar.Replace(My.Resources.L_Space, My.Resources.L_Underscore)
                    StripChar = StripChar.Replace(My.Resources.L_Dot, "")
                    StripChar = StripChar.Replace(My.Resources.L_ComaSign, "")

                    If VisualizeDashboard.Parameters(i).Name = StripChar Then
                        VisualizeDashboard.Parameters.RemoveAt(i)
                        Exit For
                    End If

                Next

            Next


            ' Adds one DashboardParameter per view parameter, with its type chosen from DataType.
            ' A DataType matching no case still adds the parameter, with the Type and Value
            ' defaults of a new DashboardParameter.
            For i As Integer = 0 To CurrentView.Parameters.Count - 1

                Dim currParam As ViewParameter = CurrentView.Parameters(i)

                Dim visualizeParam As New DashboardParameter

                Dim StripChar As String = currParam.Name.Replace(My.Resources.L_AtSymbol, "")
                StripChar = StripChar.Replace(My.Resources.L_Space, My.Resources.L_Underscore)
                StripChar = StripChar.Replace(My.Resources.L_Dot, "")
                StripChar = StripChar.Replace(My.Resources.L_ComaSign, "")

                visualizeParam.Name = StripChar

                Select Case currParam.DataType

                    Case My.Resources.Text

                        visualizeParam.Type = GetType(String)
                        ' Text and Char are handled the same way: double quotes are removed first,
                        ' then StripSpaces is applied with L_StripChar.
                        visualizeParam.Value = currParam.Value.Replace(My.Resources.L_DoubleQuote, "")
                        visualizeParam.Value = visualizeParam.Value.StripSpaces(L_StripChar, "")

                    Case My.Resources.L_Char

                        visualizeParam.Type = GetType(String)
                        visualizeParam.Value = currParam.Value.Replace(My.Resources.L_DoubleQuote, "")
                        visualizeParam.Value = visualizeParam.Value.StripSpaces(L_StripChar, "")

                    Case My.Resources.L_Date

                        visualizeParam.Type = GetType(Date)
                        ' CDate parses using the current culture. If it fails, error 3317 is
                        ' raised and the parameter is still added, without a value.
                        Try
                            Dim localval As Date = CDate(currParam.Value.Replace(My.Resources.L_DoubleQuote, ""))
                            visualizeParam.Value = localval
                        Catch ex As Exception
                            RaiseError(ViewID, View.View.ViewName, L_ErrMsg24 & ex.Message, False, "", L_VDMError, 3317, ConnObject.ReturnConnection(ConnObject.SelectedConnection))
                        End Try

                    Case My.Resources.L_Decimal

                        ' Decimal and Integer values are assigned as the quote-stripped string. No
                        ' conversion happens here.
                        visualizeParam.Type = GetType(Decimal)
                        visualizeParam.Value = currParam.Value.Replace(My.Resources.L_DoubleQuote, "")

                    Case My.Resources.L_Integer

                        visualizeParam.Type = GetType(Integer)
                        visualizeParam.Value = currParam.Value.Replace(My.Resources.L_DoubleQuote, "")

                End Select

                VisualizeDashboard.Parameters.Add(visualizeParam)

            Next

            ' The viewer receives the dashboard only after its data sources and parameters are
            ' complete.
            DashboardViewer1.Dashboard = VisualizeDashboard

            If CurrentView.VisualizeAutoRefresh Then

                If CurrentView.VisualizeInterval > 0 Then

                    ' The interval is in minutes: a VisualizeInterval of 5 gives 5 × 60000 =
                    ' 300000 ms. A zero or negative interval leaves the timer stopped.
                    TmrVisualizeRefresh.Interval = CurrentView.VisualizeInterval * 60000
                    TmrVisualizeRefresh.Start()

                End If

            End If

            If CurrentView.VisualizeSlideShow Then

                If CurrentView.VisualizeSlideShowInterval > 0 Then

                    ' The interval is in seconds: 10 gives 10000 ms. Ticks alternate between
                    ' maximizing and restoring, so each item takes two ticks.
                    TmrVisualizeSlideshow.Interval = CurrentView.VisualizeSlideShowInterval * 1000 'Interval is in milisecions
                    TmrVisualizeSlideshow.Start()

                End If

            End If

        Catch ex As Exception

            RaiseError(ViewID, View.View.ViewName, L_ErrMsg25 & ex.Message, False, "", L_VDMError, 3318, ConnObject.ReturnConnection(ConnObject.SelectedConnection))

        End Try


    End Sub

    ''' <summary>
    ''' Repeats the dashboard build from Load for new search results. It differs in that it loads
    ''' the XML without the trusted-deserialization wrapper, touches no timers or usage counters,
    ''' and has no handler, so exceptions reach the caller.
    ''' </summary>
    Public Sub StartUpdateData() 'Callback from main search. It allows you to select the next dashboard

        'Get Current View

        Dim CurrentView As ViewInfo = View.ReturnView()

        ''Load Dashboard

        Dim VisualizeDashboard As New Dashboard

        DashboardViewer1.AllowPrintDashboardItems = True

        If CurrentView.Visualize.Count > 0 Then


            ' StreamWriter with a bare path overwrites any file already at that location.
            Dim sw As New System.IO.StreamWriter(Libraries.AppData & My.Resources.L_BackSlashText & ViewID & My.Resources.L_VDR)

            For i As Integer = 0 To CurrentView.Visualize.Count - 1
                sw.WriteLine(CurrentView.Visualize(i))
            Next

            sw.Close()


            Me.DashboardViewer1.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadSafely

            ' A file left by an earlier failed load would already have been overwritten above.
            VisualizeDashboard.LoadFromXml(Libraries.AppData & My.Resources.L_BackSlashText & ViewID & My.Resources.L_VDR)

            Kill(Libraries.AppData & My.Resources.L_BackSlashText & ViewID & My.Resources.L_VDR)

            ' After this, VoVInitAndLoad rebinds named sources rather than adding duplicates.
            Me.FirstRefresh = True

        End If

        'Get Data for Dashboard Parameters  

        Select Case Path.GetExtension(SearchTable).ToUpper
            ' Extension routing is the same as in Load.
            Case L_DotTXT, L_DotVENMN
                VisualizeDashboard = VoVInitAndLoad(False, False, VisualizeDashboard)
            Case L_Dot_NET, L_DotLCL
                If CurrentView.VoVOption = My.Resources.L_Yes Then
                    VisualizeDashboard = VoVInitAndLoad(True, True, VisualizeDashboard)
                Else
                    VisualizeDashboard = VoVInitAndLoad(True, False, VisualizeDashboard)
                End If
        End Select


        ' Backward removal loop with the same normalization as in Load.
        For i As Integer = VisualizeDashboard.Parameters.Count - 1 To 0 Step -1
            For j As Integer = 0 To CurrentView.Parameters.Count - 1
                Dim StripChar As String = CurrentView.Parameters(j).Name.Replace(My.Resources.L_AtSymbol, "")
                StripChar = StripChar.Replace(My.Resources.L_Space, My.Resources.L_Underscore)
                StripChar = StripChar.Replace(My.Resources.L_Dot, "")
                StripChar = StripChar.Replace(My.Resources.L_ComaSign, "")
                If VisualizeDashboard.Parameters(i).Name = StripChar Then
                    VisualizeDashboard.Parameters.RemoveAt(i)
                    Exit For
                End If
            Next
        Next


        ' Builds parameters in the same way as in Load.
        For i As Integer = 0 To CurrentView.Parameters.Count - 1

            Dim currParam As ViewParameter = CurrentView.Parameters(i)

            Dim visualizeParam As New DashboardParameter

            ' The name is normalized as in Load, so a name such as "@Start Date" becomes
            ' "Start_Date" in this method too.
            Dim StripChar As String = currParam.Name.Replace(My.Resources.L_AtSymbol, "")
            StripChar = StripChar.Replace(My.Resources.L_Space, My.Resources.L_Underscore)
            StripChar = StripChar.Replace(My.Resources.L_Dot, "")
            StripChar = StripChar.Replace(My.Resources.L_ComaSign, "")
            visualizeParam.Name = StripChar

            Select Case currParam.DataType

                Case My.Resources.Text

                    visualizeParam.Type = GetType(String)
                    visualizeParam.Value = currParam.Value.Replace(My.Resources.L_DoubleQuote, "")
                    visualizeParam.Value = visualizeParam.Value.StripSpaces(L_StripChar, "")

                Case My.Resources.L_Char

                    visualizeParam.Type = GetType(String)
                    visualizeParam.Value = currParam.Value.Replace(My.Resources.L_DoubleQuote, "")
                    visualizeParam.Value = visualizeParam.Value.StripSpaces(L_StripChar, "")

                Case My.Resources.L_Date

                    visualizeParam.Type = GetType(Date)
                    Try
                        Dim localval As Date = CDate(currParam.Value.Replace(My.Resources.L_DoubleQuote, ""))
                        visualizeParam.Value = localval
                    Catch ex As Exception
                        ' A failed date parse is reported with the same code, 3317, as in Load.
                        RaiseError(ViewID, View.View.ViewName, L_ErrMsg24 & ex.Message, False, "", L_VDMError, 3317, ConnObject.ReturnConnection(ConnObject.SelectedConnection))
                    End Try

                Case My.Resources.L_Decimal

                    visualizeParam.Type = GetType(Decimal)
                    visualizeParam.Value = currParam.Value.Replace(My.Resources.L_DoubleQuote, "")

                Case My.Resources.L_Integer

                    visualizeParam.Type = GetType(Integer)
                    visualizeParam.Value = currParam.Value.Replace(My.Resources.L_DoubleQuote, "")

            End Select

            VisualizeDashboard.Parameters.Add(visualizeParam)


        Next

        ' Replaces the viewer's dashboard with the newly built instance.
        DashboardViewer1.Dashboard = VisualizeDashboard

    End Sub

    ''' <summary>
    ''' Attaches data to the Dashboard passed in and returns that same instance. There are three
    ''' modes: MultiQuery, single query with a prompt (with or without VoV), and single query
    ''' without a prompt. Each DataTable is copied before binding, so the dashboard never holds the
    ''' shared tables themselves.
    ''' </summary>
    Private Function VoVInitAndLoad(Prompt As Boolean, VoV As Boolean, VisualizeDashboard As Dashboard) As Dashboard

        If View.MultiQuery Then

            ' Each table in MultiQueryDS is copied and wrapped in an object data source named
            ' after the table.
            Dim dtlist As New List(Of DashboardObjectDataSource)

            For i As Integer = 0 To View.MultiQueryDS.Tables.Count - 1

                Dim dso As New DashboardObjectDataSource
                dso.DataSource = View.MultiQueryDS.Tables(i).Copy
                dso.Name = View.MultiQueryDS.Tables(i).TableName

                dtlist.Add(dso)

            Next

            ' A source whose name matches an existing one only swaps the DataSource of that
            ' existing source. Unmatched sources are appended. The CType throws
            ' InvalidCastException if the layout holds a data source that is not an object data
            ' source.
            If VisualizeDashboard.DataSources.Count > 0 Then

                For i As Integer = 0 To dtlist.Count - 1

                    Dim FoundDataSource As Boolean = False

                    For j As Integer = 0 To VisualizeDashboard.DataSources.Count - 1

                        Dim currDso As DashboardObjectDataSource = CType(VisualizeDashboard.DataSources(j), DashboardObjectDataSource)

                        If currDso.Name = dtlist(i).Name Then
                            currDso.DataSource = dtlist(i).DataSource
                            FoundDataSource = True
                            Exit For
                        End If

                    Next

                    If FoundDataSource = False Then
                        VisualizeDashboard.DataSources.Add(dtlist(i))
                    End If

                Next

            Else 'No data sources in Visualize - Follow old code

                ' With no saved sources, every table is added as a new source.
                For i As Integer = 0 To dtlist.Count - 1
                    VisualizeDashboard.DataSources.Add(dtlist(i))
                Next

            End If

        Else 'Single Query - No vov

            If Prompt = True Then
                ' Two sources: Display over the filtered binding table and Sort over
                ' ReturnedTable. The Display table is named L_DisplayTable while the source is
                ' named L_Display, and DataLoading accepts either name.
                If VoV = False Then
                    ' new datasources with old names for prompt quey
                    Dim dust1 As DataTable = ConnObject.BindingTableFiltered.Copy
                    dust1.TableName = L_DisplayTable
                    Dim dust2 As DataTable = ReturnedTable.Copy
                    dust2.TableName = L_Sort

                    Dim DatasetDisplayRegular As New DashboardObjectDataSource
                    DatasetDisplayRegular.DataSource = dust1
                    DatasetDisplayRegular.Name = L_Display

                    Dim DatasetSortRegular As New DashboardObjectDataSource
                    DatasetSortRegular.DataSource = dust2
                    DatasetSortRegular.Name = L_Sort

                    ' After a layout load, only sources already named Display or Sort are rebound.
                    ' Missing ones are not added. Without a layout, both sources are appended.
                    If FirstRefresh = True Then

                        ' update datasources with old names for prompt query
                        For i As Integer = 0 To VisualizeDashboard.DataSources.Count - 1

                            Dim currDso As DashboardObjectDataSource = CType(VisualizeDashboard.DataSources(i), DashboardObjectDataSource)

                            If CType(VisualizeDashboard.DataSources(i), Native.IDashboardComponent).Name = DatasetDisplayRegular.Name Then
                                currDso.DataSource = DatasetDisplayRegular.DataSource
                            End If

                            If CType(VisualizeDashboard.DataSources(i), Native.IDashboardComponent).Name = DatasetSortRegular.Name Then
                                currDso.DataSource = DatasetSortRegular.DataSource
                            End If

                        Next

                    Else

                        VisualizeDashboard.DataSources.Add(DatasetDisplayRegular)
                        VisualizeDashboard.DataSources.Add(DatasetSortRegular)

                    End If
                Else

                    ' Tables from ReturnedTablesDS are bound only to existing sources with the
                    ' same name. This branch adds no new sources, so a dashboard without matching
                    ' names gets no data from it.
                    Dim VoVDataSources As New List(Of DashboardObjectDataSource)

                    For i As Integer = 0 To ReturnedTablesDS.Tables.Count - 1

                        Dim dso As New DashboardObjectDataSource
                        dso.DataSource = ReturnedTablesDS.Tables(i).Copy
                        dso.Name = ReturnedTablesDS.Tables(i).TableName

                        VoVDataSources.Add(dso)

                    Next

                    For i As Integer = 0 To VisualizeDashboard.DataSources.Count - 1
                        For j As Integer = 0 To VoVDataSources.Count - 1
                            Dim currDso As DashboardObjectDataSource = CType(VisualizeDashboard.DataSources(i), DashboardObjectDataSource)
                            If currDso.Name = VoVDataSources(j).Name Then
                                currDso.DataSource = CType(VoVDataSources(j), DashboardObjectDataSource).DataSource
                                Exit For
                            End If
                        Next
                    Next

                End If

            Else

                ' Without a prompt, four sources are built: Display, Sort and their transposed
                ' forms.
                Dim dust1 As DataTable = ConnObject.BindingTableFiltered.Copy
                dust1.TableName = L_DisplayTable
                Dim dust2 As DataTable = ReturnedTable.Copy
                dust2.TableName = L_Sort

                ' Missing transposed tables are replaced with empty DataTables in ConnObject
                ' itself. This lets Copy succeed and all four sources always exist.
                If ConnObject.BindingTableFilteredTransposed Is Nothing Then ConnObject.BindingTableFilteredTransposed = New DataTable
                If ConnObject.BindingTableSummaryTransposed Is Nothing Then ConnObject.BindingTableSummaryTransposed = New DataTable

                Dim DisplayTransposed As DataTable = ConnObject.BindingTableFilteredTransposed.Copy
                DisplayTransposed.TableName = L_DisplayTransposed
                Dim SortTransposed As DataTable = ConnObject.BindingTableSummaryTransposed.Copy
                SortTransposed.TableName = L_SortTransposed

                Dim DatasetDisplayRegular As New DashboardObjectDataSource
                DatasetDisplayRegular.DataSource = dust1
                DatasetDisplayRegular.Name = L_Display
                Dim DatasetSortRegular As New DashboardObjectDataSource
                DatasetSortRegular.DataSource = dust2
                DatasetSortRegular.Name = L_Sort
                Dim DatasetDisplayTransposed As New DashboardObjectDataSource
                DatasetDisplayTransposed.DataSource = DisplayTransposed
                DatasetDisplayTransposed.Name = L_DisplayTransposed
                Dim DatasetSortTransposed As New DashboardObjectDataSource
                DatasetSortTransposed.DataSource = SortTransposed
                DatasetSortTransposed.Name = L_SortTransposed

                ' The same rule as the prompt branch: rebind by name after a layout load,
                ' otherwise append all four sources.
                If FirstRefresh = True Then

                    ' update datasources with old names for prompt quey
                    For i As Integer = 0 To VisualizeDashboard.DataSources.Count - 1

                        Dim currDso As DashboardObjectDataSource = CType(VisualizeDashboard.DataSources(i), DashboardObjectDataSource)

                        If CType(VisualizeDashboard.DataSources(i), Native.IDashboardComponent).Name = DatasetDisplayRegular.Name Then
                            currDso.DataSource = DatasetDisplayRegular.DataSource
                        End If

                        If CType(VisualizeDashboard.DataSources(i), Native.IDashboardComponent).Name = DatasetSortRegular.Name Then
                            currDso.DataSource = DatasetSortRegular.DataSource
                        End If

                        If CType(VisualizeDashboard.DataSources(i), Native.IDashboardComponent).Name = DatasetDisplayTransposed.Name Then
                            currDso.DataSource = DatasetDisplayTransposed.DataSource
                        End If

                        If CType(VisualizeDashboard.DataSources(i), Native.IDashboardComponent).Name = DatasetSortTransposed.Name Then
                            currDso.DataSource = DatasetSortTransposed.DataSource
                        End If

                    Next

                Else

                    VisualizeDashboard.DataSources.Add(DatasetDisplayRegular)
                    VisualizeDashboard.DataSources.Add(DatasetSortRegular)
                    VisualizeDashboard.DataSources.Add(DatasetDisplayTransposed)
                    VisualizeDashboard.DataSources.Add(DatasetSortTransposed)

                End If

            End If

        End If

        ' The same instance that was passed in.
        Return VisualizeDashboard

    End Function

    ''' <summary>
    ''' Starts a new search in the main form only when no search is running and the main form is not
    ''' loading. Otherwise it logs 12002 and waits for the next tick. Exceptions are logged as
    ''' 12003, and the timer keeps running.
    ''' </summary>
    Private Sub TmrVisualize_Tick(sender As Object, e As EventArgs) Handles TmrVisualizeRefresh.Tick

        Try
            If ConnObject.SearchInProgress = False AndAlso ConnObject.MainLoading = False Then
                RaiseError(ViewID, View.View.ViewName, L_ErrMsg36, False, "", L_GeneralLog, 12001, ConnObject.ReturnConnection(ConnObject.SelectedConnection))
                VDMUsage.ViewsSearched += 1
                initSearch = True
                VDMMain.VDMInitiateSearch()
                ' The previous run time is recorded after VDMInitiateSearch returns, formatted
                ' with L_DateFormat.
                LblPreviousRunTime.Caption = DateTime.Now.ToString(L_DateFormat)
            Else
                RaiseError(ViewID, View.View.ViewName, L_ErrMsg37, False, "", L_GeneralLog, 12002, ConnObject.ReturnConnection(ConnObject.SelectedConnection))
                Exit Sub
            End If
        Catch ex As Exception
            RaiseError(ViewID, View.View.ViewName, L_ErrMsg38 & ex.Message, False, "", L_VDMError, 12003, ConnObject.ReturnConnection(ConnObject.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Each tick either maximizes the next item or restores. Exceptions are ignored, so the
    ''' slideshow keeps ticking. Example with items Grid, Tab, Chart: the first tick maximizes Grid
    ''' and sets the counter to 1. The next tick restores. The third sees Tab at 1, maximizes Chart
    ''' at 2 and sets the counter to 3. On the following maximize tick the counter equals the count
    ''' of 3 and wraps to 0.
    ''' </summary>
    Private Sub TmrSlideshow_Tick(sender As Object, e As EventArgs) Handles TmrVisualizeSlideshow.Tick

        Try

            Dim CurrentView As ViewInfo = View.ReturnView()

            If SlideshowPreventAutoMaximize = True Then

                SlideshowPreventAutoMaximize = False

                ' The wrap check runs only on maximize ticks, before indexing.
                If SlideshowCounter = DashboardViewer1.Dashboard.Items.Count Then
                    SlideshowCounter = 0
                End If

                ' A tab container is not maximized itself. The item after it is maximized instead,
                ' and both indices are used up.
                If TypeOf (DashboardViewer1.Dashboard.Items(SlideshowCounter)) Is TabContainerDashboardItem Then

                    SlideshowCounter += 1

                    DashboardViewer1.MaximizeDashboardItem(DashboardViewer1.Dashboard.Items(SlideshowCounter).ComponentName)
                    SlideshowCounter += 1
                Else

                    DashboardViewer1.MaximizeDashboardItem(DashboardViewer1.Dashboard.Items(SlideshowCounter).ComponentName)
                    SlideshowCounter += 1
                End If

            Else
                ' Restoring depends on RestoreBetweenSlides, but the flag flips either way, so the
                ' next tick always maximizes.
                If CurrentView.RestoreBetweenSlides = True Then
                    DashboardViewer1.RestoreDashboardItem()
                End If
                SlideshowPreventAutoMaximize = True
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Supplies a fresh copy of the matching table whenever the viewer asks for data by source
    ''' name. Both display names map to the filtered binding table and the sort name maps to
    ''' ReturnedTable. Any other name is looked up in ReturnedTablesDS, where the loop does not
    ''' exit, so the last match wins. With no match, e.Data is left unset.
    ''' </summary>
    Private Sub DashboardViewer1_DataLoading(sender As Object, e As DataLoadingEventArgs) Handles DashboardViewer1.DataLoading

        If e.DataSourceName = L_DisplayTable Or e.DataSourceName = L_Display Then
            e.Data = ConnObject.BindingTableFiltered.Copy
        ElseIf e.DataSourceName = L_Sort Then
            e.Data = ReturnedTable.Copy
        Else

            For i As Integer = 0 To ReturnedTablesDS.Tables.Count - 1
                If ReturnedTablesDS.Tables(i).TableName = e.DataSourceName Then
                    e.Data = ReturnedTablesDS.Tables(i).Copy
                End If
            Next

        End If

    End Sub

End Class
End Namespace
