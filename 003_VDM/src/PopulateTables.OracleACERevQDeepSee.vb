' Builds the connection browser trees for Oracle, ACE, RevQ and DeepSee connections from a
' DataTable of table or view rows. Each routine sorts the rows and keeps only those that pass the
' connection's schema list and the module-level TableFilterLocate text. For each kept row it
' records the name in AppConnections.TableList under the selected connection and appends a table
' node. Apart from DeepSee, which adds one node to the TLMDXFields tree, the routines keep
' tvFiles, tvAdvQueryFiles and tvAdvQueryFields in step by adding the same schema and table nodes
' to each. Only the Oracle routine, and only when QuickLogon is False, adds column nodes flagged
' for index and primary key membership. Option Compare Text makes the module's "=" string tests
' ignore case.
Option Compare Text

Imports System.Windows.Forms
Imports DevExpress.Utils.Drawing
Imports Oracle.ManagedDataAccess.Client
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports DevExpress.CodeParser
Imports Newtonsoft.Json
Imports System.Net.WebRequestMethods
Imports DevExpress.XtraCharts.Native
Imports DevExpress.CodeParser.VB
Imports DevExpress.Utils
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.XtraExport
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XmlViews
Imports Microsoft.IdentityModel.Tokens
Imports DevExpress.XtraReports.Design.DragAndDropGestureHandlers
Imports Microsoft.Extensions.AI

Partial Module PopulateTables
#Region "Connections"

