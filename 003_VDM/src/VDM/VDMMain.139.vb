' Two async handlers add a database table to the active view tab. Each first awaits
' CheckConnectionInUseAsync and logs and stops if the connection is busy. Otherwise it builds a
' VDMTable, resolves it against the view tree, adds it to the view's ReportTables, draws it with
' CreateTable and repaints PanelLinking. ViewTablesOfConnectionAsync can instead fill the fields
' from a saved command-table file, and can copy a named table's fields into ReportFields. Both set
' VDMVM.InThread while they work and clear it when they end. Option Compare Text makes the =
' comparisons here, such as command table names, case-insensitive.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraTreeList.Columns

Namespace VDM
Partial Public Class VDMMain
    Inherits RibbonForm

    Private Async Sub ViewTablesOfConnectionAsync(ByVal TableName As String, ByVal IsSavingConfiguration As Boolean)

        ' Both busy flags are set before the first Await, so they are already up while the
        ' connection check is pending.
        VDMVM.InThread = True
        InThread = True
        TableName = TableName.Replace(C0218, "")

        ' The active view is reopened only when the progress bar is hidden and no view-table add
        ' is already under way.
        If ProgressBar1.Visibility = BarItemVisibility.Never And Not IsAddingViewTable Then
            OpenViewTable(ActiveViewTab.View, True, False)
        End If
        ' The value 5 is passed as the seconds argument that AddTableOfConnectionAsync names
        ' Seconds.
        Dim isTableInUse As Boolean = Await CheckConnectionInUseAsync(VDMVM.ReturnConnection(VDMVM.SelectedConnection), 5, "", False)
        Dim C = VDMVM.ReturnConnection(VDMVM.SelectedConnection)
        If Not isTableInUse Then
            Dim NewTable = New VDMTable() With {.TableName = TableName}
            Dim CTable As CTable
            If VDMM.MultipleDatabase Then
                NewTable.Connection = VDMVM.SelectedConnection
            End If
            GetViewTableTree(NewTable)
            ' The table is created, registered and drawn only when CheckViewTree returns False; on
            ' True nothing is added, but the AddTableToList step below still runs.
            If Not CheckViewTree(NewTable) Then
                CreateTempViewTable(NewTable)
                ActiveViewTab.View.ReportTables.Add(NewTable)
                ActiveViewTab.View.SourceTables.Add(NewTable.TableAlias)
                NewTable.Connection = VDMVM.SelectedConnection
                ' When saving configuration, fields come from a command-table file whose path is
                ' built from CommandTablesDirectory, the selected connection and the table name.
                ' If that file is absent, the table gets no fields here and is not marked as a
                ' command table.
                If IsSavingConfiguration Then
                    If IO.File.Exists(VDMM.CommandTablesDirectory & C0203 & VDMVM.SelectedConnection & C0204 & TableName.Replace(C0218, "") & C0161) Then
                        CTable = New CTable
                        CTable.ReadCommandTable(VDMM.CommandTablesDirectory & C0203 & VDMVM.SelectedConnection & C0204 & NewTable.TableName.Replace(C0218, "") & C0161)
                        CTable.Name = NewTable.TableName.Replace(C0218, "")
                        Dim TableField As VDMField
                        NewTable.Fields = New List(Of VDMField)
                        For T = 0 To CTable.CValues.Count - 1
                            TableField = New VDMField
                            ' A field name is wrapped in C0059 on both sides when the connection
                            ' type equals C0222 or the name contains C0091; otherwise it is kept
                            ' exactly as read from the file.
                            If C.DConnection.Type = C0222 Then
                                TableField.FieldName = C0059 & CTable.CValues(T).Name & C0059
                            ElseIf CTable.CValues(T).Name.Contains(C0091) Then
                                TableField.FieldName = C0059 & CTable.CValues(T).Name & C0059
                            Else
                                TableField.FieldName = CTable.CValues(T).Name
                            End If
                            ' The file's data type is converted through VDMDataType and stored as
                            ' a string in DataTypeIndex.
                            TableField.DataTypeIndex = CType(VDMDataType.ConvertToVDMDataType(CTable.CValues(T).DataType), String)
                            NewTable.Fields.Add(TableField)
                        Next
                        Dim IsCommandTableAdded = False
                        ' An existing command table with the same name is replaced in place, so
                        ' this path never gives the view two entries for one table; a new entry is
                        ' appended only when none matched.
                        For l = 0 To ActiveViewTab.View.CommandTables.Count - 1
                            If ActiveViewTab.View.CommandTables.Item(l).Name = NewTable.TableName Then
                                ActiveViewTab.View.CommandTables.Item(l) = CTable
                                IsCommandTableAdded = True
                                Exit For
                            End If
                        Next
                        If Not IsCommandTableAdded Then
                            ActiveViewTab.View.CommandTables.Add(CTable)
                        End If
                        NewTable.CommandTable = True
                    End If
                Else
                    CreateAndEditTable(ActiveViewTab.View, NewTable.TableName, NewTable.TableAlias, NewTable.TablePrefix, VDMVM.SelectedConnection)
                End If
                CreateTable(ActiveViewTab.View, NewTable.TableAlias, True)
                PanelLinking.Invalidate()
            End If

            ' This step runs whether or not a table was added above. Each field of the table found
            ' by AddTableToListName becomes a ReportField. Its Table has TablePrefix stripped when
            ' a prefix is set, so prefix "dbo." on "dbo.Orders" gives "Orders".
            If VDMVM.AddTableToList Then
                Dim TargetView As ViewInfo = ActiveViewTab.ReturnView()
                Dim ListTable As VDMTable = FindTable(TargetView, VDMVM.AddTableToListName)
                Try
                    For F = 0 To ListTable.Fields.Count - 1
                        Dim _DField As New ReportField() With {.Field = ListTable.Fields(F).FieldName, .Table = If(String.IsNullOrEmpty(ListTable.TablePrefix & ""), ListTable.TableName, ListTable.TableName.Replace(ListTable.TablePrefix & "", "")), .Schema = ListTable.TablePrefix, .Type = C0374, .Connection = VDMVM.SelectedConnection}
                        TargetView.ReportFields.Add(_DField)
                        _DField.InsertToList(True, TargetView)
                    Next
                Catch ex As Exception
                    ' Fields added before the exception stay in ReportFields; ClearFields runs
                    ' after the log entry.
                    WriteLogFile(ExceptionsFile, ActiveViewTab.View.ViewName, "" & ex.Message, False, "", C0126, 29939, C)
                    ClearFields()
                End Try
            End If
        Else
            WriteLogFile(ExceptionsFile, ActiveViewTab.View.ViewName, C0479 & C.ConnectionName & C0537, False, "", C0484, 19639, C)
        End If
        InThread = False
        VDMVM.InThread = False
        ' Clearing AddTableToList makes the field copy happen once per request.
        VDMVM.AddTableToList = False

    End Sub

    Private Async Sub AddTableOfConnectionAsync(ByVal CSchema As ConnectionSchema, ByVal Seconds As Integer, ByVal Caller As String, ByVal TableName As String)

        ' The Catch shows the exception message, resets VDMVM.InThread and removes the schema from
        ' LoadingTableFields.
        Try
            VDMVM.InThread = True
            Dim isTableInUse As Boolean = Await CheckConnectionInUseAsync(CSchema, Seconds, Caller, False)
            ' A busy connection is logged and shown in a message box, and no table is built.
            If isTableInUse Then
                WriteLogFile(ExceptionsFile, ActiveViewTab.View.ViewName, C0479 & CSchema.ConnectionName & C0537, False, "", C0484, 19636, CSchema)
                XtraMessageBox.Show("", C0479 & CSchema.ConnectionName & "")
            Else
                ' A closed selected connection is reopened and set again, and the file tree images
                ' are reset, before the table is built.
                If VDMVM.Closed(VDMVM.SelectedConnection) Then
                    VDMVM.ReOpenConnection(VDMVM.SelectedConnection)
                    ResetTVFilesImages()
                    VDMVM.SetConnection(VDMVM.SelectedConnection)
                End If
                Dim NewTable = New VDMTable() With {.TableName = TableName}
                GetViewTableTree(NewTable)
                Dim Index As Integer = 0
                ' CheckViewTree is tried with Index 0, 1, 2 and so on until it returns True. The
                ' table is then always added, unlike the method above, where a True result skips
                ' the add.
                While Not CheckViewTree(NewTable, Index)
                    Index += 1
                End While
                CreateTempViewTable(NewTable)
                ActiveViewTab.View.ReportTables.Add(NewTable)
                CreateAndEditTable(ActiveViewTab.View, NewTable.TableName, NewTable.TableAlias, NewTable.TablePrefix, VDMVM.SelectedConnection)
                CreateTable(ActiveViewTab.View, NewTable.TableAlias, True)
                PanelLinking.Invalidate()
                ' The schema leaves LoadingTableFields on this path or on an exception; when the
                ' connection is busy it stays listed.
                VDMVM.LoadingTableFields.Remove(CSchema)
            End If
            VDMVM.InThread = False
        Catch ex As Exception
            VDMVM.InThread = False
            VDMVM.LoadingTableFields.Remove(CSchema)
            XtraMessageBox.Show(ex.Message)
        End Try

    End Sub

End Class
End Namespace
