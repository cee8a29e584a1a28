Option Compare Text

Partial Module PopulateTables

#Region "Helper Functions - Oracle"

    ''' <summary>
    ''' Populates the TreeList of Tables & Views for a Database
    ''' </summary>
    ''' <param name="Table">The DataTable containing a list of Tables or Views</param>
    ''' <param name="Connection">The Connection Settings</param>
    ''' <param name="Type">Indicates if the list is Tables or Views (Tables / Views)</param>
    ''' <param name="ParentNode">The Parent Node</param>
    Private Sub PopulateOracleConnectionTables(ByVal Table As DataTable, _
                                        ByVal Connection As ConnectionSchema, _
                                        ByVal Type As String, _
                                        ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)

        ' One of the branches below always replaces this empty starting value: square brackets
        ' when SCSBrackets is set, double quotes otherwise.
        Dim btStart As String = "" '"[" for SQL Server, "" for Oracle
        Dim btEnd As String = "" '']" for SQL Server, "" for Oracle
        If VDMSettings.SCSBrackets Then
            btStart = "[" '"[" for SQL Server, "" for Oracle
            btEnd = "]" '']" for SQL Server, "" for Oracle
        Else
            btStart = Chr(34) '"[" for SQL Server, "" for Oracle
            btEnd = Chr(34) '']" for SQL Server, "" for Oracle
        End If

        ' Tables carry the name in column 2 and pass column 1 to SetNodeValue; Views shift both
        ' one column left (1 and 0). The sort column follows iPos.
        Dim iPos As Integer = 2
        Dim iStructrecCol As Integer = 1
        If Type = "Views" Then
            iPos = 1
            iStructrecCol = 0
        End If

        'Sort the Table before processing it
        Dim ColumnName As String = Table.Columns(iPos).ColumnName

        ' DataView.ToTable returns a new table sorted ascending on the name column, so nodes are
        ' appended in alphabetical order; the caller's table is left unsorted.
        Table = New DataView(Table) With {.Sort = ColumnName & " ASC"}.ToTable()

        For i As Integer = 0 To Table.Rows.Count - 1
            'Get TableName
            Dim TableName As String = SetNodeValue(Connection, Table.Rows(i)(iStructrecCol).ToString, Table.Rows(i)(iPos).ToString)
            ' Schema and table name are always read from columns 0 and 1, whatever the Type; for
            ' Tables this differs from the sort column.
            Dim SchemaName As String = SetNodeValue(Table.Rows(i)(0).ToString)
            Dim Tbl As String = SetNodeValue(Table.Rows(i)(1).ToString)

            'Get the parent node (this will be a FileName null parent most likely it may not so a parent can occur dynamically
            'Get the Parent Node, this may be a null (nothing) value
            Dim prntNode As DevExpress.XtraTreeList.Nodes.TreeListNode = ParentNode

            'Query Files Tree view
            Dim tbsTableList As DevExpress.XtraTreeList.Nodes.TreeListNode = If(ParentNode Is Nothing, Nothing, VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0)))
            ' With a parent, the Query Builder parents are the nodes whose "Tables" field equals
            ' the parent's first value; without one, new nodes go at the root.
            Dim tbfTableList As DevExpress.XtraTreeList.Nodes.TreeListNode = If(ParentNode Is Nothing, Nothing, VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0)))

            ' An empty schema list admits every schema. The filter text is matched
            ' case-insensitively against TableName, which may be built differently from the Tbl
            ' shown in the tree.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(SchemaName)) AndAlso (TableFilterLocate = "" Or TableName.ToUpper.Contains(TableFilterLocate.ToUpper)) Then
                If Connection.DConnection.PrefixSchema Then

                    ' Only tvFiles is checked for an existing schema node; the two Query Builder
                    ' trees are assumed to hold the same schema nodes, so all three must always be
                    ' created together as below.
                    If CheckSchemaAdded(VDMMain.tvFiles, SchemaName, Connection.ConnectionName) Then
                        prntNode = ReturnSchemaNode(VDMMain.tvFiles, SchemaName, Connection.ConnectionName)

                        'QB
                        tbsTableList = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, SchemaName, Connection.ConnectionName)
                        tbfTableList = ReturnSchemaNode(VDMMain.tvAdvQueryFields, SchemaName, Connection.ConnectionName)

                    Else
                        prntNode = AppendNode(SchemaName, "TVFiles", "Schema", prntNode)

                        'QB
                        tbsTableList = AppendNode(SchemaName, "TVAdvQueryFiles", "Schema", tbsTableList)
                        tbfTableList = AppendNode(SchemaName, "TVAdvQueryFields", "Schema", tbfTableList)

                    End If

                    ' With PrefixSchema the list gets the qualified name, e.g. schema HR and table
                    ' EMPLOYEES give "HR.EMPLOYEES"; otherwise only "EMPLOYEES".
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(SchemaName & "." & Tbl)

                Else
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(Tbl)

                End If

                'Add the Table to the Main Tree View
                Dim prntTable As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(Tbl, "TVFiles", Type, prntNode)

                'Query Files Tree view - This is for the Schema DSN info tabs in Query Builder
                Dim prntQBTable As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(Tbl, "TVAdvQueryFiles", Type, tbsTableList)
                ' The table is added to all three trees under the matching parent so later schema
                ' lookups find the same structure in each.
                Dim prntQBField As DevExpress.XtraTreeList.Nodes.TreeListNode = AppendNode(Tbl, "TVAdvQueryFields", Type, tbfTableList)


                'If this is a quick logon then don't add the descriptions, keys etc... 
                If QuickLogon = False Then

                    Dim FieldListTable As New DataTable

                    ' Columns are matched by schema and table name. Rows with a null schema or
                    ' table name are skipped. Under Option Compare Text the match ignores case.
                    Dim fieldList = From Desc In Connection.SchemaColumns
                                    Where If(IsDBNull(Desc(0)) OrElse IsDBNull(Desc(1)), False, Desc(0).ToString = Table.Rows(i)(0).ToString AndAlso Desc(1).ToString = Tbl)
                                    Select Desc

                    ' CopyToDataTable throws on an empty sequence, so a table with no listed
                    ' columns is skipped here and gets no column nodes.
                    If fieldList.Any Then
                        'Copy the result to a Form DataTable 

                        FieldListTable = fieldList.CopyToDataTable

                        'This allows us to add a check if the field is primary or part of an index
                        Dim lstInxLst As New List(Of String)
                        ' For Views both lists stay empty, so no view column is ever marked as key
                        ' or index.
                        Dim lstIdxPkeyLst As New List(Of String)


                        'Sort the New FieldListTable before processing it
                        FieldListTable = New DataView(FieldListTable) With {.Sort = "COLUMN_NAME ASC"}.ToTable()

                        ' Each call queries the database once per table, which is why a quick
                        ' logon skips this whole block.
                        If Not Type = "Views" Then
                            'Get the Oracle Indexes for this Table
                            lstInxLst = GetOracleIndexedColumns(Connection.DConnection.Connection, SchemaName, Tbl).ToList
                            'Get the Oracle Primary Keys for this Table
                            lstIdxPkeyLst = GetOraclePrimaryKeyColumns(Connection.DConnection.Connection, SchemaName, Tbl).ToList
                        End If

                        'Set the Descriptions for the table fields
                        SetOracleDescriptionsTable(Tbl, SchemaName, Connection)

                        ' Rows arrive sorted by COLUMN_NAME, so column nodes appear alphabetically
                        ' under each table.
                        For Each OraTable As DataRow In FieldListTable.Rows

                            If OraTable(1) Is DBNull.Value Then
                                Exit For
                            End If

                            'QB
                            Dim Primary As Boolean = False
                            Dim Index As Boolean = False

                            ' List.Contains uses the default case-sensitive string comparison, not
                            ' Option Compare Text. Column 3 must therefore match the names
                            ' returned by the index and key queries exactly.
                            If lstInxLst.Contains(OraTable(3).ToString) Then Index = True
                            If lstIdxPkeyLst.Contains(OraTable(3).ToString) Then Primary = True
                            ' The same values go to all three trees so the column nodes stay
                            ' identical across them.
                            CreateNode(OraTable(3), btStart, btEnd, prntTable, OraTable(5), Primary, Index, OraTable(8))

                            CreateAdvQueryNode(OraTable(3), btStart, btEnd, prntQBTable, OraTable(5), Primary, Index, OraTable(8))
                            CreateAdvQueryFieldsNode(OraTable(3), btStart, btEnd, prntQBField, OraTable(5), Primary, Index, OraTable(8))

                        Next

                    End If

                End If

            End If
        Next

    End Sub
#End Region

#Region "Helper Functions - ACE"

    ''' <summary>
    ''' Populates the TreeList of Tables & Views for a Database
    ''' </summary>
    ''' <param name="Table">The DataTable containing a list of Tables or Views</param>
    ''' <param name="Connection">The Connection Settings</param>
    ''' <param name="Type">Indicates if the list is Tables or Views (Tables / Views)</param>
    ''' <param name="ParentNode">The Parent Node</param>
    Private Sub PopulateACEConnectionTables(ByVal Table As DataTable, _
                                        ByVal Connection As ConnectionSchema, _
                                        ByVal Type As String, _
                                        ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)

        Dim btStart As String = "" '"[" for SQL Server, "" for Oracle
        Dim btEnd As String = "" '']" for SQL Server, "" for Oracle
        If VDMSettings.SCSBrackets Then
            btStart = "[" '"[" for SQL Server, "" for Oracle
            btEnd = "]" '']" for SQL Server, "" for Oracle
        Else
            btStart = Chr(34) '"[" for SQL Server, "" for Oracle
            btEnd = Chr(34) '']" for SQL Server, "" for Oracle
        End If

        'Sort the Table before processing it
        Dim ColumnName As String = Table.Columns(1).ColumnName


        ' The list is sorted on column 1, the table name, so nodes are appended alphabetically.
        Table = New DataView(Table) With {.Sort = ColumnName & " ASC"}.ToTable()

        For i As Integer = 0 To Table.Rows.Count - 1
            'Get TableName
            Dim TableName As String = SetNodeValue(Connection, Table.Rows(i)(0).ToString, Table.Rows(i)(1).ToString)
            Dim SchemaName As String = SetNodeValue(Table.Rows(i)(0).ToString)
            Dim Tbl As String = SetNodeValue(Table.Rows(i)(1).ToString)

            'Get the parent node (this will be a FileName null parent most likely it may not so a parent can occur dynamically
            'Get the Parent Node, this may be a null (nothing) value
            Dim prntNode As DevExpress.XtraTreeList.Nodes.TreeListNode = ParentNode

            Dim tbsTableList As DevExpress.XtraTreeList.Nodes.TreeListNode = If(ParentNode Is Nothing, Nothing, VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0)))
            Dim tbfTableList As DevExpress.XtraTreeList.Nodes.TreeListNode = If(ParentNode Is Nothing, Nothing, VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0)))

            ' Only rows whose schema contains the connection DSN, compared without case, are
            ' shown. All other rows are dropped before the schema and text filters.
            If SchemaName.ToUpper.Contains(Connection.DConnection.DSN.ToUpper) Then
                If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(SchemaName)) AndAlso (TableFilterLocate = "" Or TableName.ToUpper.Contains(TableFilterLocate.ToUpper)) Then
                    If Connection.DConnection.PrefixSchema Then

                        If CheckSchemaAdded(VDMMain.tvFiles, SchemaName, Connection.ConnectionName) Then
                            prntNode = ReturnSchemaNode(VDMMain.tvFiles, SchemaName, Connection.ConnectionName)
                            tbsTableList = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, SchemaName, Connection.ConnectionName)
                            tbfTableList = ReturnSchemaNode(VDMMain.tvAdvQueryFields, SchemaName, Connection.ConnectionName)
                        Else
                            prntNode = AppendNode(SchemaName, "TVFiles", "Schema", prntNode)
                            tbsTableList = AppendNode(SchemaName, "TVAdvQueryFiles", "Schema", tbsTableList)
                            tbfTableList = AppendNode(SchemaName, "TVAdvQueryFields", "Schema", tbfTableList)


                        End If

                        AppConnections.TableList(AppConnections.SelectedConnection).Add(SchemaName & "." & Tbl)

                    Else
                        AppConnections.TableList(AppConnections.SelectedConnection).Add(Tbl)
                    End If

                    'Add the Table to the Main Tree View
                    AppendNode(Tbl, "TVFiles", Type, prntNode)

                    AppendNode(Tbl, "TVAdvQueryFiles", Type, tbsTableList)
                    AppendNode(Tbl, "TVAdvQueryFields", Type, tbfTableList)

                End If
            End If
        Next

    End Sub
