' Builds the tree-list navigation for database connections. Each provider-specific logon routine
' fills a connection's filtered tables and views under a parent node, then calls LoadExpressions.
' Shared helpers add nodes to one of four named tree lists, with an image chosen from the node
' kind. Other helpers wrap identifiers in brackets or double quotes according to VDMSettings, and
' find connection, schema and table nodes. Option Compare Text makes every string "=" and Select
' Case in this module ignore case, so "tables" matches "Tables" and display-text lookups are
' case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList.Nodes

Partial Module PopulateTables

    ''' <summary>
    ''' Hides the description column and shows column headers before filling the tree. Tables are
    ''' always populated, but views only when the filtered views table has at least one row.
    ''' LoadExpressions runs last, after the table and view population calls.
    ''' </summary>
    Private Sub MSSQLLogon(ByVal Con As ConnectionSchema,
                           ByVal ParentNode As TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateMSSQLConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateMSSQLConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        End If
        LoadExpressions(Con, ParentNode)
    End Sub

    Private Sub OracleLogon(ByVal Con As ConnectionSchema,
                            ByVal ParentNode As TreeListNode)
        ' Starts each logon with a fresh, empty Descriptions table, so nothing from an earlier
        ' logon on the same Con is carried over. Of the logon routines here, this is the only one
        ' that shows the description column and sets its caption.
        Con.Descriptions = New DataTable
        VDMMain.tvColumnDescription.Caption = "Description"
        VDMMain.tvColumnDescription.Visible = True
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateOracleConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateOracleConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        End If
        LoadExpressions(Con, ParentNode)
    End Sub

    Private Sub RevQLogon(ByVal Con As ConnectionSchema,
                          ByVal ParentNode As TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateRevQConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        ' Unlike the MSSQL, Oracle, ODBC and Snowflake routines, views are passed on without a
        ' row-count check, so the populate call also receives an empty filtered views table.
        PopulateRevQConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub

    Private Sub ACELogon(ByVal Con As ConnectionSchema,
                         ByVal ParentNode As TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateACEConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        PopulateACEConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub

    Private Sub DeepSeeLogon(ByVal Con As ConnectionSchema,
                             ByVal ParentNode As TreeListNode)
        ' Leaves the description column and header settings as they are. The "InterSystems
        ' DeepSee" label passed as the type maps to image 44 in SetRootNodeImage.
        PopulateDeepSeeConnectionTables(Con.SchemaTablesFiltered, Con, "InterSystems DeepSee", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub

    Private Sub ODBCLogon(ByVal Con As ConnectionSchema,
                          ByVal ParentNode As TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateODBCConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateODBCConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        End If
        LoadExpressions(Con, ParentNode)
    End Sub

    Private Sub SnowflakeLogon(ByVal Con As ConnectionSchema,
                                     ByVal ParentNode As TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        PopulateSnowflakeConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateSnowflakeConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        End If
        LoadExpressions(Con, ParentNode)
    End Sub

    Private Sub ADOLogon(ByVal Con As ConnectionSchema,
                         ByVal ParentNode As TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        ' ADO and OLE DB use the Connection*Tables routines instead of the
        ' Populate*ConnectionTables naming, with the same tables-then-views order.
        ConnectionADOTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        ConnectionADOTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub

    Private Sub OLEDBLogon(ByVal Con As ConnectionSchema,
                           ByVal ParentNode As TreeListNode)
        ' Does not touch the description column or header visibility, so both keep whatever state
        ' the previous logon left.
        ConnectionOLEDBTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        ConnectionOLEDBTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub

    ''' <summary>
    ''' Maps a node kind to an image index. Matching ignores case because of Option Compare Text.
    ''' Any unlisted string leaves Image at its default of 0, the same image as "Tables". For
    ''' example, "Views" gives 5, "Schema" gives 36, and "Columns" falls through to 0.
    ''' </summary>
    Private Function SetRootNodeImage(ByVal TableOrView As String) As Integer
        Dim Image As Integer
        Select Case TableOrView
            Case "Tables"
                Image = 0
            Case "Views"
                Image = 5
            Case "Connections"
                Image = 39
            Case "Schema"
                Image = 36
            Case "InterSystems DeepSee"
                Image = 44
            Case "InterSystems IRIS BI"
                Image = 44
        End Select
        Return Image
    End Function

    ''' <summary>
    ''' TV names the target control, and Value becomes the node's first column. If TV matches none
    ''' of the four names, the result is the detached TreeListNode created on the next line, which
    ''' belongs to no tree. Type only chooses the normal and selected images, which are always the
    ''' same index.
    ''' </summary>
    Private Function AppendNode(ByVal Value As String,
                                ByVal TV As String,
                                ByVal Type As String,
                                ByVal ParentNode As TreeListNode) As TreeListNode
        Dim Node As New TreeListNode
        Select Case TV
            Case "TVFiles"
                Node = VDMMain.tvFiles.AppendNode(New Object() {Value}, ParentNode)
                Node.ImageIndex = SetRootNodeImage(Type)
                Node.SelectImageIndex = SetRootNodeImage(Type)
            Case "TVAdvQueryFiles"
                Node = VDMMain.tvAdvQueryFiles.AppendNode(New Object() {Value}, ParentNode)
                Node.ImageIndex = SetRootNodeImage(Type)
                Node.SelectImageIndex = SetRootNodeImage(Type)
            Case "TVAdvQueryFields"
                Node = VDMMain.tvAdvQueryFields.AppendNode(New Object() {Value}, ParentNode)
                Node.ImageIndex = SetRootNodeImage(Type)
                Node.SelectImageIndex = SetRootNodeImage(Type)
            Case "TLMDXFields"
                Node = VDMMain.TLMDXFields.AppendNode(New Object() {Value}, ParentNode)
                Node.ImageIndex = SetRootNodeImage(Type)
                Node.SelectImageIndex = SetRootNodeImage(Type)
        End Select
        Return Node
    End Function
    ''' <summary>
    ''' Same as the one-value overload, but fills two columns: Value goes in the first and Value2 in
    ''' the second.
    ''' </summary>
    Private Function AppendNode(ByVal Value As String,
                                ByVal Value2 As String,
                                ByVal TV As String,
                                ByVal Type As String,
                                ByVal ParentNode As TreeListNode) As TreeListNode
        Dim Node As New TreeListNode
        Select Case TV
            Case "TVFiles"
                Node = VDMMain.tvFiles.AppendNode(New Object() {Value, Value2}, ParentNode)
                Node.ImageIndex = SetRootNodeImage(Type)
                Node.SelectImageIndex = SetRootNodeImage(Type)
            Case "TVAdvQueryFiles"
                Node = VDMMain.tvAdvQueryFiles.AppendNode(New Object() {Value, Value2}, ParentNode)
                Node.ImageIndex = SetRootNodeImage(Type)
                Node.SelectImageIndex = SetRootNodeImage(Type)
            Case "TVAdvQueryFields"
                Node = VDMMain.tvAdvQueryFields.AppendNode(New Object() {Value, Value2}, ParentNode)
                Node.ImageIndex = SetRootNodeImage(Type)
                Node.SelectImageIndex = SetRootNodeImage(Type)
            Case "TLMDXFields"
                Node = VDMMain.TLMDXFields.AppendNode(New Object() {Value, Value2}, ParentNode)
                Node.ImageIndex = SetRootNodeImage(Type)
                Node.SelectImageIndex = SetRootNodeImage(Type)
        End Select
        Return Node
    End Function

    ''' <summary>
    ''' Builds the text for a schema-qualified name. SCSBrackets picks [ ] or double quotes as
    ''' delimiters. With SpecialCharacterSupport on, both parts are always delimited. Otherwise the
    ''' column name is delimited only when IdentifierNeedsDelimiters says so. A schema prefix is
    ''' added only when the connection's PrefixSchema is set and SchemaName is not empty. For
    ''' example, with SCSBrackets off, SpecialCharacterSupport on, PrefixSchema set, schema dbo and
    ''' column Amount, the result is "dbo"."Amount".
    ''' </summary>
    Private Function SetNodeValue(ByVal Con As ConnectionSchema,
                                  ByVal SchemaName As String,
                                  ByVal ColumnName As String) As String
        Dim retVal As String = ""
        Dim Id1 As String = ""
        Dim Id2 As String = ""
        If VDMSettings.SCSBrackets Then
            Id1 = "["
            Id2 = "]"
        Else
            Id1 = Chr(34)
            Id2 = Chr(34)
        End If

        If VDMSettings.SpecialCharacterSupport Then
            If Con.DConnection.PrefixSchema And SchemaName <> "" Then
                retVal = Id1 & SchemaName & Id2 & "." & Id1 & ColumnName & Id2
            Else
                retVal = Id1 & ColumnName & Id2
            End If
            Return retVal
        End If


        ' When the column needs delimiters, the schema is delimited too, whatever its own content.
        If IdentifierNeedsDelimiters(ColumnName) Then
            If Con.DConnection.PrefixSchema And SchemaName <> "" Then
                retVal = Id1 & SchemaName & Id2 & "." & Id1 & ColumnName & Id2
            Else
                retVal = Id1 & ColumnName & Id2
            End If
        Else
            If Con.DConnection.PrefixSchema And SchemaName <> "" Then
                ' When the column needs no delimiters, the schema is tested on its own, so a plain
                ' column can follow a delimited schema.
                retVal = If(IdentifierNeedsDelimiters(SchemaName), Id1 & SchemaName & Id2, SchemaName) & "." & ColumnName
            Else
                retVal = ColumnName
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Always uses square brackets on both parts, whatever SCSBrackets and SpecialCharacterSupport
    ''' say. The PrefixSchema and non-empty-schema rule is the same as in the settings-driven
    ''' overload.
    ''' </summary>
    Private Function SetNodeValue(ByVal Con As ConnectionSchema,
                                  ByVal SchemaName As String,
                                  ByVal ColumnName As String,
                                  ByVal Brackets As Boolean) As String
        Dim retVal As String = ""
        Dim Id1 As String = ""
        Dim Id2 As String = ""
        Id1 = "["
        Id2 = "]"

        If Con.DConnection.PrefixSchema And SchemaName <> "" Then
            retVal = Id1 & SchemaName & Id2 & "." & Id1 & ColumnName & Id2
        Else
            retVal = Id1 & ColumnName & Id2
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Single-name version of the settings-driven rules, with no schema handling. With SCSBrackets
    ''' off and SpecialCharacterSupport on, Name becomes "Name". With SpecialCharacterSupport off, a
    ''' name that IdentifierNeedsDelimiters accepts as plain is returned unchanged.
    ''' </summary>
    Private Function SetNodeValue(ByVal NodeValue As String) As String
        Dim retVal As String = ""
        Dim Id1 As String = ""
        Dim Id2 As String = ""

        If VDMSettings.SCSBrackets Then
            Id1 = "["
            Id2 = "]"
        Else
            Id1 = Chr(34)
            Id2 = Chr(34)
        End If


        If VDMSettings.SpecialCharacterSupport Then
            retVal = Id1 & NodeValue & Id2
        Else
            If IdentifierNeedsDelimiters(NodeValue) Then
                retVal = Id1 & NodeValue & Id2
            Else
                retVal = NodeValue
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Always wraps NodeValue in square brackets, whatever the settings, even when NodeValue is
    ''' empty ("[]").
    ''' </summary>
    Private Function SetNodeValue(ByVal NodeValue As String,
                                  ByVal Brackets As Boolean) As String
        Dim retVal As String = ""
        Dim Id1 As String = ""
        Dim Id2 As String = ""

        Id1 = "["
        Id2 = "]"

        retVal = Id1 & NodeValue & Id2

        Return retVal
    End Function

    ''' <summary>
    ''' Delegates entirely to IdentifierLookupName and returns its result unchanged.
    ''' </summary>
    Private Function SchemaLookupName(ByVal NodeValue As String) As String
        Dim Value As String = IdentifierLookupName(NodeValue)
        Return Value
    End Function


    ''' <summary>
    ''' Reports whether a schema node already exists. With MultipleDatabase set, it checks only the
    ''' direct children of the top-level connection node whose display text matches Name, and
    ''' returns False if that connection is absent. Otherwise it ignores TL and Name and searches
    ''' VDMMain.tvFiles for any node whose Tables value equals Schema.
    ''' </summary>
    Private Function CheckSchemaAdded(ByVal TL As DevExpress.XtraTreeList.TreeList,
                                      ByVal Schema As String,
                                      ByVal Name As String) As Boolean
        Dim Node As TreeListNode = FindConnectionNode(TL, Name)

        Dim FoundNode As TreeListNode = Nothing
        If VDMSettings.MultipleDatabase Then
            If Node IsNot Nothing Then
                For i As Integer = 0 To Node.Nodes.Count - 1
                    If Node.Nodes(i).GetDisplayText(0) = Schema Then
                        FoundNode = Node.Nodes(i)
                        Exit For
                    End If
                Next
            End If

        Else
            FoundNode = VDMMain.tvFiles.FindNodeByFieldValue("Tables", Schema)
        End If

        If FoundNode IsNot Nothing Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Uses the same lookup as CheckSchemaAdded but returns the node, or Nothing. In
    ''' single-database mode it searches the given TL instead of always searching tvFiles.
    ''' </summary>
    Private Function ReturnSchemaNode(ByVal TL As DevExpress.XtraTreeList.TreeList,
                                      ByVal Schema As String,
                                      ByVal Name As String) As TreeListNode
        Dim Node As TreeListNode = FindConnectionNode(TL, Name)

        Dim FoundNode As TreeListNode = Nothing
        If VDMSettings.MultipleDatabase Then
            If Node Is Nothing Then
                Return Nothing
            End If

            For i As Integer = 0 To Node.Nodes.Count - 1
                If Node.Nodes(i).GetDisplayText(0) = Schema Then
                    FoundNode = Node.Nodes(i)
                    Exit For
                End If
            Next

        Else

            FoundNode = TL.FindNodeByFieldValue("Tables", Schema)
        End If


        If FoundNode IsNot Nothing Then
            Return FoundNode
        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Looks only at top-level nodes and returns the first whose column-0 display text equals Name,
    ''' ignoring case. Nested nodes with that text are never found.
    ''' </summary>
    Private Function FindConnectionNode(ByVal TL As DevExpress.XtraTreeList.TreeList,
                                        ByVal Name As String) As TreeListNode
        For i As Integer = 0 To TL.Nodes.Count - 1
            If TL.Nodes(i).GetDisplayText(0) = Name Then
                Return TL.Nodes(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the node whose Tables value equals Name anywhere in TLMDXFields, then its first child
    ''' whose display text equals Schema. Node is used without a Nothing check, so the caller must
    ''' ensure a node matching Name exists.
    ''' </summary>
    Private Function ReturnDeepSeeSchemaNode(ByVal Schema As String,
                                             ByVal Name As String) As TreeListNode
        Dim Node As TreeListNode = VDMMain.TLMDXFields.FindNodeByFieldValue("Tables", Name)

        Dim FoundNode As TreeListNode = Nothing
        For i As Integer = 0 To Node.Nodes.Count - 1
            If Node.Nodes(i).GetDisplayText(0) = Schema Then
                FoundNode = Node.Nodes(i)
                Exit For
            End If
        Next

        If FoundNode IsNot Nothing Then
            Return FoundNode
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' With MultipleDatabase set, walks three levels: the connection node found by Tables value,
    ''' then its first schema child matching Schema, then that schema's first child matching Name.
    ''' Without MultipleDatabase, Schema is ignored and Name is searched directly across
    ''' tvAdvQueryFiles.
    ''' </summary>
    Private Function ReturnAdvBySchemaNode(ByVal Schema As String,
                                           ByVal Name As String,
                                           ByVal Connection As String) As TreeListNode
        Dim Node As TreeListNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", Connection)
        Dim FoundNode As TreeListNode = Nothing

        If VDMSettings.MultipleDatabase Then
            For i As Integer = 0 To Node.Nodes.Count - 1
                If Node.Nodes(i).GetDisplayText(0) = Schema Then
                    Dim SchemaNode As TreeListNode = Node.Nodes(i)

                    For j As Integer = 0 To SchemaNode.Nodes.Count - 1
                        If SchemaNode.Nodes(j).GetDisplayText(0) = Name Then
                            FoundNode = SchemaNode.Nodes(j)
                            Exit For
                        End If
                    Next

                    ' Stops at the first schema child whose text matches, even if Name was not
                    ' found under it, so any later schema node with the same text is never
                    ' searched.
                    Exit For
                End If
            Next

        Else
            FoundNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", Name)

        End If

        If FoundNode IsNot Nothing Then
            Return FoundNode
        Else
            Return Nothing
        End If


    End Function


    ''' <summary>
    ''' Same three-level lookup as ReturnAdvBySchemaNode, run against tvAdvQueryFields. Node is used
    ''' without a Nothing check in multi-database mode, so Connection must exist there as a Tables
    ''' value.
    ''' </summary>
    Private Function ReturnAdvFieldsBySchemaNode(ByVal Schema As String,
                                                 ByVal Name As String,
                                                 ByVal Connection As String) As TreeListNode
        Dim Node As TreeListNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", Connection)
        Dim FoundNode As TreeListNode = Nothing

        If VDMSettings.MultipleDatabase Then

            For i As Integer = 0 To Node.Nodes.Count - 1
                If Node.Nodes(i).GetDisplayText(0) = Schema Then
                    Dim SchemaNode As TreeListNode = Node.Nodes(i)

                    For j As Integer = 0 To SchemaNode.Nodes.Count - 1
                        If SchemaNode.Nodes(j).GetDisplayText(0) = Name Then
                            FoundNode = SchemaNode.Nodes(j)
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next


        Else
            FoundNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", Name)

        End If

        If FoundNode IsNot Nothing Then
            Return FoundNode
        Else
            Return Nothing
        End If

    End Function

End Module
