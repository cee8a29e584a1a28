' Loads one connection's tables into three parallel tree lists: VDMMain.tvFiles, tvAdvQueryFiles
' and tvAdvQueryFields. It also records each table's name in the selected connection's entry of
' AppConnections.TableList. Rows are sorted by table name and filtered by the connection's allowed
' schemas and by TableFilterLocate. Each remaining table gets a node in all three trees, under a
' shared schema node when PrefixSchema is set. Unless QuickLogon is set, the table's columns are
' then taken from Connection.SchemaColumns and added beneath those nodes. Option Compare Text
' makes the = string comparisons below case-insensitive.
Option Compare Text

Partial Module PopulateTables

    Private Sub PopulateDrasabexConnectionTables(ByVal Table As DataTable, ByVal Connection As ConnectionSchema, ByVal Type As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)

        Dim SchemaStart As String = ""
        Dim SchemaEnd As String = ""

        ' The setting picks the identifier delimiters handed to every column node: square
        ' brackets, or a double quote on both sides.
        If (VDMSettings.SCSBrackets) Then
            SchemaStart = "["
            SchemaEnd = "]"
        Else
            SchemaStart = """"
            SchemaEnd = """"
        End If

        ' The third column holds the table name, the same value later read as TableValue, so
        ' tables are listed alphabetically.
        Dim ColumnSort As String = Table.Columns(2).ColumnName

        Dim dv As DataView = New DataView(Table)
        dv.Sort = ColumnSort & " ASC"

        ' The sorted copy replaces the parameter only inside this method; the caller's table keeps
        ' its order.
        Table = dv.ToTable

        For i = 0 To Table.Rows.Count - 1
            ' SchemaName is used only for the locate filter below.
            Dim SchemaName As String = SetNodeValue(Connection, Table.Rows(i).Item(1).ToString, Table.Rows(i).Item(2).ToString)
            Dim SchemaValue As String = SetNodeValue(Table.Rows(i).Item(1).ToString)
            Dim TableValue As String = SetNodeValue(Table.Rows(i).Item(2).ToString)

            Dim FilesParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode = ParentNode
            Dim ETFSchemaParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode
            Dim ADVSchemaParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode

            Dim ETFNewNode As DevExpress.XtraTreeList.Nodes.TreeListNode
            Dim ADVETFNewNode As DevExpress.XtraTreeList.Nodes.TreeListNode
            Dim AXFNewNode As DevExpress.XtraTreeList.Nodes.TreeListNode

            If (ParentNode Is Nothing) Then
                ETFSchemaParentNode = Nothing
                ADVSchemaParentNode = Nothing
            Else
                ' The advanced-query parents are found by matching the parent's first value in the
                ' "Tables" field, which keeps all three trees in step.
                ETFSchemaParentNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                ADVSchemaParentNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' An empty Schemas list means every schema is allowed, and an empty TableFilterLocate
            ' means no filter. Otherwise the filter matches anywhere in SchemaName, ignoring case.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(SchemaValue)) AndAlso (TableFilterLocate = "" Or SchemaName.ToUpper.Contains(TableFilterLocate.ToUpper)) Then

                If (Connection.DConnection.PrefixSchema) Then
                    ' Only tvFiles is checked for an existing schema node, so the other two trees
                    ' are assumed to hold the same schema nodes. Otherwise a second table in the
                    ' same schema would not be placed under the first table's schema node.
                    If (CheckSchemaAdded(VDMMain.tvFiles, SchemaValue, Connection.ConnectionName)) Then
                        FilesParentNode = ReturnSchemaNode(VDMMain.tvFiles, SchemaValue, Connection.ConnectionName)
                        ETFSchemaParentNode = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, SchemaValue, Connection.ConnectionName)
                        ADVSchemaParentNode = ReturnSchemaNode(VDMMain.tvAdvQueryFields, SchemaValue, Connection.ConnectionName)
                    Else
                        FilesParentNode = AppendNode(SchemaValue, "TVFiles", "Schema", FilesParentNode)
                        ETFSchemaParentNode = AppendNode(SchemaValue, "TVAdvQueryFiles", "Schema", ETFSchemaParentNode)
                        ADVSchemaParentNode = AppendNode(SchemaValue, "TVAdvQueryFields", "Schema", ADVSchemaParentNode)
                    End If

                    ' With schema prefixing, the list entry is qualified, e.g. schema "dbo" and
                    ' table "Orders" give "dbo.Orders".
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(SchemaValue & "." & TableValue)
                Else
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(TableValue)
                End If

                ETFNewNode = AppendNode(TableValue, "TVFiles", Type, FilesParentNode)
                ADVETFNewNode = AppendNode(TableValue, "TVAdvQueryFiles", Type, ETFSchemaParentNode)
                AXFNewNode = AppendNode(TableValue, "TVAdvQueryFields", Type, ADVSchemaParentNode)

                ' Quick logon adds only the table nodes and skips reading columns.
                If (Not QuickLogon) Then

                    Dim Fields As DataTable = New DataTable

                    ' The match uses the raw schema cell rather than SchemaValue, and Option
                    ' Compare Text makes both tests case-insensitive.
                    Dim Query = From Desc In Connection.SchemaColumns Where Desc(2).ToString = TableValue AndAlso Desc(1).ToString = Table.Rows(i).Item(1).ToString
                                Select Desc

                    ' CopyToDataTable throws on an empty sequence, so a table with no matching
                    ' column rows gets no children.
                    If (Query.Any()) Then
                        Fields = Query.CopyToDataTable

                        Dim KPrimaryKeys As List(Of String) = New List(Of String)
                        Dim KIndexes As List(Of String) = New List(Of String)

                        ' The copy must have a COLUMN_NAME column for this sort; it orders the
                        ' column nodes alphabetically.
                        Fields = (New DataView(Fields) With {.Sort = "COLUMN_NAME ASC"}).ToTable()

                        For Each ColumnRow In Fields.Rows

                            If (ColumnRow.Item(1) Is DBNull.Value) Then

                                Dim IsPK As Boolean = False
                                Dim IsIndex As Boolean = False

                                'Check If Primary Key
                                If (KPrimaryKeys.Contains(ColumnRow.Item(3).ToString)) Then
                                    IsPK = True
                                End If

                                'Check If Index 
                                If (KIndexes.Contains(ColumnRow.Item(3).ToString)) Then
                                    IsIndex = True
                                End If

                                ' Each column is added under its table's node in all three trees
                                ' with identical arguments, so the trees list the same fields.
                                SmartFilteringProcessing.CreateNode(
                                            ColumnRow.Item(3),
                                            SchemaStart,
                                            SchemaEnd,
                                            ETFNewNode,
                                            ColumnRow.Item(7),
                                            IsPK,
                                            IsIndex,
                                            ColumnRow.Item(10))

                                CreateAdvQueryNode(ColumnRow.Item(3), SchemaStart, SchemaEnd, ADVETFNewNode, ColumnRow.Item(7), IsPK, IsIndex, ColumnRow.Item(10))
                                CreateAdvQueryFieldsNode(ColumnRow.Item(3), SchemaStart, SchemaEnd, AXFNewNode, ColumnRow.Item(7), IsPK, IsIndex, ColumnRow.Item(10))

                            Else

                                Dim IsPK As Boolean = False
                                Dim IsIndex As Boolean = False

                                'Check If Primary Key
                                If (KPrimaryKeys.Contains(ColumnRow.Item(3).ToString)) Then
                                    IsPK = True
                                End If

                                'Check If Index 
                                If (KIndexes.Contains(ColumnRow.Item(3).ToString)) Then
                                    IsIndex = True
                                End If

                                SmartFilteringProcessing.CreateNode(
                                            ColumnRow.Item(3),
                                            SchemaStart,
                                            SchemaEnd,
                                            ETFNewNode,
                                            ColumnRow.Item(7),
                                            IsPK,
                                            IsIndex,
                                            ColumnRow.Item(10))

                                CreateAdvQueryNode(ColumnRow.Item(3), SchemaStart, SchemaEnd, ADVETFNewNode, ColumnRow.Item(7), IsPK, IsIndex, ColumnRow.Item(10))
                                CreateAdvQueryFieldsNode(ColumnRow.Item(3), SchemaStart, SchemaEnd, AXFNewNode, ColumnRow.Item(7), IsPK, IsIndex, ColumnRow.Item(10))

                            End If

                        Next
                    End If

                End If

            End If
        Next

    End Sub

End Module
