' Adds a named table to the designer's selected view, but only after checking that the selected
' connection is not in use. It can also register one of the table's fields in the view's report
' field list. A new table's fields come from a saved command-table XML file when
' CreateTableCommand is True, or from AddCommandTableToView_Oracle otherwise.
' DesignerState.InThread and IsMySelObjChangedBlock stay raised for the whole call and are cleared
' at the end, along with DesignerState.AddTableToList. Option Compare Text makes every string
' comparison case-insensitive, including the ORACLE type check and command-table name matching.
Option Compare Text

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Connection"

    Shadows Async Sub AddTableToView_CommandTable_Click_ORACLEAsync(TaName As String, AF_Name As String, CreateTableCommand As Boolean)
        DesignerState.InThread = True
        IsMySelObjChangedBlock = True
        ' Removes the "<Prefix>." placeholder, so "<Prefix>.ORDERS" becomes "ORDERS"; names
        ' without it pass through unchanged.
        TaName = TaName.Replace("<" & "Prefix>" & "." & "", "")
        ' The executed-grid state is changed only when no progress bar is showing and the backup
        ' database is not in use.
        If ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never And UseBackupDB = False Then
            SetExecutedVisGridForTable(SelectedView.View, True, False)
        End If
        Dim o = Await CheckConnectionInUseAsync(DesignerState.ReturnConnection(DesignerState.SelectedConnection), 5, "$ADMIN_ToolsReportConnectionLost", False)


        Dim RetConnection = DesignerState.ReturnConnection(DesignerState.SelectedConnection)
        ''かならずチェックいれる
        If o = False Then
            Dim aTable As New VDMTable
            aTable.TableName = TaName
            Dim SelectedTable As VDMTable = aTable
            If AppConfig.MultipleDatabase Then
                SelectedTable.Connection = DesignerState.SelectedConnection
            End If
            CreateTable(SelectedTable)
            ' A table already used in the view is not added again, but the add-to-list step below
            ' still runs for it.
            If TableHasBeenUsedBefore(SelectedTable) = False Then
                SelectedView.View.ReportTables.Add(SelectedTable)
                Dim TableSourceIndex As Integer = SelectedView.View.SourceTables.Add(SelectedTable.TableAlias)
                ' Once the table is new, its connection is set to the selected connection whether
                ' or not MultipleDatabase is on.
                SelectedTable.Connection = DesignerState.SelectedConnection
                If CreateTableCommand Then
                    ' The file path is CommandTablesDirectory\Tables\<connection>\<name without
                    ' prefix or double quotes>.xml. If no such file exists, the table gets no
                    ' fields here and CommandTable stays unset.
                    If IO.File.Exists(AppConfig.CommandTablesDirectory & "\Tables\" & DesignerState.SelectedConnection &
                                      "\" & TaName.Replace("<Prefix>" & ".", "").Replace(Chr(34), "") & ".xml") Then
                        Dim cTable As CTable
                        cTable = New CTable
                        cTable.ReadCommandTable(AppConfig.CommandTablesDirectory & "\Tables\" & DesignerState.SelectedConnection &
                                               "\" & SelectedTable.TableName.Replace("<Prefix>" & ".", "").Replace(Chr(34), "") & ".xml")
                        cTable.Name = SelectedTable.TableName.Replace("<Prefix>" & ".", "")
                        SelectedTable.Fields = New List(Of VDMField)
                        For ColumnCount = 0 To cTable.CValues.Count - 1
                            Dim aField As New VDMField
                            ' Oracle column names are always wrapped in double quotes. Other
                            ' databases quote a name only when it contains a space, so "Order
                            ' Date" is quoted and OrderID is not.
                            If RetConnection.DConnection.Type = "ORACLE" Then
                                aField.FieldName = "" & Chr(34) & cTable.CValues.Item(ColumnCount).Name & Chr(34) & ""
                            Else
                                If cTable.CValues.Item(ColumnCount).Name.Contains(" ") Then
                                    aField.FieldName = "" & Chr(34) & cTable.CValues.Item(ColumnCount).Name & Chr(34) & ""
                                Else
                                    aField.FieldName = cTable.CValues.Item(ColumnCount).Name
                                End If
                            End If
                            aField.DataTypeIndex = ConvStrToDataTypeIndex(cTable.CValues.Item(ColumnCount).DataType)
                            SelectedTable.Fields.Add(aField)
                        Next
                        Dim CommandTableAdded As Boolean = False
                        ' A command table with the same name, matched case-insensitively, is
                        ' replaced in place. Only when none matches is the new one appended, which
                        ' keeps names unique in the list.
                        For ViewTableCount = 0 To SelectedView.View.CommandTables.Count - 1
                            If SelectedView.View.CommandTables.Item(ViewTableCount).Name = SelectedTable.TableName Then
                                SelectedView.View.CommandTables.Item(ViewTableCount) = cTable
                                CommandTableAdded = True
                                Exit For
                            End If
                        Next
                        If Not CommandTableAdded Then
                            SelectedView.View.CommandTables.Add(cTable)
                        End If
                        SelectedTable.CommandTable = True
                    End If
                Else
                    AddCommandTableToView_Oracle(SelectedView.View, SelectedTable.TableName, SelectedTable.TableAlias, SelectedTable.TablePrefix, DesignerState.SelectedConnection)
                End If
                CreateTable(SelectedView.View, SelectedTable.TableAlias, True)
                FindTableOrder(SelectedTable)
                ' Invalidate forces the linking panel to repaint so the new table appears.
                PanelLinking.Invalidate()
            End If
            ' Looks up the table named by DesignerState.AddTableToListName and its field AF_Name,
            ' then adds a FIELD report field. Any failure in the lookup or insert shows the error
            ' and resets the add-to-list state.
            If DesignerState.AddTableToList Then
                Try
                    Dim aView = SelectedView.ReturnView()
                    Dim listTable = Find_Table(aView, DesignerState.AddTableToListName)
                    Dim bField = Find_Field_Names(listTable, AF_Name)
                    Dim aReportField As ReportField = New ReportField
                    aReportField.Field = bField.FieldName
                    ' The schema prefix is stripped from the name, so TableName "HR.EMP" with
                    ' prefix "HR" stores Table "EMP" and Schema "HR".
                    aReportField.Table = listTable.TableName.Replace(listTable.TablePrefix & ".", "")
                    aReportField.Schema = listTable.TablePrefix
                    aReportField.Type = "FIELD"
                    aReportField.Connection = DesignerState.SelectedConnection
                    aView.ReportFields.Add(aReportField)
                    aReportField.InsertToList(True, aView)
                Catch ex As Exception
                    MessageBox(ReportDesignerTitle, SelectedView.View.ViewName, "$ADMIN_ToolsErrorDescription" & ex.Message, False, "", "$Buttons_OK", 29639, RetConnection)
                    ResetAddTableToList()
                End Try
            End If
        Else
            MessageBox(ReportDesignerTitle, SelectedView.View.ViewName, "$VDM_ConnectionWith" & RetConnection.ConnectionName & "$ADMIN_ToolsIsInUse", False, "", "$Buttons_OK", 19639, RetConnection)
        End If
        IsMySelObjChangedBlock = False
        DesignerState.InThread = False
        ' AddTableToList is cleared here so a later table add does not insert a field unless the
        ' flag is set again.
        DesignerState.AddTableToList = False
    End Sub
#End Region


End Class
End Namespace
