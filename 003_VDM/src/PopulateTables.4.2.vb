' Builds the table and field nodes that the main form shows in its three tree lists (tvFiles,
' tvAdvQueryFiles and tvAdvQueryFields) from a connection's table listing. Each routine sorts a
' copy of the listing, then walks it row by row. Rows that pass the schema and name filters get a
' name added to the selected connection's TableList and a node appended in all three trees, kept
' in step under matching parents. The Cache routine also reads each table's columns from
' Connection.SchemaColumns and adds field nodes flagged from index and primary key lookups, while
' the Datasent routine adds only table nodes carrying a table code. Option Compare Text makes
' every = between strings here case-insensitive.
Option Compare Text

Imports DevExpress.XtraTreeList.Nodes

Partial Module PopulateTables

    Private Sub PopulateCacheConnectionTables(ByVal Table As DataTable, ByVal Connection As ConnectionSchema, ByVal Type As String, ByVal ParentNode As TreeListNode)

        Dim temp As String = ""
        Dim temp1 As String = ""
        Dim originalname As String
        Dim schemaname As String
        Dim SelectedFiles As TreeListNode
        SelectedFiles = My.Forms.VDMMain.tvAdvQueryFiles.Selection(0)

        ' The opening and closing quote pair is either [ and ] or two double quotes, and is passed
        ' to every field node created below.
        If GlobalVars.VDMSettings.SCSBrackets Then
            temp = "["
            temp1 = "]"
        Else
            temp = """"
            temp1 = """"
        End If

        'order the tables by schema and table name
        Dim sortexpression As String = Table.Columns(1).ColumnName
        Dim sortexpression1 As String = Table.Columns(2).ColumnName
        Dim oView As New DataView(Table)
        ' DataView sorts ascending by default, so the ASC applies to both keys; for example
        ' (SQLUser, Zeta), (Alpha, B), (SQLUser, Acct) becomes Alpha.B, SQLUser.Acct,
        ' SQLUser.Zeta. ToTable returns a new sorted table, and only the local parameter is
        ' reassigned.
        oView.Sort = (sortexpression & ", " & sortexpression1 & " ASC")
        Table = oView.ToTable

        Dim node As TreeListNode
        Dim rowindex As Integer
        Dim VDMTableNode As TreeListNode
        Dim VDMAdvQueryFilesNode As TreeListNode
        Dim VDMAdvQueryFieldsNode As TreeListNode
        Dim AdvQueryFilesTableNode As TreeListNode
        Dim AdvQueryFieldsTableNode As TreeListNode

        Dim NewTable As DataTable
        Dim query As EnumerableRowCollection(Of DataRow)

        Dim IndexTable As DataTable
        Dim PKTable As DataTable

        Dim NonUniqueArray As List(Of String)
        Dim UniqueArray As List(Of String)

        Dim bUnique As Boolean, bPrimary As Boolean

        For rowindex = 0 To Table.Rows.Count - 1

            originalname = SetNodeValue(Connection, Table.Rows(rowindex).Item(1).ToString, Table.Rows(rowindex).Item(2).ToString)
            schemaname = SetNodeValue(Table.Rows(rowindex).Item(1).ToString)
            Dim tablename As String
            tablename = SetNodeValue(Table.Rows(rowindex).Item(2).ToString)

            ' A parent in tvFiles is mirrored by finding the nodes in the two query trees whose
            ' Tables field holds the same first-column value, so all three trees grow under
            ' matching parents.
            VDMTableNode = ParentNode
            If ParentNode Is Nothing Then
                VDMAdvQueryFilesNode = Nothing
                VDMAdvQueryFieldsNode = Nothing
            Else
                VDMAdvQueryFilesNode = My.Forms.VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                VDMAdvQueryFieldsNode = My.Forms.VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' An empty Schemas collection admits every schema. An empty filter admits every name;
            ' otherwise the upper-cased name must contain the upper-cased filter, for example
            ' filter "cust" matches "Customer". Or does not short-circuit, so both sides of each
            ' pair are always evaluated.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(schemaname)) AndAlso
                (GlobalVars.TableFilterLocate = "" Or originalname.ToUpper.Contains(GlobalVars.TableFilterLocate.ToUpper)) Then
                'if we have setup a table filter use only show the tables like that
                'the tablescollection count 0 include all tables


                'if the connection has a distinct prefix for the schema
                'create the schema node and add the tables to each schema node
                'otherwise add all of the tables available

                '04-01-2017
                'Customers should be able to get access to the tables using xxx.yyy syntax
                'where xxx is the name of the schema
                'and yyy is the name of the table

                If Connection.DConnection.PrefixSchema Then
                    ' Only tvFiles is checked for an existing schema node, so the three trees must
                    ' keep receiving schema nodes together, as both branches here do.
                    If CheckSchemaAdded(My.Forms.VDMMain.tvFiles, schemaname, Connection.ConnectionName) Then
                        VDMTableNode = ReturnSchemaNode(My.Forms.VDMMain.tvFiles, schemaname, Connection.ConnectionName)
                        VDMAdvQueryFilesNode = ReturnSchemaNode(My.Forms.VDMMain.tvAdvQueryFiles, schemaname, Connection.ConnectionName)
                        VDMAdvQueryFieldsNode = ReturnSchemaNode(My.Forms.VDMMain.tvAdvQueryFields, schemaname, Connection.ConnectionName)
                    Else
                        VDMTableNode = AppendNode(schemaname, "TVFiles", "Schema", VDMTableNode)
                        VDMAdvQueryFilesNode = AppendNode(schemaname, "TVAdvQueryFiles", "Schema", VDMAdvQueryFilesNode)
                        VDMAdvQueryFieldsNode = AppendNode(schemaname, "TVAdvQueryFields", "Schema", VDMAdvQueryFieldsNode)
                    End If

                    '09/10/2018
                    'add schemaname to findtable
                    GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(schemaname & "." & tablename)
                Else
                    '09/10/2018
                    'add schemaname to findtable
                    GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(tablename)
                End If

                ' Table nodes hang under the schema node when one was chosen above, otherwise
                ' under the parent found for each tree.
                node = AppendNode(tablename, "TVFiles", Type, VDMTableNode)
                AdvQueryFilesTableNode = AppendNode(tablename, "TVAdvQueryFiles", Type, VDMAdvQueryFilesNode)
                AdvQueryFieldsTableNode = AppendNode(tablename, "TVAdvQueryFields", Type, VDMAdvQueryFieldsNode)

                ' With QuickLogon only the table nodes exist, and no columns are read.
                If Not GlobalVars.QuickLogon Then
                    'an array is populated with the table fields
                    NewTable = New DataTable

                    ' Columns are matched on schema and table name, so tables with the same name
                    ' in different schemas keep their own columns.
                    query = From Desc In Connection.SchemaColumns
                            Where Desc("TABLE_NAME") = tablename AndAlso Desc(1).ToString = Table.Rows(rowindex).Item(1).ToString
                            Select Desc

                    ' CopyToDataTable throws on an empty sequence, so tables with no matching
                    ' columns get no field nodes and no description setup.
                    If query.Any Then
                        NewTable = query.CopyToDataTable
                        NonUniqueArray = New List(Of String)
                        UniqueArray = New List(Of String)

                        'sort the NewTable on the COLUMN_NAME column
                        Dim dv As New DataView(NewTable)
                        dv.Sort = "COLUMN_NAME ASC"
                        NewTable = dv.ToTable

                        ' Index and primary key lookups run only for the SQLUser schema (in any
                        ' case) and only when Type is "Tables". The restriction array passes
                        ' Nothing for the first restriction and filters by schema and table.
                        If schemaname = "SQLUser" Then
                            Try
                                If Type = "Tables" Then
                                    IndexTable = Connection.DConnection.Connection.GetSchema("Indexes", {Nothing, schemaname, tablename})
                                    For Each irow As DataRow In IndexTable.Rows
                                        NonUniqueArray.Add(irow(8).ToString())
                                    Next
                                    PKTable = Connection.DConnection.Connection.GetSchema("PrimaryKeys", {Nothing, schemaname, tablename})
                                    For Each irow As DataRow In PKTable.Rows
                                        UniqueArray.Add(irow(3).ToString())
                                    Next
                                End If
                            Catch ex As Exception
                            End Try
                            'set additional information
                            If Connection.ConnectionIsFACS Then
                                GlobalVars.SetFACSDescriptionsTable(tablename, Connection)
                            Else
                                GlobalVars.SetArtivaDescriptionsTable(tablename, Connection)
                            End If

                        Else
                            If Connection.ConnectionIsFACS Then
                                GlobalVars.SetFACSDescriptionsTable(tablename, Connection)
                            Else
                                GlobalVars.SetArtivaDescriptionsTable(tablename, Connection)
                            End If
                        End If

                        ' Each column row supplies row(3) for the list checks and, together with
                        ' row(5) and row(8), is passed to all three node builders. List.Contains
                        ' compares ordinally, so flag matches are case-sensitive despite Option
                        ' Compare Text.
                        For Each row In NewTable.Rows
                            If row(1) Is DBNull.Value Then
                                bUnique = False
                                bPrimary = False

                                ' A column named in the index result sets bUnique, and one named
                                ' in the primary key result sets bPrimary. Both start False for
                                ' every row, so flags never carry over from the previous column.
                                If NonUniqueArray.Contains(row(3).ToString) Then
                                    bUnique = True
                                End If

                                If UniqueArray.Contains(row(3).ToString) Then
                                    bPrimary = True
                                End If

                                SmartFilteringProcessing.CreateNode(row(3), temp, temp1, node, row(5), bUnique, bPrimary, row(8))
                                SmartFilteringProcessing.CreateAdvQueryNode(row(3), temp, temp1, AdvQueryFilesTableNode, row(5), bUnique, bPrimary, row(8))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(row(3), temp, temp1, AdvQueryFieldsTableNode, row(5), bUnique, bPrimary, row(8))
                            Else
                                Dim bUnique1 As Boolean = False
                                Dim bPrimary1 As Boolean = False

                                If NonUniqueArray.Contains(row(3).ToString) Then
                                    bUnique1 = True
                                End If

                                If UniqueArray.Contains(row(3).ToString) Then
                                    bPrimary1 = True
                                End If
                                SmartFilteringProcessing.CreateNode(row(3), temp, temp1, node, row(5), bUnique1, bPrimary1, row(8))
                                SmartFilteringProcessing.CreateAdvQueryNode(row(3), temp, temp1, AdvQueryFilesTableNode, row(5), bUnique1, bPrimary1, row(8))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(row(3), temp, temp1, AdvQueryFieldsTableNode, row(5), bUnique1, bPrimary1, row(8))
                            End If
                        Next
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds one node per Datasent table to each of the three trees. Column 1 of each row is used as
    ''' the schema name, table name and filter name, and column 0 as the table code. No field nodes
    ''' are created.
    ''' </summary>
    Private Sub PopulateDatasentTables(ByVal Table As DataTable, ByVal Connection As ConnectionSchema, ByVal Type As String, ByVal ParentNode As TreeListNode)
        Dim temp As String = ""
        Dim temp1 As String = ""
        Dim originalname As String
        Dim schemaname As String
        Dim SelectedFiles As TreeListNode
        SelectedFiles = My.Forms.VDMMain.tvAdvQueryFiles.Selection(0)

        If GlobalVars.VDMSettings.SCSBrackets Then
            temp = "["
            temp1 = "]"
        Else
            temp = """"
            temp1 = """"
        End If

        Dim rowindex As Integer
        Dim VDMTableNode As TreeListNode
        Dim VDMAdvQueryFilesNode As TreeListNode
        Dim VDMAdvQueryFieldsNode As TreeListNode

        Dim tablecode As String

        ' order the datasent tables by their name column
        Dim sortexpression As String = Table.Columns(1).ColumnName

        Dim oView As New DataView(Table)
        ' Only the name column is sorted on, ascending, and Table is again replaced by a sorted
        ' copy.
        oView.Sort = (sortexpression & " ASC")
        Table = oView.ToTable

        For rowindex = 0 To Table.Rows.Count - 1

            originalname = SetNodeValue(Connection, Table.Rows(rowindex).Item(1).ToString, Table.Rows(rowindex).Item(1).ToString)
            schemaname = SetNodeValue(Table.Rows(rowindex).Item(1).ToString)

            Dim tablename As String
            tablename = SetNodeValue(Table.Rows(rowindex).Item(1).ToString)
            tablecode = Table.Rows(rowindex).Item(0).ToString

            VDMTableNode = ParentNode
            If ParentNode Is Nothing Then
                VDMAdvQueryFilesNode = Nothing
                VDMAdvQueryFieldsNode = Nothing
            Else
                VDMAdvQueryFilesNode = My.Forms.VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                VDMAdvQueryFieldsNode = My.Forms.VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' Because schemaname is built from the table name column, a non-empty Schemas
            ' collection admits only tables whose own name it contains.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(schemaname)) AndAlso
                (GlobalVars.TableFilterLocate = "" Or originalname.ToUpper.Contains(GlobalVars.TableFilterLocate.ToUpper)) Then
                ' Table names go into TableList without a schema prefix.
                GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(tablename)

                ' The code-carrying AppendNode overload is used, and the returned nodes are not
                ' kept because no children are added beneath them.
                AppendNode(tablename, tablecode, "TVFiles", Type, VDMTableNode)
                AppendNode(tablename, tablecode, "TVAdvQueryFiles", Type, VDMAdvQueryFilesNode)
                AppendNode(tablename, tablecode, "TVAdvQueryFields", Type, VDMAdvQueryFieldsNode)
            End If

        Next

    End Sub

End Module
