' Rebuilds a report's linking tables. Each table's connection schema is resolved, with a blank
' connection falling back to the selected connection. An awaited in-use check then gates the work:
' if the connection is free, the fields come from a command table file or from the database, and
' the table control is created; if it is busy, a warning is logged and the table is skipped. The
' begin and end bulk-load calls and the in-thread flag bracket all of this, and the Finally block
' resets them along with the list of loading connections. Two helpers fill a two-column DataTable
' row and add a qualified field to the filter combo.
Option Compare Text
Option Explicit On

Imports System.IO
Imports System.Net.Mail
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports System.Drawing
Imports DevExpress.Utils
Imports QueryProcessing
Imports SmartFilteringProcessing


Partial Friend Module VDMLinking


#Region "Load Table Fields"

    ''' <summary>
    ''' Requires the table to have at least two columns: the name goes into column 0 and the type
    ''' into column 1.
    ''' </summary>
    Private Sub AddRowToTable(ByVal Table As DataTable, ByVal Name As String, ByVal Type As String)
        Dim DR As DataRow = Table.NewRow

        DR(0) = Name
        DR(1) = Type

        Table.Rows.Add(DR)
    End Sub

    Private Sub AddFieldToFilter(ByVal CurrentTable As VDMTable, ByVal Field As VDMField)
        ' The value is the qualified name, so table "Orders" with field "Id" gives "Orders.Id".
        ' The description repeats it, and the data type index picks the icon.
        Dim LVObj As New ImageComboBoxItem With {.Value = CurrentTable.TableName & "." & Field.FieldName}

        LVObj.Description = LVObj.Value
        LVObj.ImageIndex = CInt(Field.DataTypeIndex)

        VDMMain.cmbFilterFields.Items.Add(LVObj)
    End Sub

