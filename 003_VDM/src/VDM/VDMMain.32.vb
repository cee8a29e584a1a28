' Builds the query text that a ConnectionSchema will run for the current report view. It takes one
' of three routes: an advanced or natural-language query with parameter substitution, an MDX query
' when the data source has DeepSeeEngaged set, or a standard statement assembled from the view's
' fields, tables, filters, links, sorts and groups. Results are written to the connection's Query,
' FromStatement, Where, SortStatement and StrTableName, and to form-level state such as
' SummaryQuery, DetailQuery, GroupFieldList, SelectedFields, SortSections and AggregateFilters.
' Option Compare Text makes the = and <> string comparisons in this file case-insensitive.
' String.Replace, Contains, StartsWith and EndsWith still match case-sensitively.
Option Compare Text

Imports System.Data.OleDb
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraGrid.Views
Imports VDM.Common
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraEditors.Popup
Imports DevExpress.XtraEditors.Designer
Imports DevExpress.XtraEditors.Mask
Imports DevExpress.Utils
Imports DevExpress.XtraRichEdit
Imports DevExpress.Spreadsheet
Imports System.Text.RegularExpressions

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Rewrites aConnection in place and resets shared form state, so callers must not rely on
    ''' earlier values of Query, Where, FromStatement or the field lists after it runs. Any
    ''' exception outside the inner reserved-word block is handled the same way: it is recorded as a
    ''' QueryError, ErrorCode is set to 1, the error is shown and logged, the application may exit
    ''' under AutoRun, and the exception is rethrown.
    ''' </summary>
    Private Sub CommonTemplateSettings(aConnection As ConnectionSchema)

        Try
            Dim aView As ViewInfo = CurrentReport.View
            Dim CommandHasParameters As Boolean = False
            ' CommandHasParameters decides which joiner, ResourceText(264283) or
            ' ResourceText(17684), goes between a command table's text and its alias in every FROM
            ' entry built below. The same ReturnType test later also selects the second row-limit
            ' form.
            If aConnection.DConnection.ReturnType = ResourceText(122728) Then
                CommandHasParameters = True
            End If
            ' QueryPrepared is cleared at the start of every build, and nothing in this method
            ' sets it back to True.
            QueryPrepared = False
            GroupFieldList.Clear()
            ' The advanced route is taken when SearchType matches ResourceText(29336),
            ' AdvancedSearchEnabled is set, the NQL page is selected, or the view has UseNLQ.
            ' Because the test uses Or rather than OrElse, every operand is evaluated.
            If SearchType = ResourceText(29336) Or AdvancedSearchEnabled Or NavigationFrameMain.SelectedPage Is NavPageNQL Or aView.UseNLQ Then
                ' In natural-language mode the text of RichEditNQLResult replaces any earlier
                ' AdvancedSearchString, and the search flags are switched so that NLQSearch is on
                ' and StandardSearch is off.
                If NavigationFrameMain.SelectedPage Is NavPageNQL Or aView.UseNLQ Then
                    SearchType = ResourceText(324808)
                    AdvancedSearchString = RichEditNQLResult.Text
                    StandardSearch = False
                    NLQSearch = True
                End If
                ' When the search string is empty, the query is not rebuilt, so aConnection.Query
                ' keeps whatever it held before. The reserved-word pass and the NativeSQL wrapping
                ' at the end still run on that older text.
                If AdvancedSearchString <> "" Then
                    aConnection.Query = ""
                    aConnection.Where = ""
                    aConnection.Query = AdvancedSearchString
                    SummaryQuery = ""
                    GroupFieldList.Clear()

                    ' In the advanced route only group-type report fields, meaning Type matches
                    ' ResourceText(15329), are collected. Each Value() is kept once, in field
                    ' order.
                    For i = 0 To aView.ReportFields.Count - 1
                        If aView.ReportFields.Item(i).Type = ResourceText(15329) Then
                            If Not GroupFieldList.Contains(aView.ReportFields.Item(i).Value()) Then
                                GroupFieldList.Add(aView.ReportFields.Item(i).Value())
                            End If
                        End If
                    Next

                    ' VariableLookup runs for every parameter before any substitution starts, so
                    ' the substitution loop below sees the values it has looked up.
                    For i = 0 To aView.Parameters.Count - 1
                        VariableLookup(aView.Parameters(i))
                    Next

                    ' Replaces each parameter's name inside the advanced query text. Parameters
                    ' are handled in list order, so text that one parameter inserts can contain
                    ' another parameter's name; it is filled in here only if that parameter comes
                    ' later in the list.
                    For x = 0 To aView.Parameters.Count - 1

                        Dim aVP As New ViewParameter
                        aVP = aView.Parameters(x)

                        ' A non-empty column name from FindParameterVariableColumn means the
                        ' parameter is tied to a variable, and its value is replaced by the result
                        ' of FindParameterVariable before reserved words are checked.
                        Dim variablename As String = FindParameterVariableColumn(aVP.Name)
                        If variablename <> "" Then
                            aVP.Value = FindParameterVariable(aVP.Value, variablename)
                        End If

                        Dim rsvd As New Reserved

                        ' Tests the parameter value against each reserved-word pattern in order,
                        ' ignoring case. Only the first pattern that matches is acted on, because
                        ' of the Exit For below.
                        For j As Integer = 0 To rsvd.ReservedWords.Count - 1

                            Dim regexMatch As Match

                            regexMatch = System.Text.RegularExpressions.Regex.Match(aVP.Value, rsvd.ReservedWords(j), System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                            If regexMatch.Success Then

                                ' Strips a delimiter from the value before resolving it.
                                ' ResourceText(14636) is removed for non-Access sources and
                                ' ResourceText(19446) for Access sources.
                                If CurrentDataSource.IsAccess = False Then
                                    aVP.Value = aVP.Value.Replace(ResourceText(14636), "")
                                Else
                                    aVP.Value = aVP.Value.Replace(ResourceText(19446), "")
                                End If

                                ' Only parameters whose Type matches ResourceText(158958) have the
                                ' matched word resolved through DataBase.ReplaceReservedWord. The
                                ' resolved token then has the same delimiter stripped.
                                If aVP.Type = ResourceText(158958) Then

                                    Dim token As String = DataBase.ReplaceReservedWord(rsvd.ReservedWords(j), regexMatch.Value, aVP, aVP.Value, True)
                                    If CurrentDataSource.IsAccess = False Then
                                        token = token.Replace(ResourceText(14636), "")
                                    Else
                                        token = token.Replace(ResourceText(19446), "")
                                    End If
                                    Dim convertdate As Date

                                    ' If the token does not parse as a date, the value is left in
                                    ' its stripped form. If it does parse, it is formatted with
                                    ' DateFormat.
                                    If Date.TryParse(token, convertdate) Then
                                        aVP.Value = convertdate.ToString(aVP.DateFormat)

                                    ' The first case and Case Else give the same result as the
                                    ' assignment above. Only a DataType matching
                                    ' ResourceText(83673) or ResourceText(2865) differs: the
                                    ' formatted date is wrapped in ObjectIdentifier on both sides,
                                    ' so an identifier Q gives Q + formatted text + Q.
                                    Select Case aVP.DataType
                                        Case ResourceText(83606)

                                            aVP.Value = convertdate.ToString(aVP.DateFormat)

                                        Case ResourceText(83673), ResourceText(2865)

                                            aVP.Value = aVP.ObjectIdentifier + convertdate.ToString(aVP.DateFormat) + aVP.ObjectIdentifier

                                        Case Else
                                            aVP.Value = convertdate.ToString(aVP.DateFormat)
                                    End Select
                                    End If

                                End If

                                ' Stops after the first matching reserved word, so a value is
                                ' never resolved twice by different patterns.
                                Exit For

                            End If

                        Next

                        Dim tablecount As Integer = 0

                        ' When the value equals SuppressValue, every occurrence of the name is
                        ' removed. Otherwise the name becomes SQLStatement, and if override is
                        ' disabled, a second Replace fills in Value wherever SQLStatement itself
                        ' contained the name. For example, Name "@P", SQLStatement "col = @P" and
                        ' Value "5" give "col = 5".
                        If aVP.AllowSuppressSQL Then
                            If aVP.Value = aVP.SuppressValue Then
                                aConnection.Query = aConnection.Query.Replace(aVP.Name, "")
                            Else
                                aConnection.Query = aConnection.Query.Replace(aVP.Name, aVP.SQLStatement)
                                If aVP.QueryOverride_Enabled = False Then
                                    aConnection.Query = aConnection.Query.Replace(aVP.Name, aVP.Value)
                                End If
                            End If
                        Else
                            ' For parameters that cannot be suppressed, the name is replaced only
                            ' when QueryOverride_Enabled is False. With override enabled, the
                            ' placeholder stays in the query text.
                            If aVP.QueryOverride_Enabled = False Then
                                aConnection.Query = aConnection.Query.Replace(aVP.Name, aVP.Value)
                            End If
                        End If

                    Next

                    ' A second pass limited to parameters whose Name contains ResourceText(14732).
                    ' It catches those names when they still appear after the first pass, for
                    ' example when an earlier parameter's SQLStatement or Value introduced a
                    ' later-listed name that had already been processed.
                    For x As Integer = 0 To aView.Parameters.Count - 1

                        Dim aBVP As New ViewParameter

                        aBVP = aView.Parameters(x)

                        If aBVP.Name.Contains(ResourceText(14732)) Then
                            If aBVP.AllowSuppressSQL Then
                                If aBVP.Value = aBVP.SuppressValue Then
                                    aConnection.Query = aConnection.Query.Replace(aBVP.Name, "")
                                Else
                                    aConnection.Query = aConnection.Query.Replace(aBVP.Name, aBVP.SQLStatement)
                                    If aBVP.QueryOverride_Enabled = False Then
                                        aConnection.Query = aConnection.Query.Replace(aBVP.Name, aBVP.Value)
                                    End If
                                End If
                            Else
                                If aBVP.QueryOverride_Enabled = False Then
                                    aConnection.Query = aConnection.Query.Replace(aBVP.Name, aBVP.Value)
                                End If
                            End If
                        End If

                    Next

                    ' Final token swaps for the advanced query. ResourceText(364851) is replaced
                    ' again for every route just before the method ends.
                    aConnection.Query = aConnection.Query.Replace(ResourceText(14614), ResourceText(14629))
                    aConnection.Query = aConnection.Query.Replace(ResourceText(364851), ResourceText(8724))

                End If

            ElseIf CurrentDataSource.DeepSeeEngaged Then
                ' MDX route. The group text comes from CreateMDXGroupStatement, and the facts text
                ' comes from BracketChanger followed by ResourceText(364854).
                Dim mdxGroupString As String = CreateMDXGroupStatement()
                Dim facts As String = BracketChanger() + ResourceText(364854)
                ' With no group text but TLRowGroups nodes present, only the facts are selected.
                ' When TLRowGroups has no nodes, both this branch and the one below use the same
                ' group-only expression, so the facts are left out.
                If mdxGroupString = "" Then
                    If TLRowGroups.Nodes.Count > 0 Then
                        aConnection.Query = ResourceText(19227) + facts + ResourceText(364865) + aView.MDXCube + ResourceText(16191)
                    Else
                        aConnection.Query = ResourceText(19227) + mdxGroupString + ResourceText(364880) + aView.MDXCube + ResourceText(16191)
                    End If
                Else
                    ' With both group text and row-group nodes, the statement combines the group
                    ' text and the facts, joined by ResourceText(364905), against the view's
                    ' MDXCube.
                    If TLRowGroups.Nodes.Count > 0 Then
                        aConnection.Query = ResourceText(19227) + mdxGroupString + ResourceText(364905) + facts + ResourceText(364865) + aView.MDXCube + ResourceText(16191)
                    Else
                        aConnection.Query = ResourceText(19227) + mdxGroupString + ResourceText(364880) + aView.MDXCube + ResourceText(16191)
                    End If
                End If

            Else

                ' Standard route. The connection parts are cleared first because StrTableName,
                ' Query and Where are built below by appending to their current contents.
                aConnection.ExplicitLinking = False
                aConnection.SortStatement = ""
                aConnection.FromStatement = ""
                aConnection.VDMSearchString = ""
                aConnection.Query = ""
                aConnection.Where = ""
                aConnection.StrTableName = ""
                aConnection.FilterStatement = ""

                ' GroupList and SummaryList are given new instances rather than being cleared, so
                ' any code still holding the old lists keeps their old contents.
                SummaryData = Nothing
                SelectedFields.Clear()
                HiddenFields.Clear()
                AggregateFilters.Clear()
                GroupList = New List(Of GroupItem)
                SummaryList = New List(Of SummaryItem)

                GridColumnList.Clear()
                ColumnCaptions.Clear()
                ColumnFormats.Clear()
                ColumnWidths.Clear()
                ColumnTypes.Clear()
                ' BuildFilterStatement must run after FilterStatement is cleared above and before
                ' the Where text is taken from it further down.
                BuildFilterStatement(aConnection, True)

                ' For Web API reports, a parameter flagged as VariableFilter whose Value equals
                ' the Name of one of the view's VariableFilters takes that filter's Statement as
                ' its value.
                If CurrentReport.WebAPI Then
                    For i As Integer = 0 To CurrentReport.View.Parameters.Count - 1
                        For j As Integer = 0 To CurrentReport.View.VariableFilters.Count - 1
                            If CurrentReport.View.Parameters(i).VariableFilter = True Then
                                If CurrentReport.View.Parameters(i).Value = CurrentReport.View.VariableFilters(j).Name Then
                                    CurrentReport.View.Parameters(i).Value = CurrentReport.View.VariableFilters(j).Statement
                                End If
                            End If
                        Next
                    Next
                End If

                ' Holds the rendered FROM entries for the VDMSourceTables route. Each entry's full
                ' text is its key, so a table reached more than once is listed only once, at its
                ' first position.
                Dim tablelist As New List(Of String)

                ' With no VDMSourceTables, the FROM list is built straight from ReportTables. Only
                ' tables whose Connection matches this connection, or is empty, are used, and
                ' tables of other connections are skipped.
                If CurrentReport.View.VDMSourceTables.Count = 0 Then

                    For i As Integer = 0 To CurrentReport.View.ReportTables.Count - 1
                        If CurrentReport.View.ReportTables.Item(i).Connection = aConnection.ConnectionName Then
                            ' The last table in ReportTables gets no trailing ResourceText(8711)
                            ' separator. Every other included table is followed by one.
                            If i = (CurrentReport.View.ReportTables.Count - 1) Then
                                ' Command tables are rendered as ResourceText(3521) +
                                ' ReturnCommandText + the joiner chosen by CommandHasParameters +
                                ' TableAlias. Each one visited increments
                                ' UsageStats.CommandTableUsed.
                                If CurrentReport.View.ReportTables.Item(i).CommandTable Then
                                    UsageStats.CommandTableUsed += 1
                                    If CommandHasParameters Then
                                        aConnection.StrTableName = aConnection.StrTableName + ResourceText(3521) + CurrentReport.View.ReportTables.Item(i).ReturnCommandText(aConnection) + ResourceText(264283) + CurrentReport.View.ReportTables.Item(i).TableAlias
                                    Else
                                        aConnection.StrTableName = aConnection.StrTableName + ResourceText(3521) + CurrentReport.View.ReportTables.Item(i).ReturnCommandText(aConnection) + ResourceText(17684) + CurrentReport.View.ReportTables.Item(i).TableAlias
                                    End If
                                Else
                                    ' Plain tables go through TableNameWithAlias, which receives
                                    ' the view's UseAliasInQuery setting to decide the rendering.
                                    aConnection.StrTableName = aConnection.StrTableName & TableNameWithAlias(CurrentReport.View.ReportTables.Item(i).TableName, CurrentReport.View.ReportTables.Item(i).TableAlias, CurrentReport.View.UseAliasInQuery)
                                End If

                            Else

                                If CurrentReport.View.ReportTables.Item(i).CommandTable Then
                                    UsageStats.CommandTableUsed += 1
                                    If CommandHasParameters Then
                                        aConnection.StrTableName = aConnection.StrTableName + ResourceText(3521) + CurrentReport.View.ReportTables.Item(i).ReturnCommandText(aConnection) + ResourceText(264283) + CurrentReport.View.ReportTables.Item(i).TableAlias + ResourceText(8711)
                                    Else
                                        aConnection.StrTableName = aConnection.StrTableName + ResourceText(3521) + CurrentReport.View.ReportTables.Item(i).ReturnCommandText(aConnection) + ResourceText(17684) + CurrentReport.View.ReportTables.Item(i).TableAlias + ResourceText(8711)
                                    End If
                                Else
                                    aConnection.StrTableName = aConnection.StrTableName & TableNameWithAlias(CurrentReport.View.ReportTables.Item(i).TableName, CurrentReport.View.ReportTables.Item(i).TableAlias, CurrentReport.View.UseAliasInQuery) & ResourceText(8711)
                                End If

                            End If

                        ElseIf CurrentReport.View.ReportTables.Item(i).Connection Is Nothing Or CurrentReport.View.ReportTables.Item(i).Connection = "" Then

                            If i = (CurrentReport.View.ReportTables.Count - 1) Then

                                If CurrentReport.View.ReportTables.Item(i).CommandTable Then
                                    UsageStats.CommandTableUsed += 1
                                    If CommandHasParameters Then
                                        aConnection.StrTableName = aConnection.StrTableName + ResourceText(3521) + CurrentReport.View.ReportTables.Item(i).ReturnCommandText(aConnection) + ResourceText(264283) + CurrentReport.View.ReportTables.Item(i).TableAlias
                                    Else
                                        aConnection.StrTableName = aConnection.StrTableName + ResourceText(3521) + CurrentReport.View.ReportTables.Item(i).ReturnCommandText(aConnection) + ResourceText(17684) + CurrentReport.View.ReportTables.Item(i).TableAlias
                                    End If
                                Else
                                    aConnection.StrTableName = aConnection.StrTableName & TableNameWithAlias(CurrentReport.View.ReportTables.Item(i).TableName, CurrentReport.View.ReportTables.Item(i).TableAlias, CurrentReport.View.UseAliasInQuery)
                                End If

                            Else

                                If CurrentReport.View.ReportTables.Item(i).CommandTable Then
                                    UsageStats.CommandTableUsed += 1
                                    If CommandHasParameters Then
                                        aConnection.StrTableName = aConnection.StrTableName + ResourceText(3521) + CurrentReport.View.ReportTables.Item(i).ReturnCommandText(aConnection) + ResourceText(264283) + CurrentReport.View.ReportTables.Item(i).TableAlias + ResourceText(8711)
                                    Else
                                        aConnection.StrTableName = aConnection.StrTableName + ResourceText(3521) + CurrentReport.View.ReportTables.Item(i).ReturnCommandText(aConnection) + ResourceText(17684) + CurrentReport.View.ReportTables.Item(i).TableAlias + ResourceText(8711)
                                    End If
                                Else
                                    aConnection.StrTableName = aConnection.StrTableName & TableNameWithAlias(CurrentReport.View.ReportTables.Item(i).TableName, CurrentReport.View.ReportTables.Item(i).TableAlias, CurrentReport.View.UseAliasInQuery) & ResourceText(8711)
                                End If

                            End If

                        End If

                    Next

                Else

                    ' Walks each VDMSourceTable and then every table reached through its Links.
                    ' Linked tables are resolved by DestinationTable through GetVDMTable and go
                    ' through the same connection filter and de-duplication.
                    For i As Integer = 0 To CurrentReport.View.VDMSourceTables.Count - 1

                        If CurrentReport.View.VDMSourceTables.Item(i).CommandTable Then

                            ' The usage counter rises for every command table visited, including
                            ' duplicates that are not added again and tables belonging to other
                            ' connections.
                            UsageStats.CommandTableUsed += 1
                            If CommandHasParameters Then
                                If CurrentReport.View.VDMSourceTables.Item(i).Connection = aConnection.ConnectionName Then
                                    If Not tablelist.Contains(ResourceText(3521) + CurrentReport.View.VDMSourceTables.Item(i).ReturnCommandText(aConnection) + ResourceText(264283) + CurrentReport.View.VDMSourceTables.Item(i).TableAlias) Then
                                        tablelist.Add(ResourceText(3521) + CurrentReport.View.VDMSourceTables.Item(i).ReturnCommandText(aConnection) + ResourceText(264283) + CurrentReport.View.VDMSourceTables.Item(i).TableAlias)
                                    End If
                                ElseIf CurrentReport.View.VDMSourceTables.Item(i).Connection Is Nothing Or CurrentReport.View.VDMSourceTables.Item(i).Connection = "" Then
                                    If Not tablelist.Contains(ResourceText(3521) + CurrentReport.View.VDMSourceTables.Item(i).ReturnCommandText(aConnection) + ResourceText(264283) + CurrentReport.View.VDMSourceTables.Item(i).TableAlias) Then
                                        tablelist.Add(ResourceText(3521) + CurrentReport.View.VDMSourceTables.Item(i).ReturnCommandText(aConnection) + ResourceText(264283) + CurrentReport.View.VDMSourceTables.Item(i).TableAlias)
                                    End If
                                End If
                            Else
                                If CurrentReport.View.VDMSourceTables.Item(i).Connection = aConnection.ConnectionName Then
                                    If Not tablelist.Contains(ResourceText(3521) + CurrentReport.View.VDMSourceTables.Item(i).ReturnCommandText(aConnection) + ResourceText(17684) + CurrentReport.View.VDMSourceTables.Item(i).TableAlias) Then
                                        tablelist.Add(ResourceText(3521) + CurrentReport.View.VDMSourceTables.Item(i).ReturnCommandText(aConnection) + ResourceText(17684) + CurrentReport.View.VDMSourceTables.Item(i).TableAlias)
                                    End If
                                ElseIf CurrentReport.View.VDMSourceTables.Item(i).Connection Is Nothing Or CurrentReport.View.VDMSourceTables.Item(i).Connection = "" Then
                                    If Not tablelist.Contains(ResourceText(3521) + CurrentReport.View.VDMSourceTables.Item(i).ReturnCommandText(aConnection) + ResourceText(17684) + CurrentReport.View.VDMSourceTables.Item(i).TableAlias) Then
                                        tablelist.Add(ResourceText(3521) + CurrentReport.View.VDMSourceTables.Item(i).ReturnCommandText(aConnection) + ResourceText(17684) + CurrentReport.View.VDMSourceTables.Item(i).TableAlias)
                                    End If
                                End If
                            End If
                        Else
                            ' For plain tables the duplicate check comes before the connection
                            ' check. A table that is already listed is skipped whatever its
                            ' connection.
                            If Not tablelist.Contains(TableNameWithAlias(CurrentReport.View.VDMSourceTables.Item(i).TableName, CurrentReport.View.VDMSourceTables.Item(i).TableAlias, CurrentReport.View.UseAliasInQuery)) Then
                                If CurrentReport.View.VDMSourceTables.Item(i).Connection = aConnection.ConnectionName Then
                                    tablelist.Add(TableNameWithAlias(CurrentReport.View.VDMSourceTables.Item(i).TableName, CurrentReport.View.VDMSourceTables.Item(i).TableAlias, CurrentReport.View.UseAliasInQuery))
                                ElseIf CurrentReport.View.VDMSourceTables.Item(i).Connection Is Nothing Or CurrentReport.View.VDMSourceTables.Item(i).Connection = "" Then
                                    tablelist.Add(TableNameWithAlias(CurrentReport.View.VDMSourceTables.Item(i).TableName, CurrentReport.View.VDMSourceTables.Item(i).TableAlias, CurrentReport.View.UseAliasInQuery))
                                End If
                            End If
                        End If

                        ' Adds the destination of every link of this source table, so joined
                        ' tables appear in the FROM list even when they are not source tables
                        ' themselves.
                        For j As Integer = 0 To CurrentReport.View.VDMSourceTables.Item(i).Links.Count - 1
                            Dim atable As VDMTable = GetVDMTable(CurrentReport.View, CurrentReport.View.VDMSourceTables.Item(i).Links.Item(j).DestinationTable)
                            If atable.CommandTable Then
                                UsageStats.CommandTableUsed += 1
                                If CommandHasParameters Then
                                    If atable.Connection = aConnection.ConnectionName Then
                                        If Not tablelist.Contains(ResourceText(3521) + atable.ReturnCommandText(aConnection) + ResourceText(264283) + atable.TableAlias) Then
                                            tablelist.Add(ResourceText(3521) + atable.ReturnCommandText(aConnection) + ResourceText(264283) + atable.TableAlias)
                                        End If
                                    ElseIf atable.Connection Is Nothing Or atable.Connection = "" Then
                                        If Not tablelist.Contains(ResourceText(3521) + atable.ReturnCommandText(aConnection) + ResourceText(264283) + atable.TableAlias) Then
                                            tablelist.Add(ResourceText(3521) + atable.ReturnCommandText(aConnection) + ResourceText(264283) + atable.TableAlias)
                                        End If
                                    End If
                                Else
                                    If atable.Connection = aConnection.ConnectionName Then
                                        If Not tablelist.Contains(ResourceText(3521) + atable.ReturnCommandText(aConnection) + ResourceText(17684) + atable.TableAlias) Then
                                            tablelist.Add(ResourceText(3521) + atable.ReturnCommandText(aConnection) + ResourceText(17684) + atable.TableAlias)
                                        End If
                                    ElseIf atable.Connection Is Nothing Or atable.Connection = "" Then
                                        If Not tablelist.Contains(ResourceText(3521) + atable.ReturnCommandText(aConnection) + ResourceText(17684) + atable.TableAlias) Then
                                            tablelist.Add(ResourceText(3521) + atable.ReturnCommandText(aConnection) + ResourceText(17684) + atable.TableAlias)
                                        End If
                                    End If
                                End If
                            Else
                                If Not tablelist.Contains(TableNameWithAlias(atable.TableName, atable.TableAlias, CurrentReport.View.UseAliasInQuery)) Then
                                    If atable.Connection = aConnection.ConnectionName Then
                                        tablelist.Add(TableNameWithAlias(atable.TableName, atable.TableAlias, CurrentReport.View.UseAliasInQuery))
                                    ElseIf atable.Connection Is Nothing Or atable.Connection = "" Then
                                        tablelist.Add(TableNameWithAlias(atable.TableName, atable.TableAlias, CurrentReport.View.UseAliasInQuery))
                                    End If
                                End If
                            End If

                        Next

                    Next

                    ' Joins the collected entries with ResourceText(8711) between them and none
                    ' after the last. For example, three entries A, B and C give A + sep + B + sep
                    ' + C.
                    For i As Integer = 0 To tablelist.Count - 1
                        If i = tablelist.Count - 1 Then
                            aConnection.StrTableName = aConnection.StrTableName + tablelist.Item(i)
                        Else
                            aConnection.StrTableName = aConnection.StrTableName + tablelist.Item(i) + ResourceText(8711)
                        End If
                    Next

                End If

                ' GroupFieldList is rebuilt for the standard route using only the fields that
                ' belong to this connection.
                GroupFieldList.Clear()

                ' Builds the select list from report fields whose Connection equals this
                ' connection or is empty. The AndAlso guard keeps a field with an empty connection
                ' out of the first branch, so it is handled only by the ElseIf.
                For i As Integer = 0 To aView.ReportFields.Count - 1

                    If aView.ReportFields.Item(i).Connection <> "" AndAlso aView.ReportFields.Item(i).Connection = aConnection.ConnectionName Then
                        Dim stringvalue As String = aView.ReportFields.Item(i).Value()

                        ' Group-type fields enter GroupFieldList once each. Every included field
                        ' is added to SelectedFields, duplicates included, using its Value() text
                        ' from before any custom-function rewrite.
                        If aView.ReportFields.Item(i).Type = ResourceText(15329) Then
                            If Not GroupFieldList.Contains(stringvalue) Then GroupFieldList.Add(stringvalue)
                            SelectedFields.Add(stringvalue)
                        Else
                            SelectedFields.Add(stringvalue)
                        End If

                        ' Fields whose Type matches ResourceText(102843) are emitted as their
                        ' CustomFunction wrapped around Field instead of their Value(). Each
                        ' emitted column is formatted by FieldFormatter and followed by
                        ' ResourceText(8732).
                        If aView.ReportFields.Item(i).Type = ResourceText(102843) Then
                            stringvalue = ResourceText(3521) + aView.ReportFields.Item(i).CustomFunction + ResourceText(17684) + aView.ReportFields.Item(i).Field
                        End If

                        aConnection.Query = aConnection.Query & FieldFormatter.FormatFieldName(stringvalue) & ResourceText(8732)

                    ElseIf aView.ReportFields.Item(i).Connection = "" Then
                        Dim stringvalue As String = aView.ReportFields.Item(i).Value()

                        If aView.ReportFields.Item(i).Type = ResourceText(15329) Then
                            If Not GroupFieldList.Contains(stringvalue) Then GroupFieldList.Add(stringvalue)
                            SelectedFields.Add(stringvalue)
                        Else
                            SelectedFields.Add(stringvalue)
                        End If

                        If aView.ReportFields.Item(i).Type = ResourceText(102843) Then
                            stringvalue = ResourceText(3521) + aView.ReportFields.Item(i).CustomFunction + ResourceText(17684) + aView.ReportFields.Item(i).Field
                        End If

                        aConnection.Query = aConnection.Query & FieldFormatter.FormatFieldName(stringvalue) & ResourceText(8732)

                    End If

                Next

                ' Adds MDS-linked fields of this connection that are not already report fields.
                ' Unlike report fields, they are appended raw, without FieldFormatter.
                For i As Integer = 0 To aView.MDSLinkedFields.Count - 1
                    If aView.MDSLinkedFields.Item(i).Connection = aConnection.ConnectionName Then
                        If Not aView.ReportFields.Contains(aView.MDSLinkedFields.Item(i)) Then
                            aConnection.Query = aConnection.Query + aView.MDSLinkedFields.Item(i).Value() + ResourceText(8732)
                        End If
                    End If
                Next

                ' Removes the separator left after the last column by cutting the final two
                ' characters when the query ends with ResourceText(8732).
                If aConnection.Query.EndsWith(ResourceText(8732)) Then
                    aConnection.Query = aConnection.Query.Substring(0, aConnection.Query.Length - 2)
                End If

                ' Mid is 1-based, so starting at position 3 drops the first two characters of a
                ' leading separator.
                If aConnection.StrTableName.StartsWith(ResourceText(8732)) Then
                    aConnection.StrTableName = Mid(aConnection.StrTableName, 3, aConnection.StrTableName.Length)
                End If

                ' The WHERE text comes from the txtFilterStatement box when the view uses an
                ' advanced query, and otherwise from the FilterStatement built earlier. In both
                ' cases ResourceText(12905) is replaced with ResourceText(8724).
                If CurrentReport.View.UseAdvancedQuery Then
                    aConnection.Where = txtFilterStatement.Text.Replace(ResourceText(12905), ResourceText(8724))
                Else
                    aConnection.Where = aConnection.FilterStatement.Replace(ResourceText(12905), ResourceText(8724))
                End If

                ' Same lookup as in the advanced route, repeated so that the standard route also
                ' substitutes current values.
                For i As Integer = 0 To aView.Parameters.Count - 1
                    VariableLookup(aView.Parameters(i))
                Next

                For x As Integer = 0 To aView.Parameters.Count - 1

                    Dim aVP As New ViewParameter
                    aVP = aView.Parameters(x)

                    ' Parameters with QueryOverride_Enabled are skipped entirely here, including
                    ' reserved-word resolution, whereas the advanced route still resolves their
                    ' values. In this route substitution targets only the Where text.
                    If Not aVP.QueryOverride_Enabled = True Then

                        Dim variablename As String = FindParameterVariableColumn(aVP.Name)
                        If variablename <> "" Then
                            aVP.Value = FindParameterVariable(aVP.Value, variablename)
                        End If

                        Dim rsvd As New Reserved

                        ' Same first-match reserved-word resolution as in the advanced route,
                        ' including the delimiter stripping and date formatting.
                        For j As Integer = 0 To rsvd.ReservedWords.Count - 1

                            Dim regexMatch As Match

                            regexMatch = System.Text.RegularExpressions.Regex.Match(aVP.Value, rsvd.ReservedWords(j), System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                            If regexMatch.Success Then

                                If CurrentDataSource.IsAccess = False Then
                                    aVP.Value = aVP.Value.Replace(ResourceText(14636), "")
                                Else
                                    aVP.Value = aVP.Value.Replace(ResourceText(19446), "")
                                End If

                                If aVP.Type = ResourceText(158958) Then

                                    Dim token As String = DataBase.ReplaceReservedWord(rsvd.ReservedWords(j), regexMatch.Value, aVP, aVP.Value, True)
                                    If CurrentDataSource.IsAccess = False Then
                                        token = token.Replace(ResourceText(14636), "")
                                    Else
                                        token = token.Replace(ResourceText(19446), "")
                                    End If
                                    Dim convertdate As Date

                                    If Date.TryParse(token, convertdate) Then
                                        aVP.Value = convertdate.ToString(aVP.DateFormat)

                                    Select Case aVP.DataType
                                        Case ResourceText(83606)

                                            aVP.Value = convertdate.ToString(aVP.DateFormat)

                                        Case ResourceText(83673), ResourceText(2865)

                                            aVP.Value = aVP.ObjectIdentifier + convertdate.ToString(aVP.DateFormat) + aVP.ObjectIdentifier

                                        Case Else
                                            aVP.Value = convertdate.ToString(aVP.DateFormat)
                                    End Select
                                    End If

                                End If

                                Exit For

                            End If

                        Next

                        Dim tablecount As Integer = 0

                        ' Because override parameters were filtered out above, Value is
                        ' substituted unconditionally here. After SQLStatement is inserted, a
                        ' second Replace fills in any occurrence of the name that SQLStatement
                        ' carried.
                        If aVP.AllowSuppressSQL Then
                            If aVP.Value = aVP.SuppressValue Then
                                aConnection.Where = aConnection.Where.Replace(aVP.Name, "")
                            Else
                                aConnection.Where = aConnection.Where.Replace(aVP.Name, aVP.SQLStatement)
                                aConnection.Where = aConnection.Where.Replace(aVP.Name, aVP.Value)
                            End If
                        Else
                            aConnection.Where = aConnection.Where.Replace(aVP.Name, aVP.Value)
                        End If

                    End If

                Next

                ' With AdvancedFilteringOption on a non-Access source, the Where text is split on
                ' '#'. Pieces that contain ResourceText(159378) and begin, ignoring case, with one
                ' of the listed prefixes move to AggregateFilters with a fixed number of leading
                ' characters removed. Such pieces matching no prefix are dropped.
                If aConnection.Where.Contains(ResourceText(19446)) And Not CurrentDataSource.IsAccess And CurrentReport.View.AdvancedFilteringOption Then
                    Dim strFilterStatement As String = ""
                    Dim FilterArray() As String = aConnection.Where.Split("#")
                    For i As Integer = 0 To FilterArray.Count - 1
                        If FilterArray(i).Contains(ResourceText(159378)) Then
                            If FilterArray(i).ToUpper.StartsWith(ResourceText(364920)) Then
                                AggregateFilters.Add(FilterArray(i).Substring(4))
                            ElseIf FilterArray(i).ToUpper.StartsWith(ResourceText(15606)) Then
                                AggregateFilters.Add(FilterArray(i).Substring(5))
                            ElseIf FilterArray(i).ToUpper.StartsWith(ResourceText(364929)) Then
                                AggregateFilters.Add(FilterArray(i).Substring(4))
                            ElseIf FilterArray(i).ToUpper.StartsWith(ResourceText(364938)) Then
                                AggregateFilters.Add(FilterArray(i).Substring(4))
                            ElseIf FilterArray(i).ToUpper.StartsWith(ResourceText(364938)) Then
                                AggregateFilters.Add(FilterArray(i).Substring(4))
                            ElseIf FilterArray(i).ToUpper.StartsWith(ResourceText(364947)) Then
                                AggregateFilters.Add(FilterArray(i).Substring(3))
                            End If
                        Else
                            ' The remaining non-empty pieces are joined with ResourceText(8724).
                            ' For example, pieces "A", "B" and "" give A + sep + B. A first kept
                            ' piece at an index above zero still gets a leading separator.
                            If Not FilterArray(i) = "" Then
                                If i = 0 Then
                                    strFilterStatement += FilterArray(i)
                                Else
                                    strFilterStatement += ResourceText(8724) + FilterArray(i)
                                End If
                            End If
                        End If
                    Next
                    aConnection.Where = strFilterStatement
                End If

                ' LinkBuilder produces the link text for this connection, which is placed either
                ' in the FROM clause or in the WHERE clause below.
                aConnection.LinkStmt = LinkBuilder.BuildLinkStatement(aConnection)

                Dim TableNameList As New List(Of String)
                ' When aliases are off, or the connection Type matches ResourceText(121986), alias
                ' references in the link text are turned back into table names. A standalone alias
                ' between separators is removed, and a qualified alias is replaced by the table
                ' name. Only the first table with a given name is processed.
                If aView.UseAliasInQuery = False Or aConnection.DConnection.Type = ResourceText(121986) Then
                    For i As Integer = 0 To CurrentReport.View.ReportTables.Count - 1
                        If CurrentReport.View.ReportTables(i).Connection = aConnection.ConnectionName Or CurrentReport.View.ReportTables(i).Connection = "" Then
                            If Not TableNameList.Contains(CurrentReport.View.ReportTables(i).TableName) Then
                                aConnection.LinkStmt = aConnection.LinkStmt.Replace(ResourceText(8724) + CurrentReport.View.ReportTables(i).TableAlias + ResourceText(8724), ResourceText(8724))
                                aConnection.LinkStmt = aConnection.LinkStmt.Replace(ResourceText(8724) + CurrentReport.View.ReportTables(i).TableAlias + ResourceText(16185), ResourceText(8724) + CurrentReport.View.ReportTables(i).TableName + ResourceText(16185))
                                TableNameList.Add(CurrentReport.View.ReportTables(i).TableName)
                            End If
                        End If
                    Next
                End If

                ' InStr with CompareMethod.Text finds ResourceText(364954) regardless of case, and
                ' a non-zero position marks explicit linking. In that case FromStatement, which
                ' was cleared earlier, becomes ResourceText(363181) followed by the link text, so
                ' the table list in StrTableName is not placed in it here.
                If InStr(aConnection.LinkStmt, ResourceText(364954), CompareMethod.Text) Then
                    If aConnection.LinkStmt.StartsWith(ResourceText(363181)) Then
                        aConnection.LinkStmt = Mid(aConnection.LinkStmt, 7, aConnection.LinkStmt.Length)
                    End If
                    aConnection.ExplicitLinking = True

                    If aConnection.StrTableName.StartsWith(ResourceText(8732)) Then
                        aConnection.StrTableName = Mid(aConnection.StrTableName, 3, aConnection.StrTableName.Length)
                    End If

                    If aConnection.StrTableName.StartsWith(ResourceText(363181)) Then
                        aConnection.StrTableName = Mid(aConnection.StrTableName, 7, aConnection.StrTableName.Length)
                    End If
                    aConnection.FromStatement = ResourceText(363181) + aConnection.FromStatement + aConnection.LinkStmt
                Else
                    aConnection.FromStatement = aConnection.StrTableName
                    aConnection.Where = aConnection.Where + ResourceText(15606) + aConnection.LinkStmt
                End If


                ' Removes a trailing ResourceText(15606) by cutting the last five characters.
                If aConnection.FromStatement.EndsWith(ResourceText(15606)) Then
                    aConnection.FromStatement = aConnection.FromStatement.Substring(0, aConnection.FromStatement.Length - 5)
                End If

                ' INORDER replaces every ResourceText(363181) in FromStatement with
                ' ResourceText(364963).
                If CurrentReport.View.INORDER Then aConnection.FromStatement = aConnection.FromStatement.Replace(ResourceText(363181), ResourceText(364963))
                ' With CSSorting, group sorts are produced into SortSections by GetGroupSorts.
                ' This method assigns SortStatement only in the other branch, through
                ' ReturnSortStatement.
                If CurrentReport.View.CSSorting Then
                    SortSections = GetGroupSorts(aConnection, False)
                Else
                    aConnection.SortStatement = ReturnSortStatement(aConnection, False)
                End If

                ' Trims trailing and leading ResourceText(8732) from SortStatement. SortSections
                ' is trimmed alongside only for the trailing case when CSSorting is on, and it is
                ' trimmed again by the independent checks that follow.
                If aConnection.SortStatement.EndsWith(ResourceText(8732)) Then
                    aConnection.SortStatement = aConnection.SortStatement.Substring(0, aConnection.SortStatement.Length - 2)
                    If CurrentReport.View.CSSorting Then SortSections = SortSections.Substring(0, SortSections.Length - 2)
                End If

                If aConnection.SortStatement.StartsWith(ResourceText(8732)) Then
                    aConnection.SortStatement = Mid(aConnection.SortStatement, 2, aConnection.SortStatement.Length)
                    SortSections = Mid(SortSections, 2, SortSections.Length)
                End If
                If SortSections.EndsWith(ResourceText(8732)) Then
                    SortSections = SortSections.Substring(0, SortSections.Length - 2)
                End If
                If SortSections.StartsWith(ResourceText(8732)) Then
                    SortSections = Mid(SortSections, 2, SortSections.Length)
                End If

                ' The ResourceText(363209) prefix is added only when there is sort text, so an
                ' empty sort adds nothing to the query.
                If aConnection.SortStatement.Length > 0 Then
                    aConnection.SortStatement = ResourceText(363209) + aConnection.SortStatement
                End If


                ' For a SelectedProduct matching ResourceText(21826) whose table list contains
                ' either ResourceText(352623) or ResourceText(364994), the ManageMedOption values
                ' ResourceText(30164) and ResourceText(30179) each append their own condition. The
                ' variant used depends on whether Where already ends with ResourceText(364920).
                If aConnection.DConnection.SelectedProduct = ResourceText(21826) Then
                    If aConnection.StrTableName.Contains(ResourceText(352623)) Or aConnection.StrTableName.Contains(ResourceText(364994)) Then
                        If aView.ManageMedOption = ResourceText(30164) Then
                            If aConnection.Where.EndsWith(ResourceText(364920)) Then
                                aConnection.Where = aConnection.Where + ResourceText(365029)
                            Else
                                aConnection.Where = aConnection.Where + ResourceText(365126)
                            End If
                        End If
                        If aView.ManageMedOption = ResourceText(30179) Then
                            If aConnection.Where.EndsWith(ResourceText(364920)) Then
                                aConnection.Where = aConnection.Where + ResourceText(365233)
                            Else
                                aConnection.Where = aConnection.Where + ResourceText(365278)
                            End If
                        End If

                    End If
                End If


                ' Trims a dangling ResourceText(15606) from either end of Where. Mid starting at
                ' position 5 drops the first four characters.
                If aConnection.Where.EndsWith(ResourceText(15606)) Then
                    aConnection.Where = aConnection.Where.Substring(0, aConnection.Where.Length - 5)
                End If

                If aConnection.Where.StartsWith(ResourceText(15606)) Then
                    aConnection.Where = Mid(aConnection.Where, 5, aConnection.Where.Length)
                End If

                ' Non-empty Where text gets a leading ResourceText(8724) when it contains
                ' ResourceText(365333), and ResourceText(363194) otherwise. An empty Where adds
                ' nothing.
                If aConnection.Where.Length > 0 Then
                    If aConnection.Where.Contains(ResourceText(365333)) Then
                        aConnection.Where = ResourceText(8724) + aConnection.Where
                    Else
                        aConnection.Where = ResourceText(363194) + aConnection.Where
                    End If
                End If


                If aConnection.StrTableName.StartsWith(ResourceText(8732)) Then
                    aConnection.StrTableName = Mid(aConnection.StrTableName, 3, aConnection.StrTableName.Length)
                End If

                ' For implicit linking, FromStatement is set to ResourceText(363181) +
                ' StrTableName unless the table list already starts with that text.
                If aConnection.ExplicitLinking = False And aConnection.StrTableName.StartsWith(ResourceText(363181)) = False Then
                    aConnection.FromStatement = ResourceText(363181) + aConnection.StrTableName
                End If

                ' In the select list, each occurrence of a custom-function field's Value() becomes
                ' the function wrapped around Field. This is a plain substring replace, so any
                ' other text containing the same value changes too.
                For i As Integer = 0 To aView.ReportFields.Count - 1

                    If aView.ReportFields.Item(i).CustomFunction <> "" Then

                        aConnection.Query = aConnection.Query.Replace(aView.ReportFields.Item(i).Value(), ResourceText(3521) + aView.ReportFields.Item(i).CustomFunction + ResourceText(17684) + aView.ReportFields.Item(i).Field)

                    End If

                Next

                ' In Where, the same field text becomes the function name followed by
                ' ResourceText(3524) instead, so Field is not inserted there.
                For i As Integer = 0 To aView.ReportFields.Count - 1

                    If aView.ReportFields.Item(i).CustomFunction <> "" Then

                        aConnection.Where = aConnection.Where.Replace(aView.ReportFields.Item(i).Value(), ResourceText(3521) + aView.ReportFields.Item(i).CustomFunction + ResourceText(3524))

                    End If

                Next

                ' When aliases are used, every occurrence of each distinct table name in Query,
                ' Where and SortStatement is replaced by the alias. The replacement is
                ' case-sensitive and substring-based, so a table name that appears inside a longer
                ' identifier is replaced there as well.
                Dim TableNames As New List(Of String)
                For i As Integer = 0 To CurrentReport.View.ReportTables.Count - 1
                    If aView.UseAliasInQuery Then
                        If CurrentReport.View.ReportTables(i).Connection = aConnection.ConnectionName Or CurrentReport.View.ReportTables(i).Connection = "" Then
                            If Not TableNames.Contains(CurrentReport.View.ReportTables(i).TableName) Then
                                aConnection.Query = aConnection.Query.Replace(CurrentReport.View.ReportTables(i).TableName, CurrentReport.View.ReportTables(i).TableAlias)
                                aConnection.Where = aConnection.Where.Replace(CurrentReport.View.ReportTables(i).TableName, CurrentReport.View.ReportTables(i).TableAlias)
                                aConnection.SortStatement = aConnection.SortStatement.Replace(CurrentReport.View.ReportTables(i).TableName, CurrentReport.View.ReportTables(i).TableAlias)
                                TableNames.Add(CurrentReport.View.ReportTables(i).TableName)
                            End If
                        End If
                    End If
                Next

                ' Assembles the final statement in the order: select prefix, field list, FROM,
                ' WHERE, ORDER. Distinct takes priority, so LimitRows is ignored when
                ' chkSelectDistinct is checked.
                If chkSelectDistinct.Checked Then
                    aConnection.Query = ResourceText(365344) + aConnection.Query + aConnection.FromStatement + aConnection.Where + aConnection.SortStatement
                Else
                    If LimitRows Then
                        ' Connection types matching ResourceText(103429) or ResourceText(122688),
                        ' PostgreSQL connections, and providers containing ResourceText(365377)
                        ' get the row limit as a suffix. With RowLimit 100, CStr inserts "100"
                        ' after ResourceText(365384).
                        If aConnection.DConnection.Type = ResourceText(103429) Or aConnection.DConnection.PostgreSQL Or aConnection.DConnection.Type = ResourceText(122688) Or ProviderName.Contains(ResourceText(365377)) Then
                            aConnection.Query = ResourceText(19227) + aConnection.Query + aConnection.FromStatement + aConnection.Where + aConnection.SortStatement + ResourceText(365384) + CStr(RowLimit)
                        ElseIf aConnection.DConnection.ReturnType = ResourceText(122728) Then
                            ' The command-parameter ReturnType gets its own suffix form that wraps
                            ' RowLimit. Every other connection puts the limit in a prefix, after
                            ' ResourceText(365447).
                            aConnection.Query = ResourceText(19227) + aConnection.Query + aConnection.FromStatement + aConnection.Where + aConnection.SortStatement + ResourceText(365399) + CStr(RowLimit) + ResourceText(365426)
                        Else
                            aConnection.Query = ResourceText(365447) + CStr(RowLimit) + ResourceText(8724) + aConnection.Query + aConnection.FromStatement + aConnection.Where + aConnection.SortStatement
                        End If
                    Else
                        aConnection.Query = ResourceText(19227) + aConnection.Query + aConnection.FromStatement + aConnection.Where + aConnection.SortStatement
                    End If
                End If

                ' After assembly, parameters whose names contain ResourceText(14732) are
                ' substituted both here and in the form-level DetailQuery, which this method does
                ' not build. Override parameters are left as placeholders.
                For x As Integer = 0 To aView.Parameters.Count - 1

                    Dim aVP As New ViewParameter
                    aVP = aView.Parameters(x)

                    If Not aVP.QueryOverride_Enabled = True Then

                        If aVP.Name.Contains(ResourceText(14732)) Then
                            If aVP.AllowSuppressSQL Then
                                If aVP.Value = aVP.SuppressValue Then
                                    aConnection.Query = aConnection.Query.Replace(aVP.Name, "")
                                    DetailQuery = DetailQuery.Replace(aVP.Name, "")
                                Else
                                    aConnection.Query = aConnection.Query.Replace(aVP.Name, aVP.SQLStatement)
                                    aConnection.Query = aConnection.Query.Replace(aVP.Name, aVP.Value)

                                    DetailQuery = DetailQuery.Replace(aVP.Name, aVP.SQLStatement)
                                    DetailQuery = DetailQuery.Replace(aVP.Name, aVP.Value)
                                End If
                            Else
                                aConnection.Query = aConnection.Query.Replace(aVP.Name, aVP.Value)
                                DetailQuery = DetailQuery.Replace(aVP.Name, aVP.Value)
                            End If
                        End If
                    End If

                Next


                ' Removes every connection name of the data source that is followed by
                ' ResourceText(16185), stripping connection qualifiers from column references.
                For i As Integer = 0 To CurrentDataSource.Connections.Count - 1
                    aConnection.Query = aConnection.Query.Replace(CurrentDataSource.Connections.Item(i).ConnectionName + ResourceText(16185), "")
                Next

                GroupByStatement = ""
                SummaryQuery = ""

                ' groupstring keeps the unprefixed group list, which is placed in the summary
                ' select list. GroupByStatement receives the ResourceText(365470) prefix below. A
                ' summary query is produced only when both the group statement and the summary
                ' statement are non-empty.
                GroupByStatement = CreateGroupStatement()
                Dim groupstring As String = GroupByStatement
                SummaryQuery = CreateSummaryStatement()

                If GroupByStatement <> "" And SummaryQuery <> "" Then

                    SummaryData = Nothing

                    If aConnection.ExplicitLinking = False And aConnection.StrTableName.StartsWith(ResourceText(363181)) = False Then
                        aConnection.FromStatement = ResourceText(363181) + aConnection.StrTableName
                    End If

                    If GroupByStatement.Length > 0 Then
                        GroupByStatement = ResourceText(365470) + GroupByStatement
                    End If

                    ' One trailing ResourceText(8711) character is cut from the group clause and
                    ' from the summary columns. groupstring is not trimmed here.
                    If GroupByStatement.EndsWith(ResourceText(8711)) Then
                        GroupByStatement = GroupByStatement.Substring(0, GroupByStatement.Length - 1)
                    End If

                    If SummaryQuery.EndsWith(ResourceText(8711)) Then
                        SummaryQuery = SummaryQuery.Substring(0, SummaryQuery.Length - 1)
                    End If

                    ' Applies the alias substitution to the summary parts as well. Where and
                    ' SortStatement go through this replacement a second time.
                    Dim TableNamestotalquery As New List(Of String)
                    If aView.UseAliasInQuery Then
                        For i As Integer = 0 To CurrentReport.View.ReportTables.Count - 1
                            If CurrentReport.View.ReportTables(i).Connection = aConnection.ConnectionName Or CurrentReport.View.ReportTables(i).Connection = "" Then
                                If Not TableNamestotalquery.Contains(CurrentReport.View.ReportTables(i).TableName) Then
                                    SummaryQuery = SummaryQuery.Replace(CurrentReport.View.ReportTables(i).TableName, CurrentReport.View.ReportTables(i).TableAlias)
                                    aConnection.Where = aConnection.Where.Replace(CurrentReport.View.ReportTables(i).TableName, CurrentReport.View.ReportTables(i).TableAlias)
                                    aConnection.SortStatement = aConnection.SortStatement.Replace(CurrentReport.View.ReportTables(i).TableName, CurrentReport.View.ReportTables(i).TableAlias)
                                    GroupByStatement = GroupByStatement.Replace(CurrentReport.View.ReportTables(i).TableName, CurrentReport.View.ReportTables(i).TableAlias)
                                    groupstring = groupstring.Replace(CurrentReport.View.ReportTables(i).TableName, CurrentReport.View.ReportTables(i).TableAlias)
                                    TableNamestotalquery.Add(CurrentReport.View.ReportTables(i).TableName)
                                End If
                            End If
                        Next
                    End If

                    ' The summary query reuses the detail FROM and WHERE and always appends
                    ' ResourceText(365489) followed by the txtHaving text, even when that text is
                    ' empty. No row limit is applied.
                    If chkSelectDistinct.Checked Then
                        SummaryQuery = ResourceText(365344) + groupstring + SummaryQuery + aConnection.FromStatement + ResourceText(8724) + aConnection.Where + ResourceText(8724) + GroupByStatement + ResourceText(365489) + txtHaving.Text
                    Else
                        SummaryQuery = ResourceText(19227) + groupstring + SummaryQuery + aConnection.FromStatement + ResourceText(8724) + aConnection.Where + ResourceText(8724) + GroupByStatement + ResourceText(365489) + txtHaving.Text
                    End If

                Else

                    SummaryQuery = ""

                End If

            End If

            ' The reserved-word pass runs for all three routes. Failures here are logged with code
            ' 1100 and shown but not rethrown, so the NativeSQL wrapping still happens.
            Try
                Dim rsvd As New Reserved

                For j As Integer = 0 To rsvd.ReservedWords.Count - 1

                    ' Repeats while the pattern still matches Query. Each pass must remove the
                    ' matched text from Query through ReplaceReservedWord for the loop to end.
                    ' SummaryQuery and DetailQuery are rewritten only for words still found in
                    ' Query.
                    While System.Text.RegularExpressions.Regex.Match(aConnection.Query, rsvd.ReservedWords(j), System.Text.RegularExpressions.RegexOptions.IgnoreCase) IsNot Match.Empty

                        Dim regexMatch As Match = System.Text.RegularExpressions.Regex.Match(aConnection.Query, rsvd.ReservedWords(j), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If regexMatch.Success Then

                            Dim aVP As New ViewParameter

                            ' Passes the parameter whose Value equals the matched text exactly. If
                            ' none matches, a fresh ViewParameter is passed instead.
                            For i As Integer = 0 To aView.Parameters.Count - 1
                                Dim aBVP As ViewParameter = aView.Parameters(i)
                                If regexMatch.Value = aBVP.Value Then
                                    aVP = aBVP
                                    Exit For
                                End If
                            Next

                            aConnection.Query = DataBase.ReplaceReservedWord(rsvd.ReservedWords(j), regexMatch.Value, aVP, aConnection.Query, False)
                            SummaryQuery = DataBase.ReplaceReservedWord(rsvd.ReservedWords(j), regexMatch.Value, aVP, SummaryQuery, False)
                            DetailQuery = DataBase.ReplaceReservedWord(rsvd.ReservedWords(j), regexMatch.Value, aVP, DetailQuery, False)
                        End If

                    End While

                Next

            Catch ex As Exception
                WriteQueryLog(CurrentUser, CurrentReport.View.ViewName, ResourceText(365494) + ex.Message, False, ResourceText(364440), ResourceText(15591), 1100, aConnection)
                ShowError(ex.Message, ResourceText(364440), ResourceText(365557))
            End Try

            ' NativeSQL wraps the whole query between ResourceText(365616) and
            ' ResourceText(365635), then applies two token swaps to the wrapped text.
            If CurrentReport.View.NativeSQL Then
                aConnection.Query = ResourceText(365616) + aConnection.Query + ResourceText(365635)
                aConnection.Query = aConnection.Query.Replace(ResourceText(365640), ResourceText(365653))
                aConnection.Query = aConnection.Query.Replace(ResourceText(365678), ResourceText(365693))
            End If


            ' Applied on every route. The advanced route already did this swap at its end, so for
            ' that route it catches only occurrences produced later.
            aConnection.Query = aConnection.Query.Replace(ResourceText(364851), ResourceText(8724))

        Catch ex As Exception

            ' The error entry records the connection name only when aConnection exists. The code
            ' below still dereferences aConnection when it writes the log.
            Dim aQryErr As New QueryError
            If aConnection IsNot Nothing Then
                aQryErr.Connection = aConnection.ConnectionName
            End If
            aQryErr._Error = ex.Message
            QueryErrors.Add(aQryErr)

            ErrorCode = 1
            ShowError(ex.Message, ResourceText(364440), ResourceText(365720) + ex.Message)
            WriteQueryLog(CurrentUser, CurrentReport.View.ViewName, ResourceText(365720) + ex.Message, False, ResourceText(364440), ResourceText(1749), 1200, aConnection)
            ' Application.Exit only asks the forms to close and then returns, so the Throw below
            ' still runs and the caller receives the original exception with its stack trace
            ' intact.
            If AutoRun Then
                ExitRequested = True
                Application.Exit()
            End If
            Throw
        End Try


    End Sub

End Class

End Namespace
