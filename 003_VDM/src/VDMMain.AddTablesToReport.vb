' Adds a table to the current view's linking panel and, for drag requests, can also put its fields
' into the report field list. Each public method sets AppConnections.InThread, waits on
' CheckConnectionInUseAsync and gives up with a logged warning if the connection stays busy.
' Otherwise it builds a VDMTable, sets its prefix, checks whether it already exists and reserves
' panel bounds. A new table then goes into ReportTables, gets its fields, gains historical links
' and is drawn. Option Compare Text makes every string "=" here case-insensitive, such as the
' "Snowflake" test and command-table name matching; String.Replace calls stay case-sensitive.
Option Compare Text

Imports CoreWCF
Imports CoreWCF.Channels
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.IO
Imports System.IO.Compression
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraEditors.Drawing
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraToolTip
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors.Repository
Imports System.Data.Common


Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Handles a single-field drop. It adds the table if needed and, when
    ''' AppConnections.AddTableToList is set, adds only FieldName to the report. CTables chooses
    ''' between reading a saved .vdmct command-table definition and querying the database for
    ''' columns. Because this is Async Sub, control returns to the caller at the Await, and the
    ''' caller cannot wait for the table to be added.
    ''' </summary>
    Public Async Sub AddTableAndFieldToReportDrag(ByVal TableName As String, ByVal FieldName As String, ByVal CTables As Boolean)

        AppConnections.InThread = True
        ' TableAddedForDrag stays True for the whole add and is cleared on both branches at the
        ' end.
        GlobalVars.TableAddedForDrag = True

        ' The "@CommandTable." marker is removed before the lookup, so T2.TableName and the
        ' command-table name below match the plain table name.
        TableName = GlobalVars.IdentifierLookupName(TableName.Replace("@CommandTable.", ""))

        ' The report tables are created here only when the progress bar is hidden and they were
        ' not created before. "And" evaluates both tests.
        If ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never And GlobalVars.VDMReportTablesCreated = False Then
            VDMLinking.CreateReportTables(GlobalVars.RunInfo.View, True, False)
        End If

        ' Up to 5 attempts are made before the connection is treated as busy. Nothing in the view
        ' is changed until this returns False.
        Dim ConnectionInUse As Boolean = Await CheckConnectionInUseAsync(AppConnections.ReturnConnection(AppConnections.SelectedConnection), 5, "(Add Table)", False)


        ' The connection is read again after the await. It supplies the engine type for quoting
        ' and the connection name for logging.
        Dim cs2 As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
        If ConnectionInUse = False Then
            Dim T2 As New VDMTable
            T2.TableName = TableName
            ' In multi-database mode the connection is set before SetVDMTablePrefix and
            ' CheckIfTableExists, so both see it. Once the table is known to be new, it is
            ' assigned unconditionally further down.
            If GlobalVars.VDMSettings.MultipleDatabase = True Then
                T2.Connection = AppConnections.SelectedConnection
            End If

            SetVDMTablePrefix(T2)
            ' If the table already exists, no second copy is made, but the AddTableToList step
            ' below still runs against the existing one.
            If CheckIfTableExists(T2) = False Then


                ReserveNewLinkingTableBounds(T2)

                ' ReportTables keeps the VDMTable object, while SourceTables keeps only its alias.
                GlobalVars.RunInfo.View.ReportTables.Add(T2)
                GlobalVars.RunInfo.View.SourceTables.Add(T2.TableAlias)
                T2.Connection = AppConnections.SelectedConnection

                If CTables = True Then
                    ' The path is CommandTablesDirectory & "Command
                    ' Tables\<connection>\<name>.vdmct", with the marker and double quotes removed
                    ' from the name. For example, connection Sales and table "Orders" give
                    ' ...Command Tables\Sales\Orders.vdmct. The definition is read only when that
                    ' file exists.
                    If System.IO.File.Exists(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables" & "\" & AppConnections.SelectedConnection & "\" & TableName.Replace("@CommandTable.", "").Replace(Chr(34), "") & ".vdmct") = True Then

                        Dim NewC As New CTable
                        NewC.ReadCommandTable(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables" & "\" & AppConnections.SelectedConnection & "\" & T2.TableName.Replace("@CommandTable.", "").Replace(Chr(34), "") & ".vdmct")

                        NewC.Name = T2.TableName.Replace("@CommandTable.", "")
                        ' Fields is replaced rather than appended to, so only the command table's
                        ' own columns are listed.
                        T2.Fields = New List(Of VDMField)
                        For f = 0 To NewC.CValues.Count - 1
                            Dim NewF As New VDMField
                            ' Snowflake column names are always quoted. Other engines quote a name
                            ' only when IdentifierNeedsDelimiters says so, for example Order Date
                            ' becomes "Order Date" while OrderId stays bare.
                            If cs2.DConnection.Type = "Snowflake" Then
                                NewF.FieldName = Chr(34) & NewC.CValues(f).Name & Chr(34)
                            Else
                                If GlobalVars.IdentifierNeedsDelimiters(NewC.CValues(f).Name) = True Then
                                    NewF.FieldName = Chr(34) & NewC.CValues(f).Name & Chr(34)
                                Else
                                    NewF.FieldName = NewC.CValues(f).Name
                                End If
                            End If

                            ' The column's data type is mapped to the image index shown beside the
                            ' field.
                            NewF.DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype(NewC.CValues(f).DataType)
                            T2.Fields.Add(NewF)

                        Next

                        ' A command table with the same name, compared without regard to case, is
                        ' replaced in place. Otherwise the new one is appended, so repeated drops
                        ' do not add duplicate entries.
                        Dim T1 As Boolean = False
                        For r = 0 To GlobalVars.RunInfo.View.CommandTables.Count - 1
                            If GlobalVars.RunInfo.View.CommandTables(r).Name = T2.TableName Then
                                GlobalVars.RunInfo.View.CommandTables(r) = NewC
                                T1 = True
                                Exit For
                            End If
                        Next
                        If T1 = False Then
                            GlobalVars.RunInfo.View.CommandTables.Add(NewC)
                        End If

                        T2.CommandTable = True


                    End If
                Else
                    ' A plain database table gets its columns from VDMLinking.GetTableFields,
                    ' keyed by the alias and prefix set above.
                    VDMLinking.GetTableFields(GlobalVars.RunInfo.View, T2.TableName, T2.TableAlias, T2.TablePrefix, AppConnections.SelectedConnection)

                End If


                ' Links come first, then the table is drawn with CreateTable, then the panel is
                ' invalidated so the new table and its links are repainted.
                AddHistoricalLinks(T2)
                CreateTable(GlobalVars.RunInfo.View, T2.TableAlias, True)
                PanelLinking.Invalidate()


            End If

            ' The table is found by AppConnections.AddTableToListName, which is an alias. It may
            ' differ from the table just created.
            If AppConnections.AddTableToList = True Then
                Try
                    Dim view As ViewInfo = GlobalVars.RunInfo.ReturnView()
                    Dim vdmTable As VDMTable = ReturnVDMTableByAlias(view, AppConnections.AddTableToListName)
                    Dim vdmField As VDMField = GlobalVars.ReturnVDMField(vdmTable, FieldName)
                    ' If the field is missing from a database table, its columns are fetched again
                    ' before the second lookup. The table's own connection is used, or the
                    ' selected one when it is blank. Command tables are never re-fetched.
                    If vdmField Is Nothing AndAlso vdmTable IsNot Nothing AndAlso vdmTable.CommandTable = False Then
                        Dim tableConnection As String = vdmTable.Connection
                        If String.IsNullOrWhiteSpace(tableConnection) Then
                            tableConnection = AppConnections.SelectedConnection
                        End If
                        VDMLinking.GetTableFields(view, vdmTable.TableName, vdmTable.TableAlias, vdmTable.TablePrefix, tableConnection)
                        vdmField = GlobalVars.ReturnVDMField(vdmTable, FieldName)
                    End If
                    If vdmField Is Nothing Then
                        ' A field that is still missing raises an error. The Catch below turns it
                        ' into a logged error and a badge refresh instead of a crash.
                        Throw New InvalidOperationException("The field '" & FieldName & "' was not found in the current schema for table '" & AppConnections.AddTableToListName & "'.")
                    End If

                    Dim newField As New ReportField()
                    newField.Field = vdmField.FieldName
                    ' The prefix is split off the table name. For example, TableName "dbo.Orders"
                    ' with TablePrefix "dbo" gives Table "Orders" and Schema "dbo".
                    newField.Table = vdmTable.TableName.Replace(vdmTable.TablePrefix & ".", "")
                    newField.Schema = vdmTable.TablePrefix
                    newField.Type = "Data Field"
                    newField.Connection = AppConnections.SelectedConnection
                    ' The field joins view.ReportFields before InsertToList adds it to the field
                    ' list shown on screen.
                    view.ReportFields.Add(newField)

                    newField.InsertToList(True, view)
                Catch ex As Exception
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error adding field: " & ex.Message, False, "", "Error", 29639, cs2, Nothing)
                    PrepBadges()
                End Try
            End If

        Else
            ' A busy connection only logs a warning. No table or field is added.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "The connection: " & cs2.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19639, cs2, Nothing)

        End If
        ' These flags are reset on both branches, so AddTableToList is consumed by this one drop.
        GlobalVars.TableAddedForDrag = False
        AppConnections.InThread = False
        AppConnections.AddTableToList = False
        RefreshBuilderChatAfterReportDefinitionChange()

    End Sub

    ''' <summary>
    ''' Adds a database table, never a command table, and then adds every field of the table named
    ''' TableName in view T to T's report fields. The table itself is registered in
    ''' GlobalVars.RunInfo.View, so the field lookup in T only finds it when T holds that table.
    ''' </summary>
    Public Async Sub AddTableToReportWithFields(ByVal TableName As String, ByVal CTables As Boolean, ByVal T As ViewInfo)

        AppConnections.InThread = True

        ' Here the name is not stripped of "@CommandTable." before the lookup.
        TableName = GlobalVars.IdentifierLookupName(TableName)

        If ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never And GlobalVars.VDMReportTablesCreated = False Then
            VDMLinking.CreateReportTables(GlobalVars.RunInfo.View, True, False)
        End If

        Dim ConnectionInUse As Boolean = Await CheckConnectionInUseAsync(AppConnections.ReturnConnection(AppConnections.SelectedConnection), 5, "(Add Table)", False)


        Dim cs2 As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
        If ConnectionInUse = False Then

            Dim T2 As New VDMTable
            T2.TableName = TableName

            If GlobalVars.VDMSettings.MultipleDatabase = True Then
                T2.Connection = AppConnections.SelectedConnection
            End If

            SetVDMTablePrefix(T2)
            If CheckIfTableExists(T2) = False Then

                ReserveNewLinkingTableBounds(T2)

                GlobalVars.RunInfo.View.ReportTables.Add(T2)


                GlobalVars.RunInfo.View.SourceTables.Add(T2.TableAlias)
                T2.Connection = AppConnections.SelectedConnection

                VDMLinking.GetTableFields(GlobalVars.RunInfo.View, T2.TableName, T2.TableAlias, T2.TablePrefix, AppConnections.SelectedConnection)


                AddHistoricalLinks(T2)
                CreateTable(GlobalVars.RunInfo.View, T2.TableAlias, True)
                PanelLinking.Invalidate()

            End If

            ' If the table already existed, this returns the existing entry, and its current
            ' fields are the ones added.
            Dim TKD As VDMTable = ReturnVDMTable(T, TableName)
            For q1 As Integer = 0 To TKD.Fields.Count - 1
                ' Each field has its own Try, so one failure is logged with code 29839 and the
                ' loop continues with the next field.
                Try
                    Dim NewField As New ReportField
                    NewField.Field = TKD.Fields(q1).FieldName
                    NewField.Table = TKD.TableName.Replace(TKD.TablePrefix & ".", "")
                    NewField.Schema = TKD.TablePrefix
                    NewField.Type = "Data Field"
                    NewField.Connection = AppConnections.SelectedConnection
                    T.ReportFields.Add(NewField)
                    NewField.InsertToList(True, T)

                Catch ex As Exception
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error adding field: " & ex.Message, False, "", "Error", 29839, cs2, Nothing)
                    PrepBadges()
                End Try

            Next
            ' Grid layout restore is switched off after a bulk field add.
            GlobalVars.RestoreGridLayout = False


        Else
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "The connection: " & cs2.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19639, cs2, Nothing)

        End If

        ' Unlike the drag methods, TableAddedForDrag and AddTableToList are left unchanged.
        AppConnections.InThread = False
        RefreshBuilderChatAfterReportDefinitionChange()

    End Sub

    ''' <summary>
    ''' Works like AddTableAndFieldToReportDrag, except that when AddTableToList is set it adds
    ''' every field of the AddTableToListName table instead of one named field.
    ''' </summary>
    Public Async Sub AddTableToReportDrag(ByVal TableName As String, ByVal CTables As Boolean)

        AppConnections.InThread = True
        GlobalVars.TableAddedForDrag = True

        TableName = GlobalVars.IdentifierLookupName(TableName.Replace("@CommandTable.", ""))

        If ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never And GlobalVars.VDMReportTablesCreated = False Then
            VDMLinking.CreateReportTables(GlobalVars.RunInfo.View, True, False)
        End If

        Dim ConnectionInUse As Boolean = Await CheckConnectionInUseAsync(AppConnections.ReturnConnection(AppConnections.SelectedConnection), 5, "(Add Table)", False)


        Dim cs2 As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
        If ConnectionInUse = False Then

            Dim T2 As New VDMTable
            T2.TableName = TableName

            If GlobalVars.VDMSettings.MultipleDatabase = True Then
                T2.Connection = AppConnections.SelectedConnection
            End If

            SetVDMTablePrefix(T2)
            If CheckIfTableExists(T2) = False Then

                ReserveNewLinkingTableBounds(T2)

                GlobalVars.RunInfo.View.ReportTables.Add(T2)


                GlobalVars.RunInfo.View.SourceTables.Add(T2.TableAlias)
                T2.Connection = AppConnections.SelectedConnection

                If CTables = True Then
                    ' Only the marker is removed from the name here, so any double quotes stay in
                    ' the .vdmct file name.
                    If System.IO.File.Exists(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables" & "\" & AppConnections.SelectedConnection & "\" & TableName.Replace("@CommandTable.", "") & ".vdmct") = True Then

                        Dim NewC As New CTable
                        NewC.ReadCommandTable(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables" & "\" & AppConnections.SelectedConnection & "\" & T2.TableName.Replace("@CommandTable.", "") & ".vdmct")

                        NewC.Name = T2.TableName.Replace("@CommandTable.", "")
                        T2.Fields = New List(Of VDMField)
                        For f = 0 To NewC.CValues.Count - 1
                            Dim NewF As New VDMField
                            If cs2.DConnection.Type = "Snowflake" Then
                                NewF.FieldName = Chr(34) & NewC.CValues(f).Name & Chr(34)
                            Else
                                If GlobalVars.IdentifierNeedsDelimiters(NewC.CValues(f).Name) = True Then
                                    NewF.FieldName = Chr(34) & NewC.CValues(f).Name & Chr(34)
                                Else
                                    NewF.FieldName = NewC.CValues(f).Name
                                End If
                            End If

                            NewF.DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype(NewC.CValues(f).DataType)
                            T2.Fields.Add(NewF)

                        Next

                        Dim T1 As Boolean = False
                        For r = 0 To GlobalVars.RunInfo.View.CommandTables.Count - 1
                            If GlobalVars.RunInfo.View.CommandTables(r).Name = T2.TableName Then
                                GlobalVars.RunInfo.View.CommandTables(r) = NewC
                                T1 = True
                                Exit For
                            End If
                        Next
                        If T1 = False Then
                            GlobalVars.RunInfo.View.CommandTables.Add(NewC)
                        End If

                        T2.CommandTable = True


                    End If
                Else
                    VDMLinking.GetTableFields(GlobalVars.RunInfo.View, T2.TableName, T2.TableAlias, T2.TablePrefix, AppConnections.SelectedConnection)

                End If


                AddHistoricalLinks(T2)
                CreateTable(GlobalVars.RunInfo.View, T2.TableAlias, True)
                PanelLinking.Invalidate()


            End If

            If AppConnections.AddTableToList = True Then
                Dim T As ViewInfo = GlobalVars.RunInfo.ReturnView()
                ' The table is looked up by name with ReturnVDMTable, not by alias.
                Dim TKD As VDMTable = ReturnVDMTable(T, AppConnections.AddTableToListName)
                ' One Try covers the whole loop. The first failing field, logged with code 29939,
                ' stops the remaining fields from being added.
                Try
                    For q1 As Integer = 0 To TKD.Fields.Count - 1

                        Dim NewField As New ReportField
                        NewField.Field = TKD.Fields(q1).FieldName
                        NewField.Table = TKD.TableName.Replace(TKD.TablePrefix & ".", "")
                        NewField.Schema = TKD.TablePrefix
                        NewField.Type = "Data Field"
                        NewField.Connection = AppConnections.SelectedConnection
                        T.ReportFields.Add(NewField)
                        NewField.InsertToList(True, T)

                    Next
                Catch ex As Exception
                    GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error adding field: " & ex.Message, False, "", "Error", 29939, cs2, Nothing)
                    PrepBadges()
                End Try
            End If

        Else
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "The connection: " & cs2.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19639, cs2, Nothing)

        End If
        GlobalVars.TableAddedForDrag = False
        AppConnections.InThread = False
        AppConnections.AddTableToList = False
        RefreshBuilderChatAfterReportDefinitionChange()

    End Sub

    ''' <summary>
    ''' Adds a database table for a caller that supplies its own connection, retry count and caller
    ''' name. If the connection is busy, it shows a message box as well as logging. The table is
    ''' added only to ReportTables, not to SourceTables, and no report fields are added.
    ''' </summary>
    Public Async Sub AddTableToLinkingPanel(ByVal cs As ConnectionSchema, ByVal Retries As Integer, ByVal CallerName As String, ByVal TableName As String)

        Try
            AppConnections.InThread = True

            ' Retries and CallerName are passed straight through to the busy check.
            Dim ConnectionInUse As Boolean = Await CheckConnectionInUseAsync(cs, Retries, CallerName, False)

            If ConnectionInUse = True Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "The connection: " & cs.ConnectionName & " is in use. Adding table has been canceled.", False, "", "Warning", 19636, cs, Nothing)
                DevExpress.XtraEditors.XtraMessageBox.Show("The connection: " & cs.ConnectionName & " is in use. Adding table has been canceled. Please try again.", "Error Adding Table")
            Else
                ' The selected connection is reopened if it has closed. Tree images are reset and
                ' the connection is selected again before any fields are read.
                If AppConnections.Closed(AppConnections.SelectedConnection) Then

                    AppConnections.ReOpenConnection(AppConnections.SelectedConnection)
                    ResetTVFilesImages()
                    AppConnections.SetConnection(AppConnections.SelectedConnection)

                End If

                Dim T2 As New VDMTable
                T2.TableName = TableName
                SetVDMTablePrefix(T2)

                Dim i As Integer = 0
                ' The counter starts at 0 and goes up by one on each call until the two-argument
                ' CheckIfTableExists returns True. The table is then added whatever counter value
                ' ended the loop.
                Do Until CheckIfTableExists(T2, i)
                    i += 1
                Loop

                ReserveNewLinkingTableBounds(T2)

                GlobalVars.RunInfo.View.ReportTables.Add(T2)

                ' Columns are fetched with the selected connection, even though the busy check
                ' used cs.
                VDMLinking.GetTableFields(GlobalVars.RunInfo.View, T2.TableName, T2.TableAlias, T2.TablePrefix, AppConnections.SelectedConnection)

                AddHistoricalLinks(T2)
                CreateTable(GlobalVars.RunInfo.View, T2.TableAlias, True)
                PanelLinking.Invalidate()

                ' cs leaves LoadingTableFields on the success branch or on an exception.
                AppConnections.LoadingTableFields.Remove(cs)
            End If

            ' InThread is cleared here on both the busy and success branches. The Catch clears it
            ' itself, because an exception skips this line.
            AppConnections.InThread = False

        Catch ex As Exception
            AppConnections.InThread = False
            ' On failure cs is taken out of LoadingTableFields and the message is shown to the
            ' user. Nothing that was already added to ReportTables is rolled back.
            AppConnections.LoadingTableFields.Remove(cs)
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message, "Error Adding Table")
        End Try
    End Sub
End Class
