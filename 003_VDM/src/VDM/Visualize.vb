' Brings a DevExpress dashboard's object data sources into line with the program's current data
' tables, so dashboard items bind to fresh copies rather than the live tables. In multi-query mode
' the dashboard's sources are made to mirror the tables of GlobalRepVDM.MultiQueryDS by name.
' Otherwise DisableEventHandlers, LockReport and the union-all flags choose between rebinding
' existing sources by name and appending new ones. The new sources are built from copies of
' GlobalRep.BindingTableFiltered, GlobalBindingTableSummary, the transposed tables or
' GlobalDataSet. Option Compare Text makes every name comparison below case-insensitive, so "vdm
' filtered - dataset" matches "VDM Filtered - DataSet".
Option Compare Text
#Region " Imports "

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports DevExpress.Office.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraReports.UI
Imports System.Linq.Dynamic
Imports DevExpress.XtraPrinting.Drawing
Imports CrystalDecisions.CrystalReports.Engine


#End Region

Namespace VDM
Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " *** DASHBOARD *** "
    ''' <summary>
    ''' When True, the non-locked paths rebind sources whose names already exist instead of
    ''' appending new ones; this method only reads it.
    ''' </summary>
    Dim DashUnionAll As Boolean

    ''' <summary>
    ''' Mutates the passed dashboard in place and returns that same instance; every data source it
    ''' compares is cast to DashboardObjectDataSource, so a source of another type makes the cast
    ''' fail.
    ''' </summary>
    Private Function SetDashDataSources(DisableEventHandlers As Boolean, LockReport As Boolean, ByVal dashboard As DevExpress.DashboardCommon.Dashboard) As DevExpress.DashboardCommon.Dashboard
        ' Only the LockReport path reads ViewInfo, for its UnionAll setting and ReportTables
        ' count.
        Dim ViewInfo As ViewInfo = GlobalRepVDM.ReturnView()

        If GlobalRepVDM.MultiQuery Then
            Dim ListOfDS As New List(Of DevExpress.DashboardCommon.DashboardObjectDataSource)

            ' Each table is copied, so the dashboard gets a snapshot and later edits to
            ' MultiQueryDS do not reach it; the source name is the table's TableName, which is the
            ' key for all matching below.
            For i = 0 To GlobalRepVDM.MultiQueryDS.Tables.Count - 1
                Dim DSObj As DevExpress.DashboardCommon.DashboardObjectDataSource
                DSObj = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = GlobalRepVDM.MultiQueryDS.Tables(i).Copy, .Name = GlobalRepVDM.MultiQueryDS.Tables(i).TableName}
                ListOfDS.Add(DSObj)
            Next

            Dim found As Boolean
            Dim i2 As Integer

            ' Walks backwards so RemoveAt does not shift sources not yet visited; e.g. sources A,
            ' B, C with only table B present: i=2 removes C, i=1 keeps B, i=0 removes A.
            For i As Integer = dashboard.DataSources.Count - 1 To 0 Step -1
                found = False
                For i2 = 0 To ListOfDS.Count - 1
                    If dashboard.DataSources(i).Name = ListOfDS(i2).Name Then
                        found = True
                        Exit For
                    End If
                Next
                If found = False Then
                    dashboard.DataSources.RemoveAt(i)
                End If
            Next

            ' Surviving sources get the new data swapped in place, so dashboard items bound to
            ' them keep their binding; tables with no matching source are appended.
            If dashboard.DataSources.Count > 0 Then
                Dim found2 As Boolean

                For i As Integer = 0 To ListOfDS.Count - 1
                    found2 = False
                    For i2 = 0 To dashboard.DataSources.Count - 1
                        If CType(dashboard.DataSources(i2), DevExpress.DashboardCommon.DashboardObjectDataSource).Name = ListOfDS(i).Name Then
                            CType(dashboard.DataSources(i2), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource = CType(ListOfDS(i), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource
                            found2 = True
                            Exit For
                        End If
                    Next
                    If found2 = False Then
                        dashboard.DataSources.Add(ListOfDS(i))
                    End If
                Next
            Else
                For i As Integer = 0 To ListOfDS.Count - 1
                    dashboard.DataSources.Add(ListOfDS(i))
                Next
            End If
        Else
            ' With handlers disabled, LockReport chooses between the DashUnionAll path and the
            ' view-settings path; with handlers enabled, all four plain and transposed sources are
            ' built.
            If DisableEventHandlers Then
                If LockReport = False Then
                    ' The copy's TableName differs from the data source Name set below; matching
                    ' uses only the data source Name.
                    Dim Clone As DataTable = GlobalRep.BindingTableFiltered.Copy
                    Clone.TableName = "Filtered VoV - Transposed"

                    Dim SumClone As DataTable = GlobalBindingTableSummary.Copy
                    SumClone.TableName = "Table VoV Summary - Transposed"

                    Dim DSObj As DevExpress.DashboardCommon.DashboardObjectDataSource
                    Dim DSObjSum As DevExpress.DashboardCommon.DashboardObjectDataSource

                    DSObj = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = Clone, .Name = "VDM Filtered - DataSet"}

                    DSObjSum = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = SumClone, .Name = "Table VoV Summary - Transposed"}

                    ' Only sources already named "VDM Filtered - DataSet" or "Table VoV Summary -
                    ' Transposed" get new data; nothing is added, so a dashboard lacking them
                    ' stays without them.
                    If DashUnionAll = True Then
                        For idx2 As Integer = 0 To dashboard.DataSources.Count - 1
                            If CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).Name = DSObj.Name Then
                                CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource = CType(DSObj, DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource
                            End If
                            If CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).Name = DSObjSum.Name Then
                                CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource = CType(DSObjSum, DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource
                            End If
                        Next
                    Else
                        ' Appends without checking names, so a source of the same name already on
                        ' the dashboard stays beside the new one.
                        dashboard.DataSources.Add(DSObj)
                        dashboard.DataSources.Add(DSObjSum)
                    End If
                Else 'better
                    ' Here the view's own UnionAll setting decides, and the True case appends both
                    ' copies without any name check.
                    If ViewInfo.VoVSettings.UnionAll Then

                        Dim Clone As DataTable = GlobalRep.BindingTableFiltered.Copy
                        Clone.TableName = "Filtered VoV - Transposed"

                        Dim SumClone As DataTable = GlobalBindingTableSummary.Copy
                        SumClone.TableName = "Table VoV Summary - Transposed"

                        Dim DSObj As DevExpress.DashboardCommon.DashboardObjectDataSource
                        Dim DSObjSum As DevExpress.DashboardCommon.DashboardObjectDataSource

                        DSObj = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = Clone, .Name = "VDM Filtered - DataSet"}

                        DSObjSum = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = SumClone, .Name = "Table VoV Summary - Transposed"}

                        dashboard.DataSources.Add(DSObj)
                        dashboard.DataSources.Add(DSObjSum)
                    Else
                        Dim ListOfDS As New List(Of DevExpress.DashboardCommon.DashboardObjectDataSource)
                        Dim Clone As DataTable
                        ' With report tables present only the filtered copy is added directly;
                        ' ListOfDS then stays empty, so the merge below does nothing.
                        If ViewInfo.ReportTables.Count > 0 Then
                            Clone = GlobalRep.BindingTableFiltered.Copy
                            Clone.TableName = "Filtered VoV - Transposed"
                            Dim DSObj As DevExpress.DashboardCommon.DashboardObjectDataSource
                            DSObj = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = Clone, .Name = "VDM Filtered - DataSet"}
                            dashboard.DataSources.Add(DSObj)
                        Else
                            ' Each GlobalDataSet table is copied and merged by name like the
                            ' multi-query path, except that stale sources are not removed here.
                            For i = 0 To GlobalDataSet.Tables.Count - 1
                                Dim DSObj As DevExpress.DashboardCommon.DashboardObjectDataSource
                                DSObj = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = GlobalDataSet.Tables(i).Copy, .Name = GlobalDataSet.Tables(i).TableName}
                                ListOfDS.Add(DSObj)
                            Next
                        End If

                        ' Matching sources get the new data in place; names not yet present are
                        ' appended.
                        If dashboard.DataSources.Count > 0 Then
                            Dim found2 As Boolean

                            For i As Integer = 0 To ListOfDS.Count - 1
                                found2 = False
                                For i2 = 0 To dashboard.DataSources.Count - 1
                                    If CType(dashboard.DataSources(i2), DevExpress.DashboardCommon.DashboardObjectDataSource).Name = ListOfDS(i).Name Then
                                        CType(dashboard.DataSources(i2), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource = CType(ListOfDS(i), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource
                                        found2 = True
                                        Exit For
                                    End If
                                Next
                                If found2 = False Then
                                    dashboard.DataSources.Add(ListOfDS(i))
                                End If
                            Next
                        Else
                            For i As Integer = 0 To ListOfDS.Count - 1
                                dashboard.DataSources.Add(ListOfDS(i))
                            Next
                        End If
                    End If
                End If
            Else
                ' Builds four sources, the plain filtered and summary copies plus their transposed
                ' counterparts.
                Dim Clone As DataTable = GlobalRep.BindingTableFiltered.Copy
                Clone.TableName = "Filtered VoV - Transposed"

                Dim SumClone As DataTable = GlobalBindingTableSummary.Copy
                SumClone.TableName = "Table VoV Summary - Transposed"

                ' A missing transposed table is replaced by an empty DataTable, stored back in
                ' GlobalRep, so the Copy calls below always have an object; that source then
                ' carries no columns.
                If GlobalRep.BindingTableFilteredTransposed Is Nothing Then GlobalRep.BindingTableFilteredTransposed = New DataTable
                If GlobalRep.BindingTableSummaryTransposed Is Nothing Then GlobalRep.BindingTableSummaryTransposed = New DataTable
                Dim Clone2 As DataTable = GlobalRep.BindingTableFilteredTransposed.Copy
                Clone2.TableName = "Filtered VoV - Transposed - TRANSPOSED"

                Dim SumClone2 As DataTable = GlobalRep.BindingTableSummaryTransposed.Copy
                SumClone2.TableName = "Table VoV Summary - Transposed - TRANSPOSED"

                Dim DSObj As DevExpress.DashboardCommon.DashboardObjectDataSource
                Dim DSObjSum As DevExpress.DashboardCommon.DashboardObjectDataSource
                Dim DSObjTrans As DevExpress.DashboardCommon.DashboardObjectDataSource
                Dim DSObjSumTrans As DevExpress.DashboardCommon.DashboardObjectDataSource

                DSObj = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = Clone, .Name = "VDM Filtered - DataSet"}

                DSObjSum = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = SumClone, .Name = "Table VoV Summary - Transposed"}

                DSObjTrans = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = Clone2, .Name = "Filtered VoV - Transposed - TRANSPOSED"}

                DSObjSumTrans = New DevExpress.DashboardCommon.DashboardObjectDataSource With {.DataSource = SumClone2, .Name = "Table VoV Summary - Transposed - TRANSPOSED"}

                ' Unmatched sources are collected and removed after the scan, because removing
                ' inside the indexed For would skip entries and run past the shrinking count.
                Dim DSToDelete As New List(Of DevExpress.DashboardCommon.DashboardObjectDataSource)
                If DashUnionAll = True Then
                    ' Each existing source is checked against all four names; a match receives the
                    ' matching copy, and anything else is queued for deletion. E.g. sources "VDM
                    ' Filtered - DataSet" and "Old": the first is rebound, "Old" is removed.
                    For idx2 As Integer = 0 To dashboard.DataSources.Count - 1
                        Dim found As Boolean = False
                        If CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).Name = DSObj.Name Then
                            CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource = CType(DSObj, DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource
                            found = True
                        End If
                        If CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).Name = DSObjSum.Name Then
                            CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource = CType(DSObjSum, DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource
                            found = True
                        End If
                        If CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).Name = DSObjTrans.Name Then
                            CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource = CType(DSObjTrans, DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource
                            found = True
                        End If
                        If CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).Name = DSObjSumTrans.Name Then
                            CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource = CType(DSObjSumTrans, DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource
                            found = True
                        End If
                        If found = False Then
                            DSToDelete.Add(CType(dashboard.DataSources(idx2), DevExpress.DashboardCommon.DashboardObjectDataSource))
                        End If
                    Next
                    For Each DS As DevExpress.DashboardCommon.DashboardObjectDataSource In DSToDelete
                        dashboard.DataSources.Remove(DS)
                    Next
                    ' All four are added only when nothing survived; if some matched, the missing
                    ' ones are not added. E.g. a dashboard holding only "VDM Filtered - DataSet"
                    ' ends with that single source.
                    If dashboard.DataSources.Count <= 0 Then
                        dashboard.DataSources.Add(DSObj)
                        dashboard.DataSources.Add(DSObjSum)
                        dashboard.DataSources.Add(DSObjTrans)
                        dashboard.DataSources.Add(DSObjSumTrans)
                    End If
                Else
                    ' Appends all four without checking names.
                    dashboard.DataSources.Add(DSObj)
                    dashboard.DataSources.Add(DSObjSum)
                    dashboard.DataSources.Add(DSObjTrans)
                    dashboard.DataSources.Add(DSObjSumTrans)
                End If
            End If
        End If


        ' The same dashboard object passed in, now carrying the updated sources.
        Return dashboard
    End Function
#End Region

End Class
End Namespace
