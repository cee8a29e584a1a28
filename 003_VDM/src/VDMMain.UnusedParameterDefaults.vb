' Fills an empty view parameter from its defaults and prefers the query default when there is one.
' Otherwise String and DateTime defaults are wrapped in the parameter's identifier, and IN
' parameters are rebuilt as a parenthesised, comma-separated list. Option Compare Text makes every
' comparison and Select Case here case-insensitive.
Option Compare Text

Imports Microsoft.Identity.Client
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraEditors
Imports DevExpress.Utils.Menu
Imports DevExpress.Utils
Imports DevExpress.PivotGrid

Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.Data.Helpers
Imports DevExpress.Utils.Drawing.Helpers
Imports System.ComponentModel

Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraGrid
Imports System.Text.Json
Imports DevExpress.XtraPrinting.BarCode
Imports DevExpress.XtraBars.Helpers
Imports DevExpress.XtraBars.Alerter

Partial Public Class VDMMain

    Private Sub SetUnusedParametersDefaultValue(parameter As ViewParameter)
		' Only empty values get a default; in VB a Nothing value also compares equal to "".
		If parameter.Value = "" AndAlso (parameter.DefaultValue <> "" Or parameter.DefaultQueryValue <> "") Then
			If parameter.DefaultQueryValue <> "" Then
				parameter.Value = parameter.DefaultQueryValue
			Else
				Select Case parameter.Type
					Case "IN"
						Dim strval As String = parameter.DefaultValue
						' Parentheses and identifiers are removed first so that an already-wrapped
						' default is not wrapped twice.
						strval = strval.Replace("(", "")
						strval = strval.Replace(")", "")
						If parameter.ObjectIdentifier <> "" Then
							strval = strval.Replace(parameter.ObjectIdentifier, "")
						End If
						' Example: DefaultValue "('a','b')" with identifier "'" and DataType
						' String splits to a and b, then becomes "('a','b')" again. Spaces after
						' commas are kept as they are.
						Dim valcoll As String() = strval.Split(",")
						Dim finalvalue As String = "("
						For idx = 0 To valcoll.Count - 1
							Select Case parameter.DataType
								Case "None"
									' Split always returns at least one element, so the last one
									' always closes the list. A default of "()" yields "()".
									If idx = valcoll.Count - 1 Then
										finalvalue += valcoll(idx) + ")"
									Else
										finalvalue += valcoll(idx) + ","
									End If
								Case "String"
									If idx = valcoll.Count - 1 Then
										finalvalue += parameter.ObjectIdentifier + valcoll(idx) + parameter.ObjectIdentifier + ")"
									Else
										finalvalue += parameter.ObjectIdentifier + valcoll(idx) + parameter.ObjectIdentifier + ","
									End If
								Case "DateTime"
									If idx = valcoll.Count - 1 Then
										finalvalue += parameter.ObjectIdentifier + valcoll(idx) + parameter.ObjectIdentifier + ")"
									Else
										finalvalue += parameter.ObjectIdentifier + valcoll(idx) + parameter.ObjectIdentifier + ","
									End If
								Case Else
									If idx = valcoll.Count - 1 Then
										finalvalue += valcoll(idx) + ")"
									Else
										finalvalue += valcoll(idx) + ","
									End If
							End Select
						Next
						parameter.Value = finalvalue
					Case Else
						Select Case parameter.DataType
							Case "None"
								parameter.Value = parameter.DefaultValue
							Case "String"
								parameter.Value = parameter.ObjectIdentifier + parameter.DefaultValue + parameter.ObjectIdentifier
							Case "DateTime"
								parameter.Value = parameter.ObjectIdentifier + parameter.DefaultValue + parameter.ObjectIdentifier
							Case Else
								parameter.Value = parameter.DefaultValue
						End Select
				End Select

			End If
		End If
		' This runs whether or not a default was applied, and replaces the placeholder with the
		' first list entry. With an empty list the placeholder stays.
		If parameter.Value = "@WRExportType" Then
			If parameter.ValueList.Count > 0 Then
				parameter.Value = parameter.ValueList(0).Value
			End If
		End If
	End Sub

End Class
