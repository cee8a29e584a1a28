' Turns the filter tree into SQL condition text and the row, column and measure trees into MDX set
' expressions, and places grouped fields on a pivot grid. ReturnSubNodeStatement walks one level
' of filter children and gets each condition and its connector from GetNodeStatement. It recurses
' into child groups and returns the bracketed group text together with the last connector seen.
' GetNodeStatement resolves each node's field through ReportField and uses ExcludeExpressions,
' UseTableName and ExcludeConnection to decide whether the condition belongs in this pass; it also
' leaves side results in GlobalVars and in the view's MDSLinkedFields. The MDX builders read
' TLMeasures, TLColumnGroups and TLRowGroups directly and follow only the first child at each
' level. Option Compare Text makes every = and <> on strings and chars here ignore case, while the
' .NET StartsWith, EndsWith and Contains calls keep their own case rules.
Option Compare Text

Imports System.Data.SqlClient

Imports DevExpress.XtraPivotGrid
Imports System.Drawing
Imports DevExpress.XtraCharts
Imports System.Reflection
Imports DevExpress.ClipboardSource.SpreadsheetML
Imports DevExpress.Utils
Imports DevExpress.XtraTreeList.Nodes

Imports PivotGridOLAPDataSource.Server

Imports Microsoft.AspNetCore.Components.WebView
Imports Microsoft.Web.WebView2.WinForms

Imports System.Windows.Forms

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Calculated Measures"

#End Region

#Region "Pivot"
#End Region

#Region "Data Source Window"

#End Region

#Region "Pivot Table"

#End Region

#Region "Tabular View"

#End Region


#Region "Tabular View with Edit"

#End Region


#Region "View Details"
#End Region

