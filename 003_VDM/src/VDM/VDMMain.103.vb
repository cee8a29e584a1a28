' Builds, inside the main ribbon form, a small titled panel for each view that lists that view's
' fields, and right-aligns a column in the results, summary or pivot grid. CreateVoVView places
' panels using the shared xLeft and ReportNo counters and skips a view whose panel name already
' exists. It then fills a custom list with VDMField entries, taking each entry's data type from
' the table part of the field's identifier. Summary views take their fields from grouping and
' summary trees loaded from stored XML, and other views take them from their report fields. The
' alignment handler depends on CurrentGridColumn and PivotHitInfo being set before the button is
' clicked. Option Compare Text makes every string equality test in this file case-insensitive.
Option Compare Text
Imports System.Linq
Imports System.Net.Http
Imports System.ComponentModel
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Wizard
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes
Imports System.IO
Imports DevExpress.XtraEditors.Repository
Imports NAudio.Wave
Imports Newtonsoft.Json
Imports DevExpress.XtraCharts.Native


Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraPivotGrid
Imports DevExpress.Dashboard.Model
Imports DevExpress.Utils
Imports DevExpress.XtraDialogs
Imports DevExpress.Data
Imports DevExpress.DataAccess
Imports System.Data.DataRowExtensions
Imports DevExpress.DataAccess.Excel
Imports DevExpress.XtraPrinting
Imports System.Data.OleDb
Imports DevExpress.Office
Imports DevExpress.XtraRichEdit.API
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraBars
Imports DevExpress.Spreadsheet
Imports System.Drawing
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports CrystalDecisions.CrystalReports.Engine

Imports CrystalDecisions.Shared

