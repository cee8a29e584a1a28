' Builds the tree nodes for one MSSQL connection's tables and their columns. Rows are sorted by
' table name and filtered by the connection's schema list and the global table filter. Each kept
' table gets a node, optionally under a schema node, in three trees: files, advanced-query files
' and advanced-query fields. The table is also added to the selected connection's table list.
' Unless quick logon is on, matching rows from the connection's SchemaColumns then become column
' nodes under each table node. Option Compare Text makes the "=" string comparisons here
' case-insensitive.
Option Compare Text

Imports System.Collections.Generic
Imports System.Data
Imports DevExpress.XtraTreeList.Nodes

Partial Module PopulateTables
    Private Sub PopulateMSSQLConnectionTables(ByVal Table As DataTable, ByVal Connection As ConnectionSchema, ByVal Type As String, ByVal ParentNode As TreeListNode)
        Dim SCSOB As String = ""
        Dim SCSCB As String = ""

        ' These opening and closing quote characters are passed to every column-node call, so
        ' column identifiers are wrapped either in brackets or in double quotes.
        If GlobalVars.VDMSettings.SCSBrackets Then
            SCSOB = "["
            SCSCB = "]"
        Else
            SCSOB = """"
            SCSCB = """"
        End If

        'sort the table in order of table name
        Dim Nm As String = Table.Columns.Item(2).ColumnName

        ' DataView.ToTable returns a new sorted table, and only the local parameter is rebound to
        ' it.
        Table = (New DataView(Table) With {.Sort = Nm & " ASC"}).ToTable()

        For i As Integer = 0 To Table.Rows.Count - 1
            ' TN combines connection, schema and table and is used only for the filter test, while
            ' SN and TableName become node text.
            Dim TN As String = SetNodeValue(Connection, Table.Rows(i).Item(1).ToString, Table.Rows(i).Item(2).ToString)
            Dim SN As String = SetNodeValue(Table.Rows(i).Item(1).ToString)
            Dim TableName As String = SetNodeValue(Table.Rows(i).Item(2).ToString)

            Dim CNode = ParentNode
            Dim AQFNode As TreeListNode
            Dim AQFFieldNode As TreeListNode

            If ParentNode Is Nothing Then
                AQFNode = Nothing : AQFFieldNode = Nothing
            Else
                ' The advanced-query parents are found by matching their "Tables" field against
                ' the first value of the files-tree parent.
                AQFNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                AQFFieldNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' A table passes when the connection lists no schemas or lists this one, and when the
            ' filter is empty or occurs anywhere in TN regardless of case; for example, filter
            ' "cust" matches a TN containing "CUSTOMER".
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(SN)) AndAlso (GlobalVars.TableFilterLocate = "" Or TN.ToUpper.Contains(GlobalVars.TableFilterLocate.ToUpper)) Then

                ' With schema prefixing, each tree reuses an existing schema node or appends a new
                ' one, and the table list gets "schema.table", such as "dbo.Orders"; otherwise it
                ' gets the bare table name.
                If Connection.DConnection.PrefixSchema Then
                    If CheckSchemaAdded(VDMMain.tvFiles, SN, Connection.ConnectionName) Then
                        CNode = ReturnSchemaNode(VDMMain.tvFiles, SN, Connection.ConnectionName)
                        AQFNode = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, SN, Connection.ConnectionName)
                        AQFFieldNode = ReturnSchemaNode(VDMMain.tvAdvQueryFields, SN, Connection.ConnectionName)
                    Else
                        CNode = AppendNode(SN, "TVFiles", "Schema", CNode)
                        AQFNode = AppendNode(SN, "TVAdvQueryFiles", "Schema", AQFNode)
                        AQFFieldNode = AppendNode(SN, "TVAdvQueryFields", "Schema", AQFFieldNode)
                    End If
                    GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(SN & "." & TableName)
                Else
                    GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(TableName)
                End If

                ' The table node is appended in all three trees, under the schema node when one
                ' was chosen.
                Dim TFNode As TreeListNode = AppendNode(TableName, "TVFiles", Type, CNode)
                Dim AQTFilesNode As TreeListNode = AppendNode(TableName, "TVAdvQueryFiles", Type, AQFNode)
                Dim AQTFieldsNode As TreeListNode = AppendNode(TableName, "TVAdvQueryFields", Type, AQFFieldNode)

                ' Quick logon stops here, leaving the table nodes without column children.
                If GlobalVars.QuickLogon = False Then

                    Dim cdata As DataTable = New DataTable
                    ' The query is lazy: it runs again for both Any and CopyToDataTable. Schema
                    ' values are normalised with SetNodeValue so they compare like SN.
                    Dim cols = From Desc As DataRow In Connection.SchemaColumns Where Desc.Item("TABLE_NAME") = TableName AndAlso SetNodeValue(Desc.Item("TABLE_SCHEMA").ToString) = SN Select Desc

                    ' CopyToDataTable throws on an empty sequence, so a table with no matching
                    ' columns is skipped.
                    If cols.Any Then
                        cdata = cols.CopyToDataTable()
                        Dim ZeroCols As New List(Of String)
                        Dim DistCols As New List(Of String)
                        'Extract the fields and the data types
                        cdata = (New DataView(cdata) With {.Sort = "COLUMN_NAME ASC"}).ToTable()
                        ' Rows are read by position: column 3 feeds the node name, and columns 5
                        ' and 8 are passed through unchanged to all three node builders.
                        For Each row In cdata.Rows
                            If row(1) Is DBNull.Value Then
                                Dim AdvQueryDataType As Boolean = False
                                Dim Combos As Boolean = False
                                If ZeroCols.Contains(row(3).ToString()) Then AdvQueryDataType = True
                                If DistCols.Contains(row(3).ToString()) Then Combos = True
                                CreateNode(row(3), SCSOB, SCSCB, TFNode, row(5), AdvQueryDataType, Combos, row(8))
                                CreateAdvQueryNode(row(3), SCSOB, SCSCB, AQTFilesNode, row(5), AdvQueryDataType, Combos, row(8))
                                CreateAdvQueryFieldsNode(row(3), SCSOB, SCSCB, AQTFieldsNode, row(5), AdvQueryDataType, Combos, row(8))
                            Else
                                Dim AdvLookup As Boolean = False
                                Dim Combos As Boolean = False
                                If ZeroCols.Contains(row(3).ToString()) Then AdvLookup = True
                                If DistCols.Contains(row(3).ToString()) Then Combos = True
                                'Prepare the fields and names for the node
                                CreateNode(row(3), SCSOB, SCSCB, TFNode, row(5), AdvLookup, Combos, row(8))
                                CreateAdvQueryNode(row(3), SCSOB, SCSCB, AQTFilesNode, row(5), AdvLookup, Combos, row(8))
                                CreateAdvQueryFieldsNode(row(3), SCSOB, SCSCB, AQTFieldsNode, row(5), AdvLookup, Combos, row(8))
                            End If
                        Next
                    End If
                End If
            End If
        Next
    End Sub
End Module
