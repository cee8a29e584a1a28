' Builds the query text for one connection before it runs, leaving it in Con.Query and, on the
' plain search path, also in Con.FromStatement, Con.Where, Con.SortStatement and form-level fields
' such as SearchStringSummary and ClientSideSortStatement. PrepSearchString takes one of three
' paths. The first uses a saved advanced query and substitutes its parameters. The second builds
' an MDX statement from the column and row group trees. The third assembles SQL from the view's
' tables, fields, links, filters, sorting and groups. Every path then resolves reserved words,
' optionally wraps the text as native SQL and normalizes saved characters, and a failure is
' recorded, logged and rethrown.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid
Imports DevExpress.XtraTreeList
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports DevExpress.Utils
Imports DevExpress.XtraVerticalGrid
Partial Public Class VDMMain
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Prepare Search String"

	''' <summary>
	''' Con is both read and written throughout, and RunInfo.View supplies tables, fields and
	''' parameters. Under Option Compare Text the = and &lt;&gt; string comparisons here ignore
	''' case, while .NET calls such as Contains, StartsWith and Replace stay case-sensitive.
	''' </summary>
	Private Sub PrepSearchString(ByVal Con As ConnectionSchema)
		Try
			Dim tmpView As ViewInfo = RunInfo.View
			Dim IsOracle As Boolean = False
			' ReturnType is matched without regard to case. IsOracle later decides whether a
			' derived table gets a bare alias or an "As" alias, since Oracle does not accept AS
			' before a table alias.
			If Con.DConnection.ReturnType = "Oracle" Then IsOracle = True
			HasExpressionFilter = False
			ExpressionFields.Clear()
			' Either condition sends the run down the saved-query path, which uses
			' AdvancedSearchString as the whole query and skips the table, link, sort and group
			' building of the plain path.
			If SearchType = "Advanced" Or ImportCommandFields = True Then
				'Advanced Search
				If AdvancedSearchString <> "" Then
					Con.Query = ""
					Con.Where = ""

					Con.Query = AdvancedSearchString
					SearchStringSummary = ""
					ExpressionFields.Clear()
					' Each expression field value is added once, so an expression repeated across
					' report fields appears a single time in ExpressionFields.
					For i As Integer = 0 To tmpView.ReportFields.Count - 1
						If tmpView.ReportFields(i).Type = "Expression" Then
							If ExpressionFields.Contains(tmpView.ReportFields(i).Value()) <> True Then
								ExpressionFields.Add(tmpView.ReportFields(i).Value())
							End If
						End If
					Next

					' Set Unused Parameters Default Value
					For Intx As Integer = 0 To tmpView.Parameters.Count - 1
						SetUnusedParametersDefaultValue(tmpView.Parameters(Intx))
					Next

					' The defaults from the loop above are applied first, so every parameter
					' already has a value before any name is substituted into the query.
					For Inty As Integer = 0 To tmpView.Parameters.Count - 1
						Dim Replace As New ViewParameter
						Replace = tmpView.Parameters(Inty)
						' ReturnParameterType looks up an operator type by parameter name; when it
						' returns one, ReturnParameterWithOperator rewrites the value with that
						' operator before reserved words are checked.
						Dim str As String = ReturnParameterType(Replace.Name)
						If str <> "" Then
							Replace.Value = ReturnParameterWithOperator(Replace.Value, str)
						End If
						Dim r As New NonRangedReservedWords
						' Only the first reserved-word pattern that matches the value is acted on,
						' because every matching path ends in Exit For.
						For s As Integer = 0 To r.ReservedWords.Count - 1
							Dim reservedWordMatch As Match = Regex.Match(Replace.Value, r.ReservedWords(s), RegexOptions.IgnoreCase)
							If reservedWordMatch.Success Then
								If AppConnections.IsAccess = False Then
									' Quote characters are stripped from the matched value; Access
									' connections strip the # date delimiters instead.
									Replace.Value = Replace.Value.Replace("'", "")
								Else
									Replace.Value = Replace.Value.Replace("#", "")
								End If
								' For any parameter type other than a date picker, stripping the
								' delimiters is all that happens to the value.
								If Replace.Type <> "Date Time Picker" Then
									Exit For
								End If

								Dim WordValue As String
								' For a date picker the reserved word is resolved to a value, its
								' delimiters are stripped again, and the result is parsed as a
								' date; when parsing fails, Value keeps the stripped text.
								WordValue = ReservedWords.NonRangeReservedWords(r.ReservedWords(s), reservedWordMatch.Value, Replace, Replace.Value, True, Nothing)
								If AppConnections.IsAccess = False Then
									WordValue = WordValue.Replace("'", "")
								Else
									WordValue = WordValue.Replace("#", "")
								End If
								Dim d As Date
								If Date.TryParse(WordValue, d) Then
									' Value is first set to the bare formatted date, and the
									' Select below sets it again by data type.
									Replace.Value = d.ToString(Replace.DateFormat)

								' String and DateTime parameters get the formatted date wrapped in
								' ObjectIdentifier, so with identifier ' the text comes out as
								' 'formatted'; "None" and any other data type keep the bare
								' formatted date.
								Select Case Replace.DataType
									Case "None"
										Replace.Value = d.ToString(Replace.DateFormat)
									Case "String"
										Replace.Value = Replace.ObjectIdentifier & d.ToString(Replace.DateFormat) & Replace.ObjectIdentifier
									Case "DateTime"
										Replace.Value = Replace.ObjectIdentifier & d.ToString(Replace.DateFormat) & Replace.ObjectIdentifier
									Case Else
										Replace.Value = d.ToString(Replace.DateFormat)
								End Select
								End If
								Exit For
							End If
						Next

						' When suppression is allowed and the value equals SuppressValue, the
						' parameter name is removed so its clause drops out. Otherwise the name is
						' first replaced by SQLStatement and then, unless the query override is
						' on, any name still left, such as one inside SQLStatement itself, is
						' replaced by the value.
						If Replace.AllowSuppressSQL = True Then
							If Replace.Value = Replace.SuppressValue Then
								Con.Query = Con.Query.Replace(Replace.Name, "")
							Else
								Con.Query = Con.Query.Replace(Replace.Name, Replace.SQLStatement)
								If Replace.QueryOverride_Enabled = False Then
									Con.Query = Con.Query.Replace(Replace.Name, Replace.Value)
								End If
							End If
						Else
							If Replace.QueryOverride_Enabled = False Then
								Con.Query = Con.Query.Replace(Replace.Name, Replace.Value)
							End If
						End If
					Next

					' A second pass over parameters whose names contain "?" repeats the same
					' substitution, which catches any such name still in the query, for example
					' one brought in by a later parameter's SQLStatement.
					For Intx As Integer = 0 To tmpView.Parameters.Count - 1
						Dim UnusedParam As New ViewParameter
						UnusedParam = tmpView.Parameters(Intx)
						If UnusedParam.Name.Contains("?") = True Then
							If UnusedParam.AllowSuppressSQL = True Then
								If UnusedParam.Value = UnusedParam.SuppressValue Then
									Con.Query = Con.Query.Replace(UnusedParam.Name, "")
								Else
									Con.Query = Con.Query.Replace(UnusedParam.Name, UnusedParam.SQLStatement)
									If UnusedParam.QueryOverride_Enabled = False Then
										Con.Query = Con.Query.Replace(UnusedParam.Name, UnusedParam.Value)
									End If
								End If
							Else
								If UnusedParam.QueryOverride_Enabled = False Then
									Con.Query = Con.Query.Replace(UnusedParam.Name, UnusedParam.Value)
								End If
							End If
						End If
					Next

					' Revert auto-converted Expression Field suffix from VDMEx to EX
					Con.Query = Con.Query.Replace("@VDMEX.", "@EX")

					' The saved-query text is normalized here and again at the end of the method,
					' after reserved words are resolved.
					Con.Query = AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(Con.Query)
				End If
			ElseIf AppConnections.DeepSeeEngaged = True Then

				' GetColumnsStatement and GetRowGroupsStatement supply the axis text, and the rows
				' always carry " ON 1". For example, columns X and rows Y with cube C give "SELECT
				' X ON 0, Y ON 1 FROM [C]", while no columns but rows Y give "SELECT Y ON 1 FROM
				' [C]".
				Dim Columns As String = GetColumnsStatement()
				Dim rowstring As String = GetRowGroupsStatement() & " ON 1"
				If Columns = "" Then
					If TLRowGroups.Nodes.Count > 0 Then
						Con.Query = "SELECT " & rowstring & " FROM [" & tmpView.MDXCube & "]"
					Else
						Con.Query = "SELECT " & Columns & " ON 0 FROM [" & tmpView.MDXCube & "]"
					End If
				Else
					If TLRowGroups.Nodes.Count > 0 Then
						Con.Query = "SELECT " & Columns & " ON 0, " & rowstring & " FROM [" & tmpView.MDXCube & "]"
					Else
						Con.Query = "SELECT " & Columns & " ON 0 FROM [" & tmpView.MDXCube & "]"
					End If
				End If

			Else

				'Simple Search

				Con.ExplicitLinking = False
				' Every part of the statement and every per-run list is cleared here, so nothing
				' from a previous run is carried into this one.
				Con.SortStatement = ""
				Con.FromStatement = ""
				Con.VDMSearchString = ""
				Con.Query = ""
				Con.Where = ""
				Con.StrTableName = ""
				Con.FilterStatement = ""
				VDMListArray = Nothing
				FormulaReportFields.Clear()
				FormulaFilters.Clear()
				ExpressionFilters.Clear()
				VDMCSGroupedFieldsName = New List(Of VDMGroup)
				VDMCSSummaryFieldsName = New List(Of VDMSummary)
				VDMMasterDeskSearchString.Clear()
				VDMLargeListSearchSummaryStringArray.Clear()
				VDMLargeListSearchStringArray.Clear()
				VDMLargeListArray.Clear()
				VDMLargeListSummaryArray.Clear()

				' CreateStatement runs on the cleared Con; the code below appends to
				' Con.StrTableName and Con.Query, so anything it leaves in them stays as a prefix.
				CreateStatement(Con, True)

				' For web API runs, a variable-filter parameter whose value equals the name of one
				' of the view's variable filters takes that filter's Statement as its value.
				If RunInfo.WebAPI = True Then
					For p As Integer = 0 To RunInfo.View.Parameters.Count - 1
						For Intx As Integer = 0 To RunInfo.View.VariableFilters.Count - 1

							If RunInfo.View.Parameters(p).VariableFilter = True Then
								If RunInfo.View.Parameters(p).Value = RunInfo.View.VariableFilters(Intx).Name Then
									RunInfo.View.Parameters(p).Value = RunInfo.View.VariableFilters(Intx).Statement
								End If
							End If
						Next
					Next
				End If

				Dim VDMVCMTables As New List(Of String)

				' Without source tables, each report table belonging to this connection, or to no
				' connection, goes into the table list; with source tables, the list is built from
				' them and their link destinations instead.
				If RunInfo.View.VDMSourceTables.Count = 0 Then
					' Append Tables to From Statement
					For i As Integer = 0 To RunInfo.View.ReportTables.Count - 1
						If RunInfo.View.ReportTables(i).Connection = Con.ConnectionName Then

							' No comma is added after the report table at the last index of the
							' list; every other table that is included is followed by one.
							If i = RunInfo.View.ReportTables.Count - 1 Then
								If RunInfo.View.ReportTables(i).CommandTable = True Then
									If IsOracle = True Then
										' A command table becomes a derived table, "(command text)
										' alias" on Oracle and "(command text) As alias"
										' elsewhere; plain tables are rendered by
										' SetTableNameAlias.
										Con.StrTableName = Con.StrTableName & "(" & RunInfo.View.ReportTables(i).ReturnCommandText(Con) & ") " & RunInfo.View.ReportTables(i).TableAlias
									Else
										Con.StrTableName = Con.StrTableName & "(" & RunInfo.View.ReportTables(i).ReturnCommandText(Con) & ") As " & RunInfo.View.ReportTables(i).TableAlias
									End If
								Else
									Con.StrTableName = Con.StrTableName & SetTableNameAlias(RunInfo.View.ReportTables(i).TableName, RunInfo.View.ReportTables(i).TableAlias, RunInfo.View.UseAliasInQuery)
								End If
							Else
								If RunInfo.View.ReportTables(i).CommandTable = True Then
									If IsOracle = True Then
										Con.StrTableName = Con.StrTableName & "(" & RunInfo.View.ReportTables(i).ReturnCommandText(Con) & ") " & RunInfo.View.ReportTables(i).TableAlias & ","
									Else
										Con.StrTableName = Con.StrTableName & "(" & RunInfo.View.ReportTables(i).ReturnCommandText(Con) & ") As " & RunInfo.View.ReportTables(i).TableAlias & ","
									End If
								Else
									Con.StrTableName = Con.StrTableName & SetTableNameAlias(RunInfo.View.ReportTables(i).TableName, RunInfo.View.ReportTables(i).TableAlias, RunInfo.View.UseAliasInQuery) & ","
								End If
							End If
						Else
							' A table whose connection is Nothing or empty is shared, so it is
							' included for every connection.
							If RunInfo.View.ReportTables(i).Connection Is Nothing = True Or RunInfo.View.ReportTables(i).Connection = "" Then
								If i = RunInfo.View.ReportTables.Count - 1 Then
									If RunInfo.View.ReportTables(i).CommandTable = True Then
										If IsOracle = True Then
											Con.StrTableName = Con.StrTableName & "(" & RunInfo.View.ReportTables(i).ReturnCommandText(Con) & ") " & RunInfo.View.ReportTables(i).TableAlias
										Else
											Con.StrTableName = Con.StrTableName & "(" & RunInfo.View.ReportTables(i).ReturnCommandText(Con) & ") As " & RunInfo.View.ReportTables(i).TableAlias
										End If
									Else
										Con.StrTableName = Con.StrTableName & SetTableNameAlias(RunInfo.View.ReportTables(i).TableName, RunInfo.View.ReportTables(i).TableAlias, RunInfo.View.UseAliasInQuery)
									End If
								Else
									If RunInfo.View.ReportTables(i).CommandTable = True Then
										If IsOracle = True Then
											Con.StrTableName = Con.StrTableName & "(" & RunInfo.View.ReportTables(i).ReturnCommandText(Con) & ") " & RunInfo.View.ReportTables(i).TableAlias & ","
										Else
											Con.StrTableName = Con.StrTableName & "(" & RunInfo.View.ReportTables(i).ReturnCommandText(Con) & ") As " & RunInfo.View.ReportTables(i).TableAlias & ","
										End If
									Else
										Con.StrTableName = Con.StrTableName & SetTableNameAlias(RunInfo.View.ReportTables(i).TableName, RunInfo.View.ReportTables(i).TableAlias, RunInfo.View.UseAliasInQuery) & ","
									End If
								End If
							End If
						End If
					Next
				Else
					' Entries are kept as rendered text in VDMVCMTables, and an entry already
					' present is not added again, so a table reached both as a source and as a
					' link destination appears once.
					For i As Integer = 0 To RunInfo.View.VDMSourceTables.Count - 1

						If RunInfo.View.VDMSourceTables(i).CommandTable = True Then
							If IsOracle = True Then
								If RunInfo.View.VDMSourceTables(i).Connection = Con.ConnectionName Then
									If VDMVCMTables.Contains("(" & RunInfo.View.VDMSourceTables(i).ReturnCommandText(Con) & ") " & RunInfo.View.VDMSourceTables(i).TableAlias) = False Then
										VDMVCMTables.Add("(" & RunInfo.View.VDMSourceTables(i).ReturnCommandText(Con) & ") " & RunInfo.View.VDMSourceTables(i).TableAlias)
									End If
								ElseIf RunInfo.View.VDMSourceTables(i).Connection Is Nothing = True Or RunInfo.View.VDMSourceTables(i).Connection = "" Then
									If VDMVCMTables.Contains("(" & RunInfo.View.VDMSourceTables(i).ReturnCommandText(Con) & ") " & RunInfo.View.VDMSourceTables(i).TableAlias) = False Then
										VDMVCMTables.Add("(" & RunInfo.View.VDMSourceTables(i).ReturnCommandText(Con) & ") " & RunInfo.View.VDMSourceTables(i).TableAlias)
									End If
								End If
							Else
								If RunInfo.View.VDMSourceTables(i).Connection = Con.ConnectionName Then
									If VDMVCMTables.Contains("(" & RunInfo.View.VDMSourceTables(i).ReturnCommandText(Con) & ") As " & RunInfo.View.VDMSourceTables(i).TableAlias) = False Then
										VDMVCMTables.Add("(" & RunInfo.View.VDMSourceTables(i).ReturnCommandText(Con) & ") As " & RunInfo.View.VDMSourceTables(i).TableAlias)
									End If
								ElseIf RunInfo.View.VDMSourceTables(i).Connection Is Nothing = True Or RunInfo.View.VDMSourceTables(i).Connection = "" Then
									If VDMVCMTables.Contains("(" & RunInfo.View.VDMSourceTables(i).ReturnCommandText(Con) & ") As " & RunInfo.View.VDMSourceTables(i).TableAlias) = False Then
										VDMVCMTables.Add("(" & RunInfo.View.VDMSourceTables(i).ReturnCommandText(Con) & ") As " & RunInfo.View.VDMSourceTables(i).TableAlias)
									End If
								End If
							End If
						Else
							' For plain tables the duplicate check comes before the connection
							' check, and both must pass for the entry to be added.
							If VDMVCMTables.Contains(SetTableNameAlias(RunInfo.View.VDMSourceTables(i).TableName, RunInfo.View.VDMSourceTables(i).TableAlias, RunInfo.View.UseAliasInQuery)) = False Then
								If RunInfo.View.VDMSourceTables(i).Connection = Con.ConnectionName Then
									VDMVCMTables.Add(SetTableNameAlias(RunInfo.View.VDMSourceTables(i).TableName, RunInfo.View.VDMSourceTables(i).TableAlias, RunInfo.View.UseAliasInQuery))
								ElseIf RunInfo.View.VDMSourceTables(i).Connection Is Nothing = True Or RunInfo.View.VDMSourceTables(i).Connection = "" Then
									VDMVCMTables.Add(SetTableNameAlias(RunInfo.View.VDMSourceTables(i).TableName, RunInfo.View.VDMSourceTables(i).TableAlias, RunInfo.View.UseAliasInQuery))
								End If
							End If
						End If

						For j As Integer = 0 To RunInfo.View.VDMSourceTables(i).Links.Count - 1
							' Each link's destination table is looked up by alias and then added
							' under the same rules as a source table.
							Dim tmpTable As VDMTable = ReturnVDMTableByAlias(RunInfo.View, RunInfo.View.VDMSourceTables(i).Links(j).DestinationTable)
							If tmpTable.CommandTable = True Then
								If IsOracle = True Then
									If tmpTable.Connection = Con.ConnectionName Then
										If VDMVCMTables.Contains("(" & tmpTable.ReturnCommandText(Con) & ") " & tmpTable.TableAlias) = False Then
											VDMVCMTables.Add("(" & tmpTable.ReturnCommandText(Con) & ") " & tmpTable.TableAlias)
										End If
									ElseIf tmpTable.Connection Is Nothing = True Or tmpTable.Connection = "" Then
										If VDMVCMTables.Contains("(" & tmpTable.ReturnCommandText(Con) & ") " & tmpTable.TableAlias) = False Then
											VDMVCMTables.Add("(" & tmpTable.ReturnCommandText(Con) & ") " & tmpTable.TableAlias)
										End If
									End If
								Else
									If tmpTable.Connection = Con.ConnectionName Then
										If VDMVCMTables.Contains("(" & tmpTable.ReturnCommandText(Con) & ") As " & tmpTable.TableAlias) = False Then
											VDMVCMTables.Add("(" & tmpTable.ReturnCommandText(Con) & ") As " & tmpTable.TableAlias)
										End If
									ElseIf tmpTable.Connection Is Nothing = True Or tmpTable.Connection = "" Then
										If VDMVCMTables.Contains("(" & tmpTable.ReturnCommandText(Con) & ") As " & tmpTable.TableAlias) = False Then
											VDMVCMTables.Add("(" & tmpTable.ReturnCommandText(Con) & ") As " & tmpTable.TableAlias)
										End If
									End If
								End If
							Else
								If VDMVCMTables.Contains(SetTableNameAlias(tmpTable.TableName, tmpTable.TableAlias, RunInfo.View.UseAliasInQuery)) = False Then
									If tmpTable.Connection = Con.ConnectionName Then
										VDMVCMTables.Add(SetTableNameAlias(tmpTable.TableName, tmpTable.TableAlias, RunInfo.View.UseAliasInQuery))
									ElseIf tmpTable.Connection Is Nothing = True Or tmpTable.Connection = "" Then
										VDMVCMTables.Add(SetTableNameAlias(tmpTable.TableName, tmpTable.TableAlias, RunInfo.View.UseAliasInQuery))
									End If
								End If
							End If
						Next
					Next
					' The collected entries are joined with commas and no trailing comma, so
					' entries X and Y give "X,Y".
					For i As Integer = 0 To VDMVCMTables.Count - 1
						If i = VDMVCMTables.Count - 1 Then
							Con.StrTableName = Con.StrTableName & VDMVCMTables(i)
						Else
							Con.StrTableName = Con.StrTableName & VDMVCMTables(i) & ","
						End If
					Next
				End If

				' Append Fields to Select Statement
				ExpressionFields.Clear()

				' Fields of this connection, or with no connection, are appended to the select
				' list, each followed by ", ". In VB a Nothing string equals "", so a field with a
				' Nothing connection takes the ElseIf branch.
				For j As Integer = 0 To RunInfo.View.ReportFields.Count - 1
					If RunInfo.View.ReportFields(j).Connection <> "" Then
						If RunInfo.View.ReportFields(j).Connection = Con.ConnectionName Then
							Dim str As String = FieldQueryValue(RunInfo.View.ReportFields(j), RunInfo.View, Con.ConnectionName)
							' FormulaReportFields receives every field's query text and
							' ExpressionFields only the distinct expression ones; both get the
							' text before the database-function rewrite.
							If RunInfo.View.ReportFields(j).Type = "Expression" Then
								If ExpressionFields.Contains(str) <> True Then
									ExpressionFields.Add(str)
								End If
								FormulaReportFields.Add(str)
							Else
								FormulaReportFields.Add(str)
							End If
							' A database-function field is selected as "(CustomFunction) As
							' Field", and every field text then passes through
							' ClientSideFormulas.ProcessVDMReportFields before it is appended.
							If RunInfo.View.ReportFields(j).Type = "Database Function" Then
								str = "(" & RunInfo.View.ReportFields(j).CustomFunction & ") As " & RunInfo.View.ReportFields(j).Field
							End If
							Con.Query = Con.Query & ClientSideFormulas.ProcessVDMReportFields(str) & ", "
						End If
					ElseIf RunInfo.View.ReportFields(j).Connection = "" Then
						Dim str As String = FieldQueryValue(RunInfo.View.ReportFields(j), RunInfo.View, Con.ConnectionName)
						If RunInfo.View.ReportFields(j).Type = "Expression" Then
							If ExpressionFields.Contains(str) <> True Then
								ExpressionFields.Add(str)
							End If
							FormulaReportFields.Add(str)
						Else
							FormulaReportFields.Add(str)
						End If
						If RunInfo.View.ReportFields(j).Type = "Database Function" Then
							str = "(" & RunInfo.View.ReportFields(j).CustomFunction & ") As " & RunInfo.View.ReportFields(j).Field
						End If
						Con.Query = Con.Query & ClientSideFormulas.ProcessVDMReportFields(str) & ", "
					End If
				Next

				' Linked fields of this connection that are not already report fields are added to
				' the select list too, without going into FormulaReportFields or through
				' ProcessVDMReportFields.
				For j As Integer = 0 To RunInfo.View.MDSLinkedFields.Count - 1
					If RunInfo.View.MDSLinkedFields(j).Connection = Con.ConnectionName Then
						If RunInfo.View.ReportFields.Contains(RunInfo.View.MDSLinkedFields(j)) = False Then
							Con.Query = Con.Query & FieldQueryValue(RunInfo.View.MDSLinkedFields(j), RunInfo.View, Con.ConnectionName) & ", "
						End If
					End If
				Next

				' Drops the trailing ", " left by the last appended field, so "a, b, " becomes "a,
				' b".
				If Con.Query.EndsWith(", ") Then
					Con.Query = Con.Query.Substring(0, Con.Query.Length - 2)
				End If

				' Mid is 1-based, so starting at 3 drops the leading ", ".
				If Con.StrTableName.StartsWith(", ") Then
					Con.StrTableName = Mid(Con.StrTableName, 3, Con.StrTableName.Length)
				End If

				' Filter text comes from the filter text box when the view uses an advanced query,
				' otherwise from Con.FilterStatement; in both cases line breaks become spaces.
				If RunInfo.View.UseAdvancedQuery = True Then
					Con.Where = txtFilterStatement.Text.Replace(vbCrLf, " ")
				Else
					'this is where filter statement gets condensed only
					Con.Where = Con.FilterStatement.Replace(vbCrLf, " ")
				End If

				' Set Unused Parameters Default Value
				For Intx As Integer = 0 To tmpView.Parameters.Count - 1
					SetUnusedParametersDefaultValue(tmpView.Parameters(Intx))
				Next

				' Here parameters are substituted into the filter only, and a parameter with the
				' query override on is skipped entirely; the operator and reserved-word handling
				' matches the saved-query path.
				For Intx As Integer = 0 To tmpView.Parameters.Count - 1
					Dim Replace As New ViewParameter
					Replace = tmpView.Parameters(Intx)
					If Replace.QueryOverride_Enabled = False Then
						Dim str As String = ReturnParameterType(Replace.Name)
						If str <> "" Then
							Replace.Value = ReturnParameterWithOperator(Replace.Value, str)
						End If
						Dim r As New NonRangedReservedWords
						For s As Integer = 0 To r.ReservedWords.Count - 1
							Dim reservedWordMatch As Match = Regex.Match(Replace.Value, r.ReservedWords(s), RegexOptions.IgnoreCase)
							If reservedWordMatch.Success Then
								If AppConnections.IsAccess = False Then
									Replace.Value = Replace.Value.Replace("'", "")
								Else
									Replace.Value = Replace.Value.Replace("#", "")
								End If
								If Replace.Type <> "Date Time Picker" Then
									Exit For
								End If

								Dim WordValue As String
								WordValue = ReservedWords.NonRangeReservedWords(r.ReservedWords(s), reservedWordMatch.Value, Replace, Replace.Value, True, Nothing)
								If AppConnections.IsAccess = False Then
									WordValue = WordValue.Replace("'", "")
								Else
									WordValue = WordValue.Replace("#", "")
								End If
								Dim d As Date
								If Date.TryParse(WordValue, d) Then
									Replace.Value = d.ToString(Replace.DateFormat)

								Select Case Replace.DataType
									Case "None"
										Replace.Value = d.ToString(Replace.DateFormat)
									Case "String"
										Replace.Value = Replace.ObjectIdentifier & d.ToString(Replace.DateFormat) & Replace.ObjectIdentifier
									Case "DateTime"
										Replace.Value = Replace.ObjectIdentifier & d.ToString(Replace.DateFormat) & Replace.ObjectIdentifier
									Case Else
										Replace.Value = d.ToString(Replace.DateFormat)
								End Select
								End If
								Exit For
							End If
						Next

						' Unlike the saved-query path, the value replacement after SQLStatement
						' has no override check, since override parameters never reach this point.
						If Replace.AllowSuppressSQL = True Then
							If Replace.Value = Replace.SuppressValue Then
								Con.Where = Con.Where.Replace(Replace.Name, "")
							Else
								Con.Where = Con.Where.Replace(Replace.Name, Replace.SQLStatement)
								Con.Where = Con.Where.Replace(Replace.Name, Replace.Value)
							End If
						Else
							Con.Where = Con.Where.Replace(Replace.Name, Replace.Value)
						End If
					End If
				Next
				'If Testing now that the filter statement has been condensed, do we have parens with a double FIND
				If Con.Where.Contains("#") = True And AppConnections.IsAccess = False And RunInfo.View.AdvancedFilteringOption = True Then
					' With advanced filtering on a non-Access connection, # marks off filter
					' segments, Access being excluded because it uses # around dates. Segments
					' that mention @VDMEX lose their leading AND or OR and go to
					' ExpressionFilters, or are dropped when they start with neither, and the
					' other non-empty segments are rejoined with spaces. For example, "A = 1 # AND
					' @VDMEX.F > 2#" leaves Where as "A = 1 " and adds "@VDMEX.F > 2".
					Dim rt As String = ""
					Dim Items() As String = Con.Where.Split("#")
					For i As Integer = 0 To Items.Count - 1
						If Items(i).Contains("@VDMEX") Then
							If Items(i).ToUpper.StartsWith("AND ") = True Then
								ExpressionFilters.Add(Items(i).Substring(4))
							ElseIf Items(i).ToUpper.StartsWith(" AND ") = True Then
								ExpressionFilters.Add(Items(i).Substring(5))
							ElseIf Items(i).ToUpper.StartsWith(" AND") = True Then
								ExpressionFilters.Add(Items(i).Substring(4))
							ElseIf Items(i).ToUpper.StartsWith("OR ") = True Then
								ExpressionFilters.Add(Items(i).Substring(3))
							ElseIf Items(i).ToUpper.StartsWith(" OR ") = True Then
								ExpressionFilters.Add(Items(i).Substring(4))
							ElseIf Items(i).ToUpper.StartsWith(" OR") = True Then
								ExpressionFilters.Add(Items(i).Substring(3))
							End If
						Else
							If Items(i) <> "" Then
								If i = 0 Then
									rt = rt & Items(i)
								Else
									rt = rt & " " & Items(i)
								End If
							End If
						End If
					Next
					Con.Where = rt
				End If

				' The link statement comes from VDMLinking for this connection, and whether it
				' contains JOIN decides below between explicit joins in FROM and join conditions
				' appended to WHERE.
				Con.LinkStmt = VDMLinking.CreateLinkStatement(Con)

				Dim VDMALias As New List(Of String)
				' When aliases are not used in the query, or for the connection type named here,
				' the link text is rewritten to real table names: with table Orders and alias o, "
				' o " becomes " " and " o." becomes " Orders.", once per distinct table name.
				If RunInfo.View.UseAliasInQuery = False Or Con.DConnection.Type = "Rocket U2" Then
					' Replace Table Alias
					For j As Integer = 0 To RunInfo.View.ReportTables.Count - 1
						If RunInfo.View.ReportTables(j).Connection = Con.ConnectionName Or RunInfo.View.ReportTables(j).Connection = "" Then
							If VDMALias.Contains(RunInfo.View.ReportTables(j).TableName) = False Then
								Con.LinkStmt = Con.LinkStmt.Replace(" " & RunInfo.View.ReportTables(j).TableAlias & " ", " ")
								Con.LinkStmt = Con.LinkStmt.Replace(" " & RunInfo.View.ReportTables(j).TableAlias & ".", " " & RunInfo.View.ReportTables(j).TableName & ".")
								VDMALias.Add(RunInfo.View.ReportTables(j).TableName)
							End If
						End If
					Next
				End If


				' InStr with CompareMethod.Text finds JOIN in any case. Mid from 7 drops a leading
				' " FROM " of six characters.
				If InStr(Con.LinkStmt, "JOIN", CompareMethod.Text) Then
					If Con.LinkStmt.StartsWith(" FROM ") Then
						Con.LinkStmt = Mid(Con.LinkStmt, 7, Con.LinkStmt.Length)
					End If
					Con.ExplicitLinking = True
					' The table-list prefixes are trimmed, but StrTableName is not added to
					' FromStatement on this path; FromStatement becomes " FROM " plus its current
					' text plus the join text.
					If Con.StrTableName.StartsWith(", ") Then
						Con.StrTableName = Mid(Con.StrTableName, 3, Con.StrTableName.Length)
					End If
					If Con.StrTableName.StartsWith(" FROM ") Then
						Con.StrTableName = Mid(Con.StrTableName, 7, Con.StrTableName.Length)
					End If
					Con.FromStatement = " FROM " & Con.FromStatement & Con.LinkStmt
				Else
					' Without JOIN, the table list becomes the FROM text and the link statement is
					' appended to WHERE as join conditions.
					Con.FromStatement = Con.StrTableName
					Con.Where = Con.Where & " AND " & Con.LinkStmt
				End If
				If Con.FromStatement.EndsWith(" AND ") Then
					Con.FromStatement = Con.FromStatement.Substring(0, Con.FromStatement.Length - 5)
				End If

				' Replace changes every " FROM " in the text, including any inside derived-table
				' command text.
				If RunInfo.View.INORDER = True Then
					Con.FromStatement = Con.FromStatement.Replace(" FROM ", " FROM %INORDER ")
				End If

				' With client-side sorting the sort goes to ClientSideSortStatement and
				' Con.SortStatement is not rebuilt here; otherwise the database sort statement is
				' built.
				If RunInfo.View.CSSorting = True Then
					ClientSideSortStatement = CreateClientSideSortStatement(Con, False)
				Else
					Con.SortStatement = CreateSortStatement(Con, False)
				End If
				If Con.SortStatement.EndsWith(", ") Then
					Con.SortStatement = Con.SortStatement.Substring(0, Con.SortStatement.Length - 2)
					If RunInfo.View.CSSorting = True Then ClientSideSortStatement = ClientSideSortStatement.Substring(0, ClientSideSortStatement.Length - 2)
				End If
				' Mid from 2 removes only the comma, so ", a" becomes " a" with its space kept.
				If Con.SortStatement.StartsWith(", ") Then
					Con.SortStatement = Mid(Con.SortStatement, 2, Con.SortStatement.Length)
					ClientSideSortStatement = Mid(ClientSideSortStatement, 2, ClientSideSortStatement.Length)
				End If
				If ClientSideSortStatement.EndsWith(", ") Then
					ClientSideSortStatement = ClientSideSortStatement.Substring(0, ClientSideSortStatement.Length - 2)
				End If
				If ClientSideSortStatement.StartsWith(", ") Then
					ClientSideSortStatement = Mid(ClientSideSortStatement, 2, ClientSideSortStatement.Length)
				End If
				' " Order By " is added only when there is something to sort on, so "a DESC"
				' becomes " Order By a DESC".
				If Con.SortStatement.Length > 0 Then Con.SortStatement = " Order By " & Con.SortStatement


				' For the product value checked here, when the table list names either account
				' table, a member-type condition is appended to WHERE: "Selfpay" keeps types P or
				' null and "Insurance" keeps S. The leading AND is left out when WHERE already
				' ends with "AND ".
				If Con.DConnection.SelectedProduct = "ManageMed" Then
					If Con.StrTableName.Contains("ACCOUNT_SELFPAY") Or Con.StrTableName.Contains("ACCOUNT_INSURANCE") Then
						If tmpView.ManageMedOption = "Selfpay" Then
							If Con.Where.EndsWith("AND ") Then
								Con.Where = Con.Where & "(RP_Member_Type = 'P' or RP_Member_Type is Null)"
							Else
								Con.Where = Con.Where & " AND (RP_Member_Type = 'P' or RP_Member_Type is Null)"
							End If
						End If
						If tmpView.ManageMedOption = "Insurance" Then
							If Con.Where.EndsWith("AND ") Then
								Con.Where = Con.Where & "(RP_Member_Type = 'S')"
							Else
								Con.Where = Con.Where & " AND (RP_Member_Type = 'S')"
							End If
						End If
					End If
				End If

				' Trims a trailing " AND ", such as the one left when the link statement appended
				' above is empty.
				If Con.Where.EndsWith(" AND ") Then
					Con.Where = Con.Where.Substring(0, Con.Where.Length - 5)
				End If

				' Mid from 5 keeps the space after AND, so " AND x = 1" becomes " x = 1".
				If Con.Where.StartsWith(" AND ") Then
					Con.Where = Mid(Con.Where, 5, Con.Where.Length)
				End If
				' Contains is case-sensitive here, so only an uppercase WHERE already present
				' keeps " WHERE " from being prefixed; otherwise a single space is put in front.
				If Con.Where.Length > 0 Then
					If Con.Where.Contains("WHERE") Then
						Con.Where = " " & Con.Where
					Else
						Con.Where = " WHERE " & Con.Where
					End If
				End If
				If Con.StrTableName.StartsWith(", ") Then
					Con.StrTableName = Mid(Con.StrTableName, 3, Con.StrTableName.Length)
				End If
				' Without explicit joins, this sets FromStatement to " FROM " plus the table list,
				' replacing the bare list set in the non-JOIN case above.
				If Con.ExplicitLinking = False And Con.StrTableName.StartsWith(" FROM ") = False Then
					Con.FromStatement = " FROM " & Con.StrTableName
				End If

				' Replace Custom Functions in Main Query Statements
				For j As Integer = 0 To tmpView.ReportFields.Count - 1
					' A field's query text is swapped for its custom function, as "(fn) As Field"
					' in the select list and as "(fn)" with no alias in WHERE.
					If tmpView.ReportFields(j).CustomFunction <> "" Then
						Con.Query = Con.Query.Replace(tmpView.ReportFields(j).Value(), "(" & tmpView.ReportFields(j).CustomFunction & ") As " & tmpView.ReportFields(j).Field)
					End If
				Next
				' Replace Custom Functions in Where Statement
				For j As Integer = 0 To tmpView.ReportFields.Count - 1
					If tmpView.ReportFields(j).CustomFunction <> "" Then
						Con.Where = Con.Where.Replace(tmpView.ReportFields(j).Value(), "(" & tmpView.ReportFields(j).CustomFunction & ")")
					End If
				Next

				Dim VDMQAlias As New List(Of String)
				' Replace Table Alias
				For j As Integer = 0 To RunInfo.View.ReportTables.Count - 1
					' When aliases are used, each table name in the select list, WHERE and sort
					' text is replaced by its alias, once per distinct name; Replace works on
					' plain text, so every occurrence of the name's characters is changed.
					If tmpView.UseAliasInQuery = True Then
						If RunInfo.View.ReportTables(j).Connection = Con.ConnectionName Or RunInfo.View.ReportTables(j).Connection = "" Then
							If VDMQAlias.Contains(RunInfo.View.ReportTables(j).TableName) = False Then
								Con.Query = Con.Query.Replace(RunInfo.View.ReportTables(j).TableName, RunInfo.View.ReportTables(j).TableAlias)
								Con.Where = Con.Where.Replace(RunInfo.View.ReportTables(j).TableName, RunInfo.View.ReportTables(j).TableAlias)
								Con.SortStatement = Con.SortStatement.Replace(RunInfo.View.ReportTables(j).TableName, RunInfo.View.ReportTables(j).TableAlias)
								VDMQAlias.Add(RunInfo.View.ReportTables(j).TableName)
							End If
						End If
					End If
				Next

				' DISTINCT takes precedence over the row limit. Otherwise the limit follows the
				' dialect: LIMIT n for the types listed, FETCH FIRST n ROWS ONLY for Oracle and
				' TOP n elsewhere, so with n = 10, fields "a" and " FROM T" give "SELECT TOP 10 a
				' FROM T".
				If chkSelectDistinct.Checked Then
					Con.Query = "SELECT DISTINCT " & Con.Query & Con.FromStatement & Con.Where & Con.SortStatement
				Else
					If SelectTopTenEnabled Then
						If Con.DConnection.Type = "InterProse ACE" Or Con.DConnection.PostgreSQL Or Con.DConnection.Type = "MySQL" Or ConnectionVersion.Contains("DB2") Then
							Con.Query = "SELECT " & Con.Query & Con.FromStatement & Con.Where & Con.SortStatement & " LIMIT " & SelectTopTenAmount
						Else
							If Con.DConnection.ReturnType = "Oracle" Then
								Con.Query = "SELECT " & Con.Query & Con.FromStatement & Con.Where & Con.SortStatement & " FETCH FIRST " & SelectTopTenAmount & " ROWS ONLY"
							Else
								Con.Query = "SELECT TOP " & SelectTopTenAmount & " " & Con.Query & Con.FromStatement & Con.Where & Con.SortStatement
							End If
						End If
					Else
						Con.Query = "SELECT " & Con.Query & Con.FromStatement & Con.Where & Con.SortStatement
					End If
				End If

				' Replace Parameters in Main Query Statement
				For j As Integer = 0 To tmpView.Parameters.Count - 1
					' Only parameter names containing "?" are substituted into the finished query,
					' and each substitution is applied to ExpressionFilterStatement as well.
					Dim VP As New ViewParameter
					VP = tmpView.Parameters(j)
					If VP.QueryOverride_Enabled = False Then
						If VP.Name.Contains("?") = True Then
							If VP.AllowSuppressSQL = True Then
								If VP.Value = VP.SuppressValue Then
									Con.Query = Con.Query.Replace(VP.Name, "")
									ExpressionFilterStatement = ExpressionFilterStatement.Replace(VP.Name, "")
								Else
									Con.Query = Con.Query.Replace(VP.Name, VP.SQLStatement)
									Con.Query = Con.Query.Replace(VP.Name, VP.Value)
									' Replace Parameters in Expression Statement
									ExpressionFilterStatement = ExpressionFilterStatement.Replace(VP.Name, VP.SQLStatement)
									ExpressionFilterStatement = ExpressionFilterStatement.Replace(VP.Name, VP.Value)
								End If
							Else
								Con.Query = Con.Query.Replace(VP.Name, VP.Value)
								ExpressionFilterStatement = ExpressionFilterStatement.Replace(VP.Name, VP.Value)
							End If
						End If
					End If
				Next

				'replace schema
				For j As Integer = 0 To AppConnections.Connections.Count - 1
					' The "ConnectionName." prefix of every configured connection is stripped, so
					' "Sales.T.a" becomes "T.a" for a connection named Sales.
					Con.Query = Con.Query.Replace(AppConnections.Connections(j).ConnectionName & ".", "")
				Next

				GroupStatement = ""
				SearchStringSummary = ""
				' The grouped summary query is built only when both a group list and a summary
				' list come back non-empty; otherwise SearchStringSummary ends empty.
				' TempGroupStatement keeps the raw group list, trailing comma included, to lead
				' the summary select list.
				GroupStatement = CreateGroupStatement()

				Dim TempGroupStatement As String = GroupStatement
				SearchStringSummary = CreateSummaryStatement()

				If GroupStatement <> "" And SearchStringSummary <> "" Then
					VDMListArray = Nothing
					If Con.ExplicitLinking = False And Con.StrTableName.StartsWith(" FROM ") = False Then
						Con.FromStatement = " FROM " & Con.StrTableName
					End If

					If GroupStatement.Length > 0 Then GroupStatement = "Group By " & GroupStatement

					If GroupStatement.EndsWith(",") Then
						GroupStatement = GroupStatement.Substring(0, GroupStatement.Length - 1)
					End If
					If SearchStringSummary.EndsWith(",") Then
						SearchStringSummary = SearchStringSummary.Substring(0, SearchStringSummary.Length - 1)
					End If
					Dim VDMTAlias As New List(Of String)
					' Alias replacement is repeated for the summary text, the group text and
					' TempGroupStatement, and again for Con.Where and Con.SortStatement.
					If tmpView.UseAliasInQuery = True Then
						For j As Integer = 0 To RunInfo.View.ReportTables.Count - 1
							If RunInfo.View.ReportTables(j).Connection = Con.ConnectionName Or RunInfo.View.ReportTables(j).Connection = "" Then
								If VDMTAlias.Contains(RunInfo.View.ReportTables(j).TableName) = False Then

									SearchStringSummary = SearchStringSummary.Replace(RunInfo.View.ReportTables(j).TableName, RunInfo.View.ReportTables(j).TableAlias)
									Con.Where = Con.Where.Replace(RunInfo.View.ReportTables(j).TableName, RunInfo.View.ReportTables(j).TableAlias)
									Con.SortStatement = Con.SortStatement.Replace(RunInfo.View.ReportTables(j).TableName, RunInfo.View.ReportTables(j).TableAlias)
									GroupStatement = GroupStatement.Replace(RunInfo.View.ReportTables(j).TableName, RunInfo.View.ReportTables(j).TableAlias)
									TempGroupStatement = TempGroupStatement.Replace(RunInfo.View.ReportTables(j).TableName, RunInfo.View.ReportTables(j).TableAlias)
									VDMTAlias.Add(RunInfo.View.ReportTables(j).TableName)
								End If
							End If
						Next
					End If
					' For example, group "T.Region," and summary "SUM(T.Amt)," give "SELECT
					' T.Region,SUM(T.Amt) FROM ... Group By T.Region", followed by the HAVING text
					' box contents as typed.
					If chkSelectDistinct.Checked Then
						SearchStringSummary = "SELECT DISTINCT " & TempGroupStatement & SearchStringSummary & Con.FromStatement & " " & Con.Where & " " & GroupStatement & "  " & txtHaving.Text
					Else
						SearchStringSummary = "SELECT " & TempGroupStatement & SearchStringSummary & Con.FromStatement & " " & Con.Where & " " & GroupStatement & "  " & txtHaving.Text
					End If
				Else
					SearchStringSummary = ""
				End If
			End If

			' Replace Reserved Words with Values
			Try
				' Reserved words are resolved on every path. For each pattern the loop repeats
				' while the pattern still matches Con.Query, so each NonRangeReservedWords call
				' must remove the matched text from the query; the same call is applied to
				' SearchStringSummary and ExpressionFilterStatement.
				Dim r As New NonRangedReservedWords
				For x As Integer = 0 To r.ReservedWords.Count - 1
					Do While Regex.Match(Con.Query, r.ReservedWords(x), RegexOptions.IgnoreCase) IsNot Match.Empty
						Dim reservedWordMatch As Match = Regex.Match(Con.Query, r.ReservedWords(x), RegexOptions.IgnoreCase)
						If reservedWordMatch.Success = True Then
							Dim VDMV As New ViewParameter
							' The parameter whose value equals the matched text, compared without
							' case, is passed along; when none matches, a new ViewParameter is
							' passed instead.
							For j As Integer = 0 To tmpView.Parameters.Count - 1
								Dim VV As ViewParameter = tmpView.Parameters(j)
								If reservedWordMatch.Value = VV.Value Then
									VDMV = VV
									Exit For
								End If
							Next

							Con.Query = ReservedWords.NonRangeReservedWords(r.ReservedWords(x), reservedWordMatch.Value, VDMV, Con.Query, False, Nothing)
							SearchStringSummary = ReservedWords.NonRangeReservedWords(r.ReservedWords(x), reservedWordMatch.Value, VDMV, SearchStringSummary, False, Nothing)
							ExpressionFilterStatement = ReservedWords.NonRangeReservedWords(r.ReservedWords(x), reservedWordMatch.Value, VDMV, ExpressionFilterStatement, False, Nothing)
						End If
					Loop
				Next
			Catch ex As Exception
				' A failure here is logged as a warning and recorded as a view error, and the
				' method goes on with the query as it stands.
				WriteLog(ProcessID, RunInfo.View.ViewName, "Error Replacing Reserved Word. " & ex.Message, False, "PrepSearchString", "Warning",
						 1100, Con, Nothing)
				AddViewError(ex.Message, "PrepSearchString", "Error Replacing Reserved Word")
			End Try

			' Native SQL is wrapped as {NATIVE "..."}, and LEFT and RIGHT joins are then written
			' as outer joins inside the wrapper.
			If RunInfo.View.NativeSQL = True Then
				Con.Query = "{NATIVE " & Chr(34) & Con.Query & Chr(34) & "}"
				Con.Query = Con.Query.Replace(" LEFT ", " LEFT OUTER ")
				Con.Query = Con.Query.Replace(" RIGHT ", " RIGHT OUTER ")
			End If
			Con.Query = AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(Con.Query)
		Catch ex As Exception
			' On any failure a QueryError with the connection name is queued, VDMError is set to 1
			' and the error is recorded and logged; in API mode the application is also told to
			' close and exit. The exception is rethrown in every case.
			Dim e As New QueryError()
			If Con IsNot Nothing Then
				e.Connection = Con.ConnectionName
			End If
			e._Error = ex.Message
			QueriesFailed.Add(e)
			VDMError = 1

			AddViewError(ex.Message, "PrepSearchString", "Error creating SQL Statement. " & ex.Message)
			WriteLog(ProcessID, RunInfo.View.ViewName, "Error creating SQL Statement. " & ex.Message, False, "PrepSearchString", "Error",
					 1200, Con, Nothing)
			If RunningAPI = True Then
				CloseVDM = True
				System.Windows.Forms.Application.Exit()
			End If

			Throw
		End Try
	End Sub
#End Region

End Class
