' Keeps an optional auto-width mode for pivot grid controls, switched by a custom property on
' pivot dashboard items. When the mode is on, each column's width comes from its measured cell and
' header text and is handed to the grid through the CustomColumnWidth event. Row fields and the
' two row-header width settings are widened to fit their values. ApplyToPivotControl is the single
' entry point. It detaches any earlier handler and clears cached widths. Then it either rebuilds
' the cache, sizes the row fields and attaches the handler, or restores the row widths saved
' before the first change. The Visualize partial class here declares only empty regions.
#Region "Import"

Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports DevExpress.DashboardCommon
Imports DevExpress.XtraPivotGrid

#End Region ' Import

Partial Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "IVisualizeDesignerPreviewHost"

#Region "Visualize Pivot Auto Width Alternative"

#Region "Visualize Pivot Auto Width Column Autosize"

#End Region ' Visualize Pivot Auto Width Column Autosize

#Region "Visualize Pivot Auto Width Row Field Autosize"

#End Region ' Visualize Pivot Auto Width Row Field Autosize

#End Region ' Visualize Pivot Auto Width Alternative

#End Region ' IVisualizeDesignerPreviewHost

#Region "IVisualizeDesignerProgressHost"

#End Region ' IVisualizeDesignerProgressHost

#Region "IVisualizeDesignerPublicationHost"

#Region "Visualize Designer Publication Request Resolution"

#Region "Visualize Designer Publication Concurrency"

#End Region ' Visualize Designer Publication Concurrency

#End Region ' Visualize Designer Publication Request Resolution

#End Region ' IVisualizeDesignerPublicationHost

#Region "IVisualizeDesignerBridgitHost"

#Region "Visualize Designer BRIDGiT Request Resolution"

#Region "Visualize Designer BRIDGiT Concurrency"

#End Region ' Visualize Designer BRIDGiT Concurrency

#End Region ' Visualize Designer BRIDGiT Request Resolution

#End Region ' IVisualizeDesignerBridgitHost

#Region "IVisualizeDesignerCancellableHost"

#Region "Visualize Designer Apply Concurrency"

#End Region ' Visualize Designer Apply Concurrency

#End Region ' IVisualizeDesignerCancellableHost

End Class

#Region "Visualize Pivot Auto Width Service"

Friend Module VisualizePivotAutoWidthService