#Region "SQL Execute"
#End Region


    ''' <summary>
    ''' Builds the text for the children of one filter group node: the first emitted piece opens a
    ''' bracket and the last closes it. Returns {group text, connector of the last child looked at}.
    ''' Returns Nothing when the group yields no condition, or when a dropped child sits in an OR
    ''' chain.
    ''' </summary>
    Private Function ReturnSubNodeStatement(ByVal Node As DevExpress.XtraTreeList.Nodes.TreeListNode, ExcludeExpressions As Boolean, UseTableName As Boolean, ByVal Con As ConnectionSchema, ByVal ExcludeConnection As Boolean) As List(Of String)
        Dim SQLNodeStatement As List(Of String)
        Dim SQLColumn As String
        Dim SQLStatement As List(Of String)

        Dim Con1 As ConnectionSchema
        Dim BraceAdded As Boolean = False

        SQLStatement = New List(Of String)
        Dim Prev As String = ""
        Dim [Operator] As String
        Dim pValue As String
        Dim pConnection As String
        Dim SQL As String
        [Operator] = ""
        SQL = ""
        ' Column 3 of a child holds the connector (And/Or) that joins it to the next sibling;
        ' GetNodeStatement also returns it as element 1.
        For n As Integer = 0 To Node.Nodes.Count - 1
            Dim Node1 As DevExpress.XtraTreeList.Nodes.TreeListNode = Node.Nodes(n)
            [Operator] = CStr(Node1.GetValue(3))
            SQLNodeStatement = GetNodeStatement(Node1, ExcludeExpressions, UseTableName, Con, ExcludeConnection)
            If Not IsNothing(SQLNodeStatement) Then
                ' The first of several children gets the group's opening bracket in front and
                ' leaves its connector plus a line break at the end, so the next child follows on.
                If n = 0 Then
                    ' A sole child is both first and last, so it is bracketed on its own and
                    ' carries no connector.
                    If Node1 Is Node.Nodes.LastNode Then
                        If Node1.Nodes.Count > 0 Then
                            ' A child that is itself a group joins its own condition to its
                            ' subgroup text with its own connector, all inside an extra bracket.
                            Dim SQLSubNodeStatement As List(Of String) = ReturnSubNodeStatement(Node1, ExcludeExpressions, UseTableName, Con, ExcludeConnection)

                            If IsNothing(SQLSubNodeStatement) Then
                                SQLStatement.Add("(" & SQLNodeStatement(0) & ")")
                            Else
                                SQLStatement.Add("(" & "(" & SQLNodeStatement(0) & " " & SQLNodeStatement(1) & " " & SQLSubNodeStatement(0) & "))")

                            End If
                        Else
                            SQLStatement.Add("(" & SQLNodeStatement(0) & ")")

                        End If
                    Else
                        If Node1.Nodes.Count > 0 Then
                            Dim SQLSubNodeStatement As List(Of String) = ReturnSubNodeStatement(Node1, ExcludeExpressions, UseTableName, Con, ExcludeConnection)
                            If IsNothing(SQLSubNodeStatement) Then
                                SQLStatement.Add("(" & SQLNodeStatement(0) & " " & SQLNodeStatement(1) & vbCrLf)
                            Else
                                ' After the inner group, the connector written is element 1 of the
                                ' recursive result, the connector column of the subgroup's last
                                ' child, not this child's own column 3.
                                SQLStatement.Add("(" & "(" & SQLNodeStatement(0) & " " & SQLNodeStatement(1) & " " & SQLSubNodeStatement(0) & ") " & SQLSubNodeStatement(1) & vbCrLf)

                            End If
                        Else
                            SQLStatement.Add("(" & SQLNodeStatement(0) & " " & SQLNodeStatement(1) & vbCrLf)

                        End If



                    End If
                Else
                    ' The last child closes the group bracket and carries no trailing connector.
                    If Node1 Is Node.Nodes.LastNode Then

                        If Node1.Nodes.Count > 0 Then
                            Dim SQLSubNodeStatement As List(Of String) = ReturnSubNodeStatement(Node1, ExcludeExpressions, UseTableName, Con, ExcludeConnection)
                            If IsNothing(SQLSubNodeStatement) Then
                                SQLStatement.Add(SQLNodeStatement(0) & ")")
                            Else
                                SQLStatement.Add("(" & SQLNodeStatement(0) & " " & SQLNodeStatement(1) & " " & SQLSubNodeStatement(0) & "))")
                            End If

                        Else
                            SQLStatement.Add(SQLNodeStatement(0) & ")")

                        End If

                    Else
                        If Node1.Nodes.Count > 0 Then
                            Dim SQLSubNodeStatement As List(Of String) = ReturnSubNodeStatement(Node1, ExcludeExpressions, UseTableName, Con, ExcludeConnection)
                            If IsNothing(SQLSubNodeStatement) Then
                                SQLStatement.Add(SQLNodeStatement(0) & " " & SQLNodeStatement(1) & vbCrLf)
                            Else
                                SQLStatement.Add("(" & SQLNodeStatement(0) & " " & SQLNodeStatement(1) & " " & SQLSubNodeStatement(0) & ") " & SQLSubNodeStatement(1) & vbCrLf)

                            End If
                        Else
                            SQLStatement.Add(SQLNodeStatement(0) & " " & SQLNodeStatement(1) & vbCrLf)
                        End If

                    End If
                End If
                ' Prev tracks the connector of the most recent child, whether emitted or skipped,
                ' and is returned as element 1.
                Prev = CStr(Node1.GetValue(3))
            Else
                ' Dropping one condition from an OR chain would widen the result, so if this
                ' child's connector is Or, or an earlier sibling's was (BraceAdded), the whole
                ' group is abandoned. The caller then treats it as absent.
                If [Operator] = "Or" Or BraceAdded Then
                    Return Nothing
                Else
                    ' A skipped first or last child still emits its bracket, so the group stays
                    ' balanced. The trimming below removes the dangling connector this leaves
                    ' behind.
                    If n = 0 Then
                        If Not Node1 Is Node.Nodes.LastNode Then
                            SQLStatement.Add("(")
                        End If
                    Else
                        If Node1 Is Node.Nodes.LastNode Then
                            SQLStatement.Add(")")
                        End If
                    End If
                    Prev = CStr(Node1.GetValue(3))
                End If
            End If

            ' BraceAdded is set only after the child is handled, so a skipped child fails the
            ' group only through its own or an earlier sibling's Or.
            If [Operator] = "Or" Then
                BraceAdded = True
            End If

        Next


        SQL = ""
        ' Each piece gets a leading space. Example: children A (And), B (And) and last C give " (A
        ' And" CRLF " B And" CRLF " C)".
        For a = 0 To SQLStatement.Count - 1
            SQL = SQL & " " & SQLStatement(a)
        Next

        ' " And" + CRLF + " )" is 8 characters and is left when the last child was skipped after
        ' an And. It is cut and the bracket re-closed, so " (A And" CRLF " B And" CRLF " )"
        ' becomes " (A And" CRLF " B)". The Or form is one character shorter, hence 7. These
        ' EndsWith checks match only the exact casing "And" and "Or".
        If SQL.EndsWith("And" & vbCrLf & " " & ")") Then
            SQL = SQL.Substring(0, SQL.Length - 8)
            SQL = SQL & ")"
        ElseIf SQL.EndsWith("Or" & vbCrLf & " " & ")") Then
            SQL = SQL.Substring(0, SQL.Length - 7)
            SQL = SQL & ")"

        Else

            ' Empty text means no child added anything; " ( )" means only the brackets from a
            ' skipped first and a skipped last child are left. Both count as no condition.
            If SQL = "" Then
                Return Nothing

            ElseIf SQL = " ( )" Then
                Return Nothing

            ElseIf SQL.EndsWith("And" & vbCrLf) Then
                SQL = SQL.Substring(0, SQL.Length - 6)
                SQL = SQL & ")"

            ElseIf SQL.EndsWith("Or" & vbCrLf) Then
                SQL = SQL.Substring(0, SQL.Length - 5)
                SQL = SQL & ")"

            End If
        End If


        Return New List(Of String) From {SQL, Prev}
    End Function
    ''' <summary>
    ''' Counts occurrences of ch; under Option Compare Text a letter matches either case.
    ''' </summary>
    Public Function CountCharacter(value As String, ch As Char) As Integer
        Dim cnt = 0
        For Each c In value
            If c = ch Then cnt += 1
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' Returns the VariableFilter flag of the first parameter of the current view whose name
    ''' matches Value, ignoring case. No match, or any exception, gives False.
    ''' </summary>
    Private Function IsVariableFilter(ByVal Value As String) As Boolean
        Try
            Dim View1 As ViewInfo
            View1 = GlobalVars.RunInfo.ReturnView

            For n = 0 To View1.Parameters.Count - 1
                If Value = View1.Parameters(n).Name Then
                    If View1.Parameters(n).VariableFilter = True Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next

        Catch ex As Exception

        End Try

        Return False

    End Function
    ''' <summary>
    ''' Builds one condition for a filter node and returns {condition text, connector from column
    ''' 3}, or Nothing when the node does not belong to this pass. Column 0 holds the filtered
    ''' field, 1 the operator, 2 the value and 3 the connector.
    ''' </summary>
    Private Function GetNodeStatement(ByVal Node As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal ExcludeExpressions As Boolean, UseTableName As Boolean, ByVal Con As ConnectionSchema, ByVal ExcludeConnection As Boolean) As List(Of String)
        Dim SQLNodeFldStatement As String = ""
        Dim SQLNodeValueStatement As String = ""
        Dim SQLColumn As String
        Dim SQLVisibleColumn As String
        Dim SQLStatement As List(Of String)

        Dim Con1 As ConnectionSchema
        Dim LinkedToField As Boolean = False
        Dim LinkedToValue As Boolean = False
        SQLStatement = New List(Of String)

        Dim [Operator] As String = CStr(Node.GetValue(1))
        ' Despite its name, Field holds the node's value from column 2; the filtered field comes
        ' from column 0.
        Dim Field As String = CStr(Node.GetValue(2))
        Dim ColumnValue As String = CStr(Node.GetValue(3))
        Dim RelationValue As Object = Node.GetValue(5)

        ' Column 5 False disables the node; Nothing or True keeps it. When ExcludeConnection is
        ' set, True in column 6 drops it as well.
        If Not IsNothing(Node.GetValue(5)) Then
            If Node.GetValue(5) = False Then
                Return Nothing
            End If
        End If

        If ExcludeConnection Then
            If Not IsNothing(Node.GetValue(6)) Then
                If Node.GetValue(6) = True Then
                    Return Nothing
                End If
            End If
        End If

        Dim RF As New ReportField
        ' The field is looked up by its column 0 name in the current view; a miss is handled by
        ' importing that text.
        RF = RF.GetField(GlobalVars.RunInfo.View, CStr(Node.GetValue(0)))

        Dim FieldMod As String = ""

        ' An unknown field keeps its raw column 0 text unless the report has more than one
        ' connection and the field's table is found. Then it takes the table's connection and is
        ' added once to the view's MDSLinkedFields. It is written as RF.Value under
        ' ExcludeConnection, otherwise in the linked form [#connection].[field].
        If RF Is Nothing Then
            FieldMod = CStr(Node.GetValue(0))
            RF = New ReportField
            RF.Import(CStr(Node.GetValue(0)))

            If ExcludeConnection Then
                If RetrieveReportConnections.Count > 1 Then
                    Dim TB As VDMTable = ReturnVDMTable(GlobalVars.RunInfo.View, RF.DBTable)
                    If Not TB Is Nothing Then
                        RF.Connection = TB.Connection

                        If Not GlobalVars.RunInfo.View.MDSLinkedFields.Contains(RF) Then
                            GlobalVars.RunInfo.View.MDSLinkedFields.Add(RF)
                        End If
                        FieldMod = RF.Value

                    End If
                End If
            Else
                If RetrieveReportConnections.Count > 1 Then
                    Dim TB As VDMTable = ReturnVDMTable(GlobalVars.RunInfo.View, RF.DBTable)
                    If Not TB Is Nothing Then
                        RF.Connection = TB.Connection
                        If Not GlobalVars.RunInfo.View.MDSLinkedFields.Contains(RF) Then
                            GlobalVars.RunInfo.View.MDSLinkedFields.Add(RF)
                        End If
                        ' Dots in the connection name become underscores: connection "Sales.Db"
                        ' with field "Region" gives "[#Sales_Db].[Region]".
                        FieldMod = "[#" & Replace(RF.Connection, ".", "_") & "]" & ".[" & RF.Field & "]"
                        LinkedToField = True

                    End If
                End If
            End If

        Else
            ' For a known field, ExcludeConnection uses RF.Value as it is. Otherwise
            ' ExcludeExpressions True keeps non-expression fields in linked form and drops
            ' expressions, and False keeps only expressions, so one pass never yields both kinds.
            If ExcludeConnection Then
                FieldMod = RF.Value
            Else
                If ExcludeExpressions Then
                    If RF.Type = "Expression" Then
                        Return Nothing
                    Else
                        FieldMod = "[#" & Replace(RF.Connection, ".", "_") & "]" & ".[" & RF.Field & "]"
                        LinkedToField = True
                    End If
                Else
                    If RF.Type = "Expression" Then
                        FieldMod = RF.Value
                    Else
                        Return Nothing
                    End If
                End If
            End If
        End If

        ' With UseTableName, a plain column is replaced by FieldQueryValue for Con's connection. A
        ' plain column here is one that is not linked, not an Expression or Formula, and not empty
        ' or the placeholder.
        If UseTableName = True Then
            If Not FieldMod = "" Then
                If Not FieldMod = "<select field>" Then
                    If LinkedToField = False Then
                        If Not RF Is Nothing Then
                            If Not RF.Type = "Expression" Then
                                If Not RF.Type = "Formula" Then
                                    FieldMod = FieldQueryValue(RF, GlobalVars.RunInfo.View, Con.ConnectionName)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' An empty field becomes the "<select field>" placeholder, which is kept further down only
        ' for variable-filter parameters.
        If FieldMod = "" Then
            FieldMod = "<select field>"
        End If
        Dim SQLNode As String = ""
        ' SQLNodeField is the column text used in place of FieldMod when UseTableName is False.
        Dim SQLNodeField As String = ResolveClientFilterColumn(RF)

        Dim RF1 As New ReportField
        ' The value is also looked up as a field name, to catch comparisons against a field from
        ' another connection.
        RF1 = RF1.GetField(GlobalVars.RunInfo.View, Field)

        ' If the value field's connection is set and differs from this field's, ExcludeConnection
        ' drops the node and sets GlobalVars.ExcludedExpression.
        If Not RF1 Is Nothing Then
            If Not RF1.Connection = "" Then
                If Not RF1.Connection = RF.Connection Then
                    If ExcludeConnection Then
                        GlobalVars.ExcludedExpression = True
                        Return Nothing
                    End If
                End If
            End If


            ' Whenever the two connections differ, including when one of them is empty, the value
            ' is rewritten in the linked [#connection].[field] form.
            If Not RF1.Connection = RF.Connection Then
                Field = "[#" & Replace(RF1.Connection, ".", "_") & "]" & ".[" & RF1.Field & "]"
                LinkedToValue = True
            End If


        End If

        ' A field in linked form compared with a plain value is kept only when column 6 is set.
        If LinkedToField = True Then
            If LinkedToValue = False Then
                If Not Node.GetValue(6) Then
                    Return Nothing
                End If
            End If
        End If

        ' A value marked &VDMList& is expanded by ProcessList and returned at once, before the
        ' expression and connection checks below.
        If Field.Contains("&VDMList&") And FieldMod <> "VDMMASTERDESK.MasterDeskList" Then
            Field = ProcessList(Field.Replace("&VDMList&", ""), Con)
            SQLNode = FieldMod & " " & ReturnOperator([Operator]) & " " & Field
            SQLStatement.Add(SQLNode)
            SQLStatement.Add(ColumnValue)
            Return SQLStatement
        End If

        ' For the MasterDeskList field the list goes to GlobalVars.MasterList instead of becoming
        ' a condition.
        If Field.Contains("&VDMList&") Then
            If FieldMod = "VDMMASTERDESK.MasterDeskList" Then
                GlobalVars.MasterList = Field.Replace("&VDMList&", "")
                Return Nothing
            End If
        End If


        If FieldMod = "<select field>" Then
            If Not IsVariableFilter(Field) Then
                Return Nothing
            End If
        End If
        ' ExcludeExpressions drops fields containing @VDMEX in any case, setting both
        ' ExcludedExpression and HasExpressionFilter.
        If FieldMod.ToUpper.Contains("@VDMEX") Then
            If ExcludeExpressions Then
                GlobalVars.ExcludedExpression = True
                GlobalVars.HasExpressionFilter = True
                Return Nothing
            End If
        End If

        ' A field bound to a connection other than Con is dropped from a per-connection pass and
        ' flagged.
        If Not RF.Connection = "" Then
            If Not RF.Connection = Con.ConnectionName Then
                If ExcludeConnection Then
                    GlobalVars.ExcludedExpression = True
                    Return Nothing
                End If

            End If
        End If

        ' Values counts the comma-separated items and is used only to compare an IN list with
        ' MaxListSize. Example: with MaxListSize 2, "a,b,c" has 3 items and goes through
        ' ProcessStandardList.
        Dim Values As String() = Split(Field, ",")
        ' IS NULL and IS NOT NULL take no value, so nothing follows the operator.
        If ReturnOperator([Operator]) = "IS NOT NULL" Or ReturnOperator([Operator]) = "IS NULL" Then
            If UseTableName = True Then
                SQLNode = FieldMod & " " & ReturnOperator([Operator]) & " "
            Else
                SQLNode = SQLNodeField & " " & ReturnOperator([Operator]) & " "
            End If
        Else
            ' A long IN or NOT IN list is always written against FieldMod, even when UseTableName
            ' is False.
            If (ReturnOperator([Operator]) = "IN" Or ReturnOperator([Operator]) = "NOT IN") AndAlso Values.Count > GlobalVars.VDMSettings.MaxListSize Then
                SQLNode = FieldMod & " " & ReturnOperator([Operator]) & " "
                SQLNode &= ProcessStandardList(Field, Con)
            Else
                ' A value starting with @ goes to ProcessReservedWord. Without UseTableName,
                ' SQLNodeField stands in for both the field and the field name, except for @VDMEX.
                ' fields.
                If Field.StartsWith("@") Then
                    If UseTableName = True Then
                        SQLNode = ProcessReservedWord(Field, FieldMod, [Operator], RF.Table, RF.Field)
                    Else
                        If FieldMod.StartsWith("@VDMEX.") Then
                            SQLNode = ProcessReservedWord(Field, FieldMod, [Operator], RF.Table, RF.Field)
                        Else
                            SQLNode = ProcessReservedWord(Field, SQLNodeField, [Operator], RF.Table, SQLNodeField)
                        End If
                    End If
                Else

                    ' A value counts as a parameter when it starts and ends with ?, or holds two
                    ' or more ? anywhere. Example: "'?From?'" has two, so it qualifies, and one
                    ' leading and one trailing quote are then stripped to give "?From?".
                    If (Field.StartsWith("?") And Field.EndsWith("?")) Or CountCharacter(Field, "?"c) > 1 Then
                        If Field.StartsWith("'") Then Field = Field.Substring(1, Field.Length - 1)
                        If Field.EndsWith("'") Then Field = Field.Substring(0, Field.Length - 1)


                        ' Every parameter met is recorded with its raw operator in
                        ' GlobalVars.ParametersWithTypes, also when the condition is reduced to
                        ' the parameter name below.
                        Dim PO As New GlobalVars.ParameterOperator
                        PO.Name = Field
                        PO.POperator = [Operator]
                        GlobalVars.ParametersWithTypes.Add(PO)

                        ' For a variable-filter parameter the whole condition is just the
                        ' parameter name, with no field or operator.
                        If IsVariableFilter(Field) Then
                            SQLNode = Field
                        Else

                            If UseTableName = True Then
                                SQLNode = FieldMod & " " & ReturnOperator([Operator]) & " " & Field
                            Else

                                If FieldMod.StartsWith("@VDMEX.") Then
                                    SQLNode = FieldMod & " " & ReturnOperator([Operator]) & " " & Field

                                Else
                                    SQLNode = SQLNodeField & " " & ReturnOperator([Operator]) & " " & Field
                                End If

                            End If
                        End If


                    Else
                        ' Plain values go through ProcessValue. Without UseTableName, a field with
                        ' an empty Field part is written through ReturnDBFName of FieldMod, and
                        ' other fields use SQLNodeField.
                        If UseTableName = True Then
                            SQLNode = FieldMod & " " & ReturnOperator([Operator]) & " " & ProcessValue(Field, [Operator], RF.Table, RF.Field, UseTableName)
                        Else
                            If FieldMod.StartsWith("@VDMEX.") Then

                                SQLNode = FieldMod & " " & ReturnOperator([Operator]) & " " & ProcessValue(Field, [Operator], RF.Table, RF.Field, UseTableName)
                            Else
                                If RF.Field = "" Then
                                    SQLNode = ReturnDBFName(FieldMod) & " " & ReturnOperator([Operator]) & " " & ProcessValue(Field, [Operator], RF.Table, RF.Field, UseTableName)
                                Else
                                    SQLNode = SQLNodeField & " " & ReturnOperator([Operator]) & " " & ProcessValue(Field, [Operator], RF.Table, RF.Field, UseTableName)


                                End If

                            End If


                        End If

                    End If
                End If
            End If
        End If
        ' The connector from column 3 goes back as element 1 for ReturnSubNodeStatement.
        SQLStatement.Add(SQLNode)
        SQLStatement.Add(ColumnValue)

        Return SQLStatement

    End Function
