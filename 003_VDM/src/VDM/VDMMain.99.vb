' Ribbon handlers on the main form that change how result values are displayed and which grid
' layout is shown, depending on the selected navigation page. Each format button looks up the
' column named by IDColumnHeader in the main view of dvgReportResults (details page) or dvgSummary
' (summary page). It sets a numeric display format and far alignment on that column, then passes a
' label and the same format string to frmSetResultStyle. On the pivot page the button formats the
' data field held in PivotFieldChange instead and does not call frmSetResultStyle. The grid combo
' handler swaps the details or summary grid's main view by view name and then re-applies data type
' images.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPrinting
Imports System.Drawing.Printing
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraScheduler
Imports System
Imports System.Xml.Serialization
Imports DevExpress.XtraGrid.Columns.GridColumn
Imports DevExpress.XtraPivotGrid
Imports System.Drawing

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Hit information whose CellInfo.DataField is the pivot field the format buttons change on the
    ''' pivot page; it must hold cell info before a button is clicked, otherwise the With block
    ''' throws and the exception is dropped.
    ''' </summary>
    Private PivotFieldChange As DevExpress.XtraPivotGrid.PivotGridHitInfo
    ''' <summary>
    ''' Column name used as the key into the current grid view's Columns collection by every format
    ''' button on the details and summary pages.
    ''' </summary>
    Private IDColumnHeader As String


#Region "Report Builder"
    ''' <summary>
    ''' Sets the chosen column or pivot field to numeric with an empty format string, so values are
    ''' shown with their default numeric text, right-aligned in a left-to-right layout; on the grid
    ''' pages it also calls frmSetResultStyle with two empty strings.
    ''' </summary>
    Private Sub BtnC0_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnC0.ItemClick
        ' Any exception, such as PivotFieldChange being Nothing, is caught and discarded with no
        ' message; settings made before the failing statement stay applied.
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                ' Select Case True never matches Case False, so the Case Else body always runs and
                ' Exit Select simply leaves the block.
                Select Case True
                    Case False
                    Case Else
                        Dim dvglayview As GridView = dvgReportResults.MainView
                        ' The column is looked up by name three times; if IDColumnHeader does not
                        ' name a column here, the first lookup fails before any setting changes.
                        dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                        dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = ""
                        dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                        ' Called only after the column has been changed, and only on the details
                        ' and summary pages.
                        frmSetResultStyle("", "")
                        Exit Select
                End Select
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim dvglayview As GridView = dvgSummary.MainView
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = ""
                dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                frmSetResultStyle("", "")
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                ' On the pivot page the format goes on the field's CellFormat and cell appearance
                ' rather than on a grid column, and frmSetResultStyle is not called.
                With PivotFieldChange.CellInfo.DataField
                    .CellFormat.FormatType = FormatType.Numeric
                    .CellFormat.FormatString = ""
                    .Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Performs the same steps as BtnC0_ItemClick on all three pages: numeric type, empty format
    ''' string, far alignment, and frmSetResultStyle with two empty strings on the grid pages.
    ''' </summary>
    Private Sub BtnC2_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnC2.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Select Case True
                    Case False
                    Case Else
                        Dim dvglayview As GridView = dvgReportResults.MainView
                        dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                        dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = ""
                        dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                        frmSetResultStyle("", "")
                        Exit Select
                End Select
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim dvglayview As GridView = dvgSummary.MainView
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = ""
                dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                frmSetResultStyle("", "")
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                With PivotFieldChange.CellInfo.DataField
                    .CellFormat.FormatType = FormatType.Numeric
                    .CellFormat.FormatString = ""
                    .Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Applies the localized default numeric format from
    ''' _Utils.LocalizationString.mDefNumericFormat, passing the localized column label and that
    ''' format to frmSetResultStyle so both receive the same string.
    ''' </summary>
    Private Sub BtnNumeric1_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNumeric1.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Dim dvglayview As GridView = dvgReportResults.MainView
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                ' The format string comes from localization rather than a literal, so the
                ' displayed pattern follows whatever that string holds at click time.
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = _Utils.LocalizationString.mDefNumericFormat
                dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far


                frmSetResultStyle(_Utils.LocalizationString.mColumn, _Utils.LocalizationString.mDefNumericFormat)
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim dvglayview As GridView = dvgSummary.MainView
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = _Utils.LocalizationString.mDefNumericFormat
                dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                frmSetResultStyle(_Utils.LocalizationString.mColumn, _Utils.LocalizationString.mDefNumericFormat)
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                ' As in the other handlers, only the Case Else branch can run here.
                Select Case True
                    Case False
                    Case Else
                        With PivotFieldChange.CellInfo.DataField
                            .CellFormat.FormatType = FormatType.Numeric
                            .CellFormat.FormatString = _Utils.LocalizationString.mDefNumericFormat
                            .Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                        End With
                        Exit Select
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same flow as BtnNumeric1_ItemClick but with the localized one-decimal format
    ''' mDefDecimal1Format on every page.
    ''' </summary>
    Private Sub BtnNumeric2_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNumeric2.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Select Case True
                    Case False
                    Case Else
                        Dim dvglayview As GridView = dvgReportResults.MainView
                        dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                        ' The same localized string is passed to frmSetResultStyle below, so the
                        ' column format and the style call stay in step.
                        dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = _Utils.LocalizationString.mDefDecimal1Format
                        dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                        frmSetResultStyle(_Utils.LocalizationString.mColumn, _Utils.LocalizationString.mDefDecimal1Format)

                        Exit Select
                End Select
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim dvglayview As GridView = dvgSummary.MainView
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = _Utils.LocalizationString.mDefDecimal1Format
                dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                frmSetResultStyle(_Utils.LocalizationString.mColumn, _Utils.LocalizationString.mDefDecimal1Format)

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                With PivotFieldChange.CellInfo.DataField
                    .CellFormat.FormatType = FormatType.Numeric
                    .CellFormat.FormatString = _Utils.LocalizationString.mDefDecimal1Format
                    .Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the value as a percentage with one decimal using the standard .NET "p1" specifier; a
    ''' stored 0.256 appears as about 25.6 percent, with the sign placement set by the current
    ''' culture.
    ''' </summary>
    Private Sub BtnNumeric3_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNumeric3.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Select Case True
                    Case False
                    Case Else
                        Dim dvglayview As GridView = dvgReportResults.MainView
                        dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                        ' "p" multiplies the value by 100, so the column should hold fractions
                        ' such as 0.256 rather than 25.6, which would display as 2,560.0 percent.
                        dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = "p1"
                        dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                        ' The literal "p1" is passed as given, so frmSetResultStyle receives the
                        ' same specifier the column uses.
                        frmSetResultStyle(_Utils.LocalizationString.mColumn, "p1")
                        Exit Select
                End Select
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim dvglayview As GridView = dvgSummary.MainView
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = "p1"
                dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                frmSetResultStyle(_Utils.LocalizationString.mColumn, "p1")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                With PivotFieldChange.CellInfo.DataField
                    .CellFormat.FormatType = FormatType.Numeric
                    .CellFormat.FormatString = "p1"
                    .Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Percentage display with two decimals via "p2"; 0.256 appears as about 25.60 percent, and the
    ''' pivot branch receives the same specifier.
    ''' </summary>
    Private Sub BtnNumeric4_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNumeric4.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Select Case True
                    Case False
                    Case Else
                        Dim dvglayview As GridView = dvgReportResults.MainView
                        dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                        ' As with "p1", the raw value is multiplied by 100 before display.
                        dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = "p2"
                        dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                        frmSetResultStyle(_Utils.LocalizationString.mColumn, "p2")
                        Exit Select
                End Select
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim dvglayview As GridView = dvgSummary.MainView
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatType = FormatType.Numeric
                dvglayview.Columns(IDColumnHeader).DisplayFormat.FormatString = "p2"
                dvglayview.Columns(IDColumnHeader).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                frmSetResultStyle(_Utils.LocalizationString.mColumn, "p2")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                With PivotFieldChange.CellInfo.DataField
                    .CellFormat.FormatType = FormatType.Numeric
                    .CellFormat.FormatString = "p2"
                    .Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Switches the grid's main view to the view whose Name equals the ribbon combo's current
    ''' value, then refreshes data type images for the grid on the selected page; on the pivot page
    ''' nothing happens.
    ''' </summary>
    Private Sub CmbGrids_SelectedValueChanged(sender As Object, e As EventArgs) Handles CmbGrids.SelectedValueChanged
        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                Select Case True
                    Case False
                    Case Else
                        Dim mViewNum As Integer
                        ' Views are scanned in collection order and Exit For stops at the first
                        ' match, so a later view with the same name is never chosen; if none
                        ' matches, MainView stays as it was.
                        For mViewNum = 0 To dvgReportResults.ViewCollection.Count - 1
                            ' Option Compare Text makes this = comparison case-insensitive, so a
                            ' view named "Grid1" matches a combo value "grid1"; a Nothing
                            ' EditValue throws on ToString and is swallowed.
                            If dvgReportResults.ViewCollection.Item(mViewNum).Name = BarEditItemCmbGrid.EditValue.ToString Then
                                dvgReportResults.MainView = dvgReportResults.ViewCollection.Item(mViewNum)
                                Dim dvgl As GridView = dvgReportResults.MainView
                                ' The image collection is attached to the view just made MainView;
                                ' the summary branch below makes no such assignment.
                                dvgl.Images = SVGCollectionDatatypes
                                ' Called with DlgReport.BindingTableFiltered after the view
                                ' change, so the images are applied against the newly selected
                                ' view's columns.
                                ApplyDetailDataTypeImages(DlgReport.BindingTableFiltered)
                                Exit For
                            End If
                        Next
                        Exit Select
                End Select
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim mViewNum As Integer
                ' Same first-match search by name, case-insensitive, over the summary grid's
                ' views.
                For mViewNum = 0 To dvgSummary.ViewCollection.Count - 1
                    If dvgSummary.ViewCollection.Item(mViewNum).Name = BarEditItemCmbGrid.EditValue.ToString Then
                        dvgSummary.MainView = dvgSummary.ViewCollection.Item(mViewNum)
                        ' The summary grid is refreshed from BindingTableSummary rather than the
                        ' filtered details table.
                        ApplySummaryDataTypeImages(BindingTableSummary)
                        Exit For
                    End If
                Next

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
            End If

        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
End Namespace
