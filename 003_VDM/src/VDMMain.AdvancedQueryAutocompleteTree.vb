' Drives the advanced-query autocomplete tree (tvAdvQueryFields) beside the SQL rich-edit editor.
' It decides which connection, schema, table, field and parameter nodes are visible, moves the
' focus among them, and inserts the chosen suggestion at the caret. CustomRowFilter combines three
' checks: the selected connection, the typed filter text and the parsed SQL completion context,
' all read from the shared fields below. The autocomplete controller calls back through
' IAdvancedQueryAutocompleteHost, so its keyboard actions reach the tree without touching it
' directly. Separately, the editor's AutoCorrect hook expands %...% tokens into dates, the time or
' number words. Option Compare Text makes every "=" and "<>" on strings here case-insensitive.
Option Compare Text

Imports System.IO
Imports VDM.VDMUtils
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList
Imports DevExpress.Data

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Read by TvAdvQueryFields_CustomRowFilter, so it must be assigned before FilterNodes runs;
    ''' ApplyAdvancedQueryAutocompleteFilter keeps that order.
    ''' </summary>
    Private restrictAdvancedQueryAutocompleteToSelectedConnection As Boolean
    ''' <summary>
    ''' AdvancedQueryAutocompleteTextMatchesFilter calls Replace on this, so it must hold a string
    ''' whenever that method runs. In the row filter, VB's "=" treats Nothing as equal to "", so an
    ''' unset value counts as no filter there.
    ''' </summary>
    Private advancedQueryAutocompleteFilterText As String
    ''' <summary>
    ''' Parsed state of the SQL around the caret (clause, dot qualifier, referenced tables). It
    ''' steers the context filtering, and its Clause also shapes the inserted text; Nothing disables
    ''' context filtering.
    ''' </summary>
    Private advancedQueryAutocompleteContext As SqlCompletionContext
    Private advancedQueryAutocompleteController As AdvancedQueryAutocompleteController

    ''' <summary>
    ''' Lazily loads a table's fields when the caret follows a qualifier such as "o.". Without this,
    ''' the qualified-field filter would find no field nodes to keep visible. Tables that already
    ''' have children are not reloaded.
    ''' </summary>
    Private Sub EnsureAdvancedQueryAutocompleteQualifiedTableLoaded(completionContext As SqlCompletionContext)
        If completionContext Is Nothing OrElse Not completionContext.IsAfterDot OrElse completionContext.QualifierParts.Count = 0 Then
            Exit Sub
        End If

        Dim qualifiedNode = FindAdvancedQueryAutocompleteQualifiedTableNode(completionContext)

        If qualifiedNode IsNot Nothing AndAlso qualifiedNode.Nodes.Count = 0 Then
            LoadAdvancedQueryAutocompleteTableFields(qualifiedNode)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the dot qualifier to a table node. One part is treated as an alias looked up in
    ''' ReferencedTables; if no table has that name, the part itself is taken as a table name with
    ''' any schema. With two or more parts, only the last two count. For example, "db.dbo.Orders"
    ''' gives schema "dbo" and table "Orders".
    ''' </summary>
    Private Function FindAdvancedQueryAutocompleteQualifiedTableNode(completionContext As SqlCompletionContext) As DevExpress.XtraTreeList.Nodes.TreeListNode
        Dim qualifierParts = completionContext.QualifierParts.Select(Function(part) SqlCompletionContextAnalyzer.NormalizeIdentifier(part)).ToList()

        If qualifierParts.Count = 0 Then
            Return Nothing
        End If

        Dim schemaName As String = ""
        Dim tableName As String = ""

        If qualifierParts.Count = 1 Then
            Dim [alias] = qualifierParts(0)
            ' This "=" is case-insensitive because of Option Compare Text, matching the
            ' OrdinalIgnoreCase comparisons used elsewhere.
            Dim referencedTable = completionContext.ReferencedTables.FirstOrDefault(Function(table) table.EffectiveName = [alias])

            If referencedTable IsNot Nothing Then
                schemaName = referencedTable.SchemaName
                tableName = referencedTable.TableName
            Else
                tableName = [alias]
            End If
        Else
            schemaName = qualifierParts(qualifierParts.Count - 2)
            tableName = qualifierParts(qualifierParts.Count - 1)
        End If

        ' Happens when a referenced table carries a blank TableName; there is nothing to search
        ' for.
        If tableName = "" Then
            Return Nothing
        End If

        Return FindAdvancedQueryAutocompleteTableNode(tvAdvQueryFields.Nodes, schemaName, tableName)
    End Function

    ''' <summary>
    ''' Depth-first, pre-order search that returns the first match. Only table nodes under the
    ''' selected connection qualify. An empty schemaName matches a table in any schema. The search
    ''' still descends into non-matching nodes, so tables nested below other tables are reached too.
    ''' </summary>
    Private Function FindAdvancedQueryAutocompleteTableNode(nodes As DevExpress.XtraTreeList.Nodes.TreeListNodes, schemaName As String, tableName As String) As DevExpress.XtraTreeList.Nodes.TreeListNode
        For Each node As DevExpress.XtraTreeList.Nodes.TreeListNode In nodes
            If IsAdvancedQueryAutocompleteTableNode(node) AndAlso IsAdvancedQueryAutocompleteSelectedConnectionNode(node) Then
                ' The last path part is the table and the one before it is the schema. For
                ' example, the path [Conn, dbo, Orders] gives table "Orders" and schema "dbo"; a
                ' two-part path leaves the schema empty.
                Dim qualifierParts = GetAdvancedQueryAutocompletePathParts(node)
                Dim nodeTableName = If(qualifierParts.Count > 0, SqlCompletionContextAnalyzer.NormalizeIdentifier(qualifierParts(qualifierParts.Count - 1)), "")
                Dim nodeSchemaName = If(qualifierParts.Count >= 2, SqlCompletionContextAnalyzer.NormalizeIdentifier(qualifierParts(qualifierParts.Count - 2)), "")

                If String.Equals(nodeTableName, tableName, StringComparison.OrdinalIgnoreCase) AndAlso
                        (schemaName = "" OrElse String.Equals(nodeSchemaName, schemaName, StringComparison.OrdinalIgnoreCase)) Then
                    Return node
                End If
            End If

            Dim matchingDescendant = FindAdvancedQueryAutocompleteTableNode(node.Nodes, schemaName, tableName)

            If matchingDescendant IsNot Nothing Then
                Return matchingDescendant
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' With no connection selected, every node counts as belonging to it. Otherwise the method
    ''' climbs to the root node and compares the root's first-column text with the trimmed
    ''' connection name, ignoring case.
    ''' </summary>
    Private Function IsAdvancedQueryAutocompleteSelectedConnectionNode(node As DevExpress.XtraTreeList.Nodes.TreeListNode) As Boolean
        Dim selectedConnection = If(GlobalVars.AppConnections.SelectedConnection, "").Trim()

        If selectedConnection = "" Then
            Return True
        End If

        Dim rootNode = node

        While Not rootNode Is Nothing AndAlso Not rootNode.ParentNode Is Nothing
            rootNode = rootNode.ParentNode
        End While

        Return Not rootNode Is Nothing AndAlso String.Equals(rootNode.GetDisplayText(0), selectedConnection, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Storing the flag before FilterNodes matters: FilterNodes raises CustomRowFilter for each
    ''' node, and that handler reads the flag.
    ''' </summary>
    Private Sub ApplyAdvancedQueryAutocompleteFilter(restrictToSelectedConnection As Boolean)
        restrictAdvancedQueryAutocompleteToSelectedConnection = restrictToSelectedConnection
        tvAdvQueryFields.FilterNodes()
    End Sub

    ''' <summary>
    ''' When the flag is off or no connection is selected, e.Handled stays False and the tree's
    ''' default filtering applies. Otherwise a node is shown only if three things hold: it is under
    ''' the selected connection or in the parameter branch, it passes the text filter, and it passes
    ''' the context filter.
    ''' </summary>
    Private Sub TvAdvQueryFields_CustomRowFilter(sender As Object, e As CustomRowFilterEventArgs) Handles tvAdvQueryFields.CustomRowFilter
        If Me.restrictAdvancedQueryAutocompleteToSelectedConnection Then
            Dim selectedConnection = If(GlobalVars.AppConnections.SelectedConnection, "").Trim()

            If selectedConnection <> "" Then
                Dim connectionNode = e.Node

                While Not connectionNode Is Nothing AndAlso Not connectionNode.ParentNode Is Nothing
                    connectionNode = connectionNode.ParentNode
                End While

                Dim isSelectedConnection = Not connectionNode Is Nothing AndAlso String.Equals(connectionNode.GetDisplayText(0), selectedConnection, StringComparison.OrdinalIgnoreCase)
                ' Parameter nodes are exempt from the connection check, so they stay available
                ' whichever connection is selected.
                Dim isParameterNode = IsAdvancedQueryAutocompleteParameterBranch(e.Node)
                Dim matchesText = advancedQueryAutocompleteFilterText = "" OrElse AdvancedQueryAutocompleteNodeMatchesFilter(e.Node)
                Dim matchesContext = AdvancedQueryAutocompleteNodeMatchesContext(e.Node)
                e.Visible = (isSelectedConnection OrElse isParameterNode) AndAlso matchesText AndAlso matchesContext
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The order of checks sets precedence. ForceAll or no context shows everything. A parameter
    ''' context shows only parameters. Parameters are hidden after a dot and in a FROM source. After
    ''' a dot, only fields of the qualified table and their ancestors show. In a FROM source, only
    ''' tables and the nodes that lead to them show.
    ''' </summary>
    Private Function AdvancedQueryAutocompleteNodeMatchesContext(node As DevExpress.XtraTreeList.Nodes.TreeListNode) As Boolean
        If node Is Nothing OrElse advancedQueryAutocompleteContext Is Nothing OrElse advancedQueryAutocompleteContext.ForceAll Then
            Return True
        End If

        If advancedQueryAutocompleteContext.IsParameterContext Then
            Return IsAdvancedQueryAutocompleteParameterBranch(node)
        End If

        If IsAdvancedQueryAutocompleteParameterBranch(node) Then
            Return Not advancedQueryAutocompleteContext.IsAfterDot AndAlso
                advancedQueryAutocompleteContext.Clause <> SqlCompletionClause.FromSource
        End If

        If advancedQueryAutocompleteContext.IsAfterDot AndAlso advancedQueryAutocompleteContext.QualifierParts.Count > 0 Then
            Return AdvancedQueryAutocompleteNodeMatchesQualifiedFieldContext(node, advancedQueryAutocompleteContext)
        End If

        If advancedQueryAutocompleteContext.Clause = SqlCompletionClause.FromSource Then
            Return IsAdvancedQueryAutocompleteTableNode(node) OrElse HasAdvancedQueryAutocompleteTableDescendant(node)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Field nodes are judged on their own path. Other nodes (connection, schema, table) stay
    ''' visible only while some descendant field matches, so the route down to matching fields
    ''' remains expandable.
    ''' </summary>
    Private Function AdvancedQueryAutocompleteNodeMatchesQualifiedFieldContext(node As DevExpress.XtraTreeList.Nodes.TreeListNode, completionContext As SqlCompletionContext) As Boolean
        If IsAdvancedQueryAutocompleteFieldNode(node) Then
            Return AdvancedQueryAutocompleteFieldBelongsToQualifier(node, completionContext)
        End If

        Return HasAdvancedQueryAutocompleteQualifiedFieldDescendant(node, completionContext)
    End Function

    ''' <summary>
    ''' A field's path ends in schema, table, field, so the table is the second-to-last part and the
    ''' schema the third-to-last. For example, with "FROM Orders o" and the qualifier "o", the alias
    ''' resolves to table Orders, so fields under Orders match. If no alias matches, the qualifier
    ''' itself is compared to the table name.
    ''' </summary>
    Private Function AdvancedQueryAutocompleteFieldBelongsToQualifier(node As DevExpress.XtraTreeList.Nodes.TreeListNode, completionContext As SqlCompletionContext) As Boolean
        Dim fieldParts = GetAdvancedQueryAutocompletePathParts(node)

        If fieldParts.Count < 2 Then
            Return False
        End If

        Dim fieldTableName = SqlCompletionContextAnalyzer.NormalizeIdentifier(fieldParts(fieldParts.Count - 2))
        Dim fieldSchemaName = If(fieldParts.Count >= 3, SqlCompletionContextAnalyzer.NormalizeIdentifier(fieldParts(fieldParts.Count - 3)), "")
        Dim qualifierParts = completionContext.QualifierParts.Select(Function(part) SqlCompletionContextAnalyzer.NormalizeIdentifier(part)).ToList()

        If qualifierParts.Count = 0 Then
            Return False
        End If

        If qualifierParts.Count = 1 Then
            Dim [alias] = qualifierParts(0)

            For Each referencedTable In completionContext.ReferencedTables

                If String.Equals(referencedTable.EffectiveName, [alias], StringComparison.OrdinalIgnoreCase) AndAlso
                        String.Equals(referencedTable.TableName, fieldTableName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return String.Equals(fieldTableName, [alias], StringComparison.OrdinalIgnoreCase)
        End If

        ' Multi-part qualifiers need both table and schema to match. A field whose path has only
        ' two parts has an empty schema, so it cannot match a schema-qualified qualifier.
        Return String.Equals(fieldTableName, qualifierParts(qualifierParts.Count - 1), StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(fieldSchemaName, qualifierParts(qualifierParts.Count - 2), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Tests whether a field's table appears among the tables the query references. A blank schema
    ''' on either side acts as a wildcard, so "Orders" matches "dbo.Orders".
    ''' </summary>
    Private Function AdvancedQueryAutocompleteFieldBelongsToReferencedTable(node As DevExpress.XtraTreeList.Nodes.TreeListNode, completionContext As SqlCompletionContext) As Boolean
        Dim fieldParts = GetAdvancedQueryAutocompletePathParts(node)

        If fieldParts.Count < 2 Then
            Return False
        End If

        Dim fieldTableName = SqlCompletionContextAnalyzer.NormalizeIdentifier(fieldParts(fieldParts.Count - 2))
        Dim fieldSchemaName = If(fieldParts.Count >= 3, SqlCompletionContextAnalyzer.NormalizeIdentifier(fieldParts(fieldParts.Count - 3)), "")

        For Each referencedTable In completionContext.ReferencedTables

            If String.Equals(referencedTable.TableName, fieldTableName, StringComparison.OrdinalIgnoreCase) AndAlso
                    (referencedTable.SchemaName = "" OrElse fieldSchemaName = "" OrElse String.Equals(referencedTable.SchemaName, fieldSchemaName, StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True if any node at any depth below is a table; used so that connection and schema nodes
    ''' leading to tables stay visible in a FROM source.
    ''' </summary>
    Private Function HasAdvancedQueryAutocompleteTableDescendant(node As DevExpress.XtraTreeList.Nodes.TreeListNode) As Boolean
        For Each childNode As DevExpress.XtraTreeList.Nodes.TreeListNode In node.Nodes

            If IsAdvancedQueryAutocompleteTableNode(childNode) OrElse HasAdvancedQueryAutocompleteTableDescendant(childNode) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Mutually recursive with AdvancedQueryAutocompleteNodeMatchesQualifiedFieldContext, so the
    ''' search covers the whole subtree and stops at the first matching field.
    ''' </summary>
    Private Function HasAdvancedQueryAutocompleteQualifiedFieldDescendant(node As DevExpress.XtraTreeList.Nodes.TreeListNode, completionContext As SqlCompletionContext) As Boolean
        For Each childNode As DevExpress.XtraTreeList.Nodes.TreeListNode In node.Nodes

            If AdvancedQueryAutocompleteNodeMatchesQualifiedFieldContext(childNode, completionContext) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Checks each child field against the referenced tables and recurses into every child, whether
    ''' it is a field or not.
    ''' </summary>
    Private Function HasAdvancedQueryAutocompleteReferencedFieldDescendant(node As DevExpress.XtraTreeList.Nodes.TreeListNode, completionContext As SqlCompletionContext) As Boolean
        For Each childNode As DevExpress.XtraTreeList.Nodes.TreeListNode In node.Nodes

            If IsAdvancedQueryAutocompleteFieldNode(childNode) AndAlso AdvancedQueryAutocompleteFieldBelongsToReferencedTable(childNode, completionContext) Then
                Return True
            End If

            If HasAdvancedQueryAutocompleteReferencedFieldDescendant(childNode, completionContext) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' A node passes if its own text or any non-root ancestor's text matches, or if any descendant
    ''' passes. For example, a table matching "ord" keeps all its fields visible, and the schema and
    ''' connection above a matching field stay visible too.
    ''' </summary>
    Private Function AdvancedQueryAutocompleteNodeMatchesFilter(node As TreeListNode) As Boolean
        If node Is Nothing Then
            Return False
        End If

        If AdvancedQueryAutocompleteNodeOrAncestorMatchesFilter(node) Then
            Return True
        End If

        For Each childNode As TreeListNode In node.Nodes

            If AdvancedQueryAutocompleteNodeMatchesFilter(childNode) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Function AdvancedQueryAutocompleteNodeOrAncestorMatchesFilter(node As TreeListNode) As Boolean
        Dim currentNode = node

        While Not currentNode Is Nothing
            ' The root (connection) node is skipped, so typing text that matches the connection
            ' name does not reveal its whole subtree.
            If currentNode.ParentNode IsNot Nothing AndAlso AdvancedQueryAutocompleteTextMatchesFilter(currentNode.GetDisplayText(0)) Then
                Return True
            End If

            currentNode = currentNode.ParentNode
        End While

        Return False
    End Function

    ''' <summary>
    ''' "?" is removed from both sides. Brackets and double quotes are removed from the node text,
    ''' so "[Order Details]" matches "Order". If the filter becomes empty after stripping (for
    ''' example, just "?"), everything matches. The AdvQueryFilterType setting picks prefix
    ''' matching; any other value means substring matching.
    ''' </summary>
    Private Function AdvancedQueryAutocompleteTextMatchesFilter(value As String) As Boolean
        Dim filterText = advancedQueryAutocompleteFilterText.Replace("?", "")

        If filterText = "" Then
            Return True
        End If

        Dim nodeText = If(value, "")
        nodeText = nodeText.Replace("[", "").Replace("]", "").Replace(Chr(34), "").Replace("?", "")

        If String.Equals(GlobalVars.VDMSettings.AdvQueryFilterType, "StartsWith", StringComparison.OrdinalIgnoreCase) Then
            Return nodeText.StartsWith(filterText, StringComparison.OrdinalIgnoreCase)
        End If

        Return nodeText.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Prefers the first visible non-root node whose own text matches the filter, and falls back to
    ''' the first visible non-root node. The chosen node is focused and scrolled to the top of the
    ''' tree.
    ''' </summary>
    Private Sub FocusFirstVisibleAdvancedQueryAutocompleteNode()
        Dim firstNode = FindFirstDirectMatchAdvancedQueryAutocompleteNode(tvAdvQueryFields.Nodes)

        If firstNode Is Nothing Then
            firstNode = FindFirstVisibleAdvancedQueryAutocompleteNode(tvAdvQueryFields.Nodes)
        End If

        If Not firstNode Is Nothing Then
            tvAdvQueryFields.FocusedNode = firstNode
            tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(firstNode)
        End If
    End Sub

    ''' <summary>
    ''' Pre-order search. Hidden nodes are not returned, but their children are still searched.
    ''' </summary>
    Private Function FindFirstDirectMatchAdvancedQueryAutocompleteNode(nodes As DevExpress.XtraTreeList.Nodes.TreeListNodes) As DevExpress.XtraTreeList.Nodes.TreeListNode
        For Each node As DevExpress.XtraTreeList.Nodes.TreeListNode In nodes

            If node.Visible AndAlso node.ParentNode IsNot Nothing AndAlso AdvancedQueryAutocompleteTextMatchesFilter(node.GetDisplayText(0)) Then
                Return node
            End If

            Dim childNode = FindFirstDirectMatchAdvancedQueryAutocompleteNode(node.Nodes)

            If childNode IsNot Nothing Then
                Return childNode
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Root (connection) nodes are never returned, so the focus lands on something insertable or
    ''' expandable.
    ''' </summary>
    Private Function FindFirstVisibleAdvancedQueryAutocompleteNode(nodes As DevExpress.XtraTreeList.Nodes.TreeListNodes) As DevExpress.XtraTreeList.Nodes.TreeListNode
        For Each node As DevExpress.XtraTreeList.Nodes.TreeListNode In nodes

            If node.Visible AndAlso node.ParentNode IsNot Nothing Then
                Return node
            End If

            Dim childNode = FindFirstVisibleAdvancedQueryAutocompleteNode(node.Nodes)

            If childNode IsNot Nothing Then
                Return childNode
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The controller's commit action, routed to the focused (or first selected) node.
    ''' </summary>
    Private Function CommitFocusedAdvancedQuerySuggestion() As Boolean Implements IAdvancedQueryAutocompleteHost.CommitFocusedSuggestion
        Return InsertAdvancedQueryAutocompleteSelection()
    End Function

    ''' <summary>
    ''' Commits a specific node, for example the one under a mouse click.
    ''' </summary>
    Private Function CommitAdvancedQuerySuggestionNode(node As DevExpress.XtraTreeList.Nodes.TreeListNode) As Boolean Implements IAdvancedQueryAutocompleteHost.CommitSuggestionNode
        Return InsertAdvancedQueryAutocompleteNode(node)
    End Function

    ''' <summary>
    ''' Clamps the new index to the visible range. For example, with 10 visible nodes, focus at 8
    ''' and delta +5, the new index is Min(9, 13) = 9. With no focused node it starts from 0, so
    ''' delta +1 selects index 1. Focus then returns to the editor so typing continues.
    ''' </summary>
    Private Sub MoveAdvancedQuerySuggestionSelection(delta As Integer) Implements IAdvancedQueryAutocompleteHost.MoveSuggestionSelection
        If tvAdvQueryFields Is Nothing OrElse tvAdvQueryFields.VisibleNodesCount = 0 Then
            Exit Sub
        End If

        Dim currentIndex = -1

        If Not tvAdvQueryFields.FocusedNode Is Nothing Then
            currentIndex = tvAdvQueryFields.GetVisibleIndexByNode(tvAdvQueryFields.FocusedNode)
        End If

        If currentIndex < 0 Then
            currentIndex = 0
        End If

        Dim newIndex = Math.Max(0, Math.Min(tvAdvQueryFields.VisibleNodesCount - 1, currentIndex + delta))
        Dim newNode = tvAdvQueryFields.GetNodeByVisibleIndex(newIndex)

        If Not newNode Is Nothing Then
            tvAdvQueryFields.FocusedNode = newNode
            tvAdvQueryFields.TopVisibleNodeIndex = newIndex
            FocusAdvancedQuerySqlEditor()
        End If
    End Sub

    ''' <summary>
    ''' Only nodes with children are expanded; keyboard focus always returns to the editor.
    ''' </summary>
    Private Sub ExpandFocusedAdvancedQuerySuggestion() Implements IAdvancedQueryAutocompleteHost.ExpandFocusedSuggestion
        Dim focusedNode = tvAdvQueryFields.FocusedNode

        If Not focusedNode Is Nothing AndAlso focusedNode.Nodes.Count > 0 Then
            focusedNode.Expanded = True
        End If

        FocusAdvancedQuerySqlEditor()
    End Sub

    ''' <summary>
    ''' Behaves like a tree's Left key: it collapses an expanded node; otherwise it moves the focus
    ''' to the parent and scrolls to it.
    ''' </summary>
    Private Sub CollapseFocusedAdvancedQuerySuggestion() Implements IAdvancedQueryAutocompleteHost.CollapseFocusedSuggestion
        Dim focusedNode = tvAdvQueryFields.FocusedNode

        If Not focusedNode Is Nothing Then

            If focusedNode.Expanded Then
                focusedNode.Expanded = False
            ElseIf Not focusedNode.ParentNode Is Nothing Then
                tvAdvQueryFields.FocusedNode = focusedNode.ParentNode
                tvAdvQueryFields.TopVisibleNodeIndex = tvAdvQueryFields.GetVisibleIndexByNode(focusedNode.ParentNode)
            End If

            FocusAdvancedQuerySqlEditor()
        End If
    End Sub

    ''' <summary>
    ''' Lets the controller trigger the same lazy field loading used elsewhere in this file.
    ''' </summary>
    Private Sub LoadAdvancedQuerySuggestionNode(node As DevExpress.XtraTreeList.Nodes.TreeListNode) Implements IAdvancedQueryAutocompleteHost.LoadSuggestionNode
        LoadAdvancedQueryAutocompleteTableFields(node)
    End Sub

    ''' <summary>
    ''' ActiveControl is set as well as calling Focus, so the form treats the editor as its active
    ''' control.
    ''' </summary>
    Private Sub FocusAdvancedQuerySqlEditor() Implements IAdvancedQueryAutocompleteHost.FocusSqlEditor
        If Not txtSQLAdvancedDetails Is Nothing Then
            Me.ActiveControl = txtSQLAdvancedDetails
            txtSQLAdvancedDetails.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Inserts at the current caret position without replacing a selection; empty text is ignored.
    ''' </summary>
    Private Sub InsertAdvancedQueryAdvancedQuerySuggestionText(text As String) Implements IAdvancedQueryAutocompleteHost.InsertTextAtCaret
        If String.IsNullOrEmpty(text) OrElse txtSQLAdvancedDetails Is Nothing Then
            Exit Sub
        End If

        txtSQLAdvancedDetails.Document.InsertText(txtSQLAdvancedDetails.Document.CaretPosition, text)
    End Sub

    ''' <summary>
    ''' Refreshes the cursor status display and flags the document as having unsaved changes.
    ''' </summary>
    Private Sub MarkAdvancedQueryChanged() Implements IAdvancedQueryAutocompleteHost.MarkAdvancedQueryChanged
        UpdateAdvancedQueryCursorStatus()
        GlobalVars.ChangesMade()
    End Sub

    ''' <summary>
    ''' Loads an embedded resource whose name is prefixed with "Expander.". The image is copied into
    ''' a new Bitmap because an image from Image.FromStream needs its stream to stay open, and both
    ''' are disposed here.
    ''' </summary>
    Private Function CreateImageFromResx(name As String) As System.Drawing.Image
        Using s As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Expander." & name)
            Using img As System.Drawing.Image = System.Drawing.Image.FromStream(s)
                Return New System.Drawing.Bitmap(img)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' "%" is excluded so that the backward scan in the AutoCorrect handler can walk across a whole
    ''' %...% token.
    ''' </summary>
    Private Function IsSeparator(ch As Char) As Boolean
        Return ch <> "%"c AndAlso (ch = ControlChars.Cr OrElse ch = ControlChars.Lf OrElse Char.IsPunctuation(ch) OrElse Char.IsSeparator(ch) OrElse Char.IsWhiteSpace(ch))
    End Function

    ''' <summary>
    ''' "%n%" with an integer inside becomes English cardinal words, for example "%12%" gives
    ''' "twelve". Length &gt; 2 requires at least one character between the percent signs. Date
    ''' tokens use yyyy-MM-dd when NLSDates is set, and the current culture's short date pattern
    ''' otherwise. An empty return means no replacement.
    ''' </summary>
    Private Function CalculateFunction(name As String) As String
        name = name.ToLower()

        If name.Length > 2 AndAlso name(0) = "%"c AndAlso name.EndsWith("%") Then
            Dim number As Integer = 0

            If Integer.TryParse(name.Substring(1, name.Length - 2), number) Then
                Return DevExpress.Office.NumberConverters.OrdinalBasedNumberConverter.CreateConverter(DevExpress.Office.NumberConverters.NumberingFormat.CardinalText, DevExpress.Office.NumberConverters.LanguageId.English).ConvertNumber(number)
            End If
        End If

        Select Case name.ToUpper()
            Case "%TODAY%"

                If GlobalVars.VDMSettings.NLSDates Then
                    Return System.DateTime.Now.ToString("yyyy-MM-dd")
                Else
                    Return System.DateTime.Now.ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                End If
            Case "%YESTERDAY%"

                If GlobalVars.VDMSettings.NLSDates Then
                    Return System.DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd")
                Else
                    Return System.DateTime.Now.AddDays(-1).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                End If
            Case "%TOMORROW%"

                If GlobalVars.VDMSettings.NLSDates Then
                    Return System.DateTime.Now.AddDays(1).ToString("yyyy-MM-dd")
                Else
                    Return System.DateTime.Now.AddDays(1).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                End If
            ' The time token always follows the culture's short time pattern; NLSDates does not
            ' apply to it.
            Case "%TIME%"
                Return System.DateTime.Now.ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' e.AutoCorrectInfo is cleared first, so no correction happens unless a token evaluates. The
    ''' loop widens the word one character to the left at a time and gives up at a separator. At the
    ''' first "%" reached, it evaluates that token once and stops, whether or not a replacement was
    ''' produced.
    ''' </summary>
    Private Sub TxtSQLAdvancedDetails_AutoCorrect(sender As Object, e As DevExpress.XtraRichEdit.AutoCorrectEventArgs) Handles txtSQLAdvancedDetails.AutoCorrect
        Dim info As DevExpress.XtraRichEdit.AutoCorrectInfo = e.AutoCorrectInfo
        e.AutoCorrectInfo = Nothing

        If info.Text.Length <= 0 Then
            Exit Sub
        End If

        While info.DecrementStartPosition()

            If IsSeparator(info.Text(0)) Then
                Exit While
            End If

            If info.Text(0) <> "%"c Then
                Continue While
            End If

            Dim replaceWith As String = CalculateFunction(info.Text)

            If Not String.IsNullOrEmpty(replaceWith) Then
                info.ReplaceWith = replaceWith
                e.AutoCorrectInfo = info
            End If

            Exit While
        End While
    End Sub

    ''' <summary>
    ''' Clears the shared backspace flag whenever the tree loses focus.
    ''' </summary>
    Private Sub TvAdvQueryFields_LostFocus(sender As Object, e As EventArgs) Handles tvAdvQueryFields.LostFocus
        Try
            GlobalVars.AdvQueryBackspace = False
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Only left clicks count. A click on the expand button or the preview area just focuses the
    ''' node and returns to the editor. A click on a cell or its images commits the node through the
    ''' controller; the null-conditional call does nothing when no controller exists. Other areas
    ''' are ignored.
    ''' </summary>
    Private Sub TvAdvQueryFields_MouseClick(sender As Object, e As MouseEventArgs) Handles tvAdvQueryFields.MouseClick
        Try

            If e.Button <> MouseButtons.Left Then
                Exit Sub
            End If

            Dim hitInfo = tvAdvQueryFields.CalcHitInfo(e.Location)

            If hitInfo Is Nothing OrElse hitInfo.Node Is Nothing Then
                Exit Sub
            End If

            If IsAdvancedQueryAutocompleteNavigationClick(hitInfo) Then
                tvAdvQueryFields.FocusedNode = hitInfo.Node
                FocusAdvancedQuerySqlEditor()
                Exit Sub
            End If

            If IsAdvancedQueryAutocompleteCommitClick(hitInfo) Then
                advancedQueryAutocompleteController?.CommitNode(hitInfo.Node)
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Function IsAdvancedQueryAutocompleteNavigationClick(hitInfo As TreeListHitInfo) As Boolean
        If hitInfo Is Nothing Then
            Return False
        End If

        Select Case hitInfo.HitInfoType
            Case HitInfoType.Button, HitInfoType.RowPreview
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function IsAdvancedQueryAutocompleteCommitClick(hitInfo As TreeListHitInfo) As Boolean
        If hitInfo Is Nothing Then
            Return False
        End If

        Select Case hitInfo.HitInfoType
            Case HitInfoType.Cell, HitInfoType.StateImage, HitInfoType.SelectImage
                Return True
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' Uses the focused node, falling back to the first selected node when nothing is focused.
    ''' </summary>
    Private Function InsertAdvancedQueryAutocompleteSelection() As Boolean
        Dim selectedNode = tvAdvQueryFields.FocusedNode

        If selectedNode Is Nothing AndAlso tvAdvQueryFields.Selection.Count > 0 Then
            selectedNode = tvAdvQueryFields.Selection(0)
        End If

        Return InsertAdvancedQueryAutocompleteNode(selectedNode)
    End Function

    ''' <summary>
    ''' Returns True only when text was inserted. Parameters insert their display text, and the
    ''' parameters root just expands. A table inserts its text in a FROM source or once its fields
    ''' are loaded; an unloaded table whose matching file-tree node is also empty loads its fields
    ''' instead. Other nodes with children insert nothing. Only leaf field nodes insert field text.
    ''' </summary>
    Private Function InsertAdvancedQueryAutocompleteNode(selectedNode As TreeListNode) As Boolean
        Dim selectedValue As Object

        If selectedNode Is Nothing Then
            Return False
        End If

        selectedValue = selectedNode.GetValue(0)

        If selectedValue Is Nothing Then
            Return False
        End If

        ' The context is taken before anything is inserted because both the table and field insert
        ' text depend on its Clause.
        Dim insertContext = GetAdvancedQueryAutocompleteCommitContext()

        If IsAdvancedQueryAutocompleteParameterNode(selectedNode) Then
            InsertAdvancedQueryAutocompleteText(selectedNode.GetDisplayText(0), insertContext)
            Return True
        End If

        If IsAdvancedQueryAutocompleteParametersRootNode(selectedNode) Then
            selectedNode.Expanded = True
            Return False
        End If

        Dim tvFilesNode = FindMatchingTvFilesNode(selectedNode)

        If IsAdvancedQueryAutocompleteTableNode(selectedNode) Then

            If insertContext.Clause = SqlCompletionClause.FromSource OrElse selectedNode.Nodes.Count > 0 Then
                InsertAdvancedQueryAutocompleteText(GetAdvancedQueryAutocompleteTableInsertText(selectedNode, insertContext), insertContext)
                Return True
            End If
        End If

        If IsAdvancedQueryAutocompleteTableNode(selectedNode) AndAlso selectedNode.Nodes.Count = 0 AndAlso Not tvFilesNode Is Nothing AndAlso tvFilesNode.Nodes.Count = 0 Then
            LoadAdvancedQueryAutocompleteTableFields(selectedNode)
            Return False
        End If

        If selectedNode.Nodes.Count > 0 Then
            Return False
        End If

        If Not IsAdvancedQueryAutocompleteFieldNode(selectedNode) Then
            Return False
        End If

        InsertAdvancedQueryAutocompleteText(GetAdvancedQueryAutocompleteFieldInsertText(selectedNode, insertContext), insertContext)
        Return True
    End Function


End Class