#Region "Calculated Measures"
    ''' <summary>
    ''' Lists every TLMeasures node as [Measures].[name] from column 1, drops the leading comma and
    ''' wraps two or more in braces. Example: A and B give "{[Measures].[A],[Measures].[B]}", A
    ''' alone gives "[Measures].[A]" and no measures give "".
    ''' </summary>
    Private Function GetMeasuresStatement() As String
        Dim SQLStatement As String = ""
        For Each Node As DevExpress.XtraTreeList.Nodes.TreeListNode In TLMeasures.Nodes
            SQLStatement &= ",[Measures].[" & Node.GetValue(1) & "]"
        Next

        If SQLStatement.Length > 1 Then
            SQLStatement = SQLStatement.Substring(1)
        End If
        If TLMeasures.Nodes.Count > 1 Then
            SQLStatement = "{" & SQLStatement & "}"
        End If

        Return SQLStatement

    End Function
    ''' <summary>
    ''' Builds the MDX column axis. Each top-level column node overwrites the result, so only the
    ''' last one counts; with no column groups the axis is just the measures.
    ''' </summary>
    Private Function GetColumnsStatement() As String
        Dim SQLStatement As String = ""
        Dim Count As Integer

        ' Count is the number of nodes in the whole column tree, as counted by GetNodeCount.
        Count = GetNodeCount(TLColumnGroups)
        If TLColumnGroups.Nodes.Count > 0 Then
            For Each Node As DevExpress.XtraTreeList.Nodes.TreeListNode In TLColumnGroups.Nodes
                ' A node with children starts a CROSSJOIN chain through its first child only. With
                ' measures, an extra outer CROSSJOIN is opened, which GetColumnGroupNodeStatement
                ' closes before adding the measures. Example, top T, child C, measure M:
                ' "CROSSJOIN(CROSSJOIN(T.Members,C.Members),[Measures].[M])".
                If Node.Nodes.Count > 0 Then
                    If TLMeasures.Nodes.Count > 0 Then

                        SQLStatement = "CROSSJOIN(CROSSJOIN(" & Node.GetValue(1) & ".Members," & GetColumnGroupNodeStatement(Node.Nodes(0), 1)

                    Else
                        SQLStatement = "CROSSJOIN(" & Node.GetValue(1) & ".Members," & GetColumnGroupNodeStatement(Node.Nodes(0), 1)
                    End If

                Else
                    ' A childless top node is used only when it is the only node in the tree. With
                    ' two childless top nodes Count is 2, and the result stays empty.
                    If Count <= 1 Then
                        If TLMeasures.Nodes.Count > 0 Then

                            SQLStatement = "CROSSJOIN(" & Node.GetValue(1) & ".Members" & "," + GetMeasuresStatement() & ")"

                        Else
                            SQLStatement = Node.GetValue(1) & ".Members"
                        End If

                    End If
                End If
            Next
        Else
            SQLStatement = GetMeasuresStatement()
        End If

        Return SQLStatement

    End Function
    ''' <summary>
    ''' Builds the MDX row axis with NONEMPTYCROSSJOIN and no measures, and the last top-level node
    ''' wins. Example: T with child C gives "NONEMPTYCROSSJOIN(T.Members,C.Members)".
    ''' </summary>
    Private Function GetRowGroupsStatement() As String
        Dim SQLStatement As String = ""
        Dim Count As Integer

        Count = GetNodeCount(TLRowGroups)

        For Each Node As DevExpress.XtraTreeList.Nodes.TreeListNode In TLRowGroups.Nodes
            If Node.Nodes.Count > 0 Then
                SQLStatement = "NONEMPTYCROSSJOIN(" & Node.GetValue(1) & ".Members," & GetRowGroupNodeStatement(Node.Nodes(0)) & ")"
            Else
                If Count <= 1 Then
                    SQLStatement = Node.GetValue(1) & ".Members"
                End If
            End If
        Next

        Return SQLStatement

    End Function
    ''' <summary>
    ''' Recurses down the first child at each level, nesting one NONEMPTYCROSSJOIN per node that has
    ''' children; the leaf ends the chain with its .Members.
    ''' </summary>
    Private Function GetRowGroupNodeStatement(ByVal Node As DevExpress.XtraTreeList.Nodes.TreeListNode) As String
        Dim SQLStatement As String
        Dim Count As Integer

        If Node.Nodes.Count > 0 Then
            SQLStatement = "NONEMPTYCROSSJOIN(" & Node.GetValue(1) & ".Members," & GetRowGroupNodeStatement(Node.Nodes(0)) & ")"
        Else
            SQLStatement = Node.GetValue(1) & ".Members"
        End If

        Return SQLStatement

    End Function
    ''' <summary>
    ''' Continues a column CROSSJOIN chain down the first child, with Level counting the CROSSJOINs
    ''' opened below the top. With measures, inner nodes leave their brackets open and the leaf
    ''' closes Level of them, then the measures bracket. Without measures, each inner node closes
    ''' its own and the leaf closes the top one. Example T, C1, C2 with M:
    ''' "CROSSJOIN(CROSSJOIN(T.Members,CROSSJOIN(C1.Members,C2.Members)),M)".
    ''' </summary>
    Private Function GetColumnGroupNodeStatement(ByVal Node As DevExpress.XtraTreeList.Nodes.TreeListNode, ByVal Level As Integer) As String
        Dim SQLStatement As String
        Dim Count As Integer

        If Node.Nodes.Count > 0 Then
            If TLMeasures.Nodes.Count > 0 Then

                SQLStatement = "CROSSJOIN(" & Node.GetValue(1) & ".Members," & GetColumnGroupNodeStatement(Node.Nodes(0), Level + 1)
            Else
                SQLStatement = "CROSSJOIN(" & Node.GetValue(1) & ".Members," & GetColumnGroupNodeStatement(Node.Nodes(0), Level + 1) & ")"
            End If

        Else

            If TLMeasures.Nodes.Count > 0 Then

                SQLStatement = Node.GetValue(1) & ".Members" & ReturnParen(Level) & "," & GetMeasuresStatement() & ")"
            Else
                SQLStatement = Node.GetValue(1) & ".Members)"

            End If
        End If

        Return SQLStatement

    End Function
    ''' <summary>
    ''' Returns Level closing brackets; a Level of 0 or less gives "".
    ''' </summary>
    Private Function ReturnParen(ByVal Level As Integer) As String
        Dim Str As String = ""
        For a = 1 To Level
            Str &= ")"
        Next
        Return Str
    End Function

    ''' <summary>
    ''' Counts every node in the tree: each top-level node plus the GetSubNodeCount of each of its
    ''' children.
    ''' </summary>
    Private Function GetNodeCount(ByVal TL As DevExpress.XtraTreeList.TreeList) As Integer
        Dim Count As Integer = 0
        For Each Node As DevExpress.XtraTreeList.Nodes.TreeListNode In TL.Nodes
            Count += 1
            If Node.Nodes.Count > 0 Then
                For Each Node1 As DevExpress.XtraTreeList.Nodes.TreeListNode In Node.Nodes
                    Count = Count + GetSubNodeCount(Node1)
                Next
            End If

        Next

        Return Count
    End Function
    ''' <summary>
    ''' Counts a node and all its descendants. Each child adds 1, and a child with children adds its
    ''' own subtree count minus 1, since that count already includes the child. Example: one child
    ''' with two leaves gives 1 + 1 + (3 − 1) = 4.
    ''' </summary>
    Private Function GetSubNodeCount(ByVal Node As DevExpress.XtraTreeList.Nodes.TreeListNode) As Integer
        Dim Count As Integer = 0
        Count += 1
        For Each Node1 As DevExpress.XtraTreeList.Nodes.TreeListNode In Node.Nodes

            Count += 1
            If Node1.Nodes.Count > 0 Then
                Count = Count + GetSubNodeCount(Node1) - 1
            End If
        Next

        Return Count

    End Function
    ''' <summary>
    ''' Each top-level row node gets its own pivot group. A node whose field is not found is
    ''' skipped; any other failure ends the loop with a message, and later nodes are not placed.
    ''' </summary>
    Private Sub GetRowGroupForPivot(ByVal Pivot As PivotGridControl)
        Try
            For Each TN As DevExpress.XtraTreeList.Nodes.TreeListNode In TLRowGroups.Nodes
                Dim Grp As New PivotGridGroup
                ' The pivot field is first sought by the column 0 name as written, then
                ' upper-cased.
                Dim Field1 As String = TN.GetValue(0)
                Dim PF As PivotGridField = Pivot.Fields(Field1)
                If PF Is Nothing Then
                    PF = Pivot.Fields(Field1.ToUpper)
                End If

                ' As a fallback, the last dot-separated part of column 1 without brackets is
                ' tried, and a field found that way takes that text as caption. Example:
                ' "[Customer].[City]" gives "City", then "CITY".
                If PF Is Nothing Then
                    Dim Strs As String() = Split(CStr(TN.GetValue(1)), ".")
                    Dim Field As String = Strs(Strs.Count - 1).Replace("]", "")
                    Field = Field.Replace("[", "")
                    PF = Pivot.Fields(Field)
                    If PF Is Nothing Then
                        PF = Pivot.Fields(Field.ToUpper)
                        If PF IsNot Nothing Then PF.Caption = Field.ToUpper
                    Else
                        PF.Caption = Field
                    End If

                End If
                If PF Is Nothing Then Continue For
                PF.Area = PivotArea.RowArea
                Grp.Add(PF)
                Pivot.Groups.Add(Grp)

                ' Only the first child is passed on, matching the first-child chain of the MDX row
                ' builder.
                If TN.Nodes.Count > 0 Then
                    GetRowGroupSubForPivot(TN.Nodes(0), Pivot)
                End If

            Next

        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Places the column-group fields in the pivot's column area, using the same lookup and
    ''' fallback as GetRowGroupForPivot. Each top-level node gets its own group, fields not found
    ''' are skipped, and only the first child goes to GetColumnGroupSubForPivot. Any exception ends
    ''' the loop with a message.
    ''' </summary>
    Private Sub GetColumnGroupForPivot(ByVal Pivot As PivotGridControl)
        Try
            For Each TN As DevExpress.XtraTreeList.Nodes.TreeListNode In TLColumnGroups.Nodes
                Dim Grp As New PivotGridGroup

                Dim Field1 As String = TN.GetValue(0)
                Dim PF As PivotGridField = Pivot.Fields(Field1)
                If PF Is Nothing Then
                    PF = Pivot.Fields(Field1.ToUpper)
                End If

                If PF Is Nothing Then
                    Dim Strs As String() = Split(CStr(TN.GetValue(1)), ".")
                    Dim Field As String = Strs(Strs.Count - 1).Replace("]", "")
                    Field = Field.Replace("[", "")
                    PF = Pivot.Fields(Field)
                    If PF Is Nothing Then
                        PF = Pivot.Fields(Field.ToUpper)
                        If PF IsNot Nothing Then PF.Caption = Field.ToUpper
                    Else
                        PF.Caption = Field
                    End If
                End If
                If PF Is Nothing Then Continue For
                PF.Area = PivotArea.ColumnArea
                Grp.Add(PF)
                Pivot.Groups.Add(Grp)

                If TN.Nodes.Count > 0 Then
                    GetColumnGroupSubForPivot(TN.Nodes(0), Pivot)
                End If
            Next
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message)
        End Try

    End Sub

#End Region
End Class
