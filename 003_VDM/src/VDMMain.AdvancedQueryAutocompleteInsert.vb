' Turns a pick in the advanced-query autocomplete tree into SQL text and writes it into the
' txtSQLAdvancedDetails editor, replacing the token being typed where it can. A commit first
' chooses a completion context: the stored one, a live one, or one built from the filter text. The
' table and field helpers then walk the selected node's ancestors and choose between an alias, a
' bare name, a table-qualified name or a schema-qualified name, using the context's referenced
' tables and the connection's schema settings. Replacement uses a captured start, length and text
' held in three fields, and that range is trusted only while the document still shows the captured
' text; otherwise the text goes in at the caret. Columns are loaded lazily by mapping an
' autocomplete node onto the matching tvFiles node, filling it through the right connection, then
' re-filtering while keeping expansion state by path key.
Option Compare Text
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Start offset of the token to replace on commit; a negative value here, or a length of zero
    ''' or less below, turns replacement off so that the text is inserted at the caret.
    ''' </summary>
    Private advancedQueryAutocompleteReplacementStart As Integer
    Private advancedQueryAutocompleteReplacementLength As Integer
    ''' <summary>
    ''' Text the range held when it was captured; when non-empty, the range is used only while the
    ''' document still shows exactly this text, which detects edits made after the capture.
    ''' </summary>
    Private advancedQueryAutocompleteReplacementText As String

    ''' <summary>
    ''' Picks the context a commit works against, in this order: the stored context, then a fresh
    ''' live context whose token still matches the editor, then a context rebuilt from the filter
    ''' text ending at the caret. If none of these validates, the unvalidated live context is
    ''' returned, so callers may get a context with no usable token.
    ''' </summary>
    Private Function GetAdvancedQueryAutocompleteCommitContext() As SqlCompletionContext
        If advancedQueryAutocompleteContext IsNot Nothing Then
            Return advancedQueryAutocompleteContext
        End If

        Dim liveContext = GetAdvancedQueryCompletionContext(False)
        If IsValidAdvancedQueryAutocompleteReplacementContext(liveContext) Then
            Return liveContext
        End If

        If IsValidAdvancedQueryAutocompleteReplacementContext(advancedQueryAutocompleteContext) Then
            Return advancedQueryAutocompleteContext
        End If

        Dim filterReplacementContext = CreateAdvancedQueryAutocompleteFilterReplacementContext()
        If IsValidAdvancedQueryAutocompleteReplacementContext(filterReplacementContext) Then
            Return filterReplacementContext
        End If

        Return liveContext
    End Function

    ''' <summary>
    ''' Usable only when the token span is non-empty, starts at 0 or later, and the editor text at
    ''' that span equals CurrentToken under an ordinal compare. Example: start 7, length 3 and token
    ''' "ord" pass only if offsets 7 to 9 read "ord"; "Ord" fails. A span that runs past the
    ''' document makes CreateRange or GetText throw, and that is reported as invalid.
    ''' </summary>
    Private Function IsValidAdvancedQueryAutocompleteReplacementContext(completionContext As SqlCompletionContext) As Boolean
        If completionContext Is Nothing OrElse completionContext.CurrentTokenLength <= 0 Then
            Return False
        End If

        If completionContext.CurrentTokenStart < 0 Then
            Return False
        End If

        Try
            Dim replacementRange = txtSQLAdvancedDetails.Document.CreateRange(completionContext.CurrentTokenStart, completionContext.CurrentTokenLength)
            Return String.Equals(txtSQLAdvancedDetails.Document.GetText(replacementRange), completionContext.CurrentToken, StringComparison.Ordinal)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assumes the filter text sits directly before the caret. Example: caret 20 and filter "cust"
    ''' give start 16 and length 4; caret 2 with the same filter clamps start to 0. The clause, dot
    ''' flag and table lists are taken from the stored context when one exists, with the lists
    ''' copied so they are not shared; otherwise the clause is Unknown, the lists are empty and the
    ''' flags are False.
    ''' </summary>
    Private Function CreateAdvancedQueryAutocompleteFilterReplacementContext() As SqlCompletionContext
        Dim filterText = If(advancedQueryAutocompleteFilterText, "")
        ' Option Compare Text applies to this =, but only an empty filter matters here, so there
        ' is nothing to build a span from.
        If filterText = "" Then
            Return Nothing
        End If

        Dim caretOffset = txtSQLAdvancedDetails.Document.CaretPosition.ToInt()
        Dim tokenStart = Math.Max(0, caretOffset - filterText.Length)
        Return New SqlCompletionContext() With {
            .CurrentToken = filterText,
            .CurrentTokenStart = tokenStart,
            .CurrentTokenLength = filterText.Length,
            .Clause = If(advancedQueryAutocompleteContext Is Nothing, SqlCompletionClause.Unknown, advancedQueryAutocompleteContext.Clause),
            .IsAfterDot = advancedQueryAutocompleteContext IsNot Nothing AndAlso advancedQueryAutocompleteContext.IsAfterDot,
            .QualifierParts = If(advancedQueryAutocompleteContext Is Nothing, New List(Of String)(), New List(Of String)(advancedQueryAutocompleteContext.QualifierParts)),
            .ReferencedTables = If(advancedQueryAutocompleteContext Is Nothing, New List(Of SqlReferencedTable)(), New List(Of SqlReferencedTable)(advancedQueryAutocompleteContext.ReferencedTables)),
            .ForceAll = advancedQueryAutocompleteContext IsNot Nothing AndAlso advancedQueryAutocompleteContext.ForceAll,
            .IsParameterContext = advancedQueryAutocompleteContext IsNot Nothing AndAlso advancedQueryAutocompleteContext.IsParameterContext
        }
    End Function

    ''' <summary>
    ''' Table level depends on the root's text and the connection settings. Under a "Database Files"
    ''' root, tables are at level 1. With multiple databases, they are at level 2 under a
    ''' schema-prefixed connection (connection, schema, table) and at level 1 otherwise. With one
    ''' database, they are at level 1 when schemas are prefixed and at level 0 when they are not.
    ''' Root nodes and anything in the parameters branch are never tables.
    ''' </summary>
    Private Function IsAdvancedQueryAutocompleteTableNode(node As TreeListNode) As Boolean
        If node Is Nothing OrElse node.ParentNode Is Nothing Then
            Return False
        End If
        If IsAdvancedQueryAutocompleteParameterBranch(node) Then
            Return False
        End If

        ' The root's display text is the connection name that PrefixSchema is asked about below.
        Dim topNode = node
        Do Until topNode.ParentNode Is Nothing
            topNode = topNode.ParentNode
        Loop

        Dim oValue As String = topNode.GetDisplayText(0)
        Dim nodeDepth = NodeLevel(node, 0)

        If String.Equals(oValue, "Database Files", StringComparison.OrdinalIgnoreCase) Then
            Return nodeDepth = 1
        End If

        If GlobalVars.VDMSettings.MultipleDatabase Then
            If GlobalVars.AppConnections.PrefixSchema(oValue) Then
                Return nodeDepth = 2
            End If
            Return nodeDepth = 1
        End If

        If GlobalVars.AppConnections.PrefixSchema() Then
            Return nodeDepth = 1
        End If

        Return nodeDepth = 0
    End Function

    ''' <summary>
    ''' Because table nodes are excluded first, a table whose columns are not loaded yet is still
    ''' not treated as a field, even though it has no children.
    ''' </summary>
    Private Function IsAdvancedQueryAutocompleteFieldNode(node As TreeListNode) As Boolean
        If node Is Nothing OrElse node.ParentNode Is Nothing Then
            Return False
        End If
        If IsAdvancedQueryAutocompleteParameterBranch(node) Then
            Return False
        End If

        Return Not IsAdvancedQueryAutocompleteTableNode(node) AndAlso node.Nodes.Count = 0
    End Function

    ''' <summary>
    ''' Only a top-level node whose text matches AdvancedQueryParametersRootText, ignoring case, is
    ''' the parameters root.
    ''' </summary>
    Private Function IsAdvancedQueryAutocompleteParametersRootNode(node As TreeListNode) As Boolean
        Return node IsNot Nothing AndAlso node.ParentNode Is Nothing AndAlso String.Equals(node.GetDisplayText(0), AdvancedQueryParametersRootText, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Parameters are the leaves anywhere below that root; the root itself is excluded by the
    ''' parent check.
    ''' </summary>
    Private Function IsAdvancedQueryAutocompleteParameterNode(node As TreeListNode) As Boolean
        Return node IsNot Nothing AndAlso node.ParentNode IsNot Nothing AndAlso node.Nodes.Count = 0 AndAlso IsAdvancedQueryAutocompleteParameterBranch(node)
    End Function

    Private Function IsAdvancedQueryAutocompleteParameterBranch(node As TreeListNode) As Boolean
        If node Is Nothing Then
            Return False
        End If

        Dim topNode = node
        Do Until topNode.ParentNode Is Nothing
            topNode = topNode.ParentNode
        Loop

        Return String.Equals(topNode.GetDisplayText(0), AdvancedQueryParametersRootText, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Dotted path without the root node. Example: Conn &gt; dbo &gt; Orders &gt; Id gives
    ''' "dbo.Orders.Id".
    ''' </summary>
    Private Function GetAdvancedQueryAutocompleteInsertText(selectedNode As TreeListNode) As String
        Return String.Join(".", GetAdvancedQueryAutocompletePathParts(selectedNode))
    End Function

    ''' <summary>
    ''' Pushes from the node upward and stops before the root. A Stack enumerates the last item
    ''' pushed first, so the list runs from just below the root down to the node. A root node or
    ''' Nothing gives an empty list.
    ''' </summary>
    Private Function GetAdvancedQueryAutocompletePathParts(selectedNode As TreeListNode) As List(Of String)
        Dim parts As New Stack(Of String)()
        Dim currentNode = selectedNode
        Do While currentNode IsNot Nothing AndAlso currentNode.ParentNode IsNot Nothing
            parts.Push(currentNode.GetDisplayText(0))
            currentNode = currentNode.ParentNode
        Loop

        Return parts.ToList()
    End Function

    ''' <summary>
    ''' The last path part is the table, and the part before it, if any, is taken as the schema.
    ''' </summary>
    Private Function GetAdvancedQueryAutocompleteTableInsertText(selectedNode As TreeListNode, completionContext As SqlCompletionContext) As String
        Dim pathParts = GetAdvancedQueryAutocompletePathParts(selectedNode)
        If pathParts.Count = 0 Then
            Return ""
        End If

        Dim tableName = pathParts(pathParts.Count - 1)
        Dim schemaName = ""
        If pathParts.Count >= 2 Then
            schemaName = pathParts(pathParts.Count - 2)
        End If

        ' Inside FROM sources the real table name is wanted, so alias lookup is skipped there.
        ' Elsewhere, exactly one matching referenced table means the query already names it, and
        ' its alias (or its name) is reused. Two matches, as with a self-join, fall through
        ' because the choice would be ambiguous.
        If completionContext IsNot Nothing AndAlso completionContext.Clause <> SqlCompletionClause.FromSource Then
            Dim matches = GetAdvancedQueryMatchingReferencedTables(schemaName, tableName, completionContext)
            If matches.Count = 1 Then
                Dim referencedTable = matches(0)
                Return If(referencedTable.AliasName <> "", referencedTable.AliasName, tableName)
            End If
        End If

        ' Example: path dbo > Orders gives "dbo.Orders" only when the connection prefixes schemas
        ' or another schema also has an Orders table; otherwise it gives "Orders".
        If schemaName <> "" AndAlso ShouldUseAdvancedQuerySchemaQualifier(schemaName, tableName, selectedNode) Then
            Return schemaName & "." & tableName
        End If

        Return tableName
    End Function

    Private Function GetAdvancedQueryAutocompleteFieldInsertText(selectedNode As TreeListNode, completionContext As SqlCompletionContext) As String
        Dim pathParts = GetAdvancedQueryAutocompletePathParts(selectedNode)
        If pathParts.Count = 0 Then
            Return ""
        End If

        Dim fieldName = pathParts(pathParts.Count - 1)
        ' After a dot the user has already typed the qualifier, so only the column name is added.
        If completionContext IsNot Nothing AndAlso completionContext.IsAfterDot Then
            Return fieldName
        End If

        If pathParts.Count < 2 Then
            Return fieldName
        End If

        ' For a field path the table is second from the end and the schema, when present, is third
        ' from the end.
        Dim tableName = pathParts(pathParts.Count - 2)
        Dim schemaName = ""
        If pathParts.Count >= 3 Then
            schemaName = pathParts(pathParts.Count - 3)
        End If

        ' When no tables are referenced, nothing in the query can supply an alias, so the name is
        ' qualified from the tree path.
        If completionContext Is Nothing OrElse completionContext.ReferencedTables.Count = 0 Then
            Return GetAdvancedQueryQualifiedFieldText(schemaName, tableName, fieldName, selectedNode)
        End If

        Dim matches = GetAdvancedQueryMatchingReferencedTables(schemaName, tableName, completionContext)
        If matches.Count = 1 Then
            Dim referencedTable = matches(0)
            ' Example: FROM dbo.Orders o with field Id gives "o.Id".
            If referencedTable.AliasName <> "" Then
                Return referencedTable.AliasName & "." & fieldName
            End If

            ' When the query names a single table with no alias, the bare column is unambiguous;
            ' with more tables it is prefixed by the table name.
            If completionContext.ReferencedTables.Count = 1 Then
                Return fieldName
            End If

            Return tableName & "." & fieldName
        End If

        ' No matching table, or several, falls back to qualifying from the tree path.
        Return GetAdvancedQueryQualifiedFieldText(schemaName, tableName, fieldName, selectedNode)
    End Function

    ''' <summary>
    ''' Schema and table are normalized through SqlCompletionContextAnalyzer.NormalizeIdentifier and
    ''' compared with the referenced tables' normalized names, ignoring case, so both parts must
    ''' agree.
    ''' </summary>
    Private Function GetAdvancedQueryMatchingReferencedTables(schemaName As String, tableName As String, completionContext As SqlCompletionContext) As List(Of SqlReferencedTable)
        If completionContext Is Nothing OrElse completionContext.ReferencedTables Is Nothing Then
            Return New List(Of SqlReferencedTable)()
        End If

        Dim normalizedSchema = SqlCompletionContextAnalyzer.NormalizeIdentifier(schemaName)
        Dim normalizedTable = SqlCompletionContextAnalyzer.NormalizeIdentifier(tableName)
        Return completionContext.ReferencedTables.Where(
            Function(referencedTable)
                Return String.Equals(referencedTable.NormalizedSchemaName, normalizedSchema, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(referencedTable.NormalizedTableName, normalizedTable, StringComparison.OrdinalIgnoreCase)
            End Function).ToList()
    End Function

    ''' <summary>
    ''' Uses the longest form that is needed: schema.table.field when the schema qualifier rule
    ''' holds, then table.field, then the bare field name.
    ''' </summary>
    Private Function GetAdvancedQueryQualifiedFieldText(schemaName As String, tableName As String, fieldName As String, selectedNode As TreeListNode) As String
        If schemaName <> "" AndAlso ShouldUseAdvancedQuerySchemaQualifier(schemaName, tableName, selectedNode) Then
            Return schemaName & "." & tableName & "." & fieldName
        End If

        If tableName <> "" Then
            Return tableName & "." & fieldName
        End If

        Return fieldName
    End Function

    ''' <summary>
    ''' The schema is shown either when the node's connection always prefixes schemas, or when its
    ''' table name appears more than once under that connection, for example dbo.Orders and
    ''' sales.Orders.
    ''' </summary>
    Private Function ShouldUseAdvancedQuerySchemaQualifier(schemaName As String, tableName As String, selectedNode As TreeListNode) As Boolean
        If schemaName = "" Then
            Return False
        End If

        Dim topNode = selectedNode
        Do While topNode IsNot Nothing AndAlso topNode.ParentNode IsNot Nothing
            topNode = topNode.ParentNode
        Loop

        ' With no node, the selected connection's name stands in for the root's display text.
        Dim connectionName = If(topNode Is Nothing, GlobalVars.AppConnections.SelectedConnection, topNode.GetDisplayText(0))
        If GlobalVars.AppConnections.PrefixSchema(connectionName) Then
            Return True
        End If

        Return AdvancedQuerySelectedConnectionHasDuplicateTableName(SqlCompletionContextAnalyzer.NormalizeIdentifier(tableName), selectedNode)
    End Function

    Private Function AdvancedQuerySelectedConnectionHasDuplicateTableName(tableName As String, selectedNode As TreeListNode) As Boolean
        Dim connectionNode = selectedNode
        Do While connectionNode IsNot Nothing AndAlso connectionNode.ParentNode IsNot Nothing
            connectionNode = connectionNode.ParentNode
        Loop

        If connectionNode Is Nothing Then
            Return False
        End If

        ' The count includes the selected table itself, so a unique table gives 1 and only a
        ' second table with the same name makes this True.
        Return CountAdvancedQueryTableNameMatches(connectionNode, tableName) > 1
    End Function

    ''' <summary>
    ''' Walks the whole subtree depth-first and runs the table-level test on every node, so the cost
    ''' grows with the size of the connection's tree on each qualifier decision.
    ''' </summary>
    Private Function CountAdvancedQueryTableNameMatches(node As TreeListNode, tableName As String) As Integer
        Dim count = 0
        If IsAdvancedQueryAutocompleteTableNode(node) AndAlso String.Equals(SqlCompletionContextAnalyzer.NormalizeIdentifier(node.GetDisplayText(0)), tableName, StringComparison.OrdinalIgnoreCase) Then
            count += 1
        End If

        For Each childNode As TreeListNode In node.Nodes
            count += CountAdvancedQueryTableNameMatches(childNode, tableName)
        Next

        Return count
    End Function

    ''' <summary>
    ''' An empty or missing insertText does nothing. Otherwise the captured token is replaced if its
    ''' range is still valid, and only then does the text go in at the caret without removing
    ''' anything.
    ''' </summary>
    Private Sub InsertAdvancedQueryAutocompleteText(insertText As String, completionContext As SqlCompletionContext)
        If String.IsNullOrEmpty(insertText) Then
            Return
        End If

        If TryReplaceAdvancedQueryAutocompleteToken(insertText) Then
            Return
        End If

        txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, insertText)
    End Sub

    Private Function TryReplaceAdvancedQueryAutocompleteToken(insertText As String) As Boolean
        If advancedQueryAutocompleteReplacementStart < 0 OrElse advancedQueryAutocompleteReplacementLength <= 0 Then
            Return False
        End If

        Try
            Dim replaceRange As DevExpress.XtraRichEdit.API.Native.DocumentRange = Nothing
            ' If the captured range is stale, it is recaptured once from a fresh live context
            ' before giving up.
            If Not TryGetAdvancedQueryAutocompleteReplacementRange(replaceRange) Then
                CaptureAdvancedQueryAutocompleteReplacementRange(GetAdvancedQueryCompletionContext(False))
                If Not TryGetAdvancedQueryAutocompleteReplacementRange(replaceRange) Then
                    Return False
                End If
            End If

            txtSQLAdvancedDetails.Document.Replace(replaceRange, insertText)
            ' The caret lands just after the new text. Example: start 6 and "Customers" (9 chars)
            ' put the caret at 15.
            SetAdvancedQueryCaretPosition(advancedQueryAutocompleteReplacementStart + insertText.Length)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The output is cleared first, so a False result never leaves an old range in replaceRange.
    ''' </summary>
    Private Function TryGetAdvancedQueryAutocompleteReplacementRange(ByRef replaceRange As DevExpress.XtraRichEdit.API.Native.DocumentRange) As Boolean
        replaceRange = Nothing

        If advancedQueryAutocompleteReplacementStart < 0 OrElse advancedQueryAutocompleteReplacementLength <= 0 Then
            Return False
        End If

        Try
            replaceRange = txtSQLAdvancedDetails.Document.CreateRange(advancedQueryAutocompleteReplacementStart, advancedQueryAutocompleteReplacementLength)
            ' When no captured text was recorded, the range is accepted without a content check.
            If Not String.IsNullOrEmpty(advancedQueryAutocompleteReplacementText) AndAlso Not String.Equals(txtSQLAdvancedDetails.Document.GetText(replaceRange), advancedQueryAutocompleteReplacementText, StringComparison.Ordinal) Then
                replaceRange = Nothing
                Return False
            End If

            Return True
        Catch
            replaceRange = Nothing
            Return False
        End Try
    End Function

    Private Sub SetAdvancedQueryCaretPosition(position As Integer)
        ' Clamps to the range from 0 to the document length; if creating the position still fails,
        ' the caret goes to the document end.
        Dim safePosition = Math.Max(0, Math.Min(position, txtSQLAdvancedDetails.Document.Range.Length))
        Try
            txtSQLAdvancedDetails.Document.CaretPosition = txtSQLAdvancedDetails.Document.CreatePosition(safePosition)
        Catch
            txtSQLAdvancedDetails.Document.CaretPosition = txtSQLAdvancedDetails.Document.Range.End
        End Try
    End Sub

    ''' <summary>
    ''' Loads columns on demand when an autocomplete table node is expanded. This happens only when
    ''' both that node and its tvFiles counterpart have no children, so columns that are already
    ''' loaded are never fetched again.
    ''' </summary>
    Private Sub LoadAdvancedQueryAutocompleteTableFields(autocompleteNode As TreeListNode)
        If autocompleteNode Is Nothing OrElse autocompleteNode.Nodes.Count > 0 Then
            Return
        End If

        Dim tvFileNode = FindMatchingTvFilesNode(autocompleteNode)
        If tvFileNode Is Nothing OrElse tvFileNode.Nodes.Count > 0 Then
            Return
        End If

        ' The expansion state is snapshotted by path before loading, so it can be put back after
        ' the filter pass below.
        Dim expandedNodes = CaptureAdvancedQueryAutocompleteExpandedState()
        Dim loadedNodePath = GetAdvancedQueryAutocompleteNodePathKey(autocompleteNode)
        Dim nodeDepth = NodeLevel(tvFileNode, 0)

        ' These branches follow the same depth and schema-prefix rules as the table-level test,
        ' choosing the connection and the population call that fit the node's layout.
        If GlobalVars.VDMSettings.MultipleDatabase Then
            If nodeDepth = 1 AndAlso Not GlobalVars.AppConnections.PrefixSchema(ConnectionNode(tvFileNode, 1).GetDisplayText("Tables")) Then
                ' Tables under the "Database Files" root are filled through their file-table
                ' definition, over a connection of that name that is created, reopened and
                ' selected first when SQLDatabase is set.
                If tvFileNode.ParentNode.GetValue(0).ToString() = "Database Files" Then
                    Dim oFileTable As FileTable = GetFileTable(CType(tvFileNode.GetValue(0), String))
                    If GlobalVars.VDMSettings.SQLDatabase <> "" Then
                        If Not GlobalVars.AppConnections.Exists("Database Files") Then
                            GlobalVars.AppConnections.SetMDSDBFileConnection()
                        End If
                        If GlobalVars.AppConnections.Closed("Database Files") Then
                            GlobalVars.AppConnections.ReOpenConnection("Database Files")
                        End If
                        GlobalVars.AppConnections.SetConnection("Database Files")
                    End If
                    PopulateTables.PopulateDBFileTableColumns(GlobalVars.AppConnections.ReturnConnection("Database Files"), tvFileNode, "", CType(tvFileNode.GetValue(0), String), oFileTable)
                Else
                    Dim oConnectionName As String = ConnectionNode(tvFileNode, 1).GetDisplayText("Tables")
                    If GlobalVars.AppConnections.Closed(oConnectionName) Then
                        GlobalVars.AppConnections.ReOpenConnection(oConnectionName)
                    End If
                    GlobalVars.AppConnections.SetConnection(oConnectionName)
                    ResetTVFilesImages()
                    PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), tvFileNode, "", CType(tvFileNode.GetValue(0), String))
                End If
            ElseIf nodeDepth = 2 AndAlso GlobalVars.AppConnections.PrefixSchema(ConnectionNode(tvFileNode, 2).GetDisplayText("Tables")) Then
                ' For a schema-prefixed connection the node sits at level 2, and its parent's
                ' value is passed as the schema.
                Dim oConnectionName As String = ConnectionNode(tvFileNode, 2).GetDisplayText("Tables")
                If GlobalVars.AppConnections.Closed(oConnectionName) Then
                    GlobalVars.AppConnections.ReOpenConnection(oConnectionName)
                End If
                GlobalVars.AppConnections.SetConnection(oConnectionName)
                ResetTVFilesImages()
                ' Tables under an "@CommandTables" parent are filled by a separate population call
                ' that also receives the tvFiles tree.
                If tvFileNode.ParentNode.GetValue(0).ToString() = "@CommandTables" Then
                    PopulateTables.PopulateCommandTableColumns(tvFiles, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), tvFileNode, CType(tvFileNode.ParentNode.GetValue(0), String), CType(tvFileNode.GetValue(0), String))
                Else
                    PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), tvFileNode, CType(tvFileNode.ParentNode.GetValue(0), String), CType(tvFileNode.GetValue(0), String))
                End If
            End If
        ElseIf GlobalVars.AppConnections.PrefixSchema() Then
            ' With one database and schema prefixing, only level-1 nodes are filled; other levels
            ' are left unloaded.
            If nodeDepth = 1 Then
                If GlobalVars.AppConnections.Closed(GlobalVars.AppConnections.SelectedConnection) Then
                    GlobalVars.AppConnections.ReOpenConnection(GlobalVars.AppConnections.SelectedConnection)
                End If
                ResetTVFilesImages()
                GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
                PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), tvFileNode, CType(tvFileNode.ParentNode.GetValue(0), String), CType(tvFileNode.GetValue(0), String))
            End If
        ElseIf nodeDepth = 0 OrElse nodeDepth = 2 Then
            ' With one database and no schema prefixing, no schema is passed to the population
            ' call.
            If GlobalVars.AppConnections.Closed(GlobalVars.AppConnections.SelectedConnection) Then
                GlobalVars.AppConnections.ReOpenConnection(GlobalVars.AppConnections.SelectedConnection)
            End If
            ResetTVFilesImages()
            GlobalVars.AppConnections.SetConnection(GlobalVars.AppConnections.SelectedConnection)
            PopulateTables.PopulateTableColumns(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), tvFileNode, "", CType(tvFileNode.GetValue(0), String))
        End If

        ' After re-filtering, the saved expansion is applied to every node except the one just
        ' loaded. That node is then expanded explicitly, so its pre-load collapsed state is not
        ' restored.
        ApplyAdvancedQueryAutocompleteFilter(True)
        RestoreAdvancedQueryAutocompleteExpandedState(expandedNodes, loadedNodePath)
        autocompleteNode.Expanded = True
    End Sub

    Private Function CaptureAdvancedQueryAutocompleteExpandedState() As Dictionary(Of String, Boolean)
        Dim expandedNodes As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        CaptureAdvancedQueryAutocompleteExpandedState(tvAdvQueryFields.Nodes, expandedNodes)
        Return expandedNodes
    End Function

    Private Sub CaptureAdvancedQueryAutocompleteExpandedState(nodes As TreeListNodes, expandedNodes As Dictionary(Of String, Boolean))
        For Each node As TreeListNode In nodes
            ' Keys ignore case, and sibling nodes with the same path overwrite each other, so the
            ' last one visited wins.
            expandedNodes(GetAdvancedQueryAutocompleteNodePathKey(node)) = node.Expanded
            CaptureAdvancedQueryAutocompleteExpandedState(node.Nodes, expandedNodes)
        Next
    End Sub

    Private Sub RestoreAdvancedQueryAutocompleteExpandedState(expandedNodes As Dictionary(Of String, Boolean), loadedNodePath As String)
        If expandedNodes Is Nothing Then
            Return
        End If

        RestoreAdvancedQueryAutocompleteExpandedState(tvAdvQueryFields.Nodes, expandedNodes, loadedNodePath)
    End Sub

    Private Sub RestoreAdvancedQueryAutocompleteExpandedState(nodes As TreeListNodes, expandedNodes As Dictionary(Of String, Boolean), loadedNodePath As String)
        For Each node As TreeListNode In nodes
            Dim nodePath = GetAdvancedQueryAutocompleteNodePathKey(node)
            ' Nodes that are missing from the snapshot, and the loaded node's own path, keep their
            ' current expansion.
            If Not String.Equals(nodePath, loadedNodePath, StringComparison.OrdinalIgnoreCase) AndAlso expandedNodes.ContainsKey(nodePath) Then
                node.Expanded = expandedNodes(nodePath)
            End If
            RestoreAdvancedQueryAutocompleteExpandedState(node.Nodes, expandedNodes, loadedNodePath)
        Next
    End Sub

    ''' <summary>
    ''' Unlike the insert path, this key includes the root, so identical table names under different
    ''' connections get different keys.
    ''' </summary>
    Private Function GetAdvancedQueryAutocompleteNodePathKey(node As TreeListNode) As String
        If node Is Nothing Then
            Return ""
        End If

        Dim parts As New Stack(Of String)()
        Dim currentNode = node
        Do While currentNode IsNot Nothing
            parts.Push(currentNode.GetDisplayText(0))
            currentNode = currentNode.ParentNode
        Loop

        ' ChrW(30) is used as the separator rather than ".", so display texts that contain dots do
        ' not merge into one key. Example: "Conn", "dbo", "Orders" are joined with that control
        ' character.
        Return String.Join(ChrW(30), parts)
    End Function

    ''' <summary>
    ''' Rebuilds the autocomplete node's path starting at the root, then follows it in tvFiles; the
    ''' whole lookup fails as soon as one part has no match.
    ''' </summary>
    Private Function FindMatchingTvFilesNode(autocompleteNode As TreeListNode) As TreeListNode
        Dim parts As New Stack(Of String)()
        Dim currentNode = autocompleteNode
        Do While currentNode IsNot Nothing
            parts.Push(currentNode.GetDisplayText(0))
            currentNode = currentNode.ParentNode
        Loop

        Dim matchedNode As TreeListNode = Nothing
        For Each part In parts
            If matchedNode Is Nothing Then
                ' The root is located through the "Tables" field of tvFiles; deeper parts take the
                ' first child whose display text matches, ignoring case.
                matchedNode = tvFiles.FindNodeByFieldValue("Tables", part)
            Else
                matchedNode = FindChildNodeByDisplayText(matchedNode, part)
            End If
            If matchedNode Is Nothing Then
                Return Nothing
            End If
        Next

        Return matchedNode
    End Function

    Private Function FindChildNodeByDisplayText(parentNode As TreeListNode, displayText As String) As TreeListNode
        For Each childNode As TreeListNode In parentNode.Nodes
            If String.Equals(childNode.GetDisplayText(0), displayText, StringComparison.OrdinalIgnoreCase) Then
                Return childNode
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The autocomplete controller sees the key first. Then any keystroke turns off grid layout
    ''' restoration and switches on the advanced query checkbox. Exceptions are swallowed so typing
    ''' is never interrupted.
    ''' </summary>
    Private Sub TxtSQLAdvancedDetails_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSQLAdvancedDetails.KeyDown
        Try
            Dim handledByAutocomplete = False
            If advancedQueryAutocompleteController IsNot Nothing Then
                handledByAutocomplete = advancedQueryAutocompleteController.HandleEditorKeyDown(e)
            End If
            GlobalVars.RestoreGridLayout = False
            GlobalVars.RestoreSummaryGridLayout = False
            If chkUseAdvancedQuery.Checked = False Then chkUseAdvancedQuery.Checked = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub TxtSQLAdvancedDetails_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSQLAdvancedDetails.KeyUp
        Try
            ' Runs on key release, so the caret position it reports already includes the key's
            ' effect.
            UpdateAdvancedQueryCursorStatus()
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Under Option Compare Text these cases ignore case, so "select" and "From" also return True.
    ''' </summary>
    Private Function IsKeyValue(ByVal Value As String) As Boolean
        Select Case Value
            Case "SELECT"
                Return True
            Case "FROM"
                Return True
            Case "WHERE"
                Return True
            Case "AND"
                Return True
            Case "."
                Return True
            ' The comma and equals cases match only with their exact surrounding spaces, so "," or
            ' "=" alone return False.
            Case ", "
                Return True
            Case " = "
                Return True
            Case Else
                Return False
        End Select
    End Function
End Class
