' Option Compare Text makes the = string tests in this file case-insensitive, including the schema
' and table match on column rows and the empty-filter check. The routine fills three tree lists
' (tvFiles, tvAdvQueryFiles, tvAdvQueryFields) from a listing of MSSQL tables. It goes through the
' rows sorted by table name and skips schemas and names that do not pass the filters. For each
' table that passes, it can add a schema node, then a table node in every tree, and unless
' QuickLogon is set it adds one child node per column taken from Connection.SchemaColumns. Each
' table is also recorded in the TableList of the selected connection.
Option Compare Text

Partial Module PopulateTables

    ''' <summary>
    ''' Table is read by position: item 1 is the schema and item 2 is the table name. Type is the
    ''' node type given to each table node. ParentNode may be Nothing, and then the parents in the
    ''' advanced query trees are Nothing as well.
    ''' </summary>
    Private Sub PopulateMSSQLConnectionTables(ByVal Table As DataTable, ByVal Connection As ConnectionSchema, ByVal Type As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        Dim TBOP As String = ""
        Dim TBCL As String = ""
        'Get MSSQL customization to use either [] or "" for object qualifier
        'Was some issued with this one DB allowing the [] in query and returning 
        'nothing back for a count.  Opposite was observed with Oracle, so configured as global setting
        If GlobalVars.VDMSettings.SCSBrackets = True Then
            ' The two qualifier characters are passed to every column node created below, so the
            ' global SCSBrackets setting decides how column names are quoted.
            TBOP = "["
            TBCL = "]"
        Else
            TBOP = Chr(34)
            TBCL = Chr(34)
        End If

        ' The rows are sorted by the third column (the table name) so nodes are added in
        ' alphabetical order. Sorting a DataView leaves the caller's table as it is, and ToTable
        ' gives a sorted copy that replaces the local reference only.
        Dim colname As String = Table.Columns(2).ColumnName
        Dim dv As New DataView(Table)
        dv.Sort = colname & " ASC"
        Table = dv.ToTable

        For i = 0 To Table.Rows.Count - 1 Step +1
            Dim Text As String = ""
            Text = SetNodeValue(Connection, Table.Rows(i).Item(1).ToString, Table.Rows(i).Item(2).ToString)
            Dim schema As String = SetNodeValue(Table.Rows(i).Item(1).ToString)
            Dim table2 As String = SetNodeValue(Table.Rows(i).Item(2).ToString)
            ' These parents start as the given nodes for each row and are replaced by a schema
            ' node when PrefixSchema is on.
            Dim ParentTvFilesClone As DevExpress.XtraTreeList.Nodes.TreeListNode = ParentNode
            Dim ParentTVAdvQueryFilesCloneNode As DevExpress.XtraTreeList.Nodes.TreeListNode
            Dim ParentTvAdvQueryFieldsCloneNode As DevExpress.XtraTreeList.Nodes.TreeListNode
            If ParentNode Is Nothing Then
                ParentTVAdvQueryFilesCloneNode = Nothing
                ParentTvAdvQueryFieldsCloneNode = Nothing
            Else
                ' The matching parents in the advanced query trees are found by comparing the
                ' first value of ParentNode with their "Tables" field.
                ParentTVAdvQueryFilesCloneNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                ParentTvAdvQueryFieldsCloneNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' An empty Schemas list lets every schema through; otherwise only listed schemas are
            ' shown.
            If Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(schema) Then
                ' An empty filter accepts every table, and otherwise the test is a
                ' case-insensitive substring match on the display text. For example, the filter
                ' "ord" matches a text that contains "Orders".
                If GlobalVars.TableFilterLocate = "" Or Text.ToUpper.Contains(GlobalVars.TableFilterLocate.ToUpper) Then
                    If Connection.DConnection.PrefixSchema = True Then
                        ' An existing schema node for this connection is reused, so later tables
                        ' of the same schema nest under one node in all three trees.
                        If CheckSchemaAdded(VDMMain.tvFiles, schema, Connection.ConnectionName) = True Then
                            ParentTvFilesClone = ReturnSchemaNode(VDMMain.tvFiles, schema, Connection.ConnectionName)
                            ParentTVAdvQueryFilesCloneNode = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, schema, Connection.ConnectionName)
                            ParentTvAdvQueryFieldsCloneNode = ReturnSchemaNode(VDMMain.tvAdvQueryFields, schema, Connection.ConnectionName)
                        Else
                            'schema node not there, therefore, add first
                            ParentTvFilesClone = AppendNode(schema, "TVFiles", "Schema", ParentTvFilesClone)
                            ParentTVAdvQueryFilesCloneNode = AppendNode(schema, "TVAdvQueryFiles", "Schema", ParentTVAdvQueryFilesCloneNode)
                            ParentTvAdvQueryFieldsCloneNode = AppendNode(schema, "TVAdvQueryFields", "Schema", ParentTvAdvQueryFieldsCloneNode)
                        End If
                        ' With schema prefixing the entry is "schema.table", such as "dbo.Orders";
                        ' otherwise it is just "Orders". It goes under SelectedConnection, not
                        ' under the Connection parameter.
                        GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(schema & "." & table2)
                    Else
                        GlobalVars.AppConnections.TableList(GlobalVars.AppConnections.SelectedConnection).Add(table2)
                    End If


                    Dim ChildNode As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(table2, "TVFiles", Type, ParentTvFilesClone)
                    'Adding to Adv Query Files Node
                    Dim ChildTVAdvQueryFilesNode As DevExpress.XtraTreeList.Nodes.TreeListNode
                    ChildTVAdvQueryFilesNode = AppendNode(table2, "TVAdvQueryFiles", Type, ParentTVAdvQueryFilesCloneNode)
                    'Adding to Advanced Query Fields Node
                    Dim ChildTvAdvQueryFieldsNode As DevExpress.XtraTreeList.Nodes.TreeListNode
                    ChildTvAdvQueryFieldsNode = AppendNode(table2, "TVAdvQueryFields", Type, ParentTvAdvQueryFieldsCloneNode)
                    ' Column nodes are skipped entirely during a quick logon, which leaves only
                    ' the table nodes.
                    If GlobalVars.QuickLogon = False Then
                        Dim dt3 = New DataTable
                        ' Column rows are matched on item 0 (schema) and item 2 (table). Item 3 is
                        ' the column name, and items 5 and 8 are passed on unchanged.
                        Dim fields = (From Desc In Connection.SchemaColumns
                                    Where Desc(0).ToString = schema And Desc(2).ToString = table2
                                    Select Desc)
                        ' CopyToDataTable throws on an empty sequence, so tables with no column
                        ' rows get no column nodes.
                        If fields.Any = True Then
                            dt3 = fields.CopyToDataTable

                            Dim isPrimaryList As New List(Of String)
                            Dim processedValues As New List(Of String)

                            ' This sort needs a field named COLUMN_NAME in SchemaColumns and puts
                            ' the column nodes in alphabetical order.
                            dt3 = New DataView(dt3) With {.Sort = "COLUMN_NAME ASC"}.ToTable()

                            For Each Row In dt3.Rows
                                If Row(1) Is DBNull.Value Then

                                    Dim IsPrimary = False
                                    Dim IsForeign = False

                                    If isPrimaryList.Contains(Row(3).ToString) Then

                                        IsPrimary = True 'purple

                                    End If

                                    If processedValues.Contains(Row(3).ToString) Then

                                        IsForeign = True 'indianred
                                    End If

                                    ' The same column goes under the table node of each of the
                                    ' three trees, with the same qualifiers and flags.
                                    SmartFilteringProcessing.CreateNode(Row(3), TBOP, TBCL, ChildNode, Row(5), IsPrimary, IsForeign, Row(8))
                                    SmartFilteringProcessing.CreateAdvQueryNode(Row(3), TBOP, TBCL, ChildTVAdvQueryFilesNode, Row(5), IsPrimary, IsForeign, Row(8))
                                    SmartFilteringProcessing.CreateAdvQueryFieldsNode(Row(3), TBOP, TBCL, ChildTvAdvQueryFieldsNode, Row(5), IsPrimary, IsForeign, Row(8))
                                Else
                                    Dim IsPrimary As Boolean = False 'purple
                                    Dim IsForeign As Boolean = False 'indianred

                                    If isPrimaryList.Contains(Row(3).ToString) Then

                                        IsPrimary = True 'purple

                                    End If

                                    If processedValues.Contains(Row(3).ToString) Then

                                        IsForeign = True 'indianred
                                    End If
                                    SmartFilteringProcessing.CreateNode(Row(3), TBOP, TBCL, ChildNode, Row(5), IsPrimary, IsForeign, Row(8))
                                    SmartFilteringProcessing.CreateAdvQueryNode(Row(3), TBOP, TBCL, ChildTVAdvQueryFilesNode, Row(5), IsPrimary, IsForeign, Row(8))
                                    SmartFilteringProcessing.CreateAdvQueryFieldsNode(Row(3), TBOP, TBCL, ChildTvAdvQueryFieldsNode, Row(5), IsPrimary, IsForeign, Row(8))
                                End If
                            Next

                        End If

                    End If
                End If
            End If
        Next
    End Sub

End Module
