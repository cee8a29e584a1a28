' Ribbon button handlers that change how one column or pivot data field displays its values,
' choosing the target from whichever page NavigationFrameMain is showing. On the details or
' summary page the handler casts that page's grid main view to GridView, looks up the column whose
' name is held in g_cCODES_TABLE_SortField, sets its format type, format string and cell
' alignment, then calls SaveColumnFormat. On the pivot page it edits the data field reached
' through the hit info in pvgField instead, and no save call is made. Both fields are shared state
' that must be set before a button is clicked; every handler swallows any exception, so a missing
' target leaves the display as it was.
Imports DevExpress.Utils
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.XtraGrid.Views.Grid

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Hit information for the pivot grid, read only in the pivot branches through
    ''' CellInfo.DataField. If it is Nothing, or its CellInfo is Nothing because the hit was not on
    ''' a data cell, that member access throws and the empty Catch ends the handler with nothing
    ''' changed.
    ''' </summary>
    Private pvgField As PivotGridHitInfo
    ''' <summary>
    ''' Column name used as the key into the Columns collection of both the details and summary
    ''' GridViews, so the same name must exist in whichever grid is showing. If it names no column
    ''' there, the first property access fails, the handler stops before SaveColumnFormat, and the
    ''' error is discarded.
    ''' </summary>
    Private g_cCODES_TABLE_SortField As String

    ''' <summary>
    ''' Formats the targeted column or data field as date/time with an empty pattern and far
    ''' alignment. BtnDate6, BtnDate7, BtnTime1, BtnTime2 and BtnTime3 set exactly these same three
    ''' values, so all six buttons yield the same display.
    ''' </summary>
    Private Sub BtnDate5_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDate5.ItemClick
        ' Any failure in the branches below, such as a failed cast of MainView, a missing column
        ' or a null hit, lands in the empty Catch, so the user sees no message and the formatting
        ' may be left partly or wholly unchanged.
        Try
            ' Pages are compared by reference with Is. A selected page that is none of the three
            ' falls through every branch and nothing happens.
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                'gridview
                With CType(dvgReportResults.MainView, GridView)
                    ' Each property goes through a fresh Columns lookup by name inside the With
                    ' block; the With holds only the view, not the column.
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    ' Called only after all three settings are in place, so it runs against the
                    ' updated column; the pivot branch below has no matching call.
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                'gridview
                With CType(dvgSummary.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                ' Changes the whole data field under the stored hit, so every cell of that field
                ' in the pivot takes the new format and alignment, not only the clicked cell.
                With pvgField.CellInfo.DataField
                    'pivotgrid
                    .CellFormat.FormatType = FormatType.DateTime
                    .CellFormat.FormatString = ""
                    ' Far alignment puts values at the trailing edge of the cell, which is the
                    ' right side in a left-to-right layout.
                    .Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps and values as BtnDate5_ItemClick, run when BtnDate6 is clicked.
    ''' </summary>
    Private Sub BtnDate6_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDate6.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                'gridview
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                'gridview
                With CType(dvgSummary.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                With pvgField.CellInfo.DataField
                    'pivotgrid
                    .CellFormat.FormatType = FormatType.DateTime
                    .CellFormat.FormatString = ""
                    .Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps and values as BtnDate5_ItemClick, run when BtnDate7 is clicked.
    ''' </summary>
    Private Sub BtnDate7_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDate7.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                'gridview
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                'gridview
                With CType(dvgSummary.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                With pvgField.CellInfo.DataField
                    'pivotgrid
                    .CellFormat.FormatType = FormatType.DateTime
                    .CellFormat.FormatString = ""
                    .Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets FormatType.DateTime, the format type that covers both date and time values, with the
    ''' same empty pattern and far alignment as the date handlers.
    ''' </summary>
    Private Sub BtnTime1_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTime1.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                'gridview
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                'gridview
                With CType(dvgSummary.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                'pivotgrid
                With pvgField.CellInfo.DataField
                    .CellFormat.FormatType = FormatType.DateTime
                    .CellFormat.FormatString = ""
                    .Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps and values as BtnTime1_ItemClick, run when BtnTime2 is clicked.
    ''' </summary>
    Private Sub BtnTime2_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTime2.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                'gridview
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                'gridview
                With CType(dvgSummary.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                'pivotgrid
                With pvgField.CellInfo.DataField
                    .CellFormat.FormatType = FormatType.DateTime
                    .CellFormat.FormatString = ""
                    .Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps and values as BtnTime1_ItemClick, run when BtnTime3 is clicked.
    ''' </summary>
    Private Sub BtnTime3_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTime3.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                'gridview
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                'gridview
                With CType(dvgSummary.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.DateTime
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = ""
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Far
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                'pivotgrid
                With pvgField.CellInfo.DataField
                    .CellFormat.FormatType = FormatType.DateTime
                    .CellFormat.FormatString = ""
                    .Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Far
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resets the target to no formatting. It sets FormatType.None, a FormatString of Nothing
    ''' rather than the empty string the other handlers use, and default alignment, which lets the
    ''' control choose alignment again. On grid pages SaveColumnFormat is still called, just as
    ''' after the date and time settings.
    ''' </summary>
    Private Sub BtnNone_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnNone.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then
                'gridview
                With CType(dvgReportResults.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.None
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = Nothing
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Default
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                'gridview
                With CType(dvgSummary.MainView, GridView)
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatType = FormatType.None
                    .Columns(g_cCODES_TABLE_SortField).DisplayFormat.FormatString = Nothing
                    .Columns(g_cCODES_TABLE_SortField).AppearanceCell.TextOptions.HAlignment = HorzAlignment.Default
                    SaveColumnFormat("", "")
                End With
            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                'pivotgrid
                With pvgField.CellInfo.DataField
                    ' In the pivot branch the reset touches only the field's CellFormat and cell
                    ' appearance, and nothing is saved afterwards.
                    .CellFormat.FormatType = FormatType.None
                    .CellFormat.FormatString = Nothing
                    .Appearance.Cell.TextOptions.HAlignment = HorzAlignment.Default
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class

End Namespace
