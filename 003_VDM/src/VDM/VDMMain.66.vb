' Ribbon handlers on the main form. They change a pivot data field's summary, toggle group
' footers, set and save the data type of computed columns, copy a grid column into the filtered
' table, clear saved grid layouts, and open the automation page and About box. CurrentColumn is
' the shared state: the data type buttons, UpdateExpression and ConvertColumnToDataTable all act
' on the grid column it names, and PivGridData supplies the pivot cell that the summary buttons
' change. A data type button sets the column's display format, then UpdateExpression writes the
' formula file, then ResetView offers to rerun the search. Option Compare Text makes string
' comparisons with = and Select Case case-insensitive.
Option Compare Text
Imports System
Imports DevExpress.Spreadsheet
Imports System.Data
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Card
Imports DevExpress.XtraGrid.Views.Layout
Imports DevExpress.Data.Filtering
Imports System.Drawing
Imports System.Net.Mail
Imports System.ServiceProcess
Imports DevExpress.XtraBars
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Designer
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraSpellChecker
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Drawing
Imports DevExpress.XtraScheduler.Services
Imports DevExpress.XtraScheduler.Native
Imports DevExpress.XtraScheduler.Reporting
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Mime.MediaTypeNames
Imports DevExpress.Office.Utils
Imports TextDataFormat = System.Windows.Forms.TextDataFormat
Imports DevExpress.Charts.Model

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Methods"
#End Region


