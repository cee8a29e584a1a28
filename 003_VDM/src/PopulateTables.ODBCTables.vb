' Fills three tree lists with an ODBC connection's tables: the main file tree, the advanced-query
' files tree and the advanced-query fields tree. Each table can sit under a schema node and gets
' one child node per column. Tables are sorted by name and filtered by the connection's schema
' list and the table filter text. Each accepted table name is also recorded in the selected
' connection's table list. Column rows come from the connection's cached SchemaColumns, while
' index and primary-key names come from ODBC GetSchema calls. With Option Compare Text, string "="
' comparisons here ignore case, including the connection-type check and the LINQ name matches.
Option Compare Text

Imports System.Drawing.Text
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Identity.Client
Imports Newtonsoft.Json

Partial Module PopulateTables
    ''' <summary>
    ''' Builds table and column nodes beneath ParentNode, or at the top level when it is Nothing.
    ''' Type becomes the node type of every table node it creates.
    ''' </summary>
    Private Sub PopulateODBCConnectionTables(Table As DataTable, Connection As ConnectionSchema, Type As String,
                                             ParentNode As TreeListNode)
        ' These delimiters are square brackets when SCSBrackets is on and double quotes otherwise,
        ' and they are passed to every column-node creation call below.
        Dim scsBracketBegin As String = ""
        Dim scsBracketEnd As String = ""

        If VDMSettings.SCSBrackets Then
            scsBracketBegin = "["
            scsBracketEnd = "]"
        Else
            scsBracketBegin = ControlChars.Quote
            scsBracketEnd = ControlChars.Quote
        End If

        ' Column 2 holds the table name, the same value that is matched against SchemaColumns item
        ' 2 further down, so sorting on it lists tables alphabetically.
        Dim tblcolumn As String = Table.Columns(2).ColumnName

        Dim view As New DataView(Table) With {
                .Sort = tblcolumn + " ASC"
            }

        ' Reassigns the parameter to a sorted copy, so the caller's DataTable keeps its original
        ' row order.
        Table = view.ToTable()

        'Retrieve Database Table information
        Dim DatabaseTables As DataTable

        ' QuaneVo connections read schema information from the service, and .Result blocks
        ' until it returns.
        If Connection.DConnection.Type = "QuaneVo" Then
            'In QuaneVo, we grab the table information from a file (Already retrieved from SQL)
            Dim DBInfo As String = WRServices.WRGetDatabaseInformation(Connection).Result
            ' The deserialized table must have at least one row and two columns, or the
            ' product-name check inside the column loop throws; that Try swallows the error.
            DatabaseTables = JsonConvert.DeserializeObject(Of DataTable)(DBInfo)
        Else
            ' In the standard DataSourceInformation collection, row 0 column 1 is
            ' DataSourceProductName, which is what the "UNIVERSE" test reads.
            DatabaseTables = Connection.DConnection.Connection.GetSchema("DataSourceInformation")
        End If

        ' Declared once outside the loop and reset to False for every column before the index and
        ' key lookups.
        Dim isPrimaryKey As Boolean
        Dim isParent As Boolean

        For counter As Integer = 0 To Table.Rows.Count - 1

            ' This schema-plus-table display form is used only for the text filter, while the
            ' separate schema and table values below name nodes and drive lookups.
            Dim DisplayTableDescription As String = SetNodeValue(Connection, Table.Rows(counter)(1).ToString(),
                                                                 Table.Rows(counter)(2).ToString())

            Dim tableSchema As String = SetNodeValue(Table.Rows(counter)(1).ToString())
            Dim TableDescription As String = SetNodeValue(Table.Rows(counter)(2).ToString())

            Dim tvSchema As TreeListNode = ParentNode
            ' The advanced-query trees start at the node whose "Tables" field equals the parent's
            ' first value, keeping all three trees aligned under the same parent.
            Dim tvAQSchema As TreeListNode = If(ParentNode Is Nothing, Nothing,
                                                VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables",
                                                ParentNode.GetValue(0)))
            Dim tvAQFieldsSchema As TreeListNode = If(ParentNode Is Nothing, Nothing,
                                                      VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables",
                                                      ParentNode.GetValue(0)))

            ' An empty Schemas list admits every schema. The filter is a case-insensitive
            ' substring test, so a filter of "ord" admits a display value containing "ORDERS".
            If (Connection.DConnection.Schemas.Count = 0 Or
               Connection.DConnection.Schemas.Contains(tableSchema)) AndAlso
               (TableFilterLocate = "" Or
               DisplayTableDescription.ToUpper.Contains(TableFilterLocate.ToUpper)) Then

                If Connection.DConnection.PrefixSchema Then

                    ' An existing schema node for this connection is reused in all three trees.
                    ' Otherwise a new one is appended to each tree, so every schema appears only
                    ' once per connection.
                    If CheckSchemaAdded(VDMMain.tvFiles, tableSchema, Connection.ConnectionName) Then
                        tvSchema = ReturnSchemaNode(VDMMain.tvFiles, tableSchema,
                        Connection.ConnectionName)
                        tvAQSchema = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, tableSchema,
                        Connection.ConnectionName)
                        tvAQFieldsSchema = ReturnSchemaNode(VDMMain.tvAdvQueryFields, tableSchema,
                        Connection.ConnectionName)

                    Else
                        tvSchema = AppendNode(tableSchema, "TVFiles", "Schema", tvSchema)
                        tvAQSchema = AppendNode(tableSchema, "TVAdvQueryFiles", "Schema", tvAQSchema)
                        tvAQFieldsSchema = AppendNode(tableSchema, "TVAdvQueryFields", "Schema", tvAQFieldsSchema)

                    End If
                End If

                Dim TVTableNode As TreeListNode = AppendNode(TableDescription,
                    "TVFiles", Type, tvSchema)

                Dim TVAQTableNode As TreeListNode = AppendNode(TableDescription,
                    "TVAdvQueryFiles", Type, tvAQSchema)

                Dim TVAQFieldsTableNode As TreeListNode = AppendNode(TableDescription,
                    "TVAdvQueryFields", Type, tvAQFieldsSchema)

                ' The name is added to the list of AppConnections.SelectedConnection, not of the
                ' Connection argument.
                AppConnections.TableList(AppConnections.SelectedConnection).Add(TableDescription)

                ' In quick logon, tables are added without any column children.
                If QuickLogon = False Then

                    Dim dtColumns As New DataTable

                    ' Matches on both table name and raw schema text, so same-named tables in
                    ' different schemas keep separate columns.
                    Dim query = From Desc In Connection.SchemaColumns.AsEnumerable()
                                Where Desc.Item(2).ToString = TableDescription AndAlso
                                      Desc.Item(1).ToString = Table.Rows(counter)(1).ToString()
                                Select Desc

                    If query.Any Then
                        dtColumns = query.CopyToDataTable

                        Dim indexes As New List(Of String)
                        Dim PKcolumns As New List(Of String)

                        ' Sorts columns by name (column 3) so column nodes appear alphabetically.
                        Dim viewCol As New DataView(dtColumns) With {
                                .Sort = dtColumns.Columns(3).ColumnName + " ASC"
                            }

                        dtColumns = viewCol.ToTable()

                        Try
                            ' Index and key lookups are skipped for Universe sources. An empty
                            ' schema is passed as Nothing so the driver does not restrict on
                            ' schema. Any failure here leaves both lists empty, and columns are
                            ' still created with both flags False.
                            If Not DatabaseTables.Rows(0)(1).ToString.ToUpper = "UNIVERSE" Then

                                'Retrieve Index Info
                                Dim tblIndexes As DataTable =
                                    Connection.DConnection.Connection.GetSchema("Indexes",
                                    New String() {Nothing, If(Table.Rows(counter)(1).ToString() = "", Nothing, Table.Rows(counter)(1).ToString()), TableDescription})

                                For Each rowIndex As DataRow In tblIndexes.Rows
                                    ' Column 8 of the driver's Indexes rows is taken as the
                                    ' indexed column's name.
                                    indexes.Add(rowIndex(8).ToString)
                                Next

                                'Retrieve Primary Key Info

                                Dim tblPrimaryKeys As DataTable =
                                    Connection.DConnection.Connection.GetSchema("PrimaryKeys",
                                    New String() {Nothing, If(Table.Rows(counter)(1).ToString() = "", Nothing, Table.Rows(counter)(1).ToString()), TableDescription})

                                For Each rowPrimaryKeys As DataRow In tblPrimaryKeys.Rows
                                    ' Column 3 of the PrimaryKeys rows is taken as the key
                                    ' column's name.
                                    PKcolumns.Add(rowPrimaryKeys(3).ToString)
                                Next

                            End If

                        Catch ex As Exception

                        End Try

                        For Each dr In dtColumns.Rows

                            If dr(1) Is DBNull.Value Then

                                isPrimaryKey = False
                                isParent = False

                                ' Membership in the index list sets isPrimaryKey, while membership
                                ' in the primary-key list sets isParent.
                                If indexes.Contains(dr(3).ToString) Then
                                    isPrimaryKey = True
                                End If

                                If PKcolumns.Contains(dr(3).ToString) Then
                                    isParent = True

                                End If

                                ' Each column gets a node under its table in all three trees, with
                                ' column 3, column 5, column 8 and the two flags passed unchanged.
                                SmartFilteringProcessing.CreateNode(dr(3), scsBracketBegin, scsBracketEnd, TVTableNode, dr(5), isPrimaryKey, isParent, dr(8))
                                SmartFilteringProcessing.CreateAdvQueryNode(dr(3), scsBracketBegin, scsBracketEnd, TVAQTableNode, dr(5), isPrimaryKey, isParent, dr(8))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(dr(3), scsBracketBegin, scsBracketEnd, TVAQFieldsTableNode, dr(5), isPrimaryKey, isParent, dr(8))
                            Else
                                isPrimaryKey = False
                                isParent = False

                                If indexes.Contains(dr(3).ToString) Then
                                    isPrimaryKey = True
                                End If

                                If PKcolumns.Contains(dr(3).ToString) Then

                                    isParent = True
                                End If

                                ' Column nodes are built the same way when column 1 is not null.
                                SmartFilteringProcessing.CreateNode(dr(3), scsBracketBegin, scsBracketEnd, TVTableNode, dr(5), isPrimaryKey, isParent, dr(8))
                                SmartFilteringProcessing.CreateAdvQueryNode(dr(3), scsBracketBegin, scsBracketEnd, TVAQTableNode, dr(5), isPrimaryKey, isParent, dr(8))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(dr(3), scsBracketBegin, scsBracketEnd, TVAQFieldsTableNode, dr(5), isPrimaryKey, isParent, dr(8))

                            End If
                        Next


                    End If

                End If
            End If
        Next

    End Sub

End Module
