' Fills three tree views (files, advanced query files and advanced query fields) with a
' connection's tables and, unless quick logon is on, with each table's columns. Table rows are
' sorted, then each row is checked against the configured schemas, the available schemas and the
' locate filter. Rows that pass get optional schema grouping nodes, one table node per tree, and
' an entry in the selected connection's table list. Columns come from Connection.SchemaColumns and
' are flagged from index and primary-key lookups before SmartFilteringProcessing builds their
' nodes. Option Compare Text makes VB's = and <> on strings case-insensitive, including the LINQ
' filter below.
Option Compare Text

Imports Newtonsoft.Json

Partial Module PopulateTables

#Region "Tables - Snowflake"
    Private Sub PopulateSnowflakeConnectionTables(Table As DataTable, Connection As ConnectionSchema, Type As String, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        ' The start and end delimiters are handed to every column node builder: brackets when the
        ' SCSBrackets setting is on, otherwise double quotes.
        Dim SV As String = ""
        Dim EV As String = ""
        If GlobalVars.VDMSettings.SCSBrackets Then
            SV = "["
            EV = "]"
        Else
            SV = """"
            EV = """"
        End If

        ' Sorting on column index 2 lists tables in ascending order of the same value that is
        ' later read as the table name.
        Dim cVColumn As String = Table.Columns(2).ColumnName
        Dim sVview As New DataView(Table) With {
            .Sort = String.Concat(cVColumn, " ASC")
        }
        Table = sVview.ToTable()

        Dim schema As DataTable

        ' QuaneVo connections fetch data source information through the service and block on
        ' its result. Other connections ask the provider directly.
        If Connection.DConnection.Type = "QuaneVo" Then
            ' .Result blocks the calling thread until the service task completes; its JSON must
            ' deserialize into a DataTable.
            schema = JsonConvert.DeserializeObject(Of DataTable)(WRServices.WRGetDatabaseInformation(Connection).Result)
        Else
            schema = Connection.DConnection.Connection.GetSchema("DataSourceInformation")
        End If

        ' An empty table list runs zero iterations and adds no nodes.
        For z = 0 To Table.Rows.Count - 1
            ' NodeValue is used only for the locate-filter match below.
            Dim NodeValue As String = SetNodeValue(Connection, Table.Rows(z)(1).ToString, Table.Rows(z)(2).ToString)
            Dim SchemaName As String = SetNodeValue(Table.Rows(z)(1).ToString)
            Dim OrgTableName = SetNodeValue(Table.Rows(z)(2).ToString)
            Dim CurrentParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode = ParentNode
            Dim AdvQueryParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode
            Dim AdvFieldsParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode
            ' With a parent, each advanced tree's parent is the node whose "Tables" field equals
            ' the parent's first value; without one, nodes go to the root.
            If ParentNode Is Nothing Then
                AdvQueryParentNode = Nothing
                AdvFieldsParentNode = Nothing
            Else
                AdvQueryParentNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                AdvFieldsParentNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If
            ' Or evaluates both sides, and an empty Schemas list allows every schema. The schema
            ' must still be in AvailableSchemas: with Schemas empty and AvailableSchemas
            ' {"SALES"}, SALES rows pass and PUBLIC rows are skipped.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(SchemaName)) AndAlso Connection.AvailableSchemas.Contains(SchemaName) Then
                ' An empty filter passes everything; otherwise this is an upper-cased substring
                ' match, so "ord" matches a NodeValue containing "ORDERS".
                If GlobalVars.TableFilterLocate = "" Or NodeValue.ToUpper.Contains(GlobalVars.TableFilterLocate.ToUpper) Then
                    ' From here on, the quoted names are used for the node text, the schema
                    ' lookups, the table list and the column match at the LINQ query.
                    If Connection.DConnection.ReturnType = "Snowflake" Then
                        SchemaName = String.Concat("""", SchemaName, """")
                        OrgTableName = String.Concat("""", OrgTableName, """")
                    End If
                    If Connection.DConnection.PrefixSchema Then
                        ' Only tvFiles is checked. The two advanced trees are then read or
                        ' appended in step with it, so their schema nodes are expected to exist or
                        ' be missing together.
                        If CheckSchemaAdded(VDMMain.tvFiles, SchemaName, Connection.ConnectionName) Then
                            CurrentParentNode = ReturnSchemaNode(VDMMain.tvFiles, SchemaName, Connection.ConnectionName)
                            AdvQueryParentNode = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, SchemaName, Connection.ConnectionName)
                            AdvFieldsParentNode = ReturnSchemaNode(VDMMain.tvAdvQueryFields, SchemaName, Connection.ConnectionName)
                        Else
                            CurrentParentNode = AppendNode(SchemaName, "TVFiles", "Schema", CurrentParentNode)
                            AdvQueryParentNode = AppendNode(SchemaName, "TVAdvQueryFiles", "Schema", AdvQueryParentNode)
                            AdvFieldsParentNode = AppendNode(SchemaName, "TVAdvQueryFields", "Schema", AdvFieldsParentNode)
                        End If
                    End If
                    Dim tNode As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(OrgTableName, "TVFiles", Type, CurrentParentNode)
                    Dim tNodeAQ As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(OrgTableName, "TVAdvQueryFiles", Type, AdvQueryParentNode)
                    Dim tNodeAQF As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(OrgTableName, "TVAdvQueryFields", Type, AdvFieldsParentNode)
                    ' The key is the globally selected connection, not the Connection argument.
                    GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(OrgTableName)

                    ' With quick logon, table nodes are left without column children.
                    If GlobalVars.QuickLogon = False Then
                        Dim schemaColumns As New DataTable
                        Dim ret = From Desc In Connection.SchemaColumns
                                  Where Desc.Field(Of String)("Table_Name") = OrgTableName
                                  Select Desc
                        ' Tables with no matching column rows get no child nodes.
                        If ret.Any Then
                            schemaColumns = ret.CopyToDataTable
                            Dim uniqueIndex As New List(Of String)
                            Dim PrimaryKey As New List(Of String)
                            ' Column index 3 is both the sort key and the column name later
                            ' matched against the index lists and passed to the node builders.
                            Dim colVColumn As String = schemaColumns.Columns(3).ColumnName
                            Dim colView As New DataView(schemaColumns) With {
                                                    .Sort = String.Concat(colVColumn, " ASC")
                                                }
                            schemaColumns = colView.ToTable()

                            Try
                                ' Index and key lookups go to the provider directly, even for
                                ' QuaneVo. Any exception here, including an empty data source
                                ' table, is swallowed, so both lists may stay partly filled or
                                ' empty and the flags default to False.
                                If schema.Rows(0).Item(1).ToString.ToUpper <> "UNIVERSE" Then
                                    'Identify Unique Indexes
                                    Dim schemaUniqeItem As DataTable = Connection.DConnection.Connection.GetSchema("Indexes", New String() {Nothing, Table.Rows(z)(1).ToString, OrgTableName})
                                    For Each row As DataRow In schemaUniqeItem.Rows
                                        ' Item 8 of each index row is collected for comparison
                                        ' with column names below.
                                        uniqueIndex.Add(row.Item(8).ToString)
                                    Next
                                    'Identify Primary Keys
                                    Dim schemaPrimeKey As DataTable = Connection.DConnection.Connection.GetSchema("PrimaryKeys", New String() {Nothing, Table.Rows(z)(1).ToString, OrgTableName})
                                    For Each row As DataRow In schemaPrimeKey.Rows
                                        ' Item 3 of each primary-key row holds the value compared
                                        ' with column names.
                                        PrimaryKey.Add(row.Item(3).ToString)
                                    Next
                                End If
                            Catch ex As Exception

                            End Try

                            ' These are declared once outside the loop, so the branch below resets
                            ' them for every row.
                            Dim NotNullable As Boolean
                            Dim PrimarKey As Boolean
                            For Each row In schemaColumns.Rows
                                If row.Item(1) Is DBNull.Value Then
                                    NotNullable = False
                                    PrimarKey = False
                                    ' The not-nullable flag comes only from membership in the
                                    ' unique-index list.
                                    If uniqueIndex.Contains(row.Item(3).ToString) Then
                                        NotNullable = True
                                    End If
                                    If PrimaryKey.Contains(row.Item(3).ToString) Then
                                        PrimarKey = True
                                    End If
                                    ' Each column gets one node in each of the three trees, built
                                    ' from the same name, delimiters, item 5, flags and item 8.
                                    SmartFilteringProcessing.CreateNode(row.Item(3), SV, EV, tNode, row.Item(5), NotNullable, PrimarKey, row.Item(8))
                                    SmartFilteringProcessing.CreateAdvQueryNode(row.Item(3), SV, EV, tNodeAQ, row.Item(5), NotNullable, PrimarKey, row.Item(8))
                                    SmartFilteringProcessing.CreateAdvQueryFieldsNode(row.Item(3), SV, EV, tNodeAQF, row.Item(5), NotNullable, PrimarKey, row.Item(8))
                                Else
                                    ' These are declared inside the loop, so they start False for
                                    ' every row.
                                    Dim IsNotNullable As Boolean = False
                                    Dim IsPrimaryKey As Boolean = False
                                    If uniqueIndex.Contains(row.Item(3).ToString) Then
                                        IsNotNullable = True
                                    End If
                                    If PrimaryKey.Contains(row.Item(3).ToString) Then
                                        IsPrimaryKey = True
                                    End If
                                    SmartFilteringProcessing.CreateNode(row.Item(3), SV, EV, tNode, row.Item(5), IsNotNullable, IsPrimaryKey, row.Item(8))
                                    SmartFilteringProcessing.CreateAdvQueryNode(row.Item(3), SV, EV, tNodeAQ, row.Item(5), IsNotNullable, IsPrimaryKey, row.Item(8))
                                    SmartFilteringProcessing.CreateAdvQueryFieldsNode(row.Item(3), SV, EV, tNodeAQF, row.Item(5), IsNotNullable, IsPrimaryKey, row.Item(8))
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next
    End Sub
#End Region

End Module
