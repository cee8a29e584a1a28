' Looks up per-connection result tables by connection name, using either a name passed in or the
' stored SelectedConnection, and lets callers reset a connection's Result or replace its filtered
' summary. Each lookup walks Connections in order and uses the first entry whose ConnectionName
' matches. Option Compare Text makes that match case-insensitive, so "Sales" and "SALES" reach the
' same entry. A miss yields a fresh empty DataTable rather than Nothing.
Option Compare Text


Imports System.Runtime.Serialization.Formatters.Binary

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.TextEditController
Imports DevExpress.Utils
Imports DevExpress.Utils.Drawing
Imports DevExpress.Utils.Paint
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraEditors.Popup
Imports DevExpress.Utils.Win
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraCharts
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraRichEdit

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Namespace VDM
Partial Public Class ApplicationConnections
	''' <summary>
	''' Name used by the parameterless overloads; while no entry matches it, their getters return
	''' empty tables and NewResults() changes nothing.
	''' </summary>
	Private SelectedConnection As String
	Public Sub UpdateSummaryResultsFiltered(Table As DataTable, Name As String)
		For Each R In Connections
			If R.ConnectionName = Name Then
				' Stores a copy, so later edits to the caller's Table do not reach the stored
				' summary; only the first matching entry is updated.
				R.SummaryResultFiltered = Table.Copy
				Exit For
			End If
		Next
	End Sub
	Public Function Results() As DataTable
		For Each R In Connections
			If R.ConnectionName = SelectedConnection Then Return R.Result
		Next
		' The empty table is not stored, so writing rows into it leaves every connection
		' unchanged.
		Return New DataTable
	End Function
	Public Function ResultsFiltered() As DataTable
		For Each R In Connections
			If R.ConnectionName = SelectedConnection Then Return R.ResultFiltered
		Next
		Return New DataTable
	End Function
	Public Function Results(Name As String) As DataTable
		For Each R In Connections
			If R.ConnectionName = Name Then Return R.Result
		Next
		Return New DataTable
	End Function
	Public Sub NewResults(Name As String)
		For Each R In Connections
			' There is no Exit For here, so every entry with this name, compared
			' case-insensitively, gets its own new empty Result.
			If R.ConnectionName = Name Then R.Result = New DataTable
		Next
	End Sub
	Public Sub NewResults()
		For Each R In Connections
			If R.ConnectionName = SelectedConnection Then R.Result = New DataTable
		Next
	End Sub
	Public Function ResultsFiltered(Name As String) As DataTable
		For Each R In Connections
			If R.ConnectionName = Name Then Return R.ResultFiltered
		Next
		Return New DataTable
	End Function
	Public Function SummaryResults() As DataTable
		For Each R In Connections
			If R.ConnectionName = SelectedConnection Then Return R.SummaryResult
		Next
		Return New DataTable
	End Function
	Public Function SummaryResultsFiltered() As DataTable
		For Each R In Connections
			If R.ConnectionName = SelectedConnection Then Return R.SummaryResultFiltered
		Next
		Return New DataTable
	End Function
	Public Function SummaryResults(Name As String) As DataTable
		For Each R In Connections
			If R.ConnectionName = Name Then Return R.SummaryResult
		Next
		Return New DataTable
	End Function
	Public Function SummaryResultsFiltered(Name As String) As DataTable
		For Each R In Connections
			' Returns the stored table itself, such as the copy placed there by
			' UpdateSummaryResultsFiltered, so changes made through it affect that entry.
			If R.ConnectionName = Name Then Return R.SummaryResultFiltered
		Next
		Return New DataTable
	End Function
End Class
End Namespace
