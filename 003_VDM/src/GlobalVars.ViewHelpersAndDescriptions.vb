' Supports the view designer with three kinds of helpers: building SQL Server table scripts and
' column types, finding tables and fields in a ViewInfo and filling the main form's DevExpress
' combo boxes, and loading column descriptions. Descriptions need calls in order. A
' Get*Descriptions call fills Con.Descriptions for the whole connection, then a
' Set*DescriptionsTable call copies one table's rows into the shared DescriptionsForTable, and
' only then does GetColumnDescription return text. CacheIsFACS sets Con.ConnectionIsFACS, which
' GetColumnDescription uses to decide which column layout to read. Option Compare Text makes every
' string "=" and Select Case in this file case-insensitive, including the LINQ filters.
Option Compare Text
Imports DevExpress.XtraEditors.Controls
Imports InterSystems.Data.CacheClient
Imports InterSystems.Data.IRISClient
Imports Microsoft.Data.SqlClient
Imports Newtonsoft.Json

Partial Module GlobalVars
    ''' <summary>
    ''' Builds a CREATE TABLE script where each row of the table supplies a column name (column 0)
    ''' and a type text (column 1). The target database is chosen from the application's product
    ''' name, with VDMDatabaseFiles as the default. Example: rows ("Id","INT") and
    ''' ("Name","VARCHAR(MAX)") for table T give "CREATE TABLE VDMDatabaseFiles.dbo.[T] (", then
    ''' "[Id] INT," and "[Name] VARCHAR(MAX))" on separate lines.
    ''' </summary>
    Private Function CreateMDBFromDataTableDBFiles(ByVal tableName As String, ByVal table As DataTable) As String
        Dim script As String
        Dim DatabaseName As String = ""
        Select Case System.Windows.Forms.Application.ProductName
            Case "Elreria Reports™"
                DatabaseName = "ORDatabaseFiles"
            Case "Analytics"
                DatabaseName = "AnalyticsDatabaseFiles"
            Case Else
                DatabaseName = "VDMDatabaseFiles"
        End Select
        ' Doubling "]" keeps a name such as "a]b" inside its brackets as [a]]b].
        script = "CREATE TABLE " & DatabaseName & ".dbo.[" & tableName.Replace("]", "]]") & "] (" & vbLf
        For rows As Integer = 0 To table.Rows.Count - 1
            script += "[" & table.Rows(rows)(0).ToString.Replace("]", "]]") & "] " & table.Rows(rows)(1) & "," & vbLf
        Next
        ' Strips the trailing comma and line feed left by the last column before closing. With
        ' zero rows only the line feed is stripped, so the script ends in "()".
        script = script.TrimEnd(","c, vbLf(0)) & ")"
        Return script
    End Function
    ''' <summary>
    ''' Maps a .NET type name to a SQL Server column type. For Decimal, scale decides first: scale
    ''' &gt; 0 gives DECIMAL(18,4), otherwise precision above 10 gives BIGINT and anything else
    ''' gives INT. Unlisted types throw, so callers must handle that exception.
    ''' </summary>
    Private Function SQLGetType(ByVal type As Object, ByVal columnSize As Integer,
                              ByVal numericPrecision As Integer, ByVal numericScale As Integer) As String
        Select Case type.ToString()
            Case "System.String"
                Return "VARCHAR(MAX)"
            Case "System.Decimal"
                If (numericScale > 0) Then
                    Return "DECIMAL(18,4)"
                ElseIf (numericPrecision > 10) Then
                    Return "BIGINT"
                Else
                    Return "INT"
                End If
            Case "System.Double", "System.Single"
                Return "DECIMAL(18,4)"
            Case "System.Int64"
                Return "BIGINT"
            Case "System.Int16", "System.Int32"
                Return "INT"
            Case "System.DateTime"
                Return "DATETIME"
            Case "System.TimeSpan"
                Return "Time(7)"
            Case "System.Bit", "System.Boolean"
                Return "BIT"
            Case Else
                Throw New System.Exception(type.ToString() & " not implemented.")
        End Select
    End Function
    ''' <summary>
    ''' Always passes precision 10 and scale 2, so a Decimal column becomes DECIMAL(18,4) here and
    ''' never INT or BIGINT.
    ''' </summary>
    Private Function SQLGetType(ByVal column As DataColumn) As String
        Return SQLGetType(column.DataType, column.MaxLength, 10, 2)
    End Function

    Private Function SQLGetTypeFromStructured(ByVal column As DataColumn) As String
        Return SQLGetType(column.DataType, column.MaxLength, 10, 2)
    End Function
    ''' <summary>
    ''' Appends a three-column row (message, location, extra info) to DTViewErrors. Any failure
    ''' while adding is swallowed, so reporting an error never raises one itself.
    ''' </summary>
    Public Sub AddViewError(ErrorMessage As String, Location As String, AdditionalInfo As String)
        Try
            Dim Row As DataRow = DTViewErrors.NewRow()
            Row(0) = ErrorMessage
            Row(1) = Location
            Row(2) = AdditionalInfo
            DTViewErrors.Rows.Add(Row)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first report table whose name or alias matches after both sides go through
    ''' IdentifierLookupName. Within each table the name is checked before the alias. Returns
    ''' Nothing when no table matches.
    ''' </summary>
    Public Function ReturnVDMTable(ByVal TableName As String, ByVal Report As ViewInfo) As VDMTable
        Dim TableNameWithoutUnderscores As String = IdentifierLookupName(TableName)
        For T As Integer = 0 To Report.ReportTables.Count - 1
            If IdentifierLookupName(Report.ReportTables(T).TableName) = TableNameWithoutUnderscores Then
                Return Report.ReportTables(T)
            ElseIf IdentifierLookupName(Report.ReportTables(T).TableAlias) = TableNameWithoutUnderscores Then
                Return Report.ReportTables(T)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Matches field names the same way as ReturnVDMTable and returns the first hit. A missing
    ''' table, a missing field list or no match all give Nothing.
    ''' </summary>
    Public Function ReturnVDMField(ByVal Table As VDMTable, ByVal FieldName As String) As VDMField
        If Table Is Nothing Then Return Nothing
        If Table.Fields Is Nothing Then Return Nothing
        Dim FieldNameWithoutUnderscores As String = IdentifierLookupName(FieldName)
        For F As Integer = 0 To Table.Fields.Count - 1
            If IdentifierLookupName(Table.Fields(F).FieldName) = FieldNameWithoutUnderscores Then
                Return Table.Fields(F)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Image index 0 is treated as unset and replaced with 4.
    ''' </summary>
    Public Sub AddCmbItem(ByVal Report As ViewInfo, ByVal ComboBox As DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox, ByVal Value As String, ByVal ImageIndex As Integer)
        If ImageIndex = 0 Then
            ImageIndex = 4
        End If
        Dim DXItem = New ImageComboBoxItem With {.Value = Value, .Description = Value, .ImageIndex = ImageIndex}
        Dim Pos As Integer = 0

        ' Items are appended while the combo holds no more entries than the report has fields.
        ' Otherwise the item goes just before position ReportFields.Count. Example: 5 fields and 8
        ' items give Pos 4; 0 fields and 3 items give -1, which is clamped to 0.
        If Report.ReportFields.Count >= ComboBox.Items.Count Then
            Pos = ComboBox.Items.Count
            If Pos < 0 Then Pos = 0
        Else
            Pos = Report.ReportFields.Count - 1
            If Pos < 0 Then Pos = 0
        End If

        ComboBox.Items.Insert(Pos, DXItem)
    End Sub
    ''' <summary>
    ''' Puts every view expression into both the group and summary combos, in the order they appear
    ''' in ViewExpressions.
    ''' </summary>
    Public Sub AddViewExpressionsGroup(ByVal Report As ViewInfo)
        For e As Integer = 0 To Report.ViewExpressions.Count - 1
            AddExpressionToGroup(Report, Report.ViewExpressions(e))
        Next
    End Sub
    ''' <summary>
    ''' Adds the fixed master-desk entry to the filter-field combo and sets HasMasterDeskTable so
    ''' other code can tell it is present.
    ''' </summary>
    Public Sub AddMasterDesk()
        Dim DXItem = New ImageComboBoxItem With {.Value = "VDMMASTERDESK.MasterDeskList", .Description = "VDMMASTERDESK.MasterDeskList", .ImageIndex = 45}
        VDMMain.cmbFilterFields.Items.Add(DXItem)
        HasMasterDeskTable = True
    End Sub
    Private Sub AddExpressionToGroup(ByVal Report As ViewInfo, ByVal Expression As VDMExpression)
        AddCmbItem(Report, VDMMain.cmbGroup, "@VDMEX." & Expression.Name, ReturnImageFromDatatype(Expression.DataType))
        AddCmbItem(Report, VDMMain.CmbSummaryField, "@VDMEX." & Expression.Name, ReturnImageFromDatatype(Expression.DataType))
    End Sub
    ''' <summary>
    ''' Flags unsaved changes and marks the window title with "*". The title uses the file name,
    ''' then the view name, then "New". Example: an empty file name and view "Sales" give
    ''' ApplicationName &amp; "- Sales*".
    ''' </summary>
    Public Sub ChangesMade()
        ViewChangesMade = True
        Dim ViewName As String = CQVFileName
        If ViewName = "" Then
            ViewName = RunInfo.ReturnView.ViewName
        End If
        If ViewName = "" Then
            VDMMain.Text = ApplicationName & "- New" & "*"
        Else
            VDMMain.Text = ApplicationName & "- " & ViewName & "*"
        End If
    End Sub
    ''' <summary>
    ''' Filters Con.Descriptions (filled by GetArtivaDescriptions) on column 4, the derived table
    ''' name. The lookup name drops "SQLUser." and all underscores.
    ''' </summary>
    Public Sub SetArtivaDescriptionsTable(ByVal TableName As String, ByVal Con As ConnectionSchema)
        Try
            DescriptionsForTable = New DataTable
            TableName = TableName.Replace("SQLUser.", "")
            TableName = TableName.Replace("_", "")
            Dim DescriptionsForTableResults = From Desc In Con.Descriptions
                                              Where Desc(4).ToString = TableName
            ' CopyToDataTable throws on an empty result; the catch then leaves
            ' DescriptionsForTable as the empty table created above, so GetColumnDescription
            ' returns "".
            DescriptionsForTable = (From Desc In DescriptionsForTableResults Select Desc).CopyToDataTable
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Filters on column 4, FACSFieldName, against the upper-cased table name minus "SQLUser.". As
    ''' with the Artiva version, no matches leave DescriptionsForTable empty through the swallowed
    ''' exception.
    ''' </summary>
    Public Sub SetFACSDescriptionsTable(ByVal TableName As String, ByVal Con As ConnectionSchema)
        Try
            DescriptionsForTable = New DataTable
            TableName = TableName.Replace("SQLUser.", "")
            TableName = TableName.ToUpper
            Dim DescriptionsForTableResults = From Desc In Con.Descriptions
                                              Where Desc(3).ToString = TableName
            DescriptionsForTable = (From Desc In DescriptionsForTableResults Select Desc).CopyToDataTable
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other Set* methods, this one queries all_col_comments for one owner and table and
    ''' replaces Con.Descriptions with the result. Quotes are stripped and names upper-cased so they
    ''' match the UPPER() comparisons.
    ''' </summary>
    Public Sub SetOracleDescriptionsTable(ByVal TableName As String, ByVal Owner As String, ByVal Con As ConnectionSchema)
        Try
            DescriptionsForTable = New DataTable
            Con.Descriptions = New DataTable
            TableName = TableName.Replace("""", "").Trim.ToUpper()
            Owner = Owner.Replace("""", "").Trim.ToUpper()
            Dim Query As String = "SELECT comments, column_name AS OracleFieldName, table_name AS OracleTableName, owner AS OracleOwner FROM all_col_comments WHERE comments IS NOT NULL AND UPPER(owner) = :owner AND UPPER(table_name) = :table_name ORDER BY column_name"
            ' Owner and table go in as bind parameters rather than being joined into the SQL text.
            Using OracleCommand As New Oracle.ManagedDataAccess.Client.OracleCommand(Query, Con.DConnection.Connection)
                OracleCommand.Parameters.Add(":owner", Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2).Value = Owner
                OracleCommand.Parameters.Add(":table_name", Oracle.ManagedDataAccess.Client.OracleDbType.Varchar2).Value = TableName

                Dim ColumnAdapter As New Oracle.ManagedDataAccess.Client.OracleDataAdapter
                ColumnAdapter.SelectCommand = OracleCommand
                ColumnAdapter.Fill(Con.Descriptions)
            End Using
            ' DescriptionsForTable keeps its own copy, and only when comments exist. Otherwise it
            ' stays empty.
            If Con.Descriptions.Rows.Count > 0 Then
                DescriptionsForTable = Con.Descriptions.Copy
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns column 0 of the first description row for the column, or "" when nothing matches,
    ''' nothing is loaded, or an error is logged. The layout is picked in this order:
    ''' ConnectionIsFACS first, then an OracleFieldName column, then the Artiva layout.
    ''' </summary>
    Public Function GetColumnDescription(ByVal ColumnName As String, ByVal TableName As String, ByVal Con As ConnectionSchema) As String
        Try
            If DescriptionsForTable.Rows.Count > 0 Then
                ' FACS rows are matched on column 4 (FACSFieldName). Column 0 here is Field_Name
                ' from the FACS query.
                If Con.ConnectionIsFACS = True Then
                    TableName = TableName.Replace("SQLUser.", "")
                    ColumnName = ColumnName.ToUpper

                    Dim DescriptionsForTableResults = From Desc In DescriptionsForTable
                                                      Where Desc(4).ToString = ColumnName

                    Dim FieldDescription = From Desc In DescriptionsForTableResults Select Desc
                    If FieldDescription.Any Then
                        Return FieldDescription.CopyToDataTable.Rows(0).Item(0).ToString
                    Else
                        Return ""
                    End If
                ElseIf DescriptionsForTable.Columns.Contains("OracleFieldName") Then
                    ColumnName = ColumnName.Replace("""", "").Trim.ToUpper()
                    Dim DescriptionsForTableResults = From Desc2 In DescriptionsForTable
                                                      Where Desc2(1).ToString = ColumnName
                    Dim FieldDescription = From Desc3 In DescriptionsForTableResults Select Desc3
                    If FieldDescription.Any Then
                        Return FieldDescription.CopyToDataTable.Rows(0).Item(0).ToString
                    Else
                        Return ""
                    End If
                Else
                    ' Artiva rows are matched on column 3 (SqlFieldName, or Name when that was
                    ' empty), and column 0 is Description.
                    Dim DescriptionsForTableResults = From Desc In DescriptionsForTable
                                                      Where Desc(3).ToString = ColumnName
                    Dim FieldDescription = From Desc2 In DescriptionsForTableResults Select Desc2
                    If FieldDescription.Any Then
                        Return FieldDescription.CopyToDataTable.Rows(0).Item(0).ToString
                    Else
                        Return ""
                    End If
                End If
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error returning field description. " & ex.Message,,, "Error",, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Treats the connection as FACS when SQLUser.Dbtr_General_Inf has any columns in the schema.
    ''' Each connection type reaches the schema in its own way. A positive result is cached in
    ''' Con.ConnectionIsFACS; a negative result or an error returns False and leaves that flag
    ''' untouched.
    ''' </summary>
    Public Function CacheIsFACS(ByVal Con As ConnectionSchema) As Boolean
        Try
            If Con.DConnection.UseDataServiceConnector = True Then
                ' .Result blocks until the asynchronous schema call finishes and returns its JSON,
                ' which is then turned into a DataTable.
                Dim capiTable As String = DataServiceLoadTableColumns(Con, "Dbtr_General_Inf", "SQLUser", "Columns").Result
                Dim DTCapi As DataTable = JsonConvert.DeserializeObject(Of DataTable)(capiTable)
                If DTCapi.Rows.Count > 0 Then
                    Con.ConnectionIsFACS = True
                    Return True
                End If
            ElseIf Con.DConnection.Type = "QuaneVo" Then
                Dim capiTable As String = WRServices.WRGetSchema(Con, "Columns", "Dbtr_General_Inf", "SQLUser").Result
                Dim DTCapi As DataTable = JsonConvert.DeserializeObject(Of DataTable)(capiTable)
                If DTCapi.Rows.Count > 0 Then
                    Con.ConnectionIsFACS = True
                    Return True
                End If
            Else
                Dim dt As DataTable = Con.DConnection.Connection.GetSchema("Columns", {Nothing, "SQLUser", "Dbtr_General_Inf"})
                If dt.Rows.Count > 0 Then
                    Con.ConnectionIsFACS = True
                    Return True
                End If
            End If

        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error checking for FACS tables. " & ex.Message,,, "Error",, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Loads field names, upper-cased field descriptions and group descriptions for the whole
    ''' connection, excluding category DA. It then adds two derived columns for lookups by table and
    ''' by field.
    ''' </summary>
    Public Sub GetFACSDescriptions(ByVal Con As ConnectionSchema)
        Try
            Con.Descriptions = New DataTable
            If Con.DConnection.UseDataServiceConnector = True Then
                Dim DSQuery As StandardQueryResult
                DSQuery = DataServiceStandardQuery(Con.DConnection, "SELECT Replace(Field.Field_Name,'?','') As Field_Name, UPPER(Replace(Field.Field_Desc,'?','')) As Field_Desc, Field_Group.Field_Group_Desc FROM SQLUser.Field_Group Field_Group INNER JOIN SQLUser.Field Field ON Field_Group.Field_Group = Field.Field_Group WHERE  (Field_Group.Category NOT IN ('DA') And  Field.Category NOT IN ('DA'))")
                ' Any message other than "Success" leaves Con.Descriptions as the empty table. The
                ' derived columns are still added, and the loop then runs over zero rows.
                If DSQuery.Message = "Success" Then
                    Con.Descriptions = JsonConvert.DeserializeObject(Of DataTable)(DSQuery.Result)
                End If
            ElseIf Con.DConnection.Type = "QuaneVo" Then
                Dim wrResult = WRServices.WRStandardQuery(Con.DConnection, "SELECT Replace(Field.Field_Name,'?','') As Field_Name, UPPER(Replace(Field.Field_Desc,'?','')) As Field_Desc, Field_Group.Field_Group_Desc FROM SQLUser.Field_Group Field_Group INNER JOIN SQLUser.Field Field ON Field_Group.Field_Group = Field.Field_Group WHERE  (Field_Group.Category NOT IN ('DA') And  Field.Category NOT IN ('DA'))", Con.client)
                Con.Descriptions = QuaneVoTableReader.Read(wrResult)
            Else
                ' Declared without a type, so the IRIS and Cache command and adapter objects share
                ' the code below through late binding.
                Dim DACommand
                Dim DBAdapter

                If Con.DConnection.Type = "" Or Con.DConnection.Type = "" Then
                    DACommand = New IRISCommand
                    DBAdapter = New IRISDataAdapter(DACommand)
                Else
                    DACommand = New CacheCommand
                    DBAdapter = New CacheDataAdapter(DACommand)
                End If

                DACommand.Connection = Con.DConnection.Connection
                DACommand.CommandText = "SELECT Replace(Field.Field_Name,'?','') As Field_Name, UPPER(Replace(Field.Field_Desc,'?','')) As Field_Desc, Field_Group.Field_Group_Desc FROM SQLUser.Field_Group Field_Group INNER JOIN SQLUser.Field Field ON Field_Group.Field_Group = Field.Field_Group WHERE  (Field_Group.Category NOT IN ('DA') And  Field.Category NOT IN ('DA'))"
                DBAdapter.Fill(Con.Descriptions)
            End If
            ' The new columns become indexes 3 and 4. The group description (2) is normalized into
            ' the table name, and the field description (1) into the field name, which
            ' Set/GetColumnDescription match on.
            Con.Descriptions.Columns.Add(New DataColumn With {.ColumnName = "FACSTableName"})
            Con.Descriptions.Columns.Add(New DataColumn With {.ColumnName = "FACSFieldName"})
            For i As Integer = 0 To Con.Descriptions.Rows.Count - 1
                Con.Descriptions.Rows(i)(3) = ReplaceFACSCharacters(Con.Descriptions.Rows(i)(2).ToString)
                Con.Descriptions.Rows(i)(4) = ReplaceFACSCharacters(Con.Descriptions.Rows(i)(1).ToString)
            Next
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error returning FACS field names. " & ex.Message,,, "Error",, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Loads every property definition that has an SQL field name. Column 4 is derived as the table
    ''' name from each property's ID.
    ''' </summary>
    Public Sub GetArtivaDescriptions(ByVal Con As ConnectionSchema)
        Try
            Con.Descriptions = New DataTable
            If Con.DConnection.UseDataServiceConnector = True Then
                Dim DSQuery As StandardQueryResult
                DSQuery = DataServiceStandardQuery(Con.DConnection, "SELECT PropertyDefinition.Description, PropertyDefinition.ID, PropertyDefinition.Name, PropertyDefinition.SqlFieldName FROM %Dictionary.PropertyDefinition PropertyDefinition  WHERE PropertyDefinition.SqlFieldName IS NOT NULL")
                If DSQuery.Message = "Success" Then
                    Con.Descriptions = JsonConvert.DeserializeObject(Of DataTable)(DSQuery.Result)
                End If
            ElseIf Con.DConnection.Type = "QuaneVo" Then
                Dim wrResult = WRServices.WRStandardQuery(Con.DConnection, "SELECT PropertyDefinition.Description, PropertyDefinition.ID, PropertyDefinition.Name, PropertyDefinition.SqlFieldName FROM %Dictionary.PropertyDefinition PropertyDefinition WHERE PropertyDefinition.SqlFieldName IS NOT NULL", Con.client)
                Con.Descriptions = QuaneVoTableReader.Read(wrResult)
            Else
                Dim DACommand
                Dim DBAdapter


                ' Also picks the IRIS client when the connection reports its type as InterSystems
                ' IRIS; otherwise the Cache client is used.
                If Con.DConnection.Type = "" Or Con.DConnection.Type = "" Or Con.DConnection.ReturnType = "InterSystems IRIS" Then
                    DACommand = New IRISCommand
                    DBAdapter = New IRISDataAdapter(DACommand)
                Else
                    DACommand = New CacheCommand
                    DBAdapter = New CacheDataAdapter(DACommand)
                End If

                DACommand.Connection = Con.DConnection.Connection
                DACommand.CommandText = "SELECT PropertyDefinition.Description, PropertyDefinition.ID, PropertyDefinition.Name, PropertyDefinition.SqlFieldName FROM %Dictionary.PropertyDefinition PropertyDefinition WHERE PropertyDefinition.SqlFieldName IS NOT NULL"
                DBAdapter.Fill(Con.Descriptions)
            End If
            Con.Descriptions.Columns.Add(New DataColumn With {.ColumnName = "ArtivaTableName"})
            For i As Integer = 0 To Con.Descriptions.Rows.Count - 1
                Con.Descriptions.Rows(i)(4) = GetArtivaTable(Con.Descriptions.Rows(i)(1).ToString)
                ' A property with no SQL field name falls back to its Name, so column 3 always has
                ' something to match on.
                If Con.Descriptions.Rows(i)(3).ToString = "" Then Con.Descriptions.Rows(i)(3) = Con.Descriptions.Rows(i)(2)
            Next
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error returning Artiva Descriptions. " & ex.Message,,, "Error",, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Turns a free-text description into an identifier-style upper-case name. Order matters: the
    ''' "#", "+/- " and " - " patterns must be handled before single characters and spaces are
    ''' replaced. Example: "1st Payment Amt ($)" becomes "FIRST PAYMENT AMT $" after ordinals and
    ''' brackets, then "FIRST_PAYMENT_AMT_" once spaces become underscores and "$" is dropped, and
    ''' finally "FIRST_PAYMENT_AMT".
    ''' </summary>
    Private Function ReplaceFACSCharacters(ByVal Field As String) As String
        'Remove Unsupported Charactors in the Field ex : Index # to _NUM_  index
        Field = Field.ToUpper
        Field = Field.Replace("1ST", "FIRST")
        Field = Field.Replace("2ND", "SECOND")
        Field = Field.Replace("3RD", "THIRD")
        Field = Field.Replace(" #", "_NUM_")
        Field = Field.Replace("# ", "NUM_")
        Field = Field.Replace("+/- ", "")
        Field = Field.Replace(" - ", "_")
        Field = Field.Replace("- ", "_")
        Field = Field.Replace("$ ", "")
        Field = Field.Replace(".", "")
        Field = Field.Replace("+", "")
        Field = Field.Replace("(", "")
        Field = Field.Replace(")", "")
        Field = Field.Replace("-", "_")
        Field = Field.Replace(" ", "_")
        Field = Field.Replace("/", "_")
        Field = Field.Replace("%", "PCT")
        ' A leading "#" turns every "#" into "NUM_" (e.g. "#ACCT" gives "NUM_ACCT"); otherwise any
        ' remaining "#" becomes "NUM".
        If Field.StartsWith("#") Then Field = Field.Replace("#", "NUM_")
        Field = Field.Replace("#", "NUM")
        Field = Field.Replace("'", "")
        Field = Field.Replace("$", "")
        Field = Field.Replace(",", "")
        Field = Field.Replace("""", "")
        'Remove _ from end or begining
        If Field.EndsWith("_") Then Field = Field.Substring(0, Field.Length - 1)
        If Field.StartsWith("_") Then Field = Field.Substring(1, Field.Length - 1)
        If Field.StartsWith("_") Then Field = Field.Substring(1, Field.Length - 1)
        Return Field
    End Function
End Module