#Region "Connections"

    ''' <summary>
    ''' Rows supply TableSchemaName from column 0 and TableName from column 1 for the trees and
    ''' TableList, while the sort and the filtered Schema value use columns chosen by Type. Column
    ''' nodes come from Connection.SchemaColumns, which must already be filled, and the index and
    ''' key lookups query the live Oracle connection once per table.
    ''' </summary>
    Private Sub PopulateOracleConnectionTables(Table As DataTable, Connection As ConnectionSchema, Type As String, ParentNode As TreeListNode)
        Dim StartBracket As String = ""
        Dim EndBracket As String = ""

        ' The chosen pair is passed to every column-node call: square brackets when SCSBrackets is
        ' True, double quotes (Chr(34)) otherwise.
        If VDMSettings.SCSBrackets = True Then
            StartBracket = "["
            EndBracket = "]"
        Else
            StartBracket = Chr(34)
            EndBracket = Chr(34)
        End If

        ' For tables the sort and Schema value use columns 2 and 1; for Views both shift left to
        ' columns 1 and 0. TableSchemaName and TableName below come from columns 0 and 1 whatever
        ' the Type.
        Dim SchemaColIndex As Integer = 2
        Dim TableColIndex As Integer = 1

        If Type = "Views" Then
            SchemaColIndex = 1
            TableColIndex = 0
        End If

        Dim tblSortCol = Table.Columns(SchemaColIndex).ColumnName
        ' DataView.ToTable returns a new sorted DataTable, so reassigning the ByVal parameter
        ' leaves the caller's table in its original order.
        Dim dv = New DataView(Table)
        dv.Sort = tblSortCol & " ASC"
        Table = dv.ToTable

        For p = 0 To Table.Rows.Count - 1
            ' Schema is used only in the TableFilterLocate test below; the displayed and recorded
            ' names come from TableSchemaName and TableName.
            Dim Schema As String = SetNodeValue(Connection, Table.Rows(p)(TableColIndex).ToString, Table.Rows(p)(SchemaColIndex).ToString)
            Dim TableSchemaName As String = SetNodeValue(Table.Rows(p)(0).ToString) 'INFORMATION_SCHEMA.COLUMNS Schema Name
            Dim TableName As String = SetNodeValue(Table.Rows(p)(1).ToString)

            Dim MainTableNode As TreeListNode
            Dim AdvQueryNode As TreeListNode
            Dim AdvQueryFieldsNode As TreeListNode

            ' Parents start at ParentNode in tvFiles and at the nodes in the two advanced-query
            ' trees whose Tables field equals ParentNode's first value, so the same table lands
            ' under matching parents in all three trees.
            Dim ParTablesNodeTVFiles As TreeListNode = ParentNode
            Dim ParTablesNodeTVAQFiles As TreeListNode
            Dim ParTablesNodeTVAQFields As TreeListNode

            ' With no ParentNode all three parents are Nothing, and that value is handed straight
            ' to AppendNode.
            If ParentNode Is Nothing Then
                ParTablesNodeTVAQFiles = Nothing
                ParTablesNodeTVAQFields = Nothing
            Else
                ParTablesNodeTVAQFiles = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                ParTablesNodeTVAQFields = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' Or evaluates both operands, so the ToUpper calls run even when the filter is empty
            ' and TableFilterLocate must not be Nothing. An empty Schemas list admits every
            ' schema. Example: a filter of "ord" keeps a row whose Schema is "Orders", since
            ' "ORDERS" contains "ORD".
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(TableSchemaName)) AndAlso (TableFilterLocate = "" Or Schema.ToUpper.Contains(TableFilterLocate.ToUpper)) Then
                ' Only tvFiles is checked for an existing schema node. The lookups in the other
                ' two trees rely on the Else branch always creating the schema node in all three
                ' together. With PrefixSchema the TableList entry is "schema.table"; otherwise it
                ' is the bare table name.
                If Connection.DConnection.PrefixSchema = True Then
                    'allows to add schema node based on the system catalog/namespace if the schema also exists as a table in the database system catalog/namespace because in that scenario the schema namespace name would be the same as the table name and this causes issue when running advance query and it fails.
                    If CheckSchemaAdded(VDMMain.tvFiles, TableSchemaName, Connection.ConnectionName) = True Then
                        ParTablesNodeTVFiles = ReturnSchemaNode(VDMMain.tvFiles, TableSchemaName, Connection.ConnectionName)
                        ParTablesNodeTVAQFiles = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, TableSchemaName, Connection.ConnectionName)
                        ParTablesNodeTVAQFields = ReturnSchemaNode(VDMMain.tvAdvQueryFields, TableSchemaName, Connection.ConnectionName)
                    Else
                        ParTablesNodeTVFiles = AppendNode(TableSchemaName, "TVFiles", "Schema", ParTablesNodeTVFiles)
                        ParTablesNodeTVAQFiles = AppendNode(TableSchemaName, "TVAdvQueryFiles", "Schema", ParTablesNodeTVAQFiles)
                        ParTablesNodeTVAQFields = AppendNode(TableSchemaName, "TVAdvQueryFields", "Schema", ParTablesNodeTVAQFields)
                    End If

                    ' Entries go to the list of AppConnections.SelectedConnection, not to the
                    ' Connection argument, so they land under whichever connection is selected at
                    ' the time of the call.
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(TableSchemaName & "." & TableName)
                Else
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(TableName)
                End If


                ' The table node is created in each tree under the parent picked above, either the
                ' schema node or ParentNode, with Type passed along.
                MainTableNode = AppendNode(TableName, "TVFiles", Type, ParTablesNodeTVFiles)
                AdvQueryNode = AppendNode(TableName, "TVAdvQueryFiles", Type, ParTablesNodeTVAQFiles)
                AdvQueryFieldsNode = AppendNode(TableName, "TVAdvQueryFields", Type, ParTablesNodeTVAQFields)

                ' When QuickLogon is True only table nodes are built, and the column lookups
                ' below, including the per-table Oracle queries, are skipped.
                If QuickLogon = False Then
                    Dim dt As DataTable = New DataTable
                    ' Column rows are matched on the schema in column 1 and the table name in column
                    ' 2. Under Option Compare Text this "=" ignores case.
                    Dim dr = From Desc In Connection.SchemaColumns Where Desc.Field(Of String)(2) = TableName AndAlso Desc(1).ToString = Table.Rows(p)(0).ToString Select Desc

                    ' CopyToDataTable throws on an empty sequence, so tables with no matching
                    ' column rows get no column nodes instead. The query is lazy: Any runs it once
                    ' and CopyToDataTable runs it again.
                    If dr.Any = True Then
                        dt = dr.CopyToDataTable
                        Dim MY_INDEXES As List(Of String) = New List(Of String)
                        Dim PRIMARY_KEY_CONSTRAINTS As List(Of String) = New List(Of String)

                        ' Sorting by name requires SchemaColumns to carry a COLUMN_NAME column,
                        ' and column nodes are then added in ascending name order.
                        Dim dv1 = New DataView(dt)
                        dv1.Sort = "COLUMN_NAME ASC"
                        dt = dv1.ToTable

                        ' Views skip both lookups, so their lists stay empty and every view column
                        ' is added with IsIndexed and IsPrimaryKey False. CType throws if the
                        ' connection is not an OracleConnection.
                        If Type <> "Views" Then
                            MY_INDEXES = (GetOracleIndexedColumns(CType(Connection.DConnection.Connection, OracleConnection), TableSchemaName, TableName)).ToList
                            PRIMARY_KEY_CONSTRAINTS = (GetOraclePrimaryKeyColumns(CType(Connection.DConnection.Connection, OracleConnection), TableSchemaName, TableName)).ToList
                        End If

                        SetOracleDescriptionsTable(TableName, TableSchemaName, Connection)
                        For Each r In dt.Rows
                            If r(1) Is DBNull.Value Then
                                Dim IsIndexed As Boolean = False
                                Dim IsPrimaryKey As Boolean = False

                                ' List.Contains uses case-sensitive matching that Option Compare
                                ' Text does not affect. A column is flagged only when column 3
                                ' matches a returned name exactly, so "ID" does not match "id".
                                If MY_INDEXES.Contains(r(3).ToString) = True Then
                                    IsIndexed = True
                                End If

                                If PRIMARY_KEY_CONSTRAINTS.Contains(r(3).ToString) = True Then
                                    IsPrimaryKey = True
                                End If


                                ' Each column goes into all three trees with the same name,
                                ' brackets, flags and values from columns 5 and 8, keeping the
                                ' trees in step.
                                SmartFilteringProcessing.CreateNode(r(3), StartBracket, EndBracket, MainTableNode, r(5), IsIndexed, IsPrimaryKey, r(8))
                                SmartFilteringProcessing.CreateAdvQueryNode(r(3), StartBracket, EndBracket, AdvQueryNode, r(5), IsIndexed, IsPrimaryKey, r(8))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(r(3), StartBracket, EndBracket, AdvQueryFieldsNode, r(5), IsIndexed, IsPrimaryKey, r(8))
                            Else
                                Dim IsIndexed As Boolean = False
                                Dim IsPrimaryKey As Boolean = False

                                If MY_INDEXES.Contains(r(3).ToString) = True Then
                                    IsIndexed = True
                                End If

                                If PRIMARY_KEY_CONSTRAINTS.Contains(r(3).ToString) = True Then
                                    IsPrimaryKey = True
                                End If

                                SmartFilteringProcessing.CreateNode(r(3), StartBracket, EndBracket, MainTableNode, r(5), IsIndexed, IsPrimaryKey, r(8))
                                SmartFilteringProcessing.CreateAdvQueryNode(r(3), StartBracket, EndBracket, AdvQueryNode, r(5), IsIndexed, IsPrimaryKey, r(8))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(r(3), StartBracket, EndBracket, AdvQueryFieldsNode, r(5), IsIndexed, IsPrimaryKey, r(8))
                            End If
                        Next
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike the Oracle routine, rows use column 0 for the schema and column 1 for the table in
    ''' every role. Only schema and table nodes are built, and no column rows are read.
    ''' </summary>
    Private Sub PopulateACEConnectionTables(Table As DataTable, Connection As ConnectionSchema, Type As String, ParentNode As TreeListNode)
        Dim StartBracket As String = ""
        Dim EndBracket As String = ""

        If VDMSettings.SCSBrackets = True Then
            StartBracket = "["
            EndBracket = "]"
        Else
            StartBracket = Chr(34)
            EndBracket = Chr(34)
        End If

        ' Sorting on the column that supplies TableName orders the rows by table name, whatever
        ' their schema.
        Dim tblSortCol = Table.Columns(1).ColumnName

        Dim dv = New DataView(Table)
        dv.Sort = tblSortCol & " ASC"
        Table = dv.ToTable

        For p = 0 To Table.Rows.Count - 1
            Dim Schema As String = SetNodeValue(Connection, Table.Rows(p)(0).ToString, Table.Rows(p)(1).ToString)
            Dim TableSchemaName As String = SetNodeValue(Table.Rows(p)(0).ToString) 'INFORMATION_SCHEMA.COLUMNS Schema Name
            Dim TableName As String = SetNodeValue(Table.Rows(p)(1).ToString)

            Dim MainTableNode As TreeListNode
            Dim AdvQueryNode As TreeListNode
            Dim AdvQueryFieldsNode As TreeListNode

            Dim ParTablesNodeTVFiles As TreeListNode = ParentNode
            Dim ParTablesNodeTVAQFiles As TreeListNode
            Dim ParTablesNodeTVAQFields As TreeListNode

            If ParentNode Is Nothing Then
                ParTablesNodeTVAQFiles = Nothing
                ParTablesNodeTVAQFields = Nothing
            Else
                ParTablesNodeTVAQFiles = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                ParTablesNodeTVAQFields = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' A row is kept only when its schema name contains the connection's DSN, ignoring
            ' case, on top of the schema-list and filter tests. For example, DSN "sales" keeps
            ' schema "SALES_DB" but not "HR". AndAlso short-circuits, so rows failing the DSN
            ' match skip the later tests.
            If (TableSchemaName.ToUpper.Contains(Connection.DConnection.DSN.ToUpper) AndAlso (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(TableSchemaName)) AndAlso (TableFilterLocate = "" Or Schema.ToUpper.Contains(TableFilterLocate.ToUpper))) Then
                ' Schema nodes and TableList entries follow the same rules as in the Oracle
                ' routine: reuse the tvFiles schema node if present, else create it in all three
                ' trees.
                If Connection.DConnection.PrefixSchema = True Then
                    'allows to add schema node based on the system catalog/namespace if the schema also exists as a table in the database system catalog/namespace because in that scenario the schema namespace name would be the same as the table name and this causes issue when running advance query and it fails.
                    If CheckSchemaAdded(VDMMain.tvFiles, TableSchemaName, Connection.ConnectionName) = True Then
                        ParTablesNodeTVFiles = ReturnSchemaNode(VDMMain.tvFiles, TableSchemaName, Connection.ConnectionName)
                        ParTablesNodeTVAQFiles = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, TableSchemaName, Connection.ConnectionName)
                        ParTablesNodeTVAQFields = ReturnSchemaNode(VDMMain.tvAdvQueryFields, TableSchemaName, Connection.ConnectionName)
                    Else
                        ParTablesNodeTVFiles = AppendNode(TableSchemaName, "TVFiles", "Schema", ParTablesNodeTVFiles)
                        ParTablesNodeTVAQFiles = AppendNode(TableSchemaName, "TVAdvQueryFiles", "Schema", ParTablesNodeTVAQFiles)
                        ParTablesNodeTVAQFields = AppendNode(TableSchemaName, "TVAdvQueryFields", "Schema", ParTablesNodeTVAQFields)
                    End If

                    AppConnections.TableList(AppConnections.SelectedConnection).Add(TableSchemaName & "." & TableName)
                Else
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(TableName)
                End If

                ' The three table nodes are appended with no children, since this routine reads no
                ' column rows.
                MainTableNode = AppendNode(TableName, "TVFiles", Type, ParTablesNodeTVFiles)
                AdvQueryNode = AppendNode(TableName, "TVAdvQueryFiles", Type, ParTablesNodeTVAQFiles)
                AdvQueryFieldsNode = AppendNode(TableName, "TVAdvQueryFields", Type, ParTablesNodeTVAQFields)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same row layout and node building as the ACE routine but without the DSN test:
    ''' column 0 supplies the schema, column 1 the table, and only schema and table nodes are built.
    ''' </summary>
    Private Sub PopulateRevQConnectionTables(Table As DataTable, Connection As ConnectionSchema, Type As String, ParentNode As TreeListNode)
        Dim StartBracket As String = ""
        Dim EndBracket As String = ""

        If VDMSettings.SCSBrackets = True Then
            StartBracket = "["
            EndBracket = "]"
        Else
            StartBracket = Chr(34)
            EndBracket = Chr(34)
        End If

        Dim tblSortCol = Table.Columns(1).ColumnName
        Dim dv = New DataView(Table)
        dv.Sort = tblSortCol & " ASC"
        Table = dv.ToTable

        For p = 0 To Table.Rows.Count - 1
            Dim Schema As String = SetNodeValue(Connection, Table.Rows(p)(0).ToString, Table.Rows(p)(1).ToString)
            Dim TableSchemaName As String = SetNodeValue(Table.Rows(p)(0).ToString) 'INFORMATION_SCHEMA.COLUMNS Schema Name
            Dim TableName As String = SetNodeValue(Table.Rows(p)(1).ToString)

            Dim MainTableNode As TreeListNode
            Dim AdvQueryNode As TreeListNode
            Dim AdvQueryFieldsNode As TreeListNode

            Dim ParTablesNodeTVFiles As TreeListNode = ParentNode
            Dim ParTablesNodeTVAQFiles As TreeListNode
            Dim ParTablesNodeTVAQFields As TreeListNode

            If ParentNode Is Nothing Then
                ParTablesNodeTVAQFiles = Nothing
                ParTablesNodeTVAQFields = Nothing
            Else
                ParTablesNodeTVAQFiles = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
                ParTablesNodeTVAQFields = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0))
            End If

            ' An empty Schemas list admits every schema; otherwise the schema name must be in the
            ' list, and any filter text must occur in Schema, ignoring case.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(TableSchemaName)) AndAlso (TableFilterLocate = "" Or Schema.ToUpper.Contains(TableFilterLocate.ToUpper)) Then
                If Connection.DConnection.PrefixSchema = True Then
                    'allows to add schema node based on the system catalog/namespace if the schema also exists as a table in the database system catalog/namespace because in that scenario the schema namespace name would be the same as the table name and this causes issue when running advance query and it fails.
                    If CheckSchemaAdded(VDMMain.tvFiles, TableSchemaName, Connection.ConnectionName) = True Then
                        ParTablesNodeTVFiles = ReturnSchemaNode(VDMMain.tvFiles, TableSchemaName, Connection.ConnectionName)
                        ParTablesNodeTVAQFiles = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, TableSchemaName, Connection.ConnectionName)
                        ParTablesNodeTVAQFields = ReturnSchemaNode(VDMMain.tvAdvQueryFields, TableSchemaName, Connection.ConnectionName)
                    Else
                        ParTablesNodeTVFiles = AppendNode(TableSchemaName, "TVFiles", "Schema", ParTablesNodeTVFiles)
                        ParTablesNodeTVAQFiles = AppendNode(TableSchemaName, "TVAdvQueryFiles", "Schema", ParTablesNodeTVAQFiles)
                        ParTablesNodeTVAQFields = AppendNode(TableSchemaName, "TVAdvQueryFields", "Schema", ParTablesNodeTVAQFields)
                    End If

                    AppConnections.TableList(AppConnections.SelectedConnection).Add(TableSchemaName & "." & TableName)
                Else
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(TableName)
                End If

                MainTableNode = AppendNode(TableName, "TVFiles", Type, ParTablesNodeTVFiles)
                AdvQueryNode = AppendNode(TableName, "TVAdvQueryFiles", Type, ParTablesNodeTVAQFiles)
                AdvQueryFieldsNode = AppendNode(TableName, "TVAdvQueryFields", Type, ParTablesNodeTVAQFields)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Here column 1 holds the schema and column 2 the table, yet the sort uses column 1, so rows
    ''' are ordered by schema. No PrefixSchema handling applies: each kept table adds its bare name
    ''' to TableList and one node to the TLMDXFields tree directly under ParentNode.
    ''' </summary>
    Private Sub PopulateDeepSeeConnectionTables(Table As DataTable, Connection As ConnectionSchema, Type As String, ParentNode As TreeListNode)
        Dim StartBracket As String = ""
        Dim EndBracket As String = ""

        If VDMSettings.SCSBrackets = True Then
            StartBracket = "["
            EndBracket = "]"
        Else
            StartBracket = Chr(34)
            EndBracket = Chr(34)
        End If

        Dim tblSortCol = Table.Columns(1).ColumnName
        Dim dv = New DataView(Table)
        dv.Sort = tblSortCol & " ASC"
        Table = dv.ToTable

        For p = 0 To Table.Rows.Count - 1
            Dim Schema As String = SetNodeValue(Connection, Table.Rows(p)(1).ToString, Table.Rows(p)(2).ToString)
            Dim TableSchemaName As String = SetNodeValue(Table.Rows(p)(1).ToString) 'INFORMATION_SCHEMA.COLUMNS Schema Name
            Dim TableName As String = SetNodeValue(Table.Rows(p)(2).ToString)


            ' Applies the same schema-list and filter tests as the other routines. The AppendNode
            ' result is not kept because no column nodes follow.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(TableSchemaName)) AndAlso (TableFilterLocate = "" Or Schema.ToUpper.Contains(TableFilterLocate.ToUpper)) Then
                AppConnections.TableList(AppConnections.SelectedConnection).Add(TableName)
                AppendNode(TableName, "TLMDXFields", Type, ParentNode)
            End If
        Next
    End Sub
#End Region
#End Region
End Module