#Region "Constants"
    ''' <summary>
    ''' Key under which the setting is stored in a pivot item's CustomProperties; other code can
    ''' read it because it is Friend.
    ''' </summary>
    Friend Const AutoWidthCustomPropertyName As String = "VDM_Pivot_AutoWidth"
    ''' <summary>
    ''' Compared case-insensitively when read, so a stored "true" also counts as enabled.
    ''' </summary>
    Private Const AutoWidthEnabledValue As String = "True"
    ''' <summary>
    ''' Pixel floor for every column width, whether cached from cells or measured from headers.
    ''' </summary>
    Private Const MinimumColumnWidth As Integer = 60
    Private Const MinimumRowFieldWidth As Integer = 80
    ''' <summary>
    ''' Each padding is added to the measured text width of its own kind of text (cells, headers,
    ''' row fields, or the total row header).
    ''' </summary>
    Private Const CellWidthPadding As Integer = 24
    Private Const HeaderWidthPadding As Integer = 32
    Private Const RowFieldWidthPadding As Integer = 44
    Private Const RowTreeWidthPadding As Integer = 18
#End Region ' Constants

#Region "Fields"
    ''' <summary>
    ''' One state per control. The table's weak keys let a disposed grid be collected together with
    ''' its cached widths and saved originals.
    ''' </summary>
    Private ReadOnly PivotStates As New ConditionalWeakTable(Of PivotGridControl, PivotAutoWidthState)
#End Region ' Fields

#Region "Methods"
    ''' <summary>
    ''' Returns the first item whose ComponentName matches exactly (ordinal, case-sensitive).
    ''' Returns Nothing for a missing dashboard, a blank name or no match.
    ''' </summary>
    Friend Function FindDashboardItem(ByVal dashboard As Dashboard, ByVal dashboardItemName As String) As DashboardItem
        If dashboard Is Nothing OrElse String.IsNullOrWhiteSpace(dashboardItemName) Then
            Return Nothing
        End If

        For Each DashboardItemCandidate As DashboardItem In dashboard.Items
            If String.Equals(DashboardItemCandidate.ComponentName, dashboardItemName, StringComparison.Ordinal) Then
                Return DashboardItemCandidate
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' False for non-pivot items and for any stored value other than True ignoring case, including
    ''' Nothing.
    ''' </summary>
    Friend Function IsAutoWidthEnabled(ByVal item As DashboardItem) As Boolean
        Dim pivotItem As PivotDashboardItem = TryCast(item, PivotDashboardItem)
        If pivotItem Is Nothing Then
            Return False
        End If

        Return String.Equals(
            pivotItem.CustomProperties.GetValue(AutoWidthCustomPropertyName),
            AutoWidthEnabledValue,
            StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Non-pivot items are ignored. Disabling removes the property instead of storing False.
    ''' </summary>
    Friend Sub SetAutoWidthEnabled(ByVal item As DashboardItem, ByVal enabled As Boolean)
        Dim pivotItem As PivotDashboardItem = TryCast(item, PivotDashboardItem)
        If pivotItem Is Nothing Then
            Return
        End If

        ' Absence means no persisted Designer action; True is the only persisted enabled state.
        If enabled Then
            pivotItem.CustomProperties.SetValue(AutoWidthCustomPropertyName, AutoWidthEnabledValue, True)
        Else
            pivotItem.CustomProperties.Remove(AutoWidthCustomPropertyName)
        End If
    End Sub

    ''' <summary>
    ''' Reads the item's setting and applies it in one step; a non-pivot item turns the mode off.
    ''' </summary>
    Friend Sub ApplyFromDashboardItem(ByVal pivotControl As PivotGridControl, ByVal item As DashboardItem)
        ApplyToPivotControl(pivotControl, IsAutoWidthEnabled(item))
    End Sub

    Friend Sub ApplyToPivotControl(ByVal pivotControl As PivotGridControl, ByVal enabled As Boolean)
        If pivotControl Is Nothing Then
            Return
        End If

        ' Creates the state on the first call for a control and reuses it afterwards.
        Dim state As PivotAutoWidthState = PivotStates.GetValue(pivotControl, Function(control As PivotGridControl) New PivotAutoWidthState())
        ' Detaching first keeps repeated Apply calls from stacking handlers, which would otherwise
        ' run once per attachment on each width request.
        If state.HandlerAttached Then
            RemoveHandler pivotControl.CustomColumnWidth, AddressOf PivotControl_CustomColumnWidth
            state.HandlerAttached = False
        End If

        state.Enabled = enabled
        ' Cleared on every apply so cached widths always reflect the data present at this call.
        state.Widths.Clear()

        If enabled Then
            ' The cache is filled before the handler is attached, so the first width request
            ' already sees measured cell widths.
            RebuildWidthCache(pivotControl, state)
            ApplyRowFieldWidths(pivotControl, state)
            AddHandler pivotControl.CustomColumnWidth, AddressOf PivotControl_CustomColumnWidth
            state.HandlerAttached = True
        Else
            ' The handler is already detached above, so only the row-side widths need to be put
            ' back.
            RestoreRowFieldWidths(pivotControl, state)
        End If

        ' Forces a repaint so the new or restored widths show at once.
        pivotControl.Invalidate()
    End Sub

    ''' <summary>
    ''' Supplies each column's width on request. It starts from the cached cell width, or from the
    ''' minimum for a column the cache never saw, and keeps the larger of that and the header width.
    ''' The result is written back, so widths only grow until the next Apply. Example: cached 90 and
    ''' header 120 store 120; a later request measuring 100 still returns 120.
    ''' </summary>
    Private Sub PivotControl_CustomColumnWidth(ByVal sender As Object, ByVal e As PivotCustomColumnWidthEventArgs)
        Dim pivotControl As PivotGridControl = TryCast(sender, PivotGridControl)
        If pivotControl Is Nothing Then
            Return
        End If

        Dim state As PivotAutoWidthState = Nothing
        ' Skips controls that have no state or are disabled.
        If Not PivotStates.TryGetValue(pivotControl, state) OrElse Not state.Enabled Then
            Return
        End If

        Dim cachedWidth As Integer = 0
        If Not state.Widths.TryGetValue(e.ColumnIndex, cachedWidth) Then
            cachedWidth = MinimumColumnWidth
        End If

        cachedWidth = Math.Max(cachedWidth, MeasureColumnHeaderWidth(pivotControl, e))
        state.Widths(e.ColumnIndex) = cachedWidth
        e.ColumnWidth = cachedWidth
    End Sub

    ''' <summary>
    ''' Starts at MinimumColumnWidth and keeps the widest padded text among: the raw value, the
    ''' field caption and display text, the data field caption, every column line value and each
    ''' higher-level field value. A negative ColumnLineCount yields zero line iterations.
    ''' </summary>
    Private Function MeasureColumnHeaderWidth(ByVal pivotControl As PivotGridControl, ByVal e As PivotCustomColumnWidthEventArgs) As Integer
        Dim bestWidth As Integer = MinimumColumnWidth
        AddMeasuredWidth(bestWidth, pivotControl, Convert.ToString(e.Value), HeaderWidthPadding)

        If e.Field IsNot Nothing Then
            AddMeasuredWidth(bestWidth, pivotControl, e.Field.GetCaption(), HeaderWidthPadding)
            AddMeasuredWidth(bestWidth, pivotControl, e.Field.GetDisplayText(e.Value), HeaderWidthPadding)
        End If

        If e.DataField IsNot Nothing Then
            AddMeasuredWidth(bestWidth, pivotControl, e.DataField.GetCaption(), HeaderWidthPadding)
        End If

        ' Measure every reported column line so the widest level defines the column.
        For lineIndex As Integer = 0 To Math.Max(0, e.ColumnLineCount) - 1
            AddMeasuredWidth(bestWidth, pivotControl, Convert.ToString(e.GetColumnCellValue(lineIndex)), HeaderWidthPadding)
        Next

        Dim higherLevelFields() As PivotGridField = e.GetHigherLevelFields()
        For Each higherLevelField As PivotGridField In higherLevelFields
            ' Null entries in the higher-level list are skipped, not measured.
            If higherLevelField Is Nothing Then
                Continue For
            End If

            Dim higherLevelValue As Object = e.GetHigherLevelFieldValue(higherLevelField)
            AddMeasuredWidth(bestWidth, pivotControl, Convert.ToString(higherLevelValue), HeaderWidthPadding)
            AddMeasuredWidth(bestWidth, pivotControl, higherLevelField.GetDisplayText(higherLevelValue), HeaderWidthPadding)
        Next

        Return bestWidth
    End Function

    ''' <summary>
    ''' Sizes each visible row field to its widest text and then widens the shared row-header
    ''' settings to hold their sum.
    ''' </summary>
    Private Sub ApplyRowFieldWidths(ByVal pivotControl As PivotGridControl, ByVal state As PivotAutoWidthState)
        ' Missing fields mean no eligible row header level can be measured yet.
        Dim rowFields As List(Of PivotGridField) = pivotControl.GetFieldsByArea(PivotArea.RowArea)
        If rowFields Is Nothing OrElse rowFields.Count = 0 Then
            Return
        End If

        ' Originals are captured only once, so enabling twice without disabling keeps the
        ' pre-auto-width values rather than already-widened ones.
        If Not state.OriginalRowTreeWidth.HasValue Then
            state.OriginalRowTreeWidth = pivotControl.OptionsView.RowTreeWidth
        End If

        If Not state.OriginalDataFieldRowHeaderWidth.HasValue Then
            state.OriginalDataFieldRowHeaderWidth = pivotControl.OptionsDataField.RowHeaderWidth
        End If

        ' Any BestFitRowArea failure is ignored; the explicit measurement below still sets the
        ' widths.
        Try
            pivotControl.BestFitRowArea()
        Catch
        End Try

        Dim totalRowHeaderWidth As Integer = 0

        For Each rowField As PivotGridField In rowFields
            ' Hidden fields are neither saved nor resized, so a restore leaves them as they are.
            If rowField Is Nothing OrElse Not rowField.Visible Then
                Continue For
            End If

            Dim fieldKey As String = GetFieldKey(rowField)
            ' Fields that share a key share one saved width, the one from the first field seen.
            If Not state.OriginalRowFieldWidths.ContainsKey(fieldKey) Then
                state.OriginalRowFieldWidths(fieldKey) = rowField.Width
            End If

            Dim fieldWidth As Integer = MeasureRowFieldWidth(pivotControl, rowField)
            ' MeasureRowFieldWidth never returns less than MinimumRowFieldWidth, so every visible
            ' field adds to the total.
            If fieldWidth > 0 Then
                rowField.Width = fieldWidth
                totalRowHeaderWidth += fieldWidth
            End If
        Next

        If totalRowHeaderWidth > 0 Then
            ' The pivot control and Data Field header have separate width settings and must agree.
            Dim rowHeaderWidth As Integer = totalRowHeaderWidth + RowTreeWidthPadding
            ' Example: fields of 120 and 150 give 270 + 18 = 288. Both settings are only raised,
            ' so a current 300 stays 300.
            pivotControl.OptionsView.RowTreeWidth = Math.Max(pivotControl.OptionsView.RowTreeWidth, rowHeaderWidth)
            pivotControl.OptionsDataField.RowHeaderWidth = Math.Max(pivotControl.OptionsDataField.RowHeaderWidth, rowHeaderWidth)
        End If
    End Sub

    ''' <summary>
    ''' Puts back saved field widths first and then the pivot-wide widths. Clearing the saved values
    ''' afterwards lets the next enable capture fresh originals.
    ''' </summary>
    Private Sub RestoreRowFieldWidths(ByVal pivotControl As PivotGridControl, ByVal state As PivotAutoWidthState)
        If state.OriginalRowFieldWidths.Count > 0 Then
            Dim rowFields As List(Of PivotGridField) = pivotControl.GetFieldsByArea(PivotArea.RowArea)
            If rowFields IsNot Nothing Then
                For Each rowField As PivotGridField In rowFields
                    If rowField Is Nothing Then
                        Continue For
                    End If

                    Dim fieldKey As String = GetFieldKey(rowField)
                    Dim originalWidth As Integer = 0
                    ' Fields added after enabling have no saved width and keep their current one.
                    If state.OriginalRowFieldWidths.TryGetValue(fieldKey, originalWidth) Then
                        rowField.Width = originalWidth
                    End If
                Next
            End If
        End If

        ' Restore the shared pivot-wide row-header widths after field-level width restoration.
        If state.OriginalRowTreeWidth.HasValue Then
            pivotControl.OptionsView.RowTreeWidth = state.OriginalRowTreeWidth.Value
        End If

        If state.OriginalDataFieldRowHeaderWidth.HasValue Then
            pivotControl.OptionsDataField.RowHeaderWidth = state.OriginalDataFieldRowHeaderWidth.Value
        End If

        state.OriginalRowFieldWidths.Clear()
        state.OriginalRowTreeWidth = Nothing
        state.OriginalDataFieldRowHeaderWidth = Nothing
    End Sub

    ''' <summary>
    ''' Starts at MinimumRowFieldWidth and keeps the widest padded text from the field's captions,
    ''' grand total text, visible values and each grid row's value. Each source is wrapped so that
    ''' one failing lookup does not stop the rest.
    ''' </summary>
    Private Function MeasureRowFieldWidth(ByVal pivotControl As PivotGridControl, ByVal field As PivotGridField) As Integer
        Dim bestWidth As Integer = MinimumRowFieldWidth
        AddMeasuredWidth(bestWidth, pivotControl, field.GetCaption(), RowFieldWidthPadding)
        AddMeasuredWidth(bestWidth, pivotControl, field.HeaderDisplayText, RowFieldWidthPadding)
        AddMeasuredWidth(bestWidth, pivotControl, field.GrandTotalText, RowFieldWidthPadding)

        Try
            For Each rowValue As Object In field.GetVisibleValues()
                AddMeasuredWidth(bestWidth, pivotControl, Convert.ToString(rowValue), RowFieldWidthPadding)
                AddMeasuredWidth(bestWidth, pivotControl, field.GetDisplayText(rowValue), RowFieldWidthPadding)
            Next
        Catch
        End Try

        If pivotControl.Cells IsNot Nothing Then
            For rowIndex As Integer = 0 To Math.Max(0, pivotControl.Cells.RowCount) - 1
                Try
                    AddMeasuredWidth(bestWidth, pivotControl, Convert.ToString(pivotControl.GetFieldValue(field, rowIndex)), RowFieldWidthPadding)
                Catch
                End Try

                Try
                    ' Reads the row field's value through the first column's cell of each row; an
                    ' exception here only skips that row.
                    Dim rowCell As PivotCellEventArgs = pivotControl.Cells.GetCellInfo(0, rowIndex)
                    If rowCell IsNot Nothing Then
                        Dim rowValue As Object = rowCell.GetFieldValue(field)
                        AddMeasuredWidth(bestWidth, pivotControl, Convert.ToString(rowValue), RowFieldWidthPadding)
                        AddMeasuredWidth(bestWidth, pivotControl, field.GetDisplayText(rowValue), RowFieldWidthPadding)
                    End If
                Catch
                End Try
            Next
        End If

        Return bestWidth
    End Function

    ''' <summary>
    ''' For each column, stores the widest padded DisplayText across all rows, with
    ''' MinimumColumnWidth as the floor. Example: the widest text measures 70 px, so 70 + 24 = 94 is
    ''' cached. A column with only empty cells caches 60.
    ''' </summary>
    Private Sub RebuildWidthCache(ByVal pivotControl As PivotGridControl, ByVal state As PivotAutoWidthState)
        If pivotControl.Cells Is Nothing Then
            Return
        End If

        Dim columnCount As Integer = Math.Max(0, pivotControl.Cells.ColumnCount)
        Dim rowCount As Integer = Math.Max(0, pivotControl.Cells.RowCount)
        ' With no columns the cache stays empty, and the event handler falls back to the minimum
        ' for every index.
        If columnCount = 0 Then
            Return
        End If

        For columnIndex As Integer = 0 To columnCount - 1
            Dim bestWidth As Integer = MinimumColumnWidth
            For rowIndex As Integer = 0 To rowCount - 1
                Dim cellText As String = Nothing
                Try
                    Dim cellInfo As PivotCellEventArgs = pivotControl.Cells.GetCellInfo(columnIndex, rowIndex)
                    If cellInfo IsNot Nothing Then
                        cellText = cellInfo.DisplayText
                    End If
                Catch
                    cellText = Nothing
                End Try

                If String.IsNullOrEmpty(cellText) Then
                    Continue For
                End If

                ' Padding keeps centered values clear of the vertical column lines.
                AddMeasuredWidth(bestWidth, pivotControl, cellText, CellWidthPadding)
            Next

            state.Widths(columnIndex) = bestWidth
        Next
    End Sub

    ''' <summary>
    ''' Raises the running maximum in place when the padded width of the text, rendered in the
    ''' control's font, exceeds it. Example: 50 px text plus 32 padding gives 82, which beats 60.
    ''' Empty or Nothing text leaves the maximum unchanged.
    ''' </summary>
    Private Sub AddMeasuredWidth(ByRef bestWidth As Integer, ByVal pivotControl As PivotGridControl, ByVal text As String, ByVal padding As Integer)
        If String.IsNullOrEmpty(text) Then
            Return
        End If

        Dim textWidth As Integer = TextRenderer.MeasureText(text, pivotControl.Font).Width + padding
        If textWidth > bestWidth Then
            bestWidth = textWidth
        End If
    End Sub

    Private Function GetFieldKey(ByVal field As PivotGridField) As String
        If field Is Nothing Then
            Return ""
        End If

        ' Names remain stable when captions or binding paths change.
        If Not String.IsNullOrWhiteSpace(field.Name) Then
            Return field.Name
        End If

        If Not String.IsNullOrWhiteSpace(field.FieldName) Then
            Return field.FieldName
        End If

        If Not String.IsNullOrWhiteSpace(field.Caption) Then
            Return field.Caption
        End If

        ' Formats the index with the invariant culture so the key text does not depend on the
        ' current culture.
        Return field.Index.ToString(CultureInfo.InvariantCulture)
    End Function
#End Region ' Methods

#Region "Nested Classes"

    ''' <summary>
    ''' Per-control record: the enabled flag, whether the handler is attached, cached column widths
    ''' keyed by column index, and the widths saved before row fields were changed.
    ''' </summary>
    Private Class PivotAutoWidthState
        Private _Enabled As Boolean
        Private _HandlerAttached As Boolean
        ''' <summary>
        ''' Nothing means no original has been captured yet; a value means one is waiting to be
        ''' restored.
        ''' </summary>
        Private _OriginalRowTreeWidth As Integer?
        Private _OriginalDataFieldRowHeaderWidth As Integer?
        Private ReadOnly _Widths As New Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Keys are compared ordinally, so field keys differing only in case are kept apart.
        ''' </summary>
        Private ReadOnly _OriginalRowFieldWidths As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

#Region "Properties"
        Friend Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property

        Friend Property HandlerAttached As Boolean
            Get
                Return _HandlerAttached
            End Get
            Set(ByVal value As Boolean)
                _HandlerAttached = value
            End Set
        End Property

        Friend Property OriginalRowTreeWidth As Integer?
            Get
                Return _OriginalRowTreeWidth
            End Get
            Set(ByVal value As Integer?)
                _OriginalRowTreeWidth = value
            End Set
        End Property

        Friend Property OriginalDataFieldRowHeaderWidth As Integer?
            Get
                Return _OriginalDataFieldRowHeaderWidth
            End Get
            Set(ByVal value As Integer?)
                _OriginalDataFieldRowHeaderWidth = value
            End Set
        End Property

        Friend ReadOnly Property Widths As Dictionary(Of Integer, Integer)
            Get
                Return _Widths
            End Get
        End Property

        Friend ReadOnly Property OriginalRowFieldWidths As Dictionary(Of String, Integer)
            Get
                Return _OriginalRowFieldWidths
            End Get
        End Property
#End Region ' Properties
    End Class

#End Region ' Nested Classes

End Module

#End Region ' Visualize Pivot Auto Width Service
