' Builds one table node per row of an OLE DB table listing in three parallel tree views: the files
' tree, the advanced query files tree and the advanced query fields tree. Unless quick logon is
' set, it also adds column nodes under each table, marked with unique and primary key flags. Rows
' are sorted and filtered by TableFilterLocate, and each kept table name is recorded for the
' selected connection. With Option Compare Text, string comparisons that use = and <> ignore case.
Option Compare Text

Imports DevExpress.XtraTreeList.Nodes

Partial Module PopulateTables

    ''' <summary>
    ''' Column 1 of Table holds the schema and column 2 the table name. Type is passed to AppendNode
    ''' as the node kind, and a Nothing ParentNode puts the nodes at top level.
    ''' </summary>
    Private Sub ConnectionOLEDBTables(Table As DataTable, Connection As ConnectionSchema, Type As String, ParentNode As TreeListNode)

        Dim prefix = ""
        Dim suffix = ""

        ' These brackets are passed to every column node creator to wrap column names.
        prefix = "["
        suffix = "]"

        ' Sorting by the table name column lists nodes alphabetically. ToTable builds a new table,
        ' so only the local reference changes.
        Dim ColName As String = UCase(Table.Columns(2).ColumnName)
        Dim DV1 As DataView = New DataView(Table)
        DV1.Sort = ColName & " ASC"
        Table = DV1.ToTable

        ' This is read once before the loop. Its first row's product name column decides later
        ' whether index and key schemas are queried.
        Dim dt As DataTable = Connection.DConnection.Connection.GetSchema("DataSourceInformation")

        For x = 0 To Table.Rows.Count - 1
            ' Value is used only for the filter match. Schema and Catalog below become the node
            ' captions.
            Dim Value As String = SetNodeValue(Connection, Table.Rows(x)(1).ToString, Table.Rows(x)(2).ToString, True)
            Dim Schema As String = SetNodeValue(Table.Rows(x)(1).ToString, True)

            Dim Catalog As String = SetNodeValue(Table.Rows(x)(2).ToString, True)

            Dim FilesSchemaNode As TreeListNode = ParentNode
            Dim AdvQueryFilesSchemaNode, AdvQueryFieldsSchemaNode As TreeListNode
            ' When a parent is given, the matching advanced-query nodes are found by the parent's
            ' first value in the "Tables" field, which keeps the three trees parallel.
            If ParentNode Is Nothing Then
                AdvQueryFilesSchemaNode = Nothing
                AdvQueryFieldsSchemaNode = Nothing
            Else
                AdvQueryFilesSchemaNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                AdvQueryFieldsSchemaNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If


            ' An empty filter keeps every table. Otherwise both sides are uppercased, so the
            ' substring match ignores case.
            If TableFilterLocate = "" Or Value.ToUpper.Contains(TableFilterLocate.ToUpper) Then

                ' With schema prefixing, tables nest under a schema node. An existing node for
                ' this connection is reused; otherwise a new one is appended under the current
                ' parents.
                If Connection.DConnection.PrefixSchema = True Then
                    If CheckSchemaAdded(VDMMain.tvFiles, Schema, Connection.ConnectionName) = True Then
                        FilesSchemaNode = ReturnSchemaNode(VDMMain.tvFiles, Schema, Connection.ConnectionName)

                        AdvQueryFilesSchemaNode = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, Schema, Connection.ConnectionName)
                        AdvQueryFieldsSchemaNode = ReturnSchemaNode(VDMMain.tvAdvQueryFields, Schema, Connection.ConnectionName)
                    Else
                        FilesSchemaNode = AppendNode(Schema, "TVFiles", "Schema", FilesSchemaNode)

                        AdvQueryFilesSchemaNode = AppendNode(Schema, "TVAdvQueryFiles", "Schema", AdvQueryFilesSchemaNode)
                        AdvQueryFieldsSchemaNode = AppendNode(Schema, "TVAdvQueryFields", "Schema", AdvQueryFieldsSchemaNode)
                    End If
                End If

                'Add Table node to Table treeview
                Dim FilesNode As TreeListNode = AppendNode(Catalog, "TVFiles", Type, FilesSchemaNode)

                'Add Table node to adv query treeview
                Dim AdvQueryFilesNode As TreeListNode = AppendNode(Catalog, "TVAdvQueryFiles", Type, AdvQueryFilesSchemaNode)

                'Add Table node to adv query fields treeview
                Dim AdvQueryFieldsNode As TreeListNode = AppendNode(Catalog, "TVAdvQueryFields", Type, AdvQueryFieldsSchemaNode)

                'Add Table to the Table list remeber this is a Catalog (Schemas are treated as a Database)
                AppConnections.TableList(AppConnections.SelectedConnection).Add(Catalog)

                ' Quick logon skips all column loading, so tables appear without children.
                If QuickLogon = False Then
                    Dim Dt2 As New DataTable

                    ' Columns are matched on the schema name in column 1 and the table name in column 2.
                    Dim rows = From Desc In Connection.SchemaColumns Where Desc(2).ToString = Catalog AndAlso Desc(1).ToString = Table.Rows(x)(1).ToString Select Desc

                    ' CopyToDataTable throws on an empty sequence, which is why this check comes
                    ' first. Tables with no matching column rows keep an empty node.
                    If rows.Any Then

                        Dt2 = rows.CopyToDataTable

                        Dim UniqueList As New List(Of String)
                        Dim PKList As New List(Of String)

                        ' Column 3 holds the column name, so field nodes are listed
                        ' alphabetically.
                        Dim ColumnName As String = Dt2.Columns(3).ColumnName

                        Dim DV2 As DataView = New DataView(Dt2)

                        DV2.Sort = ColumnName & " ASC"

                        Dt2 = DV2.ToTable

                        ' Any failure in the index or key queries is swallowed. The lists then
                        ' stay empty and every column gets Unique and PK set to False.
                        Try
                            If dt.Rows(0)(1).ToString.ToUpper <> "UNIVERSE" Then
                                ' The restriction array puts the table name in the fifth position.
                                ' Only columns of indexes flagged as unique are added.
                                Dim IdxTable As DataTable = Connection.DConnection.Connection.GetSchema("Indexes", {Nothing, Nothing, Nothing, Nothing, Catalog})
                                For Each Row As DataRow In IdxTable.Rows
                                    ' DBNull is checked first because CBool cannot convert it.
                                    If Row("UNIQUE") IsNot DBNull.Value AndAlso CBool(Row("UNIQUE")) Then UniqueList.Add(Row("COLUMN_NAME").ToString)
                                Next

                                Dim PKTable As DataTable = Connection.DConnection.Connection.GetSchema("PrimaryKeys", {Nothing, Nothing, Catalog})
                                For Each Row As DataRow In PKTable.Rows
                                    ' Column 3 of each primary key row holds the key's column
                                    ' name.
                                    PKList.Add(Row(3).ToString)
                                Next

                            End If
                        Catch ex As Exception

                        End Try

                        ' Flags come from List.Contains, which compares exactly and is not
                        ' affected by Option Compare Text. A column whose name differs only in
                        ' case from an index entry stays unflagged.
                        For Each col In Dt2.Rows
                            If col(1) Is DBNull.Value Then
                                Dim Unique, PK As Boolean

                                Unique = False
                                PK = False

                                If UniqueList.Contains(col(3).ToString()) Then
                                    Unique = True
                                End If

                                If PKList.Contains(col(3).ToString()) Then
                                    PK = True
                                End If

                                ' The same arguments go to all three creators, so each tree gets
                                ' an identical column node under its table node.
                                Call SmartFilteringProcessing.CreateNode(col(3), prefix, suffix, FilesNode, col(5), Unique, PK, col(8))
                                Call SmartFilteringProcessing.CreateAdvQueryNode(col(3), prefix, suffix, AdvQueryFilesNode, col(5), Unique, PK, col(8))
                                Call SmartFilteringProcessing.CreateAdvQueryFieldsNode(col(3), prefix, suffix, AdvQueryFieldsNode, col(5), Unique, PK, col(8))
                            Else
                                Dim Unique As Boolean = False
                                Dim PK As Boolean = False

                                If UniqueList.Contains(col(3).ToString()) Then
                                    Unique = True
                                End If

                                If PKList.Contains(col(3).ToString()) Then
                                    PK = True
                                End If

                                Call SmartFilteringProcessing.CreateNode(col(3), prefix, suffix, FilesNode, col(5), Unique, PK, col(8))
                                Call SmartFilteringProcessing.CreateAdvQueryNode(col(3), prefix, suffix, AdvQueryFilesNode, col(5), Unique, PK, col(8))
                                Call SmartFilteringProcessing.CreateAdvQueryFieldsNode(col(3), prefix, suffix, AdvQueryFieldsNode, col(5), Unique, PK, col(8))
                            End If
                        Next
                    End If
                End If
            End If
        Next
    End Sub

End Module