#Region "Pivot Grid Functions"
    ''' <summary>
    ''' Hit info for a pivot cell. The two summary buttons read its CellInfo to find the data field
    ''' they change.
    ''' </summary>
    Dim PivGridData As PivotGridHitInfo
    ''' <summary>
    ''' Name of the grid column the column-level actions work on. It must not be Nothing, because
    ''' the type buttons call StartsWith on it before anything else.
    ''' </summary>
    Dim CurrentColumn As String

    ''' <summary>
    ''' Switches the data field of the cell in PivGridData to averaging. If PivGridData is Nothing
    ''' or its CellInfo is not that generic cell args type, the Catch absorbs the error and the
    ''' click does nothing.
    ''' </summary>
    Private Sub btnPivotAVG_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)  Handles btnPivotAVG.ItemClick
        Try

            Dim VDMColumnObjects() As PivotGridField
            Dim VDMDataObject As PivotGridField

            ' CellInfo is cast to the generic cell args base type because GetColumnFields and
            ' DataField are exposed there.
            VDMColumnObjects = DirectCast(PivGridData.CellInfo, DevExpress.XtraPivotGrid.PivotCellEventArgsBase(Of DevExpress.XtraPivotGrid.PivotGridField, DevExpress.XtraPivotGrid.Data.PivotGridViewInfoData, DevExpress.XtraPivotGrid.PivotGridCustomTotal)).GetColumnFields()
            VDMDataObject = DirectCast(PivGridData.CellInfo, DevExpress.XtraPivotGrid.PivotCellEventArgsBase(Of DevExpress.XtraPivotGrid.PivotGridField, DevExpress.XtraPivotGrid.Data.PivotGridViewInfoData, DevExpress.XtraPivotGrid.PivotGridCustomTotal)).DataField

            ' The summary type is set on the field object itself, so every cell of that data field
            ' is recalculated, not only the clicked cell.
            VDMDataObject.SummaryType = DevExpress.Data.PivotGrid.PivotSummaryType.Average
        Catch ex As Exception


        End Try
    End Sub

    ''' <summary>
    ''' Same path as the average button, but sets the data field to count, and fails just as
    ''' quietly.
    ''' </summary>
    Private Sub btnPivotCount_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)  Handles btnPivotCount.ItemClick
        Try

            Dim VDMColumnObjects() As PivotGridField
            Dim VDMDataObject As PivotGridField

            VDMColumnObjects = DirectCast(PivGridData.CellInfo, DevExpress.XtraPivotGrid.PivotCellEventArgsBase(Of DevExpress.XtraPivotGrid.PivotGridField, DevExpress.XtraPivotGrid.Data.PivotGridViewInfoData, DevExpress.XtraPivotGrid.PivotGridCustomTotal)).GetColumnFields()
            VDMDataObject = DirectCast(PivGridData.CellInfo, DevExpress.XtraPivotGrid.PivotCellEventArgsBase(Of DevExpress.XtraPivotGrid.PivotGridField, DevExpress.XtraPivotGrid.Data.PivotGridViewInfoData, DevExpress.XtraPivotGrid.PivotGridCustomTotal)).DataField

            VDMDataObject.SummaryType = DevExpress.Data.PivotGrid.PivotSummaryType.Count
        Catch ex As Exception


        End Try
    End Sub
#End Region

#Region "Detail Image Data Type"
    ''' <summary>
    ''' Shows group footers always when checked and hides them when unchecked. Nothing changes while
    ''' the grid has no main view.
    ''' </summary>
    Private Sub chkEnableGroupFooterDetails_CheckedChanged(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs)  Handles chkEnableGroupFooterDetails.CheckedChanged
        If chkEnableGroupFooterDetails.Checked Then
            If Not dvgReportResults.MainView Is Nothing Then
                ' DirectCast needs MainView to be a GridView; any other view type throws here.
                Dim GridView As GridView = DirectCast(dvgReportResults.MainView, GridView)
                GridView.OptionsView.GroupFooterShowMode = GroupFooterShowMode.VisibleAlways
            End If
        Else
            If Not dvgReportResults.MainView Is Nothing Then
                Dim GridView As GridView = DirectCast(dvgReportResults.MainView, GridView)
                GridView.OptionsView.GroupFooterShowMode = GroupFooterShowMode.Hidden
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shows a notice, then a custom yes/no box. A new search runs only when the box's Response
    ''' matches OKText, compared case-insensitively under Option Compare Text.
    ''' </summary>
    Private Sub ResetView()
        Dim Result = XtraMessageBox.Show(My.Resources.ResetViewMsg)
        Dim VDMYesNo As New VDMYesNoMessageBox
        VDMYesNo.LabelControl1.Text = My.Resources.GridInternalChangesMsg
        VDMYesNo.YesNoType = My.Resources.ResetViewMsg
        ' The DialogResult is not used; the choice is read from the box's Response property.
        Dim VDMYesNoResult As DialogResult = VDMYesNo.ShowDialog()
        Select Case VDMYesNo.Response
            Case My.Resources.OKText
                VDMInitiateSearch()
        End Select

    End Sub


    Private Sub btnDecimalType_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)  Handles btnDecimalType.ItemClick
        ' Only computed columns, whose names start with ComputationsText, take a data type.
        ' StartsWith is case-sensitive here, unlike the file's = comparisons.
        If CurrentColumn.StartsWith(My.Resources.ComputationsText) Then
            ' The display format is set before the formula is saved, so the grid shows numbers
            ' even if the user later declines to save.
            VDM.CaldaliaObjects.DvgReportResultsColumnView.Columns(CurrentColumn).DisplayFormat.FormatType = FormatType.Numeric
            UpdateExpression(My.Resources.DecimalText)
            ResetView()

        End If
    End Sub

    ''' <summary>
    ''' Saves the computed column's expression and the chosen data type to a formula file. The
    ''' folder is DefaultFormulasDirectory plus the database of the expression's connection, and the
    ''' folder is created if missing. The file name is CurrentColumn without the ComputationsText
    ''' prefix, plus the formula extension. StreamWriter replaces any file of the same name. The
    ''' file holds the header, the column's UnboundExpression, a delimiter, the data type and a
    ''' closing delimiter.
    ''' </summary>
    Private Sub UpdateExpression(ByVal VDMDataType As String)
        ' CurrentColumn must contain the separator. Part 1, the text between the first and second
        ' separator, is taken as the expression name; with no separator, indexing part 1 throws.
        Dim VDMColumnParts() As String = Split(CurrentColumn, My.Resources.ExpressionSeparatorText, -1, CompareMethod.Text)
        If CaldaliaCurrentView.View.EmbedExpressions Then
            ' With embedded expressions on and the list non-empty, the file is written only for a
            ' matching expression and only after the user agrees. With an empty list, or with
            ' embedding off, the file is written without asking.
            If CaldaliaCurrentView.View.EmbededExpressions.Count > 0 Then
                For VDMCounter As Integer = 0 To CaldaliaCurrentView.View.EmbededExpressions.Count - 1
                    Dim VDMEmbeddedExpression As VDMExpression = CaldaliaCurrentView.View.EmbededExpressions(VDMCounter)
                    ' Under Option Compare Text this match ignores case. If no embedded expression
                    ' matches, nothing is written at all.
                    If VDMColumnParts(1) = VDMEmbeddedExpression.Name Then
                        Dim VDMYesNo As New VDMYesNoMessageBox
                        VDMYesNo.LabelControl1.Text = My.Resources.SaveFormulaDataTypeMsg
                        VDMYesNo.YesNoType = My.Resources.SaveFormulaDataTypeText
                        Dim VDMYesNoResult As DialogResult = VDMYesNo.ShowDialog()
                        ' The embedded expression's DataType changes whatever the user answers.
                        ' Only the file write depends on the answer.
                        VDMEmbeddedExpression.DataType = VDMDataType
                        Select Case VDMYesNo.Response
                            Case My.Resources.OKText
                                If Not Directory.Exists(CaldaliaSettings.DefaultFormulasDirectory & CaldaliaObjects.VDMBindingSource.ReturnDatabase(ReturnExpressionConnection(CaldaliaCurrentView.View, VDMColumnParts(1)))) Then
                                    Directory.CreateDirectory(CaldaliaSettings.DefaultFormulasDirectory & CaldaliaObjects.VDMBindingSource.ReturnDatabase(ReturnExpressionConnection(CaldaliaCurrentView.View, VDMColumnParts(1))))
                                End If
                                Dim VDMFormulaName As String = CurrentColumn.Replace(My.Resources.ComputationsText, "")
                                Dim VDMFormulaWriter As New StreamWriter(CaldaliaSettings.DefaultFormulasDirectory & CaldaliaObjects.VDMBindingSource.ReturnDatabase(ReturnExpressionConnection(CaldaliaCurrentView.View, VDMColumnParts(1))) & My.Resources.FormulaFolderSeparatorText & VDMFormulaName & My.Resources.FormulaFileExtensionText)
                                VDMFormulaWriter.Write(My.Resources.FormulaHeaderText & CaldaliaObjects.DvgReportResultsColumnView.Columns(CurrentColumn).UnboundExpression & My.Resources.FormulaDelimiterText & VDMDataType & My.Resources.FormulaDelimiterText)
                                VDMFormulaWriter.Close()
                        End Select
                        ' Stops at the first matching expression, so a duplicate name later in the
                        ' list is never updated.
                        Exit For
                    End If
                Next
            Else
                ' Empty embedded list: same folder, file name and content as the confirmed branch,
                ' with no prompt.
                If Not Directory.Exists(CaldaliaSettings.DefaultFormulasDirectory & CaldaliaObjects.VDMBindingSource.ReturnDatabase(ReturnExpressionConnection(CaldaliaCurrentView.View, VDMColumnParts(1)))) Then Directory.CreateDirectory(CaldaliaSettings.DefaultFormulasDirectory & CaldaliaObjects.VDMBindingSource.ReturnDatabase(ReturnExpressionConnection(CaldaliaCurrentView.View, VDMColumnParts(1))))
                Dim VDMFormulaName As String = CurrentColumn.Replace(My.Resources.ComputationsText, "")
                Dim VDMFormulaWriter As New StreamWriter(CaldaliaSettings.DefaultFormulasDirectory & CaldaliaObjects.VDMBindingSource.ReturnDatabase(ReturnExpressionConnection(CaldaliaCurrentView.View, VDMColumnParts(1))) & My.Resources.FormulaFolderSeparatorText & VDMFormulaName & My.Resources.FormulaFileExtensionText)
                VDMFormulaWriter.Write(My.Resources.FormulaHeaderText & CaldaliaObjects.DvgReportResultsColumnView.Columns(CurrentColumn).UnboundExpression & My.Resources.FormulaDelimiterText & VDMDataType & My.Resources.FormulaDelimiterText)
                VDMFormulaWriter.Close()
            End If
        Else
            ' Embedding off: the formula is always saved to file, again without a prompt.
            If Not Directory.Exists(CaldaliaSettings.DefaultFormulasDirectory & CaldaliaObjects.VDMBindingSource.ReturnDatabase(ReturnExpressionConnection(CaldaliaCurrentView.View, VDMColumnParts(1)))) Then
                Directory.CreateDirectory(CaldaliaSettings.DefaultFormulasDirectory & CaldaliaObjects.VDMBindingSource.ReturnDatabase(ReturnExpressionConnection(CaldaliaCurrentView.View, VDMColumnParts(1))))
            End If
            Dim VDMFormulaName As String = CurrentColumn.Replace(My.Resources.ComputationsText, "")
            Dim VDMFormulaWriter As New StreamWriter(CaldaliaSettings.DefaultFormulasDirectory & CaldaliaObjects.VDMBindingSource.ReturnDatabase(ReturnExpressionConnection(CaldaliaCurrentView.View, VDMColumnParts(1))) & My.Resources.FormulaFolderSeparatorText & VDMFormulaName & My.Resources.FormulaFileExtensionText)
            VDMFormulaWriter.Write(My.Resources.FormulaHeaderText & CaldaliaObjects.DvgReportResultsColumnView.Columns(CurrentColumn).UnboundExpression & My.Resources.FormulaDelimiterText & VDMDataType & My.Resources.FormulaDelimiterText)
            VDMFormulaWriter.Close()
        End If
    End Sub

    ''' <summary>
    ''' Integer columns get the same numeric display format as decimal ones; only the saved data
    ''' type text differs.
    ''' </summary>
    Private Sub btnIntegerType_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)  Handles btnIntegerType.ItemClick
        If CurrentColumn.StartsWith(My.Resources.ComputationsText) Then
            VDM.CaldaliaObjects.DvgReportResultsColumnView.Columns(CurrentColumn).DisplayFormat.FormatType = FormatType.Numeric
            UpdateExpression(My.Resources.IntegerText)
            ResetView()

        End If
    End Sub

    ''' <summary>
    ''' Same steps as the decimal button, using a DateTime display format and the DateTime type
    ''' text.
    ''' </summary>
    Private Sub btnDateTimeType_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)  Handles btnDateTimeType.ItemClick
        If CurrentColumn.StartsWith(My.Resources.ComputationsText) Then
            VDM.CaldaliaObjects.DvgReportResultsColumnView.Columns(CurrentColumn).DisplayFormat.FormatType = FormatType.DateTime
            UpdateExpression(My.Resources.DateTimeText)
            ResetView()

        End If
    End Sub

    ''' <summary>
    ''' Booleans get no display formatting, and the type text saved is BooleanText.
    ''' </summary>
    Private Sub btnBooleanType_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)  Handles btnBooleanType.ItemClick
        If CurrentColumn.StartsWith(My.Resources.ComputationsText) Then
            VDM.CaldaliaObjects.DvgReportResultsColumnView.Columns(CurrentColumn).DisplayFormat.FormatType = FormatType.None
            UpdateExpression(My.Resources.BooleanText)
            ResetView()

        End If
    End Sub

    ''' <summary>
    ''' Same steps for strings: no display formatting, and StringText is saved as the type.
    ''' </summary>
    Private Sub btnStringType_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)
        If CurrentColumn.StartsWith(My.Resources.ComputationsText) Then
            VDM.CaldaliaObjects.DvgReportResultsColumnView.Columns(CurrentColumn).DisplayFormat.FormatType = FormatType.None
            UpdateExpression(My.Resources.StringText)
            ResetView()

        End If
    End Sub

#End Region
#Region "Data Table Functions"
    ''' <summary>
    ''' For a computation column, copies the grid's computed values into a new column of the
    ''' filtered table and rebinds the grid to that table. GridText and any other value leave
    ''' everything unchanged.
    ''' </summary>
    Private Sub ConvertColumnToDataTable(ByVal VDMColumnDataType As String)
        Select Case VDMColumnDataType


            Case My.Resources.ComputationColumnText
                Dim VDMColumnName As DataColumn
                ' The DataColumn(name) constructor gives a String column, so each copied value is
                ' stored as text. Adding a name the table already has throws.
                VDMColumnName = New DataColumn(CurrentColumn)
                CaldaliaObjects.VDMBindingSource.BindingTableFiltered.Columns.Add(VDMColumnName)

                Dim row As DataRow
                Dim VDMRowCounter As Integer = 0
                For Each row In CaldaliaObjects.VDMBindingSource.BindingTableFiltered.Rows
                    ' The value goes into the last column, which is the one just added. Data source
                    ' row i in the grid is read into table row i, whatever the grid's sorting,
                    ' grouping or filtering.
                    row(CaldaliaObjects.VDMBindingSource.BindingTableFiltered.Columns.Count - 1) = CaldaliaObjects.DvgReportResultsColumnView.GetListSourceRowCellValue(VDMRowCounter, CaldaliaObjects.DvgReportResultsColumnView.Columns(CurrentColumn))
                    VDMRowCounter = VDMRowCounter + 1
                Next


                ' The old columns and filter are removed before the data source is detached.
                If CaldaliaObjects.DvgReportResultsColumnView Is Nothing Then
                Else
                    CaldaliaObjects.DvgReportResultsColumnView.Columns.Clear()
                    CaldaliaObjects.DvgReportResultsColumnView.ActiveFilter.Clear()
                End If

                ' Unbinding and clearing ViewCollection before rebinding makes the grid build a
                ' fresh main view whose columns come from the table, now including the copied
                ' column.
                dvgReportResults.DataSource = Nothing
                dvgReportResults.ViewCollection.Clear()
                CaldaliaObjects.DvgReportResultsColumnView = Nothing

                dvgReportResults.DataSource = CaldaliaObjects.VDMBindingSource.BindingTableFiltered

                ' The shared view reference is pointed at the new main view; until this line it is
                ' Nothing.
                CaldaliaObjects.DvgReportResultsColumnView = dvgReportResults.MainView

            Case My.Resources.GridText
                Exit Sub

        End Select
    End Sub
