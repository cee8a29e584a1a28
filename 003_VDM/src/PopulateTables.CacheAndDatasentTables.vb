' Builds table nodes, and for cached connections their column nodes, from a schema DataTable into
' three trees kept in step: tvFiles, tvAdvQueryFiles and tvAdvQueryFields. Each routine sorts its
' input and keeps only rows whose schema is allowed by the connection and whose text matches the
' global locate filter. Each kept table is recorded in the selected connection's TableList and
' appended once to each tree, under parent nodes matched across the trees by their Tables value.
' The cached routine can first add a schema level and, unless QuickLogon is set, adds column nodes
' flagged as indexed or primary key. Option Compare Text makes string = comparisons here
' case-insensitive, including the match inside the query.
Option Compare Text

Imports DevExpress.XtraEditors
Imports VB = Microsoft.VisualBasic
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraVerticalGrid
Imports System.Data.SqlClient
Imports DevExpress.Utils

Partial Module PopulateTables

    ''' <summary>
    ''' Expects column 1 of Table to hold the schema name and column 2 the table name. Type is
    ''' passed on as the kind of the table nodes, and only "Tables" triggers the index and key
    ''' lookup.
    ''' </summary>
    Private Sub PopulateCacheConnectionTables(ByVal Table As DataTable, ByVal Connection As ConnectionSchema, ByVal Type As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)

        Dim LeftSCSBracket As String = ""
        Dim RightSCSBracket As String = ""

        Dim SelectedNode As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.tvAdvQueryFiles.Selection.Item(0)

        'We always include the SCS Brackets in the Artiva IDEs
        If GlobalVars.VDMSettings.SCSBrackets Then
            ' These quote characters are handed to the column-node builders: square brackets when
            ' SCSBrackets is on, otherwise a double quote on each side.
            LeftSCSBracket = "["
            RightSCSBracket = "]"
        Else
            LeftSCSBracket = """"
            RightSCSBracket = """"
        End If

        'Need to order collection to prevent issue when:
        'Adding new table to a connection that has an existing list of cached tables
        Dim ColumnSchemaName As String = Table.Columns(1).ColumnName
        Dim ColumnTableName As String = Table.Columns(2).ColumnName

        Dim DataV As DataView = New DataView(Table)
        ' Sorting by schema and then table keeps rows of one schema together. ToTable returns a
        ' new sorted copy, so the z loop reads rows in that order.
        DataV.Sort = ColumnSchemaName & ", " & ColumnTableName & " ASC"
        Table = DataV.ToTable()

        For z As Integer = 0 To Table.Rows.Count - 1

            Dim TableName As String = Table.Rows(z).Item(2).ToString()

            Dim txtNodeText As String = SetNodeValue(Connection, Table.Rows(z).Item(1).ToString(), Table.Rows(z).Item(2).ToString())
            Dim txtCachedTableList As String = SetNodeValue(Table.Rows(z).Item(1).ToString())
            Dim txtCachedConnectionNodeName As String = TableName

            Dim tmpParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode = ParentNode
            Dim tmpParentNodeAQ As DevExpress.XtraTreeList.Nodes.TreeListNode
            ' The matching parent in the other two trees is found by the value in ParentNode's
            ' first column. With no ParentNode, nodes go in at root level.
            If ParentNode Is Nothing Then
                tmpParentNodeAQ = Nothing
            Else
                tmpParentNodeAQ = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            Dim tmpParentNodeAQ2 As DevExpress.XtraTreeList.Nodes.TreeListNode
            If ParentNode Is Nothing Then
                tmpParentNodeAQ2 = Nothing
            Else
                tmpParentNodeAQ2 = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' An empty Schemas list admits every schema, and an empty TableFilterLocate admits
            ' every table. Otherwise the locate text must occur in the node text ignoring case;
            ' for example, filter "cust" passes text "Customers" because "CUSTOMERS" contains
            ' "CUST".
            If (Connection.DConnection.Schemas.Count = 0 Or (Connection.DConnection.Schemas.Contains(txtCachedTableList))) AndAlso (GlobalVars.TableFilterLocate = "" Or (txtNodeText.ToUpper.Contains(GlobalVars.TableFilterLocate.ToUpper))) Then

                'If PrefixSchema is enabled then add schema node(s)
                If Connection.DConnection.PrefixSchema Then

                    'Reset node for tvFiles if node was added as a part of Indexes Condition 2
                    If CheckSchemaAdded(VDMMain.tvFiles, txtCachedTableList, Connection.ConnectionName) = True Then
                        ' An existing schema node is reused in all three trees so tables of one
                        ' schema share it. The check looks only at tvFiles and relies on the other
                        ' trees holding the same schema node.
                        tmpParentNode = ReturnSchemaNode(VDMMain.tvFiles, txtCachedTableList, Connection.ConnectionName)
                        tmpParentNodeAQ = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, txtCachedTableList, Connection.ConnectionName)
                        tmpParentNodeAQ2 = ReturnSchemaNode(VDMMain.tvAdvQueryFields, txtCachedTableList, Connection.ConnectionName)
                    Else
                        ' Otherwise a new Schema node is appended to each tree and becomes the
                        ' parent for this table.
                        tmpParentNode = AppendNode(txtCachedTableList, "TVFiles", "Schema", tmpParentNode)
                        tmpParentNodeAQ = AppendNode(txtCachedTableList, "TVAdvQueryFiles", "Schema", tmpParentNodeAQ)
                        tmpParentNodeAQ2 = AppendNode(txtCachedTableList, "TVAdvQueryFields", "Schema", tmpParentNodeAQ2)
                    End If

                    ' With schema prefixing, TableList gets the qualified name; for example,
                    ' schema SQLUser and table Orders give "SQLUser.Orders". Without it, only the
                    ' bare table name is stored.
                    GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(txtCachedTableList & "." & txtCachedConnectionNodeName)

                Else

                    GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(txtCachedConnectionNodeName)

                End If

                ' One table node is made per tree from the same name and Type. These three nodes
                ' become the parents of the column nodes below.
                Dim mainCachedCon As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(txtCachedConnectionNodeName, "TVFiles", Type, tmpParentNode)
                Dim advqryCC As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(txtCachedConnectionNodeName, "TVAdvQueryFiles", Type, tmpParentNodeAQ)
                Dim advqryCC2 As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(txtCachedConnectionNodeName, "TVAdvQueryFields", Type, tmpParentNodeAQ2)

                'Added 1/23/2024 - PCM# 3877 - VDM is cached table accessing F:\Data\TEST instead of F:\Data\PROD
                'VDM is now accessing Tables in Files depending on the PrefixSchema property within the Connection
                If Not GlobalVars.QuickLogon Then
                    ' Reached only when QuickLogon is off; with QuickLogon the table nodes get no
                    ' column children.
                    Dim SchemaFilteredTable As New DataTable


                    'Modified 1/23/2024 - PCM# 3877 - VDM is cached table accessing F:\Data\TEST instead of F:\Data\PROD
                    'Data is now filtered according to the defined Files settings

                    Dim SchemaName As String = Table.Rows(z).Item(1).ToString()
                    ' Takes this table's column rows from the connection-wide SchemaColumns,
                    ' matching the table name in item 2 and the schema in item 1, so same-named
                    ' tables in different schemas stay apart.
                    Dim SchemaFilteredQuery =
                        From Desc In Connection.SchemaColumns
                        Where Desc.Item(2).ToString() = TableName AndAlso Desc.Item(1).ToString() = SchemaName
                        Select Desc

                    ' CopyToDataTable throws on an empty sequence, so when nothing matches, the
                    ' empty table created above is kept.
                    If SchemaFilteredQuery.Any() Then
                        SchemaFilteredTable = SchemaFilteredQuery.CopyToDataTable()
                    End If


                    'PCM# 4102 - Artiva Descriptions for each DataSource connected to an Artiva Connection
                    Dim IndexesList As List(Of String) = New List(Of String)
                    Dim PrimaryKeysList As List(Of String) = New List(Of String)

                    Dim DataView As DataView = New DataView(SchemaFilteredTable)
                    DataView.Sort = "COLUMN_NAME ASC"
                    ' Sorting by COLUMN_NAME makes the column nodes appear alphabetically in every
                    ' tree.
                    SchemaFilteredTable = DataView.ToTable()

                    'PCM# 4102 - Artiva Descriptions for each DataSource connected to an Artiva Connection
                    If txtCachedTableList = "SQLUser" Then

                        ' Any failure from GetSchema or from reading its rows is swallowed. The
                        ' lists then stay empty or partly filled, and columns simply get no index
                        ' or key flag.
                        Try

                            If Type = "Tables" Then

                                ' The first restriction is left as Nothing, followed by this row's
                                ' schema and table.
                                Dim IndexesCached As DataTable = Connection.DConnection.Connection.GetSchema("Indexes", {Nothing, Table.Rows(z).Item(1).ToString(), Table.Rows(z).Item(2).ToString()})
                                Dim PrimaryKeysCached As DataTable = Connection.DConnection.Connection.GetSchema("PrimaryKeys", {Nothing, Table.Rows(z).Item(1).ToString(), Table.Rows(z).Item(2).ToString()})

                                For Each dr As DataRow In IndexesCached.Rows
                                    ' Item 8 of each index row and item 3 of each primary key row
                                    ' are collected as column names. They are later matched
                                    ' against item 3 of the column rows.
                                    IndexesList.Add(dr(8).ToString())
                                Next

                                For Each dr As DataRow In PrimaryKeysCached.Rows
                                    PrimaryKeysList.Add(dr(3).ToString())
                                Next

                            End If

                        Catch ex As Exception

                        End Try


                        ' The descriptions table is set for every table that reaches this point,
                        ' with the setter chosen by ConnectionIsFACS. The SQLUser branch differs
                        ' only in the lookups above.
                        If Connection.ConnectionIsFACS Then
                            GlobalVars.SetFACSDescriptionsTable(Table.Rows(z).Item(2).ToString(), Connection)
                        Else
                            GlobalVars.SetArtivaDescriptionsTable(Table.Rows(z).Item(2).ToString(), Connection)
                        End If

                    Else

                        If Connection.ConnectionIsFACS Then
                            GlobalVars.SetFACSDescriptionsTable(Table.Rows(z).Item(2).ToString(), Connection)
                        Else
                            GlobalVars.SetArtivaDescriptionsTable(Table.Rows(z).Item(2).ToString(), Connection)
                        End If

                    End If

                    For Each row In SchemaFilteredTable.Rows()

                        If row.Item(1) Is DBNull.Value Then


                            Dim indexed As Boolean = False
                            Dim isprimarykey As Boolean = False

                            ' List.Contains compares ordinally, so unlike the = comparisons in
                            ' this module, the index and key match is case-sensitive.
                            If IndexesList.Contains(row.Item(3).ToString()) Then
                                indexed = True
                            End If

                            If PrimaryKeysList.Contains(row.Item(3).ToString()) Then
                                isprimarykey = True
                            End If

                            ' Each column becomes a node in all three trees under the matching
                            ' table node. Item 3 is the name, and items 5 and 8 are passed along
                            ' unchanged.
                            CreateNode(row.Item(3), LeftSCSBracket, RightSCSBracket, mainCachedCon, row.Item(5), indexed, isprimarykey, row.Item(8))
                            CreateAdvQueryNode(row.Item(3), LeftSCSBracket, RightSCSBracket, advqryCC, row.Item(5), indexed, isprimarykey, row.Item(8))
                            CreateAdvQueryFieldsNode(row.Item(3), LeftSCSBracket, RightSCSBracket, advqryCC2, row.Item(5), indexed, isprimarykey, row.Item(8))
                        Else
                            Dim indexed As Boolean = False
                            Dim isprimarykey As Boolean = False

                            If IndexesList.Contains(row.Item(3).ToString()) Then
                                indexed = True
                            End If

                            If PrimaryKeysList.Contains(row.Item(3).ToString()) Then
                                isprimarykey = True
                            End If

                            CreateNode(row.Item(3), LeftSCSBracket, RightSCSBracket, mainCachedCon, row.Item(5), indexed, isprimarykey, row.Item(8))
                            CreateAdvQueryNode(row.Item(3), LeftSCSBracket, RightSCSBracket, advqryCC, row.Item(5), indexed, isprimarykey, row.Item(8))
                            CreateAdvQueryFieldsNode(row.Item(3), LeftSCSBracket, RightSCSBracket, advqryCC2, row.Item(5), indexed, isprimarykey, row.Item(8))
                        End If
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Expects column 1 of Table to supply the node text, the schema check and the TableList entry,
    ''' and column 0 a second value for AppendNode. No schema level or column nodes are built here.
    ''' </summary>
    Private Sub PopulateDatasentTables(ByVal Table As DataTable, ByVal Connection As ConnectionSchema, ByVal Type As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)

        Dim LeftSCSBracket As String = ""
        Dim RightSCSBracket As String = ""

        Dim SelectedNode As DevExpress.XtraTreeList.Nodes.TreeListNode = VDMMain.tvAdvQueryFiles.Selection.Item(0)

        'We always include the SCS Brackets in the Artiva IDEs
        If GlobalVars.VDMSettings.SCSBrackets Then
            LeftSCSBracket = "["
            RightSCSBracket = "]"
        Else
            LeftSCSBracket = """"
            RightSCSBracket = """"
        End If

        Dim SortColumnName As String = Table.Columns(1).ColumnName

        Dim DataV As DataView = New DataView(Table)
        ' Sorting uses column 1 only, and the loop reads the sorted copy returned by ToTable.
        DataV.Sort = SortColumnName & " ASC"
        Table = DataV.ToTable()

        For z As Integer = 0 To Table.Rows.Count - 1

            ' The same column 1 value is passed as both schema and table. It is also the value
            ' that must appear in Schemas when that list is not empty.
            Dim txtNodeText As String = SetNodeValue(Connection, Table.Rows(z).Item(1).ToString(), Table.Rows(z).Item(1).ToString())
            Dim txtSchemaList As String = SetNodeValue(Table.Rows(z).Item(1).ToString())
            Dim txtTableList As String = SetNodeValue(Table.Rows(z).Item(1).ToString())
            Dim txtNodeText2 As String = Table.Rows(z).Item(0).ToString()

            Dim tmpParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode = ParentNode
            Dim tmpParentNodeAQ As DevExpress.XtraTreeList.Nodes.TreeListNode
            If ParentNode Is Nothing Then
                tmpParentNodeAQ = Nothing
            Else
                tmpParentNodeAQ = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            Dim tmpParentNodeAQ2 As DevExpress.XtraTreeList.Nodes.TreeListNode
            If ParentNode Is Nothing Then
                tmpParentNodeAQ2 = Nothing
            Else
                tmpParentNodeAQ2 = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            If (Connection.DConnection.Schemas.Count = 0 Or (Connection.DConnection.Schemas.Contains(txtSchemaList))) AndAlso (GlobalVars.TableFilterLocate = "" Or (txtNodeText.ToUpper.Contains(GlobalVars.TableFilterLocate.ToUpper))) Then

                ' TableList always gets the unqualified value here, whatever PrefixSchema holds.
                GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(txtTableList)

                ' This AppendNode overload also takes the column 0 value; the returned nodes are
                ' not used further in this routine.
                Dim mainCon As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(txtTableList, txtNodeText2, "TVFiles", Type, tmpParentNode)
                Dim advqry As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(txtTableList, txtNodeText2, "TVAdvQueryFiles", Type, tmpParentNodeAQ)
                Dim advqry2 As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(txtTableList, txtNodeText2, "TVAdvQueryFields", Type, tmpParentNodeAQ2)

            End If
        Next

    End Sub

End Module
