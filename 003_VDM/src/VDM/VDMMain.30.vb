' Loads query results for the active view into a data table keyed by connection name and points
' the form's binding source at that table. The fill methods build a text label for LoadFromSQL,
' let the connection schema run its own fill, then rebind. ExecParamenterQuery resolves override
' values for view parameters and substitutes them into the schema's query text. While
' glb.RestoreInProgress is set, the detail fills reuse saved data instead of querying. Option
' Compare Text makes every = string comparison in this file case-insensitive.
Option Compare Text

Imports System.ServiceProcess
Imports System.Xml.Serialization
Imports System.Linq.Expressions
Imports System.Text.RegularExpressions
Imports System.Web.Services.Protocols
Imports Newtonsoft.Json
Imports DevExpress.Utils
Imports DevExpress.XtraPivotGrid.Modules
Imports DevExpress.Office.Utils
Imports DevExpress.Utils.Frames
Imports DevExpress.XtraCharts.Printing
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraCharts.Designer.Native
Imports DevExpress.DataAccess.Native
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.Design
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.Wizards3


Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Set to True just before each rebinding of BindingSourceDataview, and never cleared in these
    ''' methods.
    ''' </summary>
    Dim UpdatingItem As Boolean
    ''' <summary>
    ''' Each fill method ends by pointing this at MainViews.Results for the schema's connection
    ''' name.
    ''' </summary>
    Dim BindingSourceDataview As BindingSource

    ''' <summary>
    ''' During a restore nothing is fetched; only the rebinding at the end runs. Otherwise the
    ''' schema fills resultsdt, but the binding source is still pointed at MainViews.Results, not at
    ''' resultsdt.
    ''' </summary>
    Private Sub FillSummaryPane(conschema As ConnectionSchema, currentconfiguration As String, resultsdt As DataTable, Optional nolock As Boolean = False)
        If glb.RestoreInProgress Then
        Else
            ' This string is only passed to LoadFromSQL; the schema's fill below runs on its own
            ' command, not on cmd.
            Dim cmd As String = "Summary_" & currentconfiguration & "_QueryString_" & conschema.CmdFillSummary.CommandText

            If DynamicCaptionSearch Or DynamicRelatedLookUp Then cmd = "Select * from " & currentconfiguration & " where 1=1"

            ' Checked after the dynamic-search override, so when both apply the nolock text is the
            ' one passed on.
            If nolock Then cmd = "Select * with (nolock) where 1=1"

            LoadFromSQL(LogFile, ActiveView.View.ViewName, cmd, False, "FillSummary", "SQL", 82, conschema)
            conschema.FillSummary(resultsdt)
        End If

        UpdatingItem = True
        BindingSourceDataview.DataSource = MainViews.Results(conschema.ConnectionName)

    End Sub

    ''' <summary>
    ''' A restore copies the view's SavedDetailData into the results table. Otherwise a new results
    ''' table is created for the connection and the schema fills it.
    ''' </summary>
    Private Sub FillDetailPane(conschema As ConnectionSchema, currentconfiguration As String, Optional nolock As Boolean = False)

        If glb.RestoreInProgress Then
            MainViews.UpdateResults(ActiveView.View.SavedDetailData, conschema.ConnectionName)
        Else
            Dim cmd As String = "Summary_" & currentconfiguration & "_QueryString_" & conschema.Query

            If DynamicCaptionSearch Or DynamicRelatedLookUp Then cmd = "Select * from " & currentconfiguration & " where 1=1"

            If nolock Then cmd = "Select * with (nolock) where 1=1"

            LoadFromSQL(LogFile, ActiveView.View.ViewName, cmd, False, "FillDetail", "SQL", 80, conschema)
            ' NewResults must run before FillDetail so that the fill targets the freshly created
            ' table returned by Results.
            MainViews.NewResults(conschema.ConnectionName)
            conschema.FillDetail(MainViews.Results(conschema.ConnectionName))
        End If

        UpdatingItem = True
        BindingSourceDataview.DataSource = MainViews.Results(conschema.ConnectionName)

    End Sub

    ''' <summary>
    ''' Unlike the other overload, this does not call NewResults, so it fills whatever results table
    ''' already exists for the connection. [not] is passed on to FillDetail unchanged.
    ''' </summary>
    Private Sub FillDetailPane(conschema As ConnectionSchema, currentconfiguration As String, [not] As String, count As Integer, Optional nolock As Boolean = False)

        If glb.RestoreInProgress Then
            MainViews.UpdateResults(ActiveView.View.SavedDetailData, conschema.ConnectionName)
        Else
            Dim cmd As String = "Summary_" & currentconfiguration & "_QueryString_" & conschema.Query

            If DynamicCaptionSearch Or DynamicRelatedLookUp Then cmd = "Select * from " & currentconfiguration & " where 1=1"

            If nolock Then cmd = "Select * with (nolock) where 1=1"

            LoadFromSQL(LogFile, ActiveView.View.ViewName, cmd, False, "FillDetail", "SQL", 81, conschema)

            ' The delay applies only when count is above zero, so a call with count 0 runs at
            ' once. With QueryDelay 3 and count 1, the calling thread pauses for 3000 ms before
            ' the fill.
            If CurrentView.QueryDelay > 0 Then
                If count > 0 Then
                    Threading.Thread.Sleep(CurrentView.QueryDelay * 1000)
                End If
            End If
            conschema.FillDetail(MainViews.Results(conschema.ConnectionName), [not])
        End If

        UpdatingItem = True
        BindingSourceDataview.DataSource = MainViews.Results(conschema.ConnectionName)

    End Sub


    ''' <summary>
    ''' Only parameters with QueryOverride_Enabled are handled. Each one gets a value, either from a
    ''' one-row lookup query (dynamic) or from its override text, and that value is written into
    ''' conschema.Query in place of the parameter's name.
    ''' </summary>
    Private Sub ExecParamenterQuery(conschema As ConnectionSchema)

        Try
            For Each parameter As ViewParameter In ActiveView.View.Parameters
                If parameter.QueryOverride_Enabled Then
                    Dim paramBypass As Boolean = False
                    ' Bypass check: if the named parameter (leading @ ignored) has a value equal
                    ' to QueryOverride_ParameterOverrideValue once its ObjectIdentifier characters
                    ' are removed, the value is not recomputed. For example, value 'All' with
                    ' identifier ' becomes All, which matches an override value of all.
                    If parameter.QueryOverride_ParameterOverride <> "" Then
                        For index As Integer = 0 To ActiveView.View.Parameters.Count - 1
                            If ActiveView.View.Parameters.Item(index).Name.Replace("@", "") = parameter.QueryOverride_ParameterOverride.Replace("@", "") Then
                                If ActiveView.View.Parameters.Item(index).Value.Replace(ActiveView.View.Parameters.Item(index).ObjectIdentifier, "") = parameter.QueryOverride_ParameterOverrideValue Then
                                    paramBypass = True
                                End If
                                ' Stops at the first parameter whose name matches, whether or not
                                ' its value matched.
                                Exit For
                            End If
                        Next
                    End If

                    If paramBypass = False Then

                        If parameter.QueryOverride_Dynamic Then
                            Try
                                parameter.Value = CStr(UpdateParameterQuery(parameter.QueryOverride_Value))

                                Dim rws As New SqlReservedWords
                                Dim m As Match
                                ' Each reserved word is tried as a regex pattern in list order.
                                ' Only the first one found is replaced, and the loop then exits.
                                For i As Integer = 0 To rws.ReservedWords.Count - 1
                                    m = Regex.Match(parameter.Value, rws.ReservedWords.Item(i), RegexOptions.IgnoreCase)
                                    If m.Success Then
                                        Dim replacement As String = SqlDateObject.ReplaceReservedWord(rws.ReservedWords.Item(i), m.Value, parameter, parameter.Value, True)
                                        If MainViews.IsAccess = False Then
                                            parameter.Value = replacement
                                        Else
                                            parameter.Value = replacement
                                        End If
                                        Exit For
                                    End If
                                Next

                                Dim result As New DataTable
                                ' The lookup runs as "Select top 1 " plus the resolved text, and
                                ' only the first column of the first row is used.
                                LoadFromSQL(LogFile, ActiveView.View.ViewName, "Select top 1 " & parameter.Value, False, "QueryParameter", "SQL", 15122, conschema)
                                conschema.FillDetail(result, parameter.Value)
                                ' For these connection types the rows are read from
                                ' conschema.Result rather than from the table passed to
                                ' FillDetail.
                                If conschema.DConnection.Type = "SQL" Or conschema.DConnection.Type = "Oracle" Or conschema.DConnection.Type = "Cache" Or conschema.DConnection.Type = "U2" Or conschema.DConnection.Type = "InterSystems" Then result = conschema.Result.Copy
                                If result.Rows.Count > 0 Then
                                    Select Case parameter.DataType
                                        Case "String"
                                            parameter.Value = Convert.ToString(result.Rows(0).Item(0).ToString)
                                        Case "DateTime"
                                            ' DateTime and Date values are wrapped in
                                            ' ObjectIdentifier on both sides. Date is first
                                            ' formatted with DateFormat, while DateTime keeps the
                                            ' raw text of the cell.
                                            parameter.Value = parameter.ObjectIdentifier & Convert.ToString(result.Rows(0).Item(0).ToString) & parameter.ObjectIdentifier
                                        Case "Date"
                                            Dim userDate As Date = CDate(result.Rows(0).Item(0))
                                            parameter.Value = parameter.ObjectIdentifier & userDate.ToString(parameter.DateFormat) & parameter.ObjectIdentifier
                                        Case Else
                                            parameter.Value = Convert.ToString(result.Rows(0).Item(0).ToString)
                                    End Select
                                Else
                                    ' An empty lookup leaves the parameter as an empty string,
                                    ' which is then substituted into the query.
                                    parameter.Value = ""
                                End If
                            Catch ex As Exception
                                ' The error is logged and the loop moves on to the next parameter.
                                ' The substitution below still uses the value last assigned.
                                LoadFromSQL(LogFile, ActiveView.View.ViewName, "ERROR executing QueryOverride: " & ex.Message, False, "QueryParameter", "Error", 15123, conschema)
                            End Try
                        Else

                            Dim cvValue As String = CStr(UpdateParameterQuery(parameter.QueryOverride_Value))

                            Dim rws As New SqlReservedWords
                            Dim paramprocessed As Boolean = False
                            Dim m As Match
                            For i As Integer = 0 To rws.ReservedWords.Count - 1
                                m = Regex.Match(cvValue, rws.ReservedWords.Item(i), RegexOptions.IgnoreCase)
                                If m.Success Then
                                    Dim replacement As String = SqlDateObject.ReplaceReservedWord(rws.ReservedWords.Item(i), m.Value, parameter, cvValue, True)
                                    paramprocessed = True
                                    If MainViews.IsAccess = False Then
                                        parameter.Value = replacement
                                    Else
                                        parameter.Value = replacement
                                    End If
                                    Exit For
                                End If
                            Next

                            ' With no reserved word matched, the resolved override text is used as
                            ' it is.
                            If Not paramprocessed Then
                                parameter.Value = cvValue
                            End If

                        End If

                    End If
                    ' This runs for bypassed parameters too, using the value they already hold.
                    ' String.Replace is case-sensitive and rewrites Query in place. For example,
                    ' Name @Top and Value 10 turn "top @Top" into "top 10", so later parameters
                    ' see text that has already been substituted.
                    conschema.Query = conschema.Query.Replace(parameter.Name, parameter.Value)
                End If
            Next
        Catch ex As Exception
            ' An exception that reaches this point ends the loop, so parameters after the failing
            ' one are left unprocessed.
            LoadFromSQL(LogFile, ActiveView.View.ViewName, "ERROR executing parameter queries: " & ex.Message, False, "ExecParameterQuery", "Error", 15124, conschema)
        End Try

    End Sub


End Class
End Namespace