Imports CrystalDecisions.ReportSource
Imports DevExpress.XtraGrid.Views.Grid

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' The right-align handler reads this to find the pivot data field that was last hit. If it is
    ''' Nothing, the pivot branch throws and the handler swallows the error.
    ''' </summary>
    Private PivotHitInfo As DevExpress.XtraPivotGrid.PivotGridHitInfo
    ''' <summary>
    ''' This name is the key into the grid's Columns collection when the alignment button acts.
    ''' </summary>
    Dim CurrentGridColumn As String
    ''' <summary>
    ''' This holds only the resize helper for the most recently created panel, because each call to
    ''' CreateVoVView replaces it.
    ''' </summary>
    Private ObjAdvDashResizeControl As AdvDashResizeControl
    ''' <summary>
    ''' Panels run left to right along the shared xLeft and start a second row at Top 225 once the
    ''' report count passes the width limit. The method returns early, adding nothing, when a
    ''' control with the same name is already in PanelVoVs.
    ''' </summary>
    Sub CreateVoVView(Report As ViewInfo)
        Dim NewPanelVoV As New DevExpress.XtraEditors.PanelControl
        ' The row test uses unscaled numbers, while xLeft is scaled by DPIMult. For example, with
        ' PanelVoVs 1000 wide the limit is 800: ReportNo 4 gives 745 and stays at Top 15, and
        ' ReportNo 5 gives 925 and moves to Top 225.
        If (25 + (ReportNo * 180)) >= (PanelVoVs.Width - 200) Then
            NewPanelVoV.Width = 150 * DPIMult
            NewPanelVoV.Height = 200 * DPIMultY
            NewPanelVoV.Top = 225
            NewPanelVoV.Left = xLeft
            NewPanelVoV.Name = Report.ViewName
            xLeft = NewPanelVoV.Left + 180 * DPIMult
        Else
            NewPanelVoV.Width = 150 * DPIMult
            NewPanelVoV.Height = 200 * DPIMultY
            NewPanelVoV.Top = 15
            NewPanelVoV.Left = xLeft
            NewPanelVoV.Name = Report.ViewName
            xLeft = NewPanelVoV.Left + 180 * DPIMult
        End If
        ' This wraps xLeft back to the left margin once the next slot would start within 200
        ' scaled pixels of the right edge.
        If xLeft >= (PanelVoVs.Width - (200 * DPIMult)) Then
            xLeft = 25 * DPIMult

        End If
        ' The 22-pixel top padding leaves room for the 20-high title label, so the docked list
        ' fills only the area below it.
        NewPanelVoV.Padding = New Padding(3, 22, 3, 4) 'Padding on all sides of the panelcontrol
        NewPanelVoV.Text = Report.ViewName
        NewPanelVoV.Tag = NewPanelVoV
        NewPanelVoV.BackColor = Color.Silver
        NewPanelVoV.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        ObjAdvDashResizeControl = New AdvDashResizeControl(NewPanelVoV)
        Dim Exists As Boolean = False

        ' The name match is case-insensitive under Option Compare Text, so views whose names
        ' differ only in case count as the same panel.
        For Each ctrl As Control In PanelVoVs.Controls
            If ctrl.Name = NewPanelVoV.Name Then
                Exists = True
            End If
        Next
        If Exists = False Then
            PanelVoVs.Controls.Add(NewPanelVoV)
            AddHandler NewPanelVoV.MouseDown, AddressOf NewPanelVoV_MouseDown
        Else
            Exit Sub
        End If


        Dim LabelVoV As New DevExpress.XtraEditors.LabelControl
        LabelVoV.AutoSize = False
        LabelVoV.Text = IO.Path.GetFileName(Report.ViewName)
        LabelVoV.Location = New Point(1, 1)
        LabelVoV.Enabled = False
        LabelVoV.Height = 20 * DPIMultY

        With LabelVoV
            ' The label must be added to the panel before its width is set, because .Parent is
            ' Nothing until then.
            NewPanelVoV.Controls.Add(LabelVoV)
            .Width = .Parent.Width + (200 * DPIMult)
            .Padding = New Padding(10, 0, 0, 0)
            .Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        End With
        ' ReportNo grows only for panels that were actually added, and the row test on the next
        ' call uses the new value.
        ReportNo += 1
        Dim VoVList As New ListBox With {
                    .Text = IO.Path.GetFileName(Report.ViewName) & "_Expressions"
                }
        VoVList.Tag = VoVList
        VoVList.Name = IO.Path.GetFileName(Report.ViewName) & "_Expressions"
        VoVList.bgEnterColor = Color.Gray
        VoVList.bgLeaveColor = Color.Transparent
        VoVList.txtEnterColor = Color.Orange
        VoVList.txtLeaveColor = Color.Black
        ' DoubleBuffered is not public, so reflection sets it on this instance to cut flicker when
        ' the list redraws.
        GetType(ListBox).InvokeMember("DoubleBuffered", Reflection.BindingFlags.SetProperty Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, VoVList, New Object() {True})
        If Report.VoVViewSettings.Type = "Summary" Then


            ' Both XML sources are rewound before import so that each import reads the stored
            ' layout from the start rather than from where an earlier read stopped.
            Report.GroupInfo.Position = 0
            Report.SummaryInfo.Position = 0
            ' The trees are cleared first so the import replaces the previous view's grouping and
            ' summary nodes instead of adding to them.
            TLGrouping.Nodes.Clear()
            TLGrouping.ImportFromXml(Report.GroupInfo)
            TLSummary.Nodes.Clear()
            TLSummary.ImportFromXml(Report.SummaryInfo)
            Dim GroupStatement As String = CreateGroupStatement()
            Dim SummaryStatement As String = CreateSummaryStatement()


            For E = 0 To ResultFields.Count - 1
                ' This splits an identifier into a table and a column. With three or more parts,
                ' the first two joined by the delimiter form the table and the third is the
                ' column, so parts A, B, C give table A+delimiter+B and column C. With two parts
                ' they map one to one, and with fewer both stay empty.
                Dim SplitIdentifier As String() = Split(ResultFields(E).Value, ExpressionDelimiter)
                Dim IdentifierTable = ""
                Dim IdentifierColumn = ""
                If SplitIdentifier.Count > 2 Then
                    IdentifierTable = SplitIdentifier(0) & ExpressionDelimiter & SplitIdentifier(1)
                    IdentifierColumn = SplitIdentifier(2)
                Else
                    If SplitIdentifier.Count > 1 Then
                        IdentifierTable = SplitIdentifier(0)
                        IdentifierColumn = SplitIdentifier(1)
                    End If
                End If
                ' Four cases set the item's type. A label that points to another view gets data
                ' type 4, and an ordinary view column takes its type from AddNewListBoxItem. A
                ' results-database expression takes its formula's data type, and a dictionary
                ' entry gets data type 4.
                If IdentifierTable <> VdmResultsDb And IdentifierTable <> "Dictionary" Then
                    If IdentifierTable = LabelView Then
                        Dim NewVDMField As New VDMField
                        NewVDMField.DataTypeIndex = 4
                        NewVDMField.FieldName = IdentifierColumn
                        VoVList.ItemCollection.Add(NewVDMField)
                    Else
                        Dim NewItem As VDMField = AddNewListBoxItem(ReturnVDMView(Report, IdentifierTable), IdentifierColumn)
                        VoVList.ItemCollection.Add(NewItem)
                    End If
                Else
                    If IdentifierTable = VdmResultsDb Then
                        Dim NewItem As New VDMField
                        Dim VDMExpression As VDMExpression
                        ' Embedded expressions are read from the report itself. Otherwise the
                        ' formula file path is built from the formulas directory, the column's
                        ' database name, LabelDelimiter, the column name and FileExt.
                        If Report.EmbedExpressions Then

                            VDMExpression = ReturnEmbeddedFormulaVDMExpression(Report, IdentifierColumn)
                        Else

                            VDMExpression = ReturnFormulaVDMExpression(VDMConfig.DefaultFormulasDirectory & DataB.ReturnDatabase(ReturnDataCategory(LastView.View, IdentifierColumn)) & LabelDelimiter & IdentifierColumn & FileExt, IdentifierColumn)
                        End If
                        NewItem.DataTypeIndex = VDMWizardMain.ConvertDataTypeToInteger(VDMExpression.DataType)
                        NewItem.FieldName = IdentifierColumn
                        VoVList.ItemCollection.Add(NewItem)
                    Else
                        Dim NewItem As New VDMField
                        NewItem.FieldName = IdentifierColumn
                        NewItem.DataTypeIndex = 4
                        VoVList.ItemCollection.Add(NewItem)
                    End If

                End If
            Next
            ' Summary columns reuse the source field's type, index and key flags but take the
            ' summary's own ColumnName, and they are skipped when no source field is found.
            ' Neither summary loop has a Try, so any failing lookup propagates out of the whole
            ' call.
            For E = 0 To SummaryFields.Count - 1
                Dim SplitIdentifier As String() = Split(SummaryFields(E).Value, ExpressionDelimiter)
                Dim IdentifierTable = ""
                Dim IdentifierColumn = ""
                If SplitIdentifier.Count > 2 Then
                    IdentifierTable = SplitIdentifier(0) & ExpressionDelimiter & SplitIdentifier(1)
                    IdentifierColumn = SplitIdentifier(2)
                Else
                    If SplitIdentifier.Count > 1 Then
                        IdentifierTable = SplitIdentifier(0)
                        IdentifierColumn = SplitIdentifier(1)
                    End If
                End If

                Dim NewItem As New VDMField
                If IdentifierTable <> VdmResultsDb And IdentifierTable <> "Dictionary" Then
                    If IdentifierTable = LabelView Then
                        NewItem.DataTypeIndex = 4
                        NewItem.FieldName = IdentifierColumn
                        VoVList.ItemCollection.Add(NewItem)
                    Else
                        NewItem = AddNewListBoxItem(ReturnVDMView(Report, IdentifierTable), IdentifierColumn)
                        If Not NewItem Is Nothing Then
                            ' The copy keeps the source item apart from the renamed entry shown in
                            ' the list.
                            Dim SummaryItem As New VDMField With {.DataTypeIndex = NewItem.DataTypeIndex, .FieldName = NewItem.FieldName, .IsIndex = NewItem.IsIndex, .IsKey = NewItem.IsKey}
                            SummaryItem.FieldName = SummaryFields(E).ColumnName

                            VoVList.ItemCollection.Add(SummaryItem)
                        End If
                    End If
                Else
                    If IdentifierTable = VdmResultsDb Then
                        Dim VDMExpression As VDMExpression
                        If Report.EmbedExpressions Then
                            VDMExpression = ReturnEmbeddedFormulaVDMExpression(Report, IdentifierColumn)
                        Else
                            VDMExpression = ReturnFormulaVDMExpression(VDMConfig.DefaultFormulasDirectory & DataB.ReturnDatabase(ReturnDataCategory(LastView.View, IdentifierColumn)) & LabelDelimiter & IdentifierColumn & FileExt, IdentifierColumn)
                        End If
                        NewItem.DataTypeIndex = VDMWizardMain.ConvertDataTypeToInteger(VDMExpression.DataType)
                        NewItem.FieldName = IdentifierColumn
                        VoVList.ItemCollection.Add(NewItem)
                    Else
                        NewItem.FieldName = IdentifierColumn

                        NewItem.DataTypeIndex = 4
                        VoVList.ItemCollection.Add(NewItem)
                    End If
                End If

            Next
        Else

            For D = 0 To Report.ReportFields.Count - 1
                Dim SplitIdentifier As String() = Split(Report.ReportFields(D).Value(), ExpressionDelimiter)
                Dim IdentifierTable = ""
                Dim IdentifierColumn = ""
                If SplitIdentifier.Count > 2 Then
                    IdentifierTable = SplitIdentifier(0) & ExpressionDelimiter & SplitIdentifier(1)
                    IdentifierColumn = SplitIdentifier(2)
                Else
                    If SplitIdentifier.Count > 1 Then
                        IdentifierTable = SplitIdentifier(0)
                        IdentifierColumn = SplitIdentifier(1)
                    End If
                End If


                Dim NewItemListBox As New DevExpress.XtraEditors.Controls.ImageListBoxItem
                NewItemListBox.Value = Report.ReportFields(D).Value()
                NewItemListBox.Description = Report.ReportFields(D).Value()
                Dim ListControlItem As DevExpress.XtraEditors.Controls.ImageListBoxItem = NewItemListBox
                Dim NewItem As New VDMField
                ' Each field is read in its own Try. An unreadable design record is reported
                ' through ShowError with its column name, and the loop carries on with the next
                ' field.
                Try
                    If IdentifierTable <> VdmResultsDb And IdentifierTable <> "Dictionary" Then
                        'Check if its a VDM Label pointing to another view
                        If IdentifierTable = LabelView Then
                            NewItem.DataTypeIndex = 4
                            NewItem.FieldName = IdentifierColumn
                            VoVList.ItemCollection.Add(NewItem)
                        Else
                            'Creating a Normal Column Value 
                            NewItem = AddNewListBoxItem(ReturnVDMView(Report, IdentifierTable), IdentifierColumn)
                            If Not NewItem Is Nothing Then
                                VoVList.ItemCollection.Add(NewItem)
                            End If
                        End If
                    Else
                        If IdentifierTable = VdmResultsDb Then
                            Dim VDMExpression As VDMExpression
                            If Report.EmbedExpressions Then
                                VDMExpression = ReturnEmbeddedFormulaVDMExpression(Report, IdentifierColumn)
                            Else

                                VDMExpression = ReturnFormulaVDMExpression(VDMConfig.DefaultFormulasDirectory & DataB.ReturnDatabase(ReturnDataCategory(LastView.View, IdentifierColumn)) & LabelDelimiter & IdentifierColumn & FileExt, IdentifierColumn)
                            End If
                            NewItem.DataTypeIndex = VDMWizardMain.ConvertDataTypeToInteger(VDMExpression.DataType)
                            NewItem.FieldName = IdentifierColumn
                            VoVList.ItemCollection.Add(NewItem)
                        Else
                            NewItem.FieldName = IdentifierColumn
                            NewItem.DataTypeIndex = 4
                            VoVList.ItemCollection.Add(NewItem)
                        End If
                    End If


                Catch ex As Exception
                    ShowError(ActivePane, LastView.View.ViewName, "Error Reading Design Record ##" & IdentifierColumn & "##" & ex.Message, False, , "DesignReadErr", ErrorTypes.Serious, DataB.ReturnConnection(DataB.SelectedConnection))

                End Try
            Next
        End If

        ' Dock Fill respects the panel's padding, which places the list under the title label.
        VoVList.Dock = DockStyle.Fill
        VoVList.AllowDrop = True

        ' Loading runs only after every item is in ItemCollection. UpdateItems runs last, once the
        ' list is inside the panel.
        VoVList.ListBox_Load(VoVList)

        AddHandler VoVList.item_Clicked, AddressOf VoVList_item_Clicked
        AddHandler VoVList.item_DragEnter, AddressOf VoVList_item_DragEnter
        AddHandler VoVList.item_MouseMove, AddressOf VoVList_item_MouseMove
        AddHandler VoVList.item_DragDrop, AddressOf VoVList_item_DragDrop
        AddHandler VoVList.item_MouseLeave, AddressOf VoVList_item_MouseLeave
        AddHandler VoVList.item_MouseEnter, AddressOf VoVList_item_MouseEnter

        NewPanelVoV.Controls.Add(VoVList)
        VoVList.UpdateItems()

    End Sub

    ''' <summary>
    ''' On the details or summary page, this right-aligns (Far) the current column in whichever grid
    ''' is shown and updates the ribbon caption. On the pivot page, it aligns the data field of the
    ''' last hit cell and leaves the ribbon alone. Any exception, such as a missing column name or
    ''' no recorded pivot hit, is caught and ignored.
    ''' </summary>
    Private Sub BtnAlignRight_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAlignRight.ItemClick
        Try
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                Dim View As GridView = CType(dvgReportResults.MainView, GridView)
                View.Columns(CurrentGridColumn).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                SetRibbonAlgnText("Right", "AlignNT")
            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
                Dim View As GridView = CType(dvgSummary.MainView, GridView)
                View.Columns(CurrentGridColumn).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                SetRibbonAlgnText("Right", "AlignNT")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
                Dim CurrentField As DevExpress.XtraPivotGrid.PivotGridField = PivotHitInfo.CellInfo.DataField
                CurrentField.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
            End If

        Catch ex As Exception

        End Try

    End Sub
End Class
End Namespace
