' Fills three tree lists (tvFiles, tvAdvQueryFiles and tvAdvQueryFields) with a connection's
' tables and their columns. Rows are sorted by table name, and each row must pass a schema filter
' and a name filter before it gets nodes. When the connection prefixes schemas, a schema node is
' found or created in each tree first, and the table is recorded in the selected connection's
' TableList. Unless QuickLogon is set, the connection's cached column rows for that table become
' child nodes in all three trees. Option Compare Text makes the module's string "=" tests, such as
' the TableName match in the query, ignore case.
Option Compare Text

Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.Utils.Win
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors.Repository
Imports System.Linq.Expressions
Imports DevExpress.Utils
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraRichEdit


Partial Module PopulateTables

#Region "Katabat Code for Populating Files to SQL Connection.  Partially Completed"
    Private Sub PopulateKatabatConnectionTables(ByVal Table As DataTable, ByVal Connection As ConnectionSchema, ByVal Type As String, ByVal ParentNode As TreeListNode)
        Dim ST As String = ""
        Dim ET As String = ""

        ' The chosen opening and closing quote characters are handed to every column node created
        ' below.
        If VDMSettings.SCSBrackets Then
            ST = "["
            ET = "]"
        Else
            ST = """"
            ET = """"
        End If

        ' Column index 2 holds the table name, so sorting on it adds the table nodes in
        ' alphabetical order.
        Dim SortColumn As String = Table.Columns(2).ColumnName
        Dim View As DataView = New DataView(Table)
        View.Sort = SortColumn & " " & "ASC"
        Table = View.ToTable

        For xx = 0 To Table.Rows.Count - 1
            ' SchemaName is used only for the TableFilterLocate match below.
            Dim SchemaName As String = SetNodeValue(Connection, Table.Rows(xx)(1).ToString, Table.Rows(xx)(2).ToString)
            Dim DBName As String = SetNodeValue(Table.Rows(xx)(1).ToString)
            Dim TableName As String = SetNodeValue(Table.Rows(xx)(2).ToString) 'You don't want to include the database name in the table listings.
            Dim TVSchemaParentNode As TreeListNode = ParentNode
            ' With a parent node, the matching nodes in the two advanced query trees are found
            ' through the parent's first value in the "Tables" field; without one, nodes go in at
            ' the top level.
            Dim TVAdvQuerySchemaNode As TreeListNode = If(ParentNode Is Nothing, Nothing, VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0)))
            Dim TVAdvQueryFieldSchemaNode As TreeListNode = If(ParentNode Is Nothing, Nothing, VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0)))

            ' A row is kept when the connection lists no schemas or lists this one, and when the
            ' filter is empty or found in SchemaName. Both sides are upper-cased, so the filter
            ' "cust" matches "Customers".
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(DBName)) AndAlso (TableFilterLocate = "" Or SchemaName.ToUpper.Contains(TableFilterLocate.ToUpper)) Then
                If Connection.DConnection.PrefixSchema Then
                    ' Only tvFiles is checked, and that one result decides whether all three trees
                    ' reuse their schema nodes or get new ones.
                    If CheckSchemaAdded(VDMMain.tvFiles, DBName, Connection.ConnectionName) Then
                        TVSchemaParentNode = ReturnSchemaNode(VDMMain.tvFiles, DBName, Connection.ConnectionName)
                        TVAdvQuerySchemaNode = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, DBName, Connection.ConnectionName)
                        TVAdvQueryFieldSchemaNode = ReturnSchemaNode(VDMMain.tvAdvQueryFields, DBName, Connection.ConnectionName)
                    Else
                        TVSchemaParentNode = AppendNode(DBName, "TVFiles", "Schema", TVSchemaParentNode)
                        TVAdvQuerySchemaNode = AppendNode(DBName, "TVAdvQueryFiles", "Schema", TVAdvQuerySchemaNode)
                        TVAdvQueryFieldSchemaNode = AppendNode(DBName, "TVAdvQueryFields", "Schema", TVAdvQueryFieldSchemaNode)
                    End If

                    ' With the schema prefix, "dbo" and "Orders" are stored as "dbo.Orders".
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(DBName & "." & TableName)
                Else
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(TableName)
                End If

                ' Each table node goes under the schema node when one was set, otherwise under the
                ' original parent.
                Dim SchemaNode As TreeListNode = AppendNode(TableName, "TVFiles", Type, TVSchemaParentNode)
                Dim AdvQueryNode As TreeListNode = AppendNode(TableName, "TVAdvQueryFiles", Type, TVAdvQuerySchemaNode)
                Dim AdvQueryFieldNode As TreeListNode = AppendNode(TableName, "TVAdvQueryFields", Type, TVAdvQueryFieldSchemaNode)

                ' With QuickLogon, the table nodes are left without column children.
                If Not QuickLogon Then
                    Dim TempTable As DataTable = New DataTable

                    Dim Result = From Desc In Connection.SchemaColumns Where Desc.Field(Of String)("TableName") = TableName Select Desc

                    ' CopyToDataTable throws on an empty sequence, so tables with no cached
                    ' columns are skipped.
                    If Result.Any() Then
                        TempTable = Result.CopyToDataTable

                        Dim SortColumnTitles As New List(Of String)
                        Dim IdentityColumnTitles As New List(Of String)
                        View = New DataView(TempTable)
                        View.Sort = "COLUMN_NAME ASC"
                        TempTable = View.ToTable
                        ' Each column row gives its name (index 3) and the values at indexes 7 and
                        ' 10 to one node creator per tree.
                        For Each row In TempTable.Rows
                            If row(1) Is DBNull.Value Then
                                Dim IsSort As Boolean = False
                                Dim IsIdentity As Boolean = False
                                If SortColumnTitles.Contains(row(3).ToString) Then IsSort = True
                                If IdentityColumnTitles.Contains(row(3).ToString) Then IsIdentity = True
                                SmartFilteringProcessing.CreateNode(row(3), ST, ET, SchemaNode, row(7), IsSort, IsIdentity, row(10))
                                SmartFilteringProcessing.CreateAdvQueryNode(row(3), ST, ET, AdvQueryNode, row(7), IsSort, IsIdentity, row(10))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(row(3), ST, ET, AdvQueryFieldNode, row(7), IsSort, IsIdentity, row(10))
                            Else
                                Dim IsSort As Boolean = False
                                Dim IsIdentity As Boolean = False
                                If SortColumnTitles.Contains(row(3).ToString) Then IsSort = True
                                If IdentityColumnTitles.Contains(row(3).ToString) Then IsIdentity = True
                                SmartFilteringProcessing.CreateNode(row(3), ST, ET, SchemaNode, row(7), IsSort, IsIdentity, row(10))
                                SmartFilteringProcessing.CreateAdvQueryNode(row(3), ST, ET, AdvQueryNode, row(7), IsSort, IsIdentity, row(10))
                                SmartFilteringProcessing.CreateAdvQueryFieldsNode(row(3), ST, ET, AdvQueryFieldNode, row(7), IsSort, IsIdentity, row(10))
                            End If
                        Next
                    End If

                End If
            End If
        Next
    End Sub
#End Region
End Module
