' Holds the report designer's handlers for the filter tree list and the code that turns legacy
' filter, sort, grouping and summary strings into rows of the filter, sorting, grouping and
' summary tree lists. Each ReadLegacy method parses one string, appends at most one node, and
' silently drops input that fails to parse or throws. The filter reader also calls
' SetAndCreateStatement after each item, so it must run after the tree lists exist. Option Compare
' Text makes the plain = and Select Case string comparisons here case-insensitive.
Option Compare Text

Imports Newtonsoft.Json
Imports DevExpress.Office.Drawing
Imports DevExpress.Office.History
Imports DevExpress.Utils
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Commands


Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository

Imports System.Linq.Expressions
Imports System.Linq
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.Utils.Drawing
Imports DevExpress.Utils.Text
Imports DevExpress.Utils.Paint
Imports DevExpress.Utils.Imaging
Imports DevExpress.Data.ODataLinq.Helpers
Imports DevExpress.DataProcessing.ExternalLinks
Imports DevExpress.XtraBars.Ribbon.ViewInfo
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.UserDesigner.Native.Printing
Imports DevExpress.Utils.Extensions
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors.Popup.ViewInfo
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes


Namespace VDM
Partial Public Class VDMMain
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

	''' <summary>
	''' Set by TLFilter_FocusedNodeChanged to the node most recently focused in TLFilter.
	''' </summary>
	Dim BaseNodeTLFilter As DevExpress.XtraTreeList.Nodes.TreeListNode

	''' <summary>
	''' Maps a legacy check string to an operator caption with Select Case; any value that matches
	''' no case returns an empty string.
	''' </summary>
	Private Function FilterCheckFromLegacyCheck(ByVal LegacyCheck As String) As String
		Select Case LegacyCheck
			Case "" : Return "Between"
			Case "" : Return "<>"
			Case "" : Return "Starts with"
			Case "" : Return ">="
			Case "" : Return "Matches"
			Case "" : Return "<="
			Case "" : Return ""
			Case "" : Return ""
			Case "" : Return ""
			Case "" : Return ""
			Case "" : Return ""
			Case "" : Return ""
			Case "" : Return ""
			Case "" : Return ""
			Case "" : Return ""
			Case "" : Return ""
			Case "" : Return ""
			Case "" : Return ""
			Case Else
				Return ""
		End Select
	End Function

	Private Sub TLFilter_CustomDrawNodeCell(sender As Object, e As DevExpress.XtraTreeList.CustomDrawNodeCellEventArgs) Handles TLFilter.CustomDrawNodeCell
		' Only the displayed text changes, so an empty Value cell still holds an empty string
		' underneath.
		If e.Column.Caption = "Value" And e.CellText = "" Then

			e.CellText = "(blank)"
		End If
		If e.Column.Caption = "Value 2" And e.CellText = "" Then
			e.CellText = "(none)"
		End If
	End Sub

	Private Sub TLFilter_CustomNodeCellEdit(sender As Object, e As DevExpress.XtraTreeList.GetCustomNodeCellEditEventArgs) Handles TLFilter.CustomNodeCellEdit
		Try
			If CType(e, DevExpress.XtraTreeList.CellEventArgs).Column.FieldName = "Col 5" Then
				' Column 0 holds a colon-separated schema and field name, and the header row
				' "Schema/DB:" is skipped.
				Dim NodeName As String = e.Node.GetValue(0)
				If NodeName = "Schema/DB:" Then
					Exit Sub
				End If
				Dim NaturalName As String() = Split(NodeName, ":", -1, CompareMethod.Text)
				Dim SchemaName As String = ""
				Dim DBName As String = ""
				' With a schema prefix, the schema spans two parts: "A:B:C" gives schema "A:B" and
				' field "C"; otherwise "A:B" gives schema "A" and field "B".
				If DataConnection.PrefixSchema() Then
					SchemaName = NaturalName(0) & ":" & NaturalName(1)
					DBName = NaturalName(2)
				Else
					SchemaName = NaturalName(0)
					DBName = NaturalName(1)
				End If
				' A name with too few parts, or a failed lookup, throws and is swallowed by the
				' empty Catch, leaving the default editor.
				Dim FieldOb As DBField = TableOb(ViewOb(CurrentReport.View, SchemaName), DBName)
				Select Case CInt(FieldOb.DataTypeIndex)
					Case FieldDataTypes.DateField
						Exit Sub
					Case FieldDataTypes.LongField
				End Select

			End If
		Catch ex As Exception
		End Try

	End Sub

	Private Sub TLFilter_FocusedNodeChanged(sender As Object, e As EventArgs) Handles TLFilter.FocusedNodeChanged
		Try
			BaseNodeTLFilter = TLFilter.FocusedNode
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Splits one legacy filter string at the first operator text it contains and appends a filter
	''' row from the pieces.
	''' </summary>
	Public Sub ReadLegacyFilterItem(ByVal FilterValue As String)
		Try
			Dim ArrFilterText As New ArrayList
			ArrFilterText.Add("<=")

			Dim IndexLessThanOrEqual As Integer = ArrFilterText.Add(">=")
			Dim IndexGreaterThanOrEqual As Integer = ArrFilterText.Add("<>")
			Dim IndexNotEqual As Integer = ArrFilterText.Add("Between")
			Dim IndexBetween As Integer = ArrFilterText.Add("Matches")
			Dim IndexMatches As Integer = ArrFilterText.Add("Starts with")
			Dim IndexStartsWith As Integer = ArrFilterText.Add("Contains")
			ArrFilterText.Add("Does not contain")
			Dim IndexContains As Integer = ArrFilterText.Add("Equal To")
			ArrFilterText.Add("Does not equal")
			Dim IndexNotEqualTo As Integer = ArrFilterText.Add("Greater than")
			Dim IndexGreaterThan As Integer = ArrFilterText.Add("Less than")

			' The first listed token found wins, so list order decides ambiguous strings. "Amount
			' >= 100" skips "<=", matches ">=", and appends {"Amount", GetCheckFromFilter(">="),
			' "100", "And", Nothing, True}.
			For i = 0 To ArrFilterText.Count - 1

				Dim CurText As String = ArrFilterText(i)
				' String.Contains is ordinal and case-sensitive, unlike the Split below, which
				' uses CompareMethod.Text.
				If FilterValue.Contains(CurText) Then
					Dim TextCompare() As String = Split(FilterValue, CurText, -1, CompareMethod.Text)
					If TextCompare.Count > 1 Then
						' Only the first two split pieces are used, so a second occurrence of the
						' operator drops the text after it.
						Dim NewNode As TreeListNode = TLFilter.AppendNode(New Object() {TextCompare(0).Trim, GetCheckFromFilter(ArrFilterText(i)), TextCompare(1).Trim, "And", Nothing, True}, Nothing)
					End If
					Exit For
				End If
			Next
			' Runs even when no operator matched and no node was appended.
			SetAndCreateStatement()

		Catch ex As Exception

		End Try
	End Sub

	Public Sub ReadLegacySortItem(ByVal SortValue As String)
		Try
			If SortValue.EndsWith("Asc") Then
				' Removing 4 characters assumes a space before "Asc": "Name Asc" becomes "Name". A
				' bare "Asc" gives Substring a length of -1, which throws, and nothing is
				' appended.
				SortValue = SortValue.Substring(0, SortValue.Length - 4)
				Dim NewNode As TreeListNode = TLSorting.AppendNode(New Object() {SortValue.Trim, "Ascending"}, Nothing)
			ElseIf SortValue.EndsWith("Desc") Then
				SortValue = SortValue.Substring(0, SortValue.Length - 5)
				Dim NewNode As TreeListNode = TLSorting.AppendNode(New Object() {SortValue.Trim, "Descending"}, Nothing)
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Returns the first group whose AlternateName matches case-insensitively, or Nothing if none
	''' does.
	''' </summary>
	Private Function GetMatchingDataName(ByVal DataNameToMatch As String) As Group
		For i = 0 To ListGroup.Count - 1
			If DataNameToMatch = ListGroup(i).AlternateName Then
				Return ListGroup(i)
			End If
		Next
		Return Nothing
	End Function

	Public Sub ReadLegacyGroupItem(ByVal GroupValue As String, ByVal DateOption As String, ByVal SetDateOption As Boolean)
		Try
			Dim SearchDataName As Group = GetMatchingDataName(GroupValue)
			If Not SearchDataName Is Nothing Then
				' Translates an alternate name to the group's Name so the node shows the current
				' name.
				GroupValue = SearchDataName.Name
			End If

			If SetDateOption Then
				Dim NewNode As TreeListNode = TLGrouping.AppendNode(New Object() {GroupValue.Trim, DateOption}, Nothing)
			Else
				Dim NewNode As TreeListNode = TLGrouping.AppendNode(New Object() {GroupValue.Trim, "No Grouping"}, Nothing)
			End If

		Catch ex As Exception
		End Try
	End Sub

	Public Sub ReadLegacySummaryItem(ByVal SummaryValue As String)
		Try
			If SummaryValue.StartsWith("Average of") Then
				' "Average of - Amount" loses its prefix and then " -", and trims to "Amount".
				' Replace removes every occurrence, including any inside the field name itself.
				SummaryValue = SummaryValue.Replace("Average of", "")
				SummaryValue = SummaryValue.Replace(" -", "")
				Dim NewNode As TreeListNode = TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Average"}, Nothing)
			ElseIf SummaryValue.StartsWith("Count of") Then
				SummaryValue = SummaryValue.Replace("Count of", "")
				SummaryValue = SummaryValue.Replace(" -", "")
				Dim NewNode As TreeListNode = TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Count"}, Nothing)
			ElseIf SummaryValue.StartsWith("Max of") Then
				SummaryValue = SummaryValue.Replace("Max of", "")
				SummaryValue = SummaryValue.Replace(" -", "")
				Dim NewNode As TreeListNode = TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Maximum"}, Nothing)
			ElseIf SummaryValue.StartsWith("Min of") Then
				SummaryValue = SummaryValue.Replace("Min of", "")
				SummaryValue = SummaryValue.Replace(" -", "")
				Dim NewNode As TreeListNode = TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Minimum"}, Nothing)
			ElseIf SummaryValue.StartsWith("Sum of") Then
				SummaryValue = SummaryValue.Replace("Sum of", "")
				SummaryValue = SummaryValue.Replace(" -", "")
				Dim NewNode As TreeListNode = TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Sum"}, Nothing)
			ElseIf SummaryValue.StartsWith("Abs Sum of") Then
				SummaryValue = SummaryValue.Replace("Abs Sum of", "")
				SummaryValue = SummaryValue.Replace(" -", "")
				Dim NewNode As TreeListNode = TLSummary.AppendNode(New Object() {SummaryValue.Trim, "Absolute Sum"}, Nothing)
			Else
				' Strings with no known prefix, such as "Count - Amount", become "Amount" with an
				' empty summary type.
				SummaryValue = SummaryValue.Replace("Count -", "")
				SummaryValue = SummaryValue.Replace(" -", "")
				Dim NewNode As TreeListNode = TLSummary.AppendNode(New Object() {SummaryValue.Trim, ""}, Nothing)
			End If
		Catch ex As Exception
		End Try
	End Sub

End Class
End Namespace
