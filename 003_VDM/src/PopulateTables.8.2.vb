' Builds the table and column nodes for one ODBC connection in three tree lists at once: the file
' tree, the advanced-query files tree and the advanced-query fields tree. The incoming table list
' is sorted by table name and then filtered by the connection's schema list and TableFilterLocate.
' An optional schema node is placed above each table in every tree. Unless QuickLogon is set, each
' table's columns come from the cached Connection.SchemaColumns, flagged with index and
' primary-key membership read from the driver. Option Compare Text makes the = string tests here
' case-insensitive.
Option Compare Text

Imports DevExpress.XtraTreeList.Nodes
Imports Newtonsoft.Json


Partial Module PopulateTables

    Private Sub PopulateODBCConnectionTables(ByVal Table As DataTable, ByVal Connection As ConnectionSchema, ByVal Type As String, ByVal ParentNode As TreeListNode)
        Dim SCSChar1 As String = ""
        Dim SCSChar2 As String = ""
        ' The quote pair is handed to every column-node builder, so column names get either
        ' bracket or double-quote delimiters.
        If VDMSettings.SCSBrackets = True Then
            SCSChar1 = "["
            SCSChar2 = "]"
        Else
            SCSChar1 = ControlChars.Quote
            SCSChar2 = ControlChars.Quote
        End If

        'Sort data
        Dim ColumnName As String = ""
        ' Sorts on the third column by its name. For example, tables "Orders" and "Accounts" come
        ' out as Accounts, then Orders, which sets the order of the tree nodes.
        ColumnName = Table.Columns.Item(2).ColumnName
        Dim DataView As DataView = New DataView(Table)
        DataView.Sort = ColumnName + " " + "ASC"
        Table = DataView.ToTable

        Dim WRSchema As DataTable
        If Connection.DConnection.Type = "QuaneVo" Then
            ' For "QuaneVo" connections the source information is JSON from WRServices,
            ' deserialized into a DataTable. Reading .Result blocks until the call finishes.
            WRSchema = JsonConvert.DeserializeObject(Of DataTable)(WRServices.WRGetDatabaseInformation(Connection).Result)
        Else
            WRSchema = Connection.DConnection.Connection.GetSchema("DataSourceInformation")
        End If

        For co As Integer = 0 To Table.Rows.Count - 1
            Dim TableName As String
            Dim SchemaName As String
            ' The three-argument result feeds only the filter test. The one-argument results below
            ' name the schema and table nodes.
            SchemaName = SetNodeValue(Connection, Table.Rows(co).Item(1).ToString, Table.Rows(co).Item(2).ToString)

            Dim Schema As String
            Schema = SetNodeValue(Table.Rows(co).Item(1).ToString)
            TableName = SetNodeValue(Table.Rows(co).Item(2).ToString)

            Dim SNode1 As TreeListNode = ParentNode
            Dim SNode2 As TreeListNode
            Dim SNode3 As TreeListNode
            ' Without a parent, new nodes are added at the root of every tree. With one, the
            ' matching parent in the other two trees is found by its "Tables" value.
            If ParentNode Is Nothing Then
                SNode2 = Nothing
                SNode3 = Nothing
            Else
                SNode2 = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                SNode3 = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' An empty schema list admits every schema. An empty filter admits every table.
            ' Otherwise the filter is a case-insensitive substring test.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(Schema)) AndAlso (TableFilterLocate = "" Or SchemaName.ToUpper.Contains(TableFilterLocate.ToUpper)) Then

                If Connection.DConnection.PrefixSchema = True Then

                    ' An existing schema node for this connection is reused in all three trees, so
                    ' tables sharing a schema sit under one node.
                    If CheckSchemaAdded(VDMMain.tvFiles, Schema, Connection.ConnectionName) Then
                        SNode1 = ReturnSchemaNode(VDMMain.tvFiles, Schema, Connection.ConnectionName)
                        SNode2 = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, Schema, Connection.ConnectionName)
                        SNode3 = ReturnSchemaNode(VDMMain.tvAdvQueryFields, Schema, Connection.ConnectionName)
                    Else
                        SNode1 = AppendNode(Schema, "TVFiles", "Schema", SNode1)
                        SNode2 = AppendNode(Schema, "TVAdvQueryFiles", "Schema", SNode2)
                        SNode3 = AppendNode(Schema, "TVAdvQueryFields", "Schema", SNode3)
                    End If

                End If

                Dim TNode1 As TreeListNode = AppendNode(TableName, "TVFiles", Type, SNode1)
                Dim TNode2 As TreeListNode = AppendNode(TableName, "TVAdvQueryFiles", Type, SNode2)
                Dim TNode3 As TreeListNode = AppendNode(TableName, "TVAdvQueryFields", Type, SNode3)

                ' Records the name under AppConnections.SelectedConnection, not under the
                ' Connection argument.
                AppConnections.TableList(AppConnections.SelectedConnection).Add(TableName)

                ' With QuickLogon, only table nodes are built and no columns are read.
                If Not QuickLogon Then

                    Dim Table2 As DataTable = New DataTable

                    Dim PrimaryKeys As DataTable
                    Dim Indexes As DataTable

                    ' Columns come from the cached SchemaColumns, matched on schema and table name. With
                    ' no match the table node gets no children.
                    Dim RowSchema As String = Table.Rows(co).Item(1).ToString
                    Dim SchemaQuery = From Desc In Connection.SchemaColumns Where Desc("table_Name") = TableName AndAlso Desc(1).ToString = RowSchema Select Desc
                    If SchemaQuery.Any Then

                        Table2 = SchemaQuery.CopyToDataTable

                        Dim IndexColumns As List(Of String) = New List(Of String)
                        Dim PrimaryColumns As List(Of String) = New List(Of String)

                        'Sort Data
                        Dim ColumnName2 As String = ""
                        ' Orders columns by the fourth field, which is also the name passed to the
                        ' node builders.
                        ColumnName2 = Table2.Columns.Item(3).ColumnName
                        Dim DataView2 As DataView = New DataView(Table2)
                        DataView2.Sort = ColumnName2 + " " + "ASC"
                        Table2 = DataView2.ToTable

                        ' Any failure while reading indexes or keys is swallowed. Columns are
                        ' still added, with the flags built from whatever was collected before the
                        ' error.
                        Try
                            If WRSchema.Rows(0).Item(1).ToString.ToUpper <> "UNIVERSE" Then
                                ' Restricts by schema and table name, leaving the catalog open.
                                Indexes = Connection.DConnection.Connection.GetSchema("Indexes", New String() {Nothing, If(RowSchema = "", Nothing, RowSchema), TableName})

                                For Each dr As DataRow In Indexes.Rows
                                    ' Field 8 of each index row is taken as the column name that
                                    ' the index covers.
                                    IndexColumns.Add(dr(8).ToString)
                                Next

                                PrimaryKeys = Connection.DConnection.Connection.GetSchema("PrimaryKeys", New String() {Nothing, If(RowSchema = "", Nothing, RowSchema), TableName})

                                For Each dr As DataRow In PrimaryKeys.Rows
                                    ' Field 3 of each primary-key row is taken as the key column's
                                    ' name.
                                    PrimaryColumns.Add(dr(3).ToString)
                                Next
                            End If
                        Catch ex As Exception

                        End Try

                        For Each dt As Object In Table2.Rows

                            If dt(1) Is DBNull.Value Then
                                Dim HasIndex As Boolean = False
                                Dim HasIndexPrimary As Boolean = False

                                ' A column is flagged when its name appears in the list. For
                                ' example, with IndexColumns holding "ID", a column named "ID"
                                ' gets HasIndex True.
                                If IndexColumns.Contains(dt(3).ToString) Then
                                    HasIndex = True
                                End If

                                If PrimaryColumns.Contains(dt(3).ToString) Then
                                    HasIndexPrimary = True
                                End If
                                ' Each column is added under the same table in all three trees,
                                ' with fields 5 and 8 passed along unchanged.
                                SmartFilteringProcessing.CreateNode(dt(3), SCSChar1, SCSChar2, TNode1, dt(5), HasIndex, HasIndexPrimary, dt(8))
                                SmartFilteringProcessing.CreateAdvQueryNode(dt(3), SCSChar1, SCSChar2, TNode2, dt(5), HasIndex, HasIndexPrimary, dt(8))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(dt(3), SCSChar1, SCSChar2, TNode3, dt(5), HasIndex, HasIndexPrimary, dt(8))
                            Else
                                Dim HasIndex As Boolean = False
                                Dim HasIndexPrimary As Boolean = False

                                If IndexColumns.Contains(dt(3).ToString) Then
                                    HasIndex = True
                                End If

                                If PrimaryColumns.Contains(dt(3).ToString) Then
                                    HasIndexPrimary = True
                                End If
                                SmartFilteringProcessing.CreateNode(dt(3), SCSChar1, SCSChar2, TNode1, dt(5), HasIndex, HasIndexPrimary, dt(8))
                                SmartFilteringProcessing.CreateAdvQueryNode(dt(3), SCSChar1, SCSChar2, TNode2, dt(5), HasIndex, HasIndexPrimary, dt(8))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(dt(3), SCSChar1, SCSChar2, TNode3, dt(5), HasIndex, HasIndexPrimary, dt(8))

                            End If

                        Next
                    End If

                End If

            End If
        Next

    End Sub

End Module
