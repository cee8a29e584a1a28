Partial Module VDMLinking

    ''' <summary>
    ''' Fills the Fields of the view's table TableAlias (or TableName) from its connection: a
    ''' database file from its structure, any other connection from its "Columns" schema restricted
    ''' to TablePrefix and the table name. Each field gets its data-type image index.
    ''' </summary>
    Public Sub GetTableFields(ByVal Report As ViewInfo, ByVal TableName As String, ByVal TableAlias As String, ByVal TablePrefix As String, ByVal ConnectionName As String)
        Dim Table As VDMTable = Nothing
        For Each Candidate In Report.ReportTables
            If Candidate.TableAlias = TableAlias OrElse (Table Is Nothing AndAlso Candidate.TableName = TableName) Then Table = Candidate
        Next
        If Table Is Nothing Then Return
        Dim Con As ConnectionSchema = AppConnections.ReturnConnection(If(String.IsNullOrEmpty(ConnectionName), AppConnections.SelectedConnection, ConnectionName))
        If Con Is Nothing Then Return

        Dim Fields As New List(Of VDMField)
        If Con.ConnectionName = "Database Files" AndAlso Con.DataFileInfo IsNot Nothing AndAlso Con.DataFileInfo.StructuredTable IsNot Nothing Then
            For Each Row As DataRow In Con.DataFileInfo.StructuredTable.Rows
                Fields.Add(New VDMField With {.FieldName = Row(0).ToString(), .DataTypeIndex = ReturnImageFromDatatype(Split(Row(1).ToString(), "(")(0))})
            Next
        Else
            Dim Name As String = IdentifierLookupName(TableName)
            If TablePrefix <> "" AndAlso Name.StartsWith(TablePrefix & ".") Then Name = Name.Substring(TablePrefix.Length + 1)
            Dim Columns As DataTable = Con.ColumnsSchema(If(TablePrefix = "", Nothing, IdentifierLookupName(TablePrefix)), Name)
            Dim TypeColumn As String = If(Columns.Columns.Contains("TYPE_NAME"), "TYPE_NAME", "DATA_TYPE")
            For Each Row As DataRow In Columns.Rows
                Fields.Add(New VDMField With {.FieldName = Row("COLUMN_NAME").ToString(), .DataTypeIndex = ReturnImageFromDatatype(Row(TypeColumn))})
            Next
        End If
        Table.Fields = Fields
    End Sub

End Module
