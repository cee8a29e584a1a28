' Builds the table and column nodes of one OLE DB connection in three tree lists: tvFiles,
' tvAdvQueryFiles and tvAdvQueryFields. Table rows are sorted by name and filtered by
' GlobalVars.TableFilterLocate. When the connection prefixes schemas, each table is placed under a
' shared schema node. Each kept table name is recorded in the selected connection's TableList.
' Unless QuickLogon is set, the table's columns are read from Connection.SchemaColumns and added
' under each table node, flagged from the provider's unique index and primary key metadata. Option
' Compare Text makes the = and <> string tests in this file case-insensitive.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.Utils.CommonDialogs
Imports DevExpress.Utils.CopyPasteSupport
Imports DevExpress.Utils.Filtering.Internal
Imports DevExpress.Utils.Frames
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraReports.Emit
Imports DevExpress.XtraTreeList.Nodes
Imports Newtonsoft.Json
Imports VB = Microsoft.VisualBasic

Partial Module PopulateTables

    ''' <summary>
    ''' Table is expected to hold the schema name in column 1 and the table name in column 2.
    ''' </summary>
    Private Sub ConnectionOLEDBTables(Table As DataTable, Connection As ConnectionSchema, Type As String, ParentNode As TreeListNode)


        Dim AdvFilterStart As String = ""
        Dim AdvFilterEnd As String = ""
        ' The same bracket pair is handed to every column node creation call below.
        AdvFilterStart = "["
        AdvFilterEnd = "]"

        ' Rows are sorted by the table-name column, so tables are appended in ascending name
        ' order. Table is then rebound to the sorted copy.
        Dim ColName As String = Table.Columns(2).ColumnName

        Dim dv As New DataView(Table) With {
                .Sort = ColName & " ASC"
                }
        Table = dv.ToTable

        ' Fetched once per call, before the loop. Only its first row's second field, the data
        ' source product name, is read later.
        Dim ConnectionSchemaDetails As DataTable = Connection.DConnection.Connection.GetSchema("DataSourceInformation")

        For r As Integer = 0 To Table.Rows.Count - 1

            ' This combined name is used only for the locate filter below.
            Dim fTableName As String = SetNodeValue(Connection, Table.Rows.Item(r).Item(1).ToString, Table.Rows.Item(r).Item(2).ToString, True)

            ' Create the Schema Name and Table Name Node Values
            Dim FileNodeValue As String = SetNodeValue(Table.Rows.Item(r).Item(1).ToString, True)
            Dim TableNodeValue As String = SetNodeValue(Table.Rows.Item(r).Item(2).ToString, True)

            Dim FileSchemaParentNode As TreeListNode = ParentNode
            Dim AdvFileSchemaParentNode As TreeListNode = Nothing
            Dim AdvFieldSchemaParentNode As TreeListNode = Nothing

            ' Set the Initial Root Node
            If ParentNode Is Nothing Then
                AdvFileSchemaParentNode = Nothing
                AdvFieldSchemaParentNode = Nothing
            Else
                ' With a parent node, the advanced trees are searched for the node whose "Tables"
                ' value equals the parent's first value. That node becomes the starting parent in
                ' those two trees.
                AdvFileSchemaParentNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                AdvFieldSchemaParentNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' Locate a Table
            If GlobalVars.TableFilterLocate = "" Or fTableName.ToUpper.Contains(GlobalVars.TableFilterLocate.ToUpper) Then

                ' Only tvFiles is checked for an existing schema node. The other two trees are
                ' assumed to have had theirs created at the same time.
                If Connection.DConnection.PrefixSchema = True Then
                    ' Check if Schema Node has been added
                    If CheckSchemaAdded(VDMMain.tvFiles, FileNodeValue, Connection.ConnectionName) Then
                        FileSchemaParentNode = ReturnSchemaNode(VDMMain.tvFiles, FileNodeValue, Connection.ConnectionName)
                        AdvFileSchemaParentNode = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, FileNodeValue, Connection.ConnectionName)
                        AdvFieldSchemaParentNode = ReturnSchemaNode(VDMMain.tvAdvQueryFields, FileNodeValue, Connection.ConnectionName)
                    Else
                        FileSchemaParentNode = AppendNode(FileNodeValue, "TVFiles", "Schema", FileSchemaParentNode)
                        AdvFileSchemaParentNode = AppendNode(FileNodeValue, "TVAdvQueryFiles", "Schema", AdvFileSchemaParentNode)
                        AdvFieldSchemaParentNode = AppendNode(FileNodeValue, "TVAdvQueryFields", "Schema", AdvFieldSchemaParentNode)
                    End If
                End If

                ' Without a prefix schema, table nodes go straight under the parent nodes found
                ' above. These may be Nothing at the root.
                Dim FilesNode As TreeListNode = AppendNode(TableNodeValue, "TVFiles", Type, FileSchemaParentNode)
                Dim AdvFilesNode As TreeListNode = AppendNode(TableNodeValue, "TVAdvQueryFiles", Type, AdvFileSchemaParentNode)
                Dim AdvFieldsNode As TreeListNode = AppendNode(TableNodeValue, "TVAdvQueryFields", Type, AdvFieldSchemaParentNode)

                ' The name is recorded under the currently selected connection, not looked up from
                ' the Connection argument.
                GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(TableNodeValue)

                If GlobalVars.QuickLogon = False Then
                    'Get the Unique Indexes

                    Dim ColumnNamesTable As New DataTable
                    ' Column rows are matched on the schema name in field 1 and the table name in
                    ' field 2, and a table with no matching rows gets no column nodes.
                    Dim ColumnNames = From Desc In Connection.SchemaColumns
                                      Where Desc.Field(Of String)(2) = TableNodeValue AndAlso
                                            Desc.Field(Of String)(1) = Table.Rows.Item(r).Item(1).ToString
                                      Select Desc

                    ' CopyToDataTable throws on an empty sequence, so a table without column rows
                    ' is skipped here.
                    If ColumnNames.Any Then

                        ColumnNamesTable = ColumnNames.CopyToDataTable
                        Dim UniqueIndexList As New List(Of String)
                        Dim PrimaryKeyList As New List(Of String)

                        ' Column 3 holds the column name, so column nodes are added in name order.
                        Dim ColumnSortName As String = ColumnNamesTable.Columns(3).ColumnName

                        Dim m As New DataView(ColumnNamesTable) With {
                                    .Sort = ColumnSortName & " ASC"
                                }
                        ColumnNamesTable = m.ToTable

                        ' Any failure while reading index or key metadata is swallowed. Columns
                        ' are still added, with the unique and primary key flags left false.
                        Try

                            ' Providers reporting the product name "UNIVERSE" (case-insensitive)
                            ' skip both metadata lookups.
                            If ConnectionSchemaDetails.Rows(0).Item(1).ToString.ToUpper <> "UNIVERSE" Then

                                ' The table name is the fifth restriction. Catalog, schema, index
                                ' name and type are left open.
                                Dim IdxSchema As DataTable = Connection.DConnection.Connection.GetSchema("Indexes", New String() {Nothing, Nothing, Nothing, Nothing, TableNodeValue})


                                For Each row As DataRow In IdxSchema.Rows
                                    ' Only columns of indexes flagged as unique are added.
                                    If row.Item("UNIQUE") IsNot DBNull.Value AndAlso CBool(row.Item("UNIQUE")) Then UniqueIndexList.Add(row.Item("COLUMN_NAME").ToString)
                                Next

                                ' Only the third restriction, the table name, is set. Field 3 of
                                ' each result row is taken as the key column's name.
                                Dim PkSchema As DataTable = Connection.DConnection.Connection.GetSchema("PrimaryKeys", New String() {Nothing, Nothing, TableNodeValue})

                                For Each row As DataRow In PkSchema.Rows
                                    PrimaryKeyList.Add(row.Item(3).ToString)
                                Next

                            End If

                        Catch ex As Exception

                        End Try

                        For Each row As Object In ColumnNamesTable.Rows

                            If row(1) Is DBNull.Value Then

                                Dim IsUniqueIndex As Boolean = False
                                Dim IsPrimaryKey As Boolean = False

                                ' List.Contains ignores Option Compare Text, so the match is
                                ' case-sensitive. An index column "id" does not flag a column
                                ' named "ID".
                                If UniqueIndexList.Contains(row(3).ToString) Then IsUniqueIndex = True
                                If PrimaryKeyList.Contains(row(3).ToString) Then IsPrimaryKey = True

                                ' Each column gets one node per tree, built from fields 3, 5 and 8
                                ' and the two flags.
                                Call CreateNode(row(3), AdvFilterStart, AdvFilterEnd, FilesNode, row(5), IsUniqueIndex, IsPrimaryKey, row(8))
                                Call CreateAdvQueryNode(row(3), AdvFilterStart, AdvFilterEnd, AdvFilesNode, row(5), IsUniqueIndex, IsPrimaryKey, row(8))
                                Call CreateAdvQueryFieldsNode(row(3), AdvFilterStart, AdvFilterEnd, AdvFieldsNode, row(5), IsUniqueIndex, IsPrimaryKey, row(8))

                            Else
                                Dim IsUniqueIndex As Boolean = False
                                Dim IsPrimaryKey As Boolean = False

                                If UniqueIndexList.Contains(row(3).ToString) Then IsUniqueIndex = True
                                If PrimaryKeyList.Contains(row(3).ToString) Then IsPrimaryKey = True

                                Call CreateNode(row(3), AdvFilterStart, AdvFilterEnd, FilesNode, row(5), IsUniqueIndex, IsPrimaryKey, row(8))

                                Call CreateAdvQueryNode(row(3), AdvFilterStart, AdvFilterEnd, AdvFilesNode, row(5), IsUniqueIndex, IsPrimaryKey, row(8))
                                Call CreateAdvQueryFieldsNode(row(3), AdvFilterStart, AdvFilterEnd, AdvFieldsNode, row(5), IsUniqueIndex, IsPrimaryKey, row(8))

                            End If
                        Next
                    End If
                End If

            End If
        Next

    End Sub

End Module
