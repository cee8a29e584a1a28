' Builds the schema trees on the main form for each connection type. Each logon routine sets the
' description column and column headers on tvFiles, fills the connection's filtered tables and
' then its views under ParentNode, and finishes with LoadExpressions. The AppendNode overloads add
' rows to one of four form tree lists chosen by a string key, and take the node icon from a
' category string through SetRootNodeImage. The SetNodeValue overloads build the identifier text
' shown for a node, and the lookup functions find connection, schema and table nodes by their
' display text. Option Compare Text makes every string comparison here case-insensitive, including
' the Select Case keys and the display-text matches.
Option Compare Text
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports DevExpress.LookAndFeel
Imports Newtonsoft.Json


Partial Module PopulateTables
    ''' <summary>
    ''' Oracle is the one provider whose routine shows the description column, with the caption
    ''' "Description". Views are filled only when the filtered view table has rows, so an Oracle
    ''' schema without views gets no view pass.
    ''' </summary>
    Private Sub OracleLogon(ByVal Con As ConnectionSchema, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        ' Con.Descriptions is replaced with an empty table before the populate calls run, so
        ' descriptions from an earlier logon on this connection are not carried over.
        Con.Descriptions = New DataTable
        VDMMain.tvColumnDescription.Caption = "Description"
        VDMMain.tvColumnDescription.Visible = True
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        'Schema Tables
        PopulateOracleConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        'Schema Views
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateOracleConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        End If
        LoadExpressions(Con, ParentNode)
    End Sub

    ''' <summary>
    ''' Unlike the Oracle, ODBC and Snowflake routines, this one calls the populate routine for
    ''' views even when the filtered view table is empty.
    ''' </summary>
    Private Sub RevQLogon(ByVal Con As ConnectionSchema, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        'Schema Tables
        PopulateRevQConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        'Schema Views
        PopulateRevQConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub

    Private Sub ACELogon(ByVal Con As ConnectionSchema, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        'Schema Tables
        PopulateACEConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        'Schema Views
        PopulateACEConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub

    ''' <summary>
    ''' Column visibility and header settings are not touched here, so tvFiles keeps whatever an
    ''' earlier logon set. Only the filtered tables are passed, under the "InterSystems DeepSee"
    ''' category, and there is no view pass.
    ''' </summary>
    Private Sub DeepSeeLogon(ByVal Con As ConnectionSchema, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        PopulateDeepSeeConnectionTables(Con.SchemaTablesFiltered, Con, "InterSystems DeepSee", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub

    ''' <summary>
    ''' Same sequence as the Oracle routine but with the description column hidden, and
    ''' Con.Descriptions is not reset.
    ''' </summary>
    Private Sub ODBCLogon(ByVal Con As ConnectionSchema, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        'Schema Tables
        PopulateODBCConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        'Schema Views
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateODBCConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        End If
        LoadExpressions(Con, ParentNode)
    End Sub

    Private Sub SnowflakeLogon(ByVal Con As ConnectionSchema, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        'Schema Tables
        PopulateSnowflakeConnectionTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        'Schema Views
        If Con.SchemaViewsFiltered.Rows.Count > 0 Then
            PopulateSnowflakeConnectionTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        End If
        LoadExpressions(Con, ParentNode)
    End Sub

    ''' <summary>
    ''' Shares the OLEDB table routine for both passes and always runs the view pass. The only
    ''' difference from OLEDBLogon is that it hides the description column and shows column headers
    ''' first.
    ''' </summary>
    Private Sub ADOLogon(ByVal Con As ConnectionSchema, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        VDMMain.tvColumnDescription.Visible = False
        VDMMain.tvFiles.OptionsView.ShowColumns = True
        ConnectionOLEDBTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        ConnectionOLEDBTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub

    ''' <summary>
    ''' The column settings on tvFiles are left unchanged, so they depend on the previous logon.
    ''' </summary>
    Private Sub OLEDBLogon(ByVal Con As ConnectionSchema, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        ConnectionOLEDBTables(Con.SchemaTablesFiltered, Con, "Tables", ParentNode)
        ConnectionOLEDBTables(Con.SchemaViewsFiltered, Con, "Views", ParentNode)
        LoadExpressions(Con, ParentNode)
    End Sub

    ''' <summary>
    ''' Maps a category string to an image index for tree nodes. Both Deep See and IRIS BI share one
    ''' index. A string with no matching case reaches End Function and returns the Integer default
    ''' 0, the same value as "Tables".
    ''' </summary>
    Private Function SetRootNodeImage(ByVal TableOrView As String) As Integer
        Select Case TableOrView
            Case "Tables"
                Return 0
            Case "Views"
                Return 5
            Case "Connections"
                Return 39
            Case "Schema"
                Return 36
            Case "InterSystems DeepSee"
                Return 44
            Case "InterSystems IRIS BI"
                Return 44
        End Select
    End Function

    ''' <summary>
    ''' The TV key picks the form tree list, and both the normal and the selected image come from
    ''' Type. For example, AppendNode("Sales", "TVFiles", "Views", parent) adds a one-column row
    ''' under parent in tvFiles with image index 5.
    ''' </summary>
    Private Function AppendNode(ByVal Value As String, ByVal TV As String, ByVal Type As String, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode) As DevExpress.XtraTreeList.Nodes.TreeListNode
        ' If TV matches none of the four keys, this unattached node is what the caller gets back,
        ' and no tree list is changed.
        Dim NewNode As New DevExpress.XtraTreeList.Nodes.TreeListNode
        Select Case TV
            Case "TVFiles"
                NewNode = VDMMain.tvFiles.AppendNode(New Object() {Value}, ParentNode)
                NewNode.ImageIndex = SetRootNodeImage(Type)
                NewNode.SelectImageIndex = SetRootNodeImage(Type)
            Case "TVAdvQueryFiles"
                NewNode = VDMMain.tvAdvQueryFiles.AppendNode(New Object() {Value}, ParentNode)
                NewNode.ImageIndex = SetRootNodeImage(Type)
                NewNode.SelectImageIndex = SetRootNodeImage(Type)
            Case "TVAdvQueryFields"
                NewNode = VDMMain.tvAdvQueryFields.AppendNode(New Object() {Value}, ParentNode)
                NewNode.ImageIndex = SetRootNodeImage(Type)
                NewNode.SelectImageIndex = SetRootNodeImage(Type)
            Case "TLMDXFields"
                NewNode = VDMMain.TLMDXFields.AppendNode(New Object() {Value}, ParentNode)
                NewNode.ImageIndex = SetRootNodeImage(Type)
                NewNode.SelectImageIndex = SetRootNodeImage(Type)
        End Select
        Return NewNode
    End Function

    ''' <summary>
    ''' Same as the one-value overload, but the row gets two column values, Value and Value2.
    ''' </summary>
    Private Function AppendNode(ByVal Value As String, ByVal Value2 As String, ByVal TV As String, ByVal Type As String, ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode) As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim NewNode As New DevExpress.XtraTreeList.Nodes.TreeListNode
        Select Case TV
            Case "TVFiles"
                NewNode = VDMMain.tvFiles.AppendNode(New Object() {Value, Value2}, ParentNode)
                NewNode.ImageIndex = SetRootNodeImage(Type)
                NewNode.SelectImageIndex = SetRootNodeImage(Type)
            Case "TVAdvQueryFiles"
                NewNode = VDMMain.tvAdvQueryFiles.AppendNode(New Object() {Value, Value2}, ParentNode)
                NewNode.ImageIndex = SetRootNodeImage(Type)
                NewNode.SelectImageIndex = SetRootNodeImage(Type)
            Case "TVAdvQueryFields"
                NewNode = VDMMain.tvAdvQueryFields.AppendNode(New Object() {Value, Value2}, ParentNode)
                NewNode.ImageIndex = SetRootNodeImage(Type)
                NewNode.SelectImageIndex = SetRootNodeImage(Type)
            Case "TLMDXFields"
                NewNode = VDMMain.TLMDXFields.AppendNode(New Object() {Value, Value2}, ParentNode)
                NewNode.ImageIndex = SetRootNodeImage(Type)
                NewNode.SelectImageIndex = SetRootNodeImage(Type)
        End Select
        Return NewNode
    End Function

    ''' <summary>
    ''' Builds the displayed column text, with the schema prefixed when the connection asks for it
    ''' and a schema name is given. Delimiters are square brackets when SCSBrackets is set,
    ''' otherwise double quotes (Chr(34)). When SpecialCharacterSupport is on, every part is
    ''' delimited.
    ''' </summary>
    Private Function SetNodeValue(ByVal Con As ConnectionSchema, ByVal SchemaName As String, ByVal ColumnName As String) As String
        Dim Value As String = ""
        Dim LeftBracket As String = ""
        Dim RightBracket As String = ""
        If VDMSettings.SCSBrackets Then
            LeftBracket = "["
            RightBracket = "]"
        Else
            LeftBracket = Chr(34)
            RightBracket = Chr(34)
        End If
        If VDMSettings.SpecialCharacterSupport Then
            If Con.DConnection.PrefixSchema And SchemaName <> "" Then
                Value = LeftBracket & SchemaName & RightBracket & "." & LeftBracket & ColumnName & RightBracket
            Else
                Value = LeftBracket & ColumnName & RightBracket
            End If
        Else
            ' If the column name needs delimiters, the schema is quoted too; else the schema only when it needs them.
            Dim IsReserved As Boolean = GlobalVars.IdentifierNeedsDelimiters(ColumnName)
            ' Example with brackets on, PrefixSchema set, schema "dbo" and column "Qty": if the
            ' column needs delimiters the result is [dbo].[Qty]; if neither part needs them it is
            ' dbo.Qty.
            If IsReserved Then
                If Con.DConnection.PrefixSchema And SchemaName <> "" Then
                    Value = LeftBracket & SchemaName & RightBracket & "." & LeftBracket & ColumnName & RightBracket
                Else
                    Value = LeftBracket & ColumnName & RightBracket
                End If
            Else
                If Con.DConnection.PrefixSchema And SchemaName <> "" Then
                    ' Here only the schema is checked on its own, so a schema that needs
                    ' delimiters with a plain column gives a mixed form such as [dbo].Qty.
                    Value = If(GlobalVars.IdentifierNeedsDelimiters(SchemaName), LeftBracket & SchemaName & RightBracket, SchemaName) & "." & ColumnName
                Else
                    Value = ColumnName
                End If
            End If
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Always wraps in square brackets, whatever the SCSBrackets and SpecialCharacterSupport
    ''' settings. The schema prefix still follows PrefixSchema.
    ''' </summary>
    Private Function SetNodeValue(ByVal Con As ConnectionSchema, ByVal SchemaName As String, ByVal ColumnName As String, ByVal Brackets As Boolean) As String
        Dim Value As String = ""
        Dim LeftBracket As String = ""
        Dim RightBracket As String = ""
        LeftBracket = "["
        RightBracket = "]"
        If Con.DConnection.PrefixSchema And SchemaName <> "" Then
            Value = LeftBracket & SchemaName & RightBracket & "." & LeftBracket & ColumnName & RightBracket
        Else
            Value = LeftBracket & ColumnName & RightBracket
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Single-identifier form of the settings-driven overload. It delimits the whole value when
    ''' SpecialCharacterSupport is on or IdentifierNeedsDelimiters reports it needs it, and
    ''' otherwise returns it unchanged.
    ''' </summary>
    Private Function SetNodeValue(ByVal NodeValue As String) As String
        Dim Value As String = ""
        Dim LeftBracket As String = ""
        Dim RightBracket As String = ""
        If VDMSettings.SCSBrackets Then
            LeftBracket = "["
            RightBracket = "]"
        Else
            LeftBracket = Chr(34)
            RightBracket = Chr(34)
        End If

        If VDMSettings.SpecialCharacterSupport Then
            Value = LeftBracket & NodeValue & RightBracket
        Else
            Dim IsReserved As Boolean = IdentifierNeedsDelimiters(NodeValue)
            If IsReserved Then
                Value = LeftBracket & NodeValue & RightBracket
            Else
                Value = NodeValue
            End If
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Unconditional square-bracket form. For example, "Order Lines" becomes [Order Lines].
    ''' </summary>
    Private Function SetNodeValue(ByVal NodeValue As String, ByVal Brackets As Boolean) As String
        Dim Value As String = ""
        Dim LeftBracket As String = ""
        Dim RightBracket As String = ""
        LeftBracket = "["
        RightBracket = "]"
        Value = LeftBracket & NodeValue & RightBracket
        Return Value
    End Function

    Private Function SchemaLookupName(ByVal NodeValue As String) As String
        ' Delegate to GlobalVars
        Return GlobalVars.IdentifierLookupName(NodeValue)
    End Function

    ''' <summary>
    ''' In multiple-database mode this looks for a direct child of the top-level node named Name
    ''' whose first column equals Schema. Otherwise it searches tvFiles by the "Tables" field for
    ''' Schema. It returns True on a match and otherwise falls through to the Boolean default False,
    ''' which includes the case where the connection node is absent.
    ''' </summary>
    Private Function CheckSchemaAdded(ByVal TL As DevExpress.XtraTreeList.TreeList, ByVal Schema As String, ByVal Name As String) As Boolean
        Dim ConnectionNode As DevExpress.XtraTreeList.Nodes.TreeListNode = FindConnectionNode(TL, Name)
        Dim SchemaNode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        If VDMSettings.MultipleDatabase Then
            If ConnectionNode IsNot Nothing Then
                For i As Integer = 0 To ConnectionNode.Nodes.Count - 1
                    If ConnectionNode.Nodes(i).GetDisplayText(0) = Schema Then
                        SchemaNode = ConnectionNode.Nodes(i)
                        Exit For
                    End If
                Next
            End If
        Else
            SchemaNode = VDMMain.tvFiles.FindNodeByFieldValue("Tables", Schema)
        End If
        If SchemaNode IsNot Nothing Then
            Return True
        End If
    End Function
    ''' <summary>
    ''' Same lookup as CheckSchemaAdded but returns the node, searches TL in both modes, and returns
    ''' Nothing when the connection or the schema is not found. Only the first matching child is
    ''' returned.
    ''' </summary>
    Private Function ReturnSchemaNode(ByVal TL As DevExpress.XtraTreeList.TreeList, ByVal Schema As String, ByVal Name As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim ConnectionNode As DevExpress.XtraTreeList.Nodes.TreeListNode = FindConnectionNode(TL, Name)
        Dim SchemaNode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        If VDMSettings.MultipleDatabase Then
            If ConnectionNode Is Nothing Then Return Nothing
            For i As Integer = 0 To ConnectionNode.Nodes.Count - 1
                If ConnectionNode.Nodes(i).GetDisplayText(0) = Schema Then
                    SchemaNode = ConnectionNode.Nodes(i)
                    Exit For
                End If
            Next
        Else
            SchemaNode = TL.FindNodeByFieldValue("Tables", Schema)
        End If
        If SchemaNode IsNot Nothing Then
            Return SchemaNode
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Only top-level nodes are checked, so a schema or table node with the same text is never
    ''' returned. The first match wins, and the match ignores case.
    ''' </summary>
    Private Function FindConnectionNode(ByVal TL As DevExpress.XtraTreeList.TreeList, ByVal Name As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        For i As Integer = 0 To TL.Nodes.Count - 1
            If TL.Nodes(i).GetDisplayText(0) = Name Then Return TL.Nodes(i)
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds the connection by the "Tables" field in TLMDXFields, then the first direct child whose
    ''' first column is Schema. The loop reads ConnectionNode.Nodes, so a connection node must exist
    ''' for Name.
    ''' </summary>
    Private Function ReturnDeepSeeSchemaNode(ByVal Schema As String, ByVal Name As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim ConnectionNode As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim SchemaNode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        ConnectionNode = VDMMain.TLMDXFields.FindNodeByFieldValue("Tables", Name)
        For i As Integer = 0 To ConnectionNode.Nodes.Count - 1
            If ConnectionNode.Nodes(i).GetDisplayText(0) = Schema Then
                SchemaNode = ConnectionNode.Nodes(i)
                Exit For
            End If
        Next
        If SchemaNode IsNot Nothing Then
            Return SchemaNode
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up a table node in tvAdvQueryFiles. In multiple-database mode it walks connection,
    ''' then schema, then table, returning the first table child whose text equals Name. In
    ''' single-database mode it searches by the "Tables" field for Name alone.
    ''' </summary>
    Private Function ReturnAdvBySchemaNode(ByVal Schema As String, ByVal Name As String, ByVal Connection As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim ConnectionNode As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim SchemaNode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        ConnectionNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", Connection)
        If VDMSettings.MultipleDatabase Then

            ' The connection node is read only in this branch, so a missing connection matters
            ' only in multiple-database mode.
            For i As Integer = 0 To ConnectionNode.Nodes.Count - 1
                If ConnectionNode.Nodes(i).GetDisplayText(0) = Schema Then
                    Dim SchemaNode2 = ConnectionNode.Nodes(i)
                    For j As Integer = 0 To SchemaNode2.Nodes.Count - 1
                        If SchemaNode2.Nodes(j).GetDisplayText(0) = Name Then
                            Return SchemaNode2.Nodes(j)
                        End If
                    Next
                    ' The search stops after the first schema child with matching text. A later
                    ' duplicate schema node is never searched, and SchemaNode stays Nothing when
                    ' no table matched.
                    Exit For
                End If
            Next
        Else
            SchemaNode = VDMMain.tvAdvQueryFiles.FindNodeByFieldValue("Tables", Name)
        End If

        If SchemaNode IsNot Nothing Then
            Return SchemaNode
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Same three-level walk and single-mode fallback as ReturnAdvBySchemaNode, applied to
    ''' tvAdvQueryFields.
    ''' </summary>
    Private Function ReturnAdvFieldsBySchemaNode(ByVal Schema As String, ByVal Name As String, ByVal Connection As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim ConnectionNode As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim SchemaNode As DevExpress.XtraTreeList.Nodes.TreeListNode = Nothing
        ConnectionNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", Connection)
        If VDMSettings.MultipleDatabase Then

            For i As Integer = 0 To ConnectionNode.Nodes.Count - 1
                If ConnectionNode.Nodes(i).GetDisplayText(0) = Schema Then
                    Dim SchemaNode2 = ConnectionNode.Nodes(i)
                    For j As Integer = 0 To SchemaNode2.Nodes.Count - 1
                        If SchemaNode2.Nodes(j).GetDisplayText(0) = Name Then
                            Return SchemaNode2.Nodes(j)
                        End If
                    Next
                    Exit For
                End If
            Next
        Else
            SchemaNode = VDMMain.tvAdvQueryFields.FindNodeByFieldValue("Tables", Name)
        End If
        If SchemaNode IsNot Nothing Then
            Return SchemaNode
        End If
        Return Nothing
    End Function

End Module
