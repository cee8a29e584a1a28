' Ribbon button handlers that restyle one column or pivot field of the report form: three apply
' numeric formats and four apply date/time formats. Each handler first checks which page
' NavigationFrameMain is showing. On the details or summary page it looks up the column named by
' pvstrColReverse in that page's grid. On the pivot page it takes the data field of the cell held
' in pobjPivotgridHitInfo, so both shared fields must be filled before a button is clicked. Grid
' branches also pass a matching pair of constants to pSummaryColumnAppearance; pivot branches do
' not, and any exception ends the click silently.
Imports System
Imports System.Windows.Forms
Imports DevExpress.Utils
Imports DevExpress.XtraScheduler.Drawing
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraGrid
Imports DevExpress.Services
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.ExpressApp
Imports DevExpress.ExpressApp.DC
Imports DevExpress.Skins
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPivotGrid.Data
Imports System.Net.Mail
Imports Newtonsoft.Json.Linq
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.Utils.Design
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing
Imports DevExpress.Office.Model
Imports DevExpress.Office.Utils
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UI
Imports System.Data.OleDb
Imports DevExpress.LookAndFeel.Helpers
Imports DevExpress.DashboardCommon
Imports System.Dynamic
Imports NAudio.Utils
Imports DevExpress.DataProcessing
Imports System.Data.SqlClient
Imports DevExpress.XtraPrinting.Native

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Hit information for the pivot cell whose data field the pivot branches format. It is read as
    ''' CellInfo.DataField, so it must describe a data cell. If it or its CellInfo is Nothing, the
    ''' access throws and the handler's empty Catch ends the click with the field unchanged.
    ''' </summary>
    Private pobjPivotgridHitInfo As PivotGridHitInfo
    ''' <summary>
    ''' Field name of the grid column that every grid branch formats. The same name is looked up in
    ''' both dvgReportResults and dvgSummary. A name that exists only in one view works only while
    ''' that view's page is selected. If the lookup yields Nothing on the other page, the first
    ''' property access throws and the click is dropped.
    ''' </summary>
    Private pvstrColReverse As String

#Region " - FORMAT AS SUMMARY FIELD TYPE - "
    ''' <summary>
    ''' Applies the currency format. The target's type becomes Numeric with gcCurrency as the
    ''' pattern, and cells are right-aligned. The same three settings are applied to whichever
    ''' target the selected page picks.
    ''' </summary>
    Private Sub BtnP1_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnP1.ItemClick
        ' The Catch below is empty. A view that is not a GridView, an unknown column name, a
        ' missing pivot cell, or a failure inside pSummaryColumnAppearance all end the handler
        ' without any message. Any setting made before the failure stays in place.
        Try
            'FORMAT AS CURRENCY
            If (Me.NavigationFrameMain.SelectedPage Is Me.NavPageDetails) Then
                'GRID
                Dim vobjView As GridView = Me.dvgReportResults.MainView
                ' MainView is declared as a base view, so the Dim above narrows it to GridView.
                ' That cast throws if the grid shows another kind of view. FormatType Numeric
                ' makes the display format apply gcCurrency as a numeric pattern rather than a
                ' date or plain text one.
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.Numeric
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcCurrency
                ' Far alignment means right alignment in a left-to-right layout. It keeps amounts
                ' of different lengths flush on the right edge of the column.
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far

                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragistic, gcCurrency)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPageSummary) Then
                'GRID
                Dim vobjView As GridView = Me.dvgSummary.MainView
                ' The same three settings as the details branch, applied to dvgSummary's main
                ' view. The summary appearance gets the same gcInfragistic and gcCurrency pair.
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.Numeric
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcCurrency
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragistic, gcCurrency)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPagePivot) Then
                'PIVOT
                Dim voBjPivotField As PivotGridField = pobjPivotgridHitInfo.CellInfo.DataField
                ' The pivot branch changes the data field itself, not a single cell. Every cell of
                ' that field in the pivot takes the new format, not just the one that was hit.
                ' Unlike the grid branches, this branch makes no pSummaryColumnAppearance call.
                voBjPivotField.CellFormat.FormatType = FormatType.Numeric
                voBjPivotField.CellFormat.FormatString = gcCurrency
                voBjPivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Works like BtnP1, but puts gcNumeric wherever BtnP1 uses gcCurrency. That covers the grid
    ''' column pattern, the pivot field pattern and the second argument to pSummaryColumnAppearance.
    ''' </summary>
    Private Sub BtnP2_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnP2.ItemClick
        Try
            ' Page checks compare by reference against the three navigation pages. When any other
            ' page is selected, no branch matches and the click changes nothing.
            If (Me.NavigationFrameMain.SelectedPage Is Me.NavPageDetails) Then
                'GRID
                Dim vobjView As GridView = Me.dvgReportResults.MainView
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.Numeric
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcNumeric
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragistic, gcNumeric)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPageSummary) Then
                'GRID
                Dim vobjView As GridView = Me.dvgSummary.MainView
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.Numeric
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcNumeric
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragistic, gcNumeric)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPagePivot) Then
                'PIVOT
                Dim voBjPivotField As PivotGridField = pobjPivotgridHitInfo.CellInfo.DataField
                voBjPivotField.CellFormat.FormatType = FormatType.Numeric
                voBjPivotField.CellFormat.FormatString = gcNumeric
                voBjPivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Works like BtnP1 with gcPercentage in every place where a pattern is passed. The type stays
    ''' Numeric and alignment stays Far, as for the other numeric buttons.
    ''' </summary>
    Private Sub BtnP3_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnP3.ItemClick
        Try
            'FORMAT AS PERCENTAGE
            If (Me.NavigationFrameMain.SelectedPage Is Me.NavPageDetails) Then
                'GRID
                Dim vobjView As GridView = Me.dvgReportResults.MainView
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.Numeric
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcPercentage
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragistic, gcPercentage)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPageSummary) Then
                'GRID
                Dim vobjView As GridView = Me.dvgSummary.MainView
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.Numeric
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcPercentage
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragistic, gcPercentage)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPagePivot) Then
                'PIVOT
                Dim voBjPivotField As PivotGridField = pobjPivotgridHitInfo.CellInfo.DataField
                ' As in the other numeric buttons, the pivot field's CellFormat receives the type
                ' and pattern. Appearance.Cell sets the alignment for all cells of that field.
                voBjPivotField.CellFormat.FormatType = FormatType.Numeric
                voBjPivotField.CellFormat.FormatString = gcPercentage
                voBjPivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If

        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " - FORMAT AS DATE FIELD TYPE - "
    ''' <summary>
    ''' The date buttons switch FormatType to DateTime, so the pattern is applied as a date/time
    ''' pattern. A column holding non-date values is displayed without that formatting. The summary
    ''' call takes a separate pair, gcInfragisticDate with gcInfragisticDateFormatsDefault, instead
    ''' of reusing the grid's constant.
    ''' </summary>
    Private Sub BtnDate1_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate1.ItemClick
        Try
            If (Me.NavigationFrameMain.SelectedPage Is Me.NavPageDetails) Then
                'GRID
                Dim vobjView As GridView = Me.dvgReportResults.MainView
                ' Like the numeric buttons, the details branch looks up pvstrColReverse three
                ' times in the same view. Each lookup reaches the same column object.
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.DateTime
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcDateTimeFormatsDefault
                ' Dates are right-aligned as well, matching the alignment the numeric buttons
                ' give.
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragisticDate, gcInfragisticDateFormatsDefault)
            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPageSummary) Then
                'GRID
                Dim vobjView As GridView = Me.dvgSummary.MainView
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.DateTime
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcDateTimeFormatsDefault
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragisticDate, gcInfragisticDateFormatsDefault)
            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPagePivot) Then
                'PIVOT
                Dim voBjPivotField As PivotGridField = pobjPivotgridHitInfo.CellInfo.DataField
                voBjPivotField.CellFormat.FormatType = FormatType.DateTime
                voBjPivotField.CellFormat.FormatString = gcDateTimeFormatsDefault
                voBjPivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as BtnDate1. The grid column or pivot field gets gcDateTimeFormats24HRsDefault.
    ''' The summary call gets gcInfragisticDate with gcInfragisticDateTimeFormats24HRsDefault.
    ''' </summary>
    Private Sub BtnDate2_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate2.ItemClick
        Try
            If (Me.NavigationFrameMain.SelectedPage Is Me.NavPageDetails) Then
                'GRID
                Dim vobjView As GridView = Me.dvgReportResults.MainView
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.DateTime
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcDateTimeFormats24HRsDefault
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragisticDate, gcInfragisticDateTimeFormats24HRsDefault)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPageSummary) Then
                'GRID
                Dim vobjView As GridView = Me.dvgSummary.MainView
                ' The summary page branch writes the same DateTime type and pattern into
                ' dvgSummary's column, found by the shared name.
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.DateTime
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcDateTimeFormats24HRsDefault
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragisticDate, gcInfragisticDateTimeFormats24HRsDefault)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPagePivot) Then
                'PIVOT
                Dim voBjPivotField As PivotGridField = pobjPivotgridHitInfo.CellInfo.DataField
                ' The pivot field receives the same type, pattern and alignment. The summary
                ' appearance is left untouched because this branch does not call
                ' pSummaryColumnAppearance.
                voBjPivotField.CellFormat.FormatType = FormatType.DateTime
                voBjPivotField.CellFormat.FormatString = gcDateTimeFormats24HRsDefault
                voBjPivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as BtnDate1. The grid column or pivot field gets gcDateTimeFormats12HRsDefault.
    ''' The summary call gets gcInfragisticDate with gcInfragisticDateTimeFormats12HRsDefault.
    ''' </summary>
    Private Sub BtnDate3_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate3.ItemClick
        Try
            If (Me.NavigationFrameMain.SelectedPage Is Me.NavPageDetails) Then
                'GRID
                Dim vobjView As GridView = Me.dvgReportResults.MainView
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.DateTime
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcDateTimeFormats12HRsDefault
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragisticDate, gcInfragisticDateTimeFormats12HRsDefault)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPageSummary) Then
                'GRID
                Dim vobjView As GridView = Me.dvgSummary.MainView
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.DateTime
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcDateTimeFormats12HRsDefault
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragisticDate, gcInfragisticDateTimeFormats12HRsDefault)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPagePivot) Then
                'PIVOT
                Dim voBjPivotField As PivotGridField = pobjPivotgridHitInfo.CellInfo.DataField
                ' As in the other date buttons, only the data field under the stored hit cell is
                ' reformatted. Other data fields in the pivot keep their current formats.
                voBjPivotField.CellFormat.FormatType = FormatType.DateTime
                voBjPivotField.CellFormat.FormatString = gcDateTimeFormats12HRsDefault
                voBjPivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as BtnDate1. The grid column or pivot field gets gcDateTimeFormats12HRsAllUnknown.
    ''' The summary call gets gcInfragisticDate with gcInfragisticDateTimeFormats12HRsAllUnknown.
    ''' </summary>
    Private Sub BtnDate4_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate4.ItemClick
        Try
            If (Me.NavigationFrameMain.SelectedPage Is Me.NavPageDetails) Then
                'GRID
                Dim vobjView As GridView = Me.dvgReportResults.MainView
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.DateTime
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcDateTimeFormats12HRsAllUnknown
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragisticDate, gcInfragisticDateTimeFormats12HRsAllUnknown)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPageSummary) Then
                'GRID
                Dim vobjView As GridView = Me.dvgSummary.MainView
                ' For example, suppose the summary page is showing and pvstrColReverse names a
                ' column of dvgSummary. The column's type becomes DateTime, its pattern becomes
                ' gcDateTimeFormats12HRsAllUnknown, its cells are right-aligned, and then the
                ' summary appearance is updated.
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatType = FormatType.DateTime
                vobjView.Columns(pvstrColReverse).DisplayFormat.FormatString = gcDateTimeFormats12HRsAllUnknown
                vobjView.Columns(pvstrColReverse).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                'HORIZONTAL TOTAL
                pSummaryColumnAppearance(gcInfragisticDate, gcInfragisticDateTimeFormats12HRsAllUnknown)

            ElseIf (Me.NavigationFrameMain.SelectedPage Is Me.NavPagePivot) Then
                'PIVOT
                Dim voBjPivotField As PivotGridField = pobjPivotgridHitInfo.CellInfo.DataField
                ' Each click overwrites any earlier format on this field. Pressing a numeric
                ' button afterwards switches the field back to Numeric with that button's pattern.
                voBjPivotField.CellFormat.FormatType = FormatType.DateTime
                voBjPivotField.CellFormat.FormatString = gcDateTimeFormats12HRsAllUnknown
                voBjPivotField.Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
End Namespace