#End Region

    ''' <summary>
    ''' Create and Populate Report Tables
    ''' </summary>
    Public Async Sub CreateReportTables(ByVal Report As ViewInfo, ByVal RepopList As Boolean, ByVal Tables As Boolean)
        'Set Connections In Use True
        AppConnections.InThread = True

        'Prevent Table Control Threading Timer Collision
        VDMMain.BeginLinkingTableBulkLoad()

        ' The Finally block runs even if an awaited check or a field load throws, so the bulk-load
        ' state, the in-thread flag and the loading list are always reset.
        Try
            ' Controls, the panel counter and the filter items are cleared first, so the rebuild
            ' starts empty and entries are not duplicated.
            VDMMain.ClearLinkingTableControls()
            GlobalVars.GraphicalLinkPanelCount = 0
            VDMMain.cmbFilterFields.Items.Clear()

            ' The first pass registers each distinct schema as loading before any await happens.
            ' The Contains check keeps a schema shared by several tables to a single entry.
            If Tables = True Then
                For N As Integer = 0 To Report.ReportTables.Count - 1
                    Dim CurrentSchema As ConnectionSchema
                    If Report.ReportTables(N).Connection <> "" Then
                        CurrentSchema = GlobalVars.AppConnections.ReturnConnection(Report.ReportTables(N).Connection)
                    Else
                        CurrentSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
                    End If

                    If Not GlobalVars.AppConnections.LoadingConnectionTables.Contains(CurrentSchema) Then
                        GlobalVars.AppConnections.LoadingConnectionTables.Add(CurrentSchema)
                    End If
                Next
            End If

            ' Each table is handled on its own. If one connection is blocked, only that table is
            ' skipped.
            For i As Integer = 0 To Report.ReportTables.Count - 1
                Dim CSchema As ConnectionSchema
                Dim Blocked As Boolean

                If Report.ReportTables(i).Connection <> "" Then
                    CSchema = GlobalVars.AppConnections.ReturnConnection(Report.ReportTables(i).Connection)
                    ' True means the connection is busy, so the fields are not loaded and no
                    ' control is created for this table.
                    Blocked = Await VDMMain.CheckConnectionInUseAsync(CSchema, 5, "(Populate Table)", Tables)
                    If Blocked = False Then
                        If Report.ReportTables(i).CommandTable = True Then
                            ' The file path is built from the table's own connection. For
                            ' example, "@CommandTable.Sales" reads
                            ' "<dir>Command Tables\<connection>\Sales.vdmct". If the file is
                            ' missing, the fields are left as they were, but the table is still
                            ' created below.
                            If Report.ReportTables(i).Connection <> "" AndAlso IO.File.Exists(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & Report.ReportTables(i).Connection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct") = True Then
                                Dim NewCommandTable As New CTable
                                NewCommandTable.ReadCommandTable(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & Report.ReportTables(i).Connection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct")
                                NewCommandTable.Name = Report.ReportTables(i).TableName.Replace("@CommandTable.", "")

                                ' The old field list is replaced only when the file exists. Each
                                ' command value becomes a field, with its data type mapped to an
                                ' image index.
                                Report.ReportTables(i).Fields = New List(Of VDMField)

                                For V As Integer = 0 To NewCommandTable.CValues.Count - 1
                                    Dim lvField As New VDMField
                                    lvField.FieldName = NewCommandTable.CValues(V).Name
                                    lvField.DataTypeIndex = ReturnImageFromDatatype(NewCommandTable.CValues(V).DataType)
                                    Report.ReportTables(i).Fields.Add(lvField)
                                Next

                                ' An existing command table with the same name is overwritten at
                                ' its first match; otherwise the new one is appended. This keeps
                                ' one entry per name.
                                Dim Found As Boolean = False
                                For X As Integer = 0 To Report.CommandTables.Count - 1
                                    If Report.CommandTables(X).Name = NewCommandTable.Name Then
                                        Report.CommandTables(X) = NewCommandTable
                                        Found = True
                                        Exit For
                                    End If
                                Next

                                If Found = False Then Report.CommandTables.Add(NewCommandTable)
                            End If
                        Else
                            ' The database is queried only when the table has no loaded fields,
                            ' which avoids a second lookup on a repopulate.
                            If TableFieldsAlreadyLoaded(Report.ReportTables(i)) = False Then
                                GetTableFields(Report, Report.ReportTables(i).TableName, Report.ReportTables(i).TableAlias, Report.ReportTables(i).TablePrefix, Report.ReportTables(i).Connection)
                            End If
                        End If
                    Else
                        WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "The connection: " & CSchema.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19640, CSchema)
                    End If
                Else
                    ' With no connection of its own, the table uses the selected connection for
                    ' the in-use check, the command table folder and the field lookup.
                    CSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
                    Blocked = Await VDMMain.CheckConnectionInUseAsync(CSchema, 5, "(Add Table)", Tables)
                    If Blocked = False Then
                        If Report.ReportTables(i).CommandTable = True Then
                            ' Here the path uses the selected connection's name. For example,
                            ' "@CommandTable.Sales" reads "<dir>Command
                            ' Tables\<selected>\Sales.vdmct".
                            If IO.File.Exists(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct") = True Then
                                Dim NewCommandTable As New CTable
                                NewCommandTable.ReadCommandTable(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & Report.ReportTables(i).TableName.Replace("@CommandTable.", "") & ".vdmct")
                                NewCommandTable.Name = Report.ReportTables(i).TableName.Replace("@CommandTable.", "")

                                Report.ReportTables(i).Fields = New List(Of VDMField)

                                For V As Integer = 0 To NewCommandTable.CValues.Count - 1
                                    Dim lvField As New VDMField
                                    lvField.FieldName = NewCommandTable.CValues(V).Name
                                    lvField.DataTypeIndex = ReturnImageFromDatatype(NewCommandTable.CValues(V).DataType)
                                    Report.ReportTables(i).Fields.Add(lvField)
                                Next

                                Dim Found As Boolean = False
                                For X As Integer = 0 To Report.CommandTables.Count - 1
                                    If Report.CommandTables(X).Name = NewCommandTable.Name Then
                                        Report.CommandTables(X) = NewCommandTable
                                        Found = True
                                        Exit For
                                    End If
                                Next

                                If Found = False Then Report.CommandTables.Add(NewCommandTable)
                            End If
                        Else
                            If TableFieldsAlreadyLoaded(Report.ReportTables(i)) = False Then
                                ' The selected connection name is passed explicitly, because the
                                ' table's own Connection is blank.
                                GetTableFields(Report, Report.ReportTables(i).TableName, Report.ReportTables(i).TableAlias, Report.ReportTables(i).TablePrefix, GlobalVars.AppConnections.SelectedConnection)
                            End If
                        End If
                    Else
                        WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "The connection: " & CSchema.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19742, CSchema)
                    End If
                End If

                ' A command table whose file was missing is still created here, with whatever
                ' fields it already had.
                If Blocked = False Then
                    VDMMain.CreateTable(Report, Report.ReportTables(i).TableAlias, RepopList)
                End If
            Next

            ' This is set only when the loop finishes without an exception. A skipped (blocked)
            ' table does not stop it from being set.
            GlobalVars.VDMReportTablesCreated = True
        Finally
            ' Clearing in Finally keeps stale schemas out of later loads. The end call receives
            ' the report and the repopulate flag to finish the bulk load.
            GlobalVars.AppConnections.LoadingConnectionTables.Clear()
            VDMMain.EndLinkingTableBulkLoad(Report, RepopList)
            'Set Connections In Use False
            AppConnections.InThread = False
        End Try
    End Sub


End Module