#End Region

#Region "Helper Functions - Rev Q"

    ''' <summary>
    ''' Populates the TreeList of Tables & Views for a Database
    ''' </summary>
    ''' <param name="Table">The DataTable containing a list of Tables or Views</param>
    ''' <param name="Connection">The Connection Settings</param>
    ''' <param name="Type">Indicates if the list is Tables or Views (Tables / Views)</param>
    ''' <param name="ParentNode">The Parent Node</param>
    Private Sub PopulateRevQConnectionTables(ByVal Table As DataTable, _
                                        ByVal Connection As ConnectionSchema, _
                                        ByVal Type As String, _
                                        ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)

        Dim btStart As String = "" '"[" for SQL Server, "" for Oracle
        Dim btEnd As String = "" '']" for SQL Server, "" for Oracle
        If VDMSettings.SCSBrackets Then
            btStart = "[" '"[" for SQL Server, "" for Oracle
            btEnd = "]" '']" for SQL Server, "" for Oracle
        Else
            btStart = Chr(34) '"[" for SQL Server, "" for Oracle
            btEnd = Chr(34) '']" for SQL Server, "" for Oracle
        End If

        'Sort the Table before processing it
        Dim ColumnName As String = Table.Columns(1).ColumnName


        ' The sort is on column 1, the table name, the same column read into Tbl.
        Table = New DataView(Table) With {.Sort = ColumnName & " ASC"}.ToTable()


        For i As Integer = 0 To Table.Rows.Count - 1
            'Get TableName
            Dim TableName As String = SetNodeValue(Connection, Table.Rows(i)(0).ToString, Table.Rows(i)(1).ToString)
            Dim SchemaName As String = SetNodeValue(Table.Rows(i)(0).ToString)
            Dim Tbl As String = SetNodeValue(Table.Rows(i)(1).ToString)

            'Get the parent node (this will be a FileName null parent most likely it may not so a parent can occur dynamically
            'Get the Parent Node, this may be a null (nothing) value
            Dim prntNode As DevExpress.XtraTreeList.Nodes.TreeListNode = ParentNode

            Dim tbsTableList As DevExpress.XtraTreeList.Nodes.TreeListNode = If(ParentNode Is Nothing, Nothing, VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", ParentNode.GetValue(0)))
            Dim tbfTableList As DevExpress.XtraTreeList.Nodes.TreeListNode = If(ParentNode Is Nothing, Nothing, VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", ParentNode.GetValue(0)))

            ' Same schema and text filters as the Oracle list, but with no DSN check and no column
            ' nodes.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(SchemaName)) AndAlso (TableFilterLocate = "" Or TableName.ToUpper.Contains(TableFilterLocate.ToUpper)) Then
                If Connection.DConnection.PrefixSchema Then

                    If CheckSchemaAdded(VDMMain.tvFiles, SchemaName, Connection.ConnectionName) Then
                        prntNode = ReturnSchemaNode(VDMMain.tvFiles, SchemaName, Connection.ConnectionName)

                        tbsTableList = ReturnSchemaNode(VDMMain.tvAdvQueryFiles, SchemaName, Connection.ConnectionName)
                        tbfTableList = ReturnSchemaNode(VDMMain.tvAdvQueryFields, SchemaName, Connection.ConnectionName)

                    Else
                        prntNode = AppendNode(SchemaName, "TVFiles", "Schema", prntNode)

                        tbsTableList = AppendNode(SchemaName, "TVAdvQueryFiles", "Schema", tbsTableList)
                        tbfTableList = AppendNode(SchemaName, "TVAdvQueryFields", "Schema", tbfTableList)

                    End If

                    AppConnections.TableList(AppConnections.SelectedConnection).Add(SchemaName & "." & Tbl)

                Else
                    AppConnections.TableList(AppConnections.SelectedConnection).Add(Tbl)
                End If

                'Add the Table to the Main Tree View
                AppendNode(Tbl, "TVFiles", Type, prntNode)

                AppendNode(Tbl, "TVAdvQueryFiles", Type, tbsTableList)
                AppendNode(Tbl, "TVAdvQueryFields", Type, tbfTableList)

            End If
        Next

    End Sub

#End Region

#Region "Helper Functions - DeepSee"

    ''' <summary>
    ''' Populates the TreeList of Tables & Views for a Database
    ''' </summary>
    ''' <param name="Table">The DataTable containing a list of Tables or Views</param>
    ''' <param name="Connection">The Connection Settings</param>
    ''' <param name="Type">Indicates if the list is Tables or Views (Tables / Views)</param>
    ''' <param name="ParentNode">The Parent Node</param>
    Private Sub PopulateDeepSeeConnectionTables(ByVal Table As DataTable, _
                                        ByVal Connection As ConnectionSchema, _
                                        ByVal Type As String, _
                                        ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)

        Dim btStart As String = "" '"[" for SQL Server, "" for Oracle
        Dim btEnd As String = "" '']" for SQL Server, "" for Oracle
        If VDMSettings.SCSBrackets Then
            btStart = "[" '"[" for SQL Server, "" for Oracle
            btEnd = "]" '']" for SQL Server, "" for Oracle
        Else
            btStart = Chr(34) '"[" for SQL Server, "" for Oracle
            btEnd = Chr(34) '']" for SQL Server, "" for Oracle
        End If

        'Sort the Table before processing it
        Dim ColumnName As String = Table.Columns(1).ColumnName
        ' Here column 1 holds the schema and column 2 the table, so rows are ordered by schema
        ' name, not by table name.
        Table = New DataView(Table) With {.Sort = ColumnName & " ASC"}.ToTable()

        For i As Integer = 0 To Table.Rows.Count - 1

            Dim TableName As String = SetNodeValue(Connection, Table.Rows(i)(1).ToString, Table.Rows(i)(2).ToString)
            Dim SchemaName As String = SetNodeValue(Table.Rows(i)(1).ToString)
            Dim Tbl As String = SetNodeValue(Table.Rows(i)(2).ToString)

            'Get the parent node (this will be a FileName null parent most likely it may not so a parent can occur dynamically
            'Get the Parent Node, this may be a null (nothing) value
            Dim prntNode As DevExpress.XtraTreeList.Nodes.TreeListNode = ParentNode

            ' No schema nodes are created and the bare table name is always stored, even when
            ' PrefixSchema is set. Tables are added only to TLMDXFields.
            If (Connection.DConnection.Schemas.Count = 0 Or Connection.DConnection.Schemas.Contains(SchemaName)) AndAlso (TableFilterLocate = "" Or TableName.ToUpper.Contains(TableFilterLocate.ToUpper)) Then

                AppConnections.TableList(AppConnections.SelectedConnection).Add(Tbl)

                'Add the Table to the Main Tree View
                AppendNode(Tbl, "TLMDXFields", Type, prntNode)

            End If
        Next

    End Sub

#End Region

End Module
