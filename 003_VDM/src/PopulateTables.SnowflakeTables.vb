' Fills three tree views with a connection's tables, and optionally their columns, from a schema
' listing. Rows are sorted by object name and filtered by the allowed schemas and the locate text.
' Each row that passes gets a table node, plus optional schema nodes, in tvFiles, tvAdvQueryFiles
' and tvAdvQueryFields, and its name is recorded in AppConnections.TableList. Unless QuickLogon is
' set, columns from Connection.SchemaColumns are then added under each table node with index and
' primary-key flags. Option Compare Text makes the plain string "=" comparisons in this file
' case-insensitive, such as the "QuaneVo" and "UNIVERSE" checks.
Option Compare Text

Imports DevExpress.XtraTreeList.Nodes
Imports Newtonsoft.Json

Partial Module PopulateTables

    Private Sub PopulateSnowflakeConnectionTables(ByVal Table As DataTable, ByVal Connection As ConnectionSchema, ByVal Type As String, ByVal ParentNode As TreeListNode)

        ' These two hold the quoting characters passed to every column-node call: "[" and "]" when
        ' SCSBrackets is set, otherwise a double quote for both.
        Dim TableSchema As String = ""
        Dim TableName As String = ""

        If VDMSettings.SCSBrackets = True Then
            TableSchema = "["
            TableName = "]"
        Else
            TableSchema = """"
            TableName = """"
        End If

        ' Column 2 holds the object name and column 1 the schema. ToTable returns a sorted copy,
        ' and because the parameter is reassigned, every later Table.Rows(i) read follows that
        ' sorted order.
        Dim strSortCol As String = Table.Columns(2).ColumnName

        Dim DVTable As New DataView(Table)
        DVTable.Sort = strSortCol & " ASC"

        Table = DVTable.ToTable()

        Dim PrimaryKeys As DataTable

        ' Despite its name, this table holds data source information. Only row 0, column 1 is read
        ' later, to decide whether index and key lookups run.
        If Connection.DConnection.Type = "QuaneVo" Then
            PrimaryKeys = JsonConvert.DeserializeObject(Of DataTable)(WRServices.WRGetDatabaseInformation(Connection).Result)
        Else
            PrimaryKeys = Connection.DConnection.Connection.GetSchema("DataSourceInformation")
        End If

        For i As Integer = 0 To Table.Rows.Count - 1

            ' NodeName is used only for the locate filter. SchemaName and ObjectName go through
            ' the single-argument overload and become the node texts.
            Dim NodeName As String = SetNodeValue(Connection, Table.Rows(i).Item(1).ToString, Table.Rows(i).Item(2).ToString)
            Dim SchemaName As String = SetNodeValue(Table.Rows(i).Item(1).ToString)
            Dim ObjectName As String = SetNodeValue(Table.Rows(i).Item(2).ToString)

            Dim SchemaNode As TreeListNode
            Dim AQSchemaNode As TreeListNode
            Dim AQFieldSchemaNode As TreeListNode

            SchemaNode = ParentNode

            ' The advanced-query trees have no direct link to ParentNode, so their parents are
            ' found by matching the "Tables" field to ParentNode's first value.
            If ParentNode Is Nothing Then
                AQSchemaNode = Nothing
                AQFieldSchemaNode = Nothing
            Else
                AQSchemaNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                AQFieldSchemaNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' A row passes if the connection lists no schemas or lists this one, the schema is
            ' available, and the locate text is empty or found in NodeName ignoring case. For
            ' example, with filter "ord", SALES.ORDERS passes.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(SchemaName) = True) AndAlso Connection.AvailableSchemas.Contains(SchemaName) = True AndAlso (TableFilterLocate = "" Or NodeName.ToUpper.Contains(TableFilterLocate.ToUpper)) Then

                Dim TableNode As TreeListNode
                Dim AQNode As TreeListNode
                Dim AQFieldNode As TreeListNode

                ' Quoting happens after the filter, so the schema checks use bare names. The
                ' SchemaColumns match below then compares against the quoted forms.
                If Connection.DConnection.ReturnType = "Snowflake" Then
                    SchemaName = """" & SchemaName & """"
                    ObjectName = """" & ObjectName & """"
                End If

                ' Only tvFiles is checked for an existing schema node, so reusing or appending in
                ' all three trees relies on the trees staying in step.
                If Connection.DConnection.PrefixSchema = True Then
                    If CheckSchemaAdded(VDMMain.tvFiles, SchemaName, Connection.ConnectionName) = True Then
                        SchemaNode = ReturnSchemaNode(VDMMain.tvFiles, SchemaName, Connection.ConnectionName)
                        AQSchemaNode = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, SchemaName, Connection.ConnectionName)
                        AQFieldSchemaNode = ReturnSchemaNode(VDMMain.tvAdvQueryFields, SchemaName, Connection.ConnectionName)
                    Else
                        SchemaNode = AppendNode(SchemaName, "TVFiles", "Schema", SchemaNode)
                        AQSchemaNode = AppendNode(SchemaName, "TVAdvQueryFiles", "Schema", AQSchemaNode)
                        AQFieldSchemaNode = AppendNode(SchemaName, "TVAdvQueryFields", "Schema", AQFieldSchemaNode)
                    End If
                End If

                TableNode = AppendNode(ObjectName, "TVFiles", Type, SchemaNode)
                AQNode = AppendNode(ObjectName, "TVAdvQueryFiles", Type, AQSchemaNode)
                AQFieldNode = AppendNode(ObjectName, "TVAdvQueryFields", Type, AQFieldSchemaNode)

                ' The name is stored under the selected connection's entry, quoted for Snowflake.
                AppConnections.TableList(AppConnections.SelectedConnection).Add(ObjectName)

                ' With QuickLogon, table nodes exist but receive no column children.
                If QuickLogon = False Then

                    Dim dtSchema As New DataTable
                    ' Item 5 is compared with the schema and item 7 with the object name. If no
                    ' row matches, the table gets no columns.
                    Dim query = From Desc As DataRow In Connection.SchemaColumns Where Desc.Item(5) = SchemaName And Desc.Item(7) = ObjectName
                                Select Desc

                    If query.Any Then
                        dtSchema = query.CopyToDataTable

                        Dim IndexProperty As New List(Of String)
                        Dim PKProperty As New List(Of String)

                        ' Sorting on column 3, the column name, makes fields appear alphabetically
                        ' under each table.
                        Dim strSortCol2 As String = dtSchema.Columns(3).ColumnName

                        Dim DVDescription As New DataView(dtSchema)
                        DVDescription.Sort = strSortCol2 & " ASC"

                        dtSchema = DVDescription.ToTable()

                        ' The empty "UNIVERSE" branch and the empty catch both leave the lists
                        ' empty or partial. Columns are still created, with their flags left
                        ' False.
                        Try

                            If PrimaryKeys.Rows(0).Item(1).ToString.ToUpper = "UNIVERSE" Then

                            Else

                                ' The restriction array sets the schema and table name, so indexes
                                ' from same-named tables in other catalogs also count.
                                Dim IDX As DataTable = Connection.DConnection.Connection.GetSchema("Indexes", New String() {Nothing, Table.Rows(i).Item(1).ToString, ObjectName})

                                ' Index entries give the column name at position 8, and key
                                ' entries give it at position 3.
                                For Each R As DataRow In IDX.Rows
                                    IndexProperty.Add(R(8).ToString)
                                Next

                                Dim PK As DataTable = Connection.DConnection.Connection.GetSchema("PrimaryKeys", New String() {Nothing, Table.Rows(i).Item(1).ToString, ObjectName})

                                For Each R As DataRow In PK.Rows
                                    PKProperty.Add(R(3).ToString)
                                Next

                            End If

                        Catch ex As Exception

                        End Try

                        For Each SchemaRow In dtSchema.Rows

                            ' Both branches pass the same arguments, so rows with or without a
                            ' value in column 1 produce identical nodes.
                            If SchemaRow(1) Is DBNull.Value Then

                                Dim IsIndexed As Boolean = False
                                Dim IsPK As Boolean = False

                                ' List.Contains uses ordinal equality and is not affected by
                                ' Option Compare Text, so "Id" and "ID" do not match.
                                If IndexProperty.Contains(SchemaRow(3).ToString) Then
                                    IsIndexed = True
                                End If

                                If PKProperty.Contains(SchemaRow(3).ToString) Then
                                    IsPK = True
                                End If

                                ' Each column gets one node in each tree, built from item 3
                                ' (name), item 5, item 8, the quoting characters and the flags.
                                SmartFilteringProcessing.CreateNode(SchemaRow(3), TableSchema, TableName, TableNode, SchemaRow(5), IsIndexed, IsPK, SchemaRow(8))

                                SmartFilteringProcessing.CreateAdvQueryNode(SchemaRow(3), TableSchema, TableName, AQNode, SchemaRow(5), IsIndexed, IsPK, SchemaRow(8))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(SchemaRow(3), TableSchema, TableName, AQFieldNode, SchemaRow(5), IsIndexed, IsPK, SchemaRow(8))

                            Else

                                Dim IsIndexed As Boolean = False
                                Dim IsPK As Boolean = False

                                If IndexProperty.Contains(SchemaRow(3).ToString) Then
                                    IsIndexed = True
                                End If

                                If PKProperty.Contains(SchemaRow(3).ToString) Then
                                    IsPK = True
                                End If

                                SmartFilteringProcessing.CreateNode(SchemaRow(3), TableSchema, TableName, TableNode, SchemaRow(5), IsIndexed, IsPK, SchemaRow(8))

                                SmartFilteringProcessing.CreateAdvQueryNode(SchemaRow(3), TableSchema, TableName, AQNode, SchemaRow(5), IsIndexed, IsPK, SchemaRow(8))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(SchemaRow(3), TableSchema, TableName, AQFieldNode, SchemaRow(5), IsIndexed, IsPK, SchemaRow(8))

                            End If

                        Next

                    End If

                End If

            End If

        Next

    End Sub

End Module