#End Region
#Region "Data Formats"

#End Region
    ''' <summary>
    ''' Copies the focused cell's value to the clipboard as text. A Nothing or empty value makes
    ''' Clipboard.SetText throw, and the Catch absorbs it, so nothing is copied.
    ''' </summary>
    Private Sub dvgReportResults_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            Dim RowCells As Integer = CaldaliaObjects.DvgReportResultsColumnView.FocusedRowHandle
            Dim ColumnCells As Integer = CaldaliaObjects.DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex
            Clipboard.SetText(CaldaliaObjects.DvgReportResultsColumnView.GetRowCellValue(RowCells, CaldaliaObjects.DvgReportResultsColumnView.Columns(ColumnCells)))
        Catch ex As Exception

        End Try
    End Sub

#Region "Clear Grid"

    ''' <summary>
    ''' Clears the saved layout of whichever grid page is showing and rebuilds that grid's columns
    ''' from its data source. Errors are logged with code 3133 against the current view and
    ''' connection.
    ''' </summary>
    Private Sub btnClearGridMemory_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)  Handles btnClearGridMemory.ItemClick

        Try
            ' The usage counter goes up before any work, so a click that later fails is still
            ' counted.
            CaldaliaRegUsage.GridCleared += 1
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim VDMGridResultsDetails As GridView

                VDMGridResultsDetails = dvgReportResults.MainView
                ' Replacing the layout stream with an empty MemoryStream drops the saved detail
                ' layout of the current view.
                CaldaliaCurrentView.View.DVGDetails = New MemoryStream
                VDMGridResultsDetails.Columns.Clear()
                ' Column customisations are discarded; PopulateColumns recreates one column for
                ' each field of the data source.
                VDMGridResultsDetails.PopulateColumns()
                If CaldaliaCurrentView.IsVoV Then
                    ClearFields(CaldaliaCurrentView.VoV)
                Else
                    ClearFields(CaldaliaCurrentView.View)
                End If

                ' After the fields are cleared, data type images are applied again from the
                ' filtered table so the new columns show their types.
                ApplyDetailDataTypeImages(CaldaliaObjects.VDMBindingSource.BindingTableFiltered)
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim VDMGridResultsSummary As GridView
                VDMGridResultsSummary = dvgSummary.MainView
                CaldaliaCurrentView.View.DVGSummary = New MemoryStream
                VDMGridResultsSummary.Columns.Clear()
                VDMGridResultsSummary.PopulateColumns()
                If CaldaliaCurrentView.IsVoV Then
                    ClearFields(CaldaliaCurrentView.VoV)
                Else
                    ClearFields(CaldaliaCurrentView.View)
                End If

                ApplySummaryDataTypeImages(CaldaliaObjects.VDMBindingSourceSummary)

            End If
            ' The summary-detail grid is repopulated whichever page is shown, even when neither
            ' the details nor the summary page is selected.
            dvgSumDetail.MainView.PopulateColumns()
            ResetButtons()
        Catch ex As Exception
            ' The current view must be non-null here, or building the log entry itself throws
            ' inside the Catch.
            CaldaliaObjects.LogErrorAudit(ErrorLogging, CaldaliaCurrentView.View.ViewName, "Clear Grid Memory " & ex.Message, False, "", "", 3133, CaldaliaObjects.VDMBindingSource.ReturnConnection(CaldaliaObjects.VDMBindingSource.SelectedConnection))
        End Try
    End Sub

#End Region

#Region "Quick Auto Scheduler Setup"
    ''' <summary>
    ''' Moves the navigation bar to the automation item; any error is absorbed.
    ''' </summary>
    Private Sub btnQuickAutoScheduleSetup_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)  Handles btnQuickAutoScheduleSetup.ItemClick
        Try
            NavBarMain.SelectedItem = NavBarItemAutomation
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Click Events"

#End Region

#Region "Splash Setup"
    ''' <summary>
    ''' Show opens the About box modelessly, so the main form stays usable while it is open.
    ''' </summary>
    Private Sub iAbout_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)  Handles iAbout.ItemClick
        AboutBox1.Show()
    End Sub


#End Region

#Region "Help Files"

#End Region
End Class
End Namespace
