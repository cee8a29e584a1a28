Partial Module PopulateTables

    ''' <summary>
    ''' Loads the columns of one table under its node on first use: the connection's "Columns"
    ''' schema restricted to Schema and TableName, one field node each (CreateNode), quoted as the
    ''' SCSBrackets setting says. The type is read from TYPE_NAME, else DATA_TYPE.
    ''' </summary>
    Public Sub PopulateTableColumns(ByVal Connection As ConnectionSchema, ByVal TableNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal Schema As String, ByVal TableName As String)
        Dim Before As String = ControlChars.Quote, After As String = ControlChars.Quote
        If VDMSettings.SCSBrackets Then Before = "[" : After = "]"
        Dim SchemaName As String = If(String.IsNullOrEmpty(Schema), Nothing, SchemaLookupName(Schema))
        Dim Columns As DataTable = Connection.ColumnsSchema(SchemaName, SchemaLookupName(TableName))
        Dim TypeColumn As String = If(Columns.Columns.Contains("TYPE_NAME"), "TYPE_NAME", "DATA_TYPE")
        TableNode.TreeList.BeginUpdate()
        Try
            TableNode.Nodes.Clear()
            For Each Row As DataRow In Columns.Rows
                CreateNode(Row("COLUMN_NAME"), Before, After, TableNode, Row(TypeColumn), False, False, Nothing)
            Next
        Finally
            TableNode.TreeList.EndUpdate()
        End Try
    End Sub

    ''' <summary>Loads the fields of a command table (its .vdmct file under the connection) under its node.</summary>
    Public Sub PopulateCommandTableColumns(ByVal TV As DevExpress.XtraTreeList.TreeList, ByVal Connection As ConnectionSchema, ByVal TableNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal ParentValue As String, ByVal TableName As String)
        Dim FileName As String = VDMSettings.CommandTablesDirectory & "Command Tables\" & Connection.ConnectionName & "\" & TableName & ".vdmct"
        If Not IO.File.Exists(FileName) Then Return
        Dim Cmt As New CTable
        Cmt.ReadCommandTable(FileName)
        TV.BeginUpdate()
        Try
            TableNode.Nodes.Clear()
            For Each Value In Cmt.CValues
                Dim Node = TV.AppendNode(New Object() {Value.Name, Value.Description}, TableNode)
                Node.ImageIndex = ReturnImageFromDatatype(Value.DataType)
                Node.SelectImageIndex = Node.ImageIndex
            Next
        Finally
            TV.EndUpdate()
        End Try
    End Sub

    ''' <summary>Loads the columns of a database file from its structure (name, type) under its node.</summary>
    Public Sub PopulateDBFileTableColumns(ByVal Connection As ConnectionSchema, ByVal TableNode As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal Schema As String, ByVal TableName As String, ByVal DBFile As FileTable)
        If DBFile Is Nothing OrElse DBFile.StructuredTable Is Nothing Then Return
        TableNode.Nodes.Clear()
        For Each Row As DataRow In DBFile.StructuredTable.Rows
            CreateNode(Row(0), "", "", TableNode, Split(Row(1).ToString, "(")(0), False, False, Nothing)
        Next
    End Sub

End Module
