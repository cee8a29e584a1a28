' Opens and runs saved views and scheduler jobs when the form is started from a command line or an
' API call rather than interactively. ExecuteAPIView and ExecuteAPIKeyView open a view file named
' in the first command-line argument, and ExecuteAPIView also copies "name!!value" pairs from
' WebViewParameters into the matching view parameters before clicking the search button.
' ExecuteCommandView and ExecuteCommandViewMS split that argument on "||", open a SchedulerJob,
' queue chosen executions into RunInfo.SchedulerQueue with RunInfo.SS set, and then call
' ProcASJob. ViewReview and PopulateExpressionAndFormulaParameters add one "Value" parameter to
' the view for each "?" placeholder found in its expressions. Option Compare Text makes string "="
' and Select Case comparisons in this file case-insensitive.
Option Compare Text

Imports System.Reflection.Emit
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraPivotGrid.PivotGridEventArgs
Imports Microsoft.Win32

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Builds the view file name, opens the view, fills its parameters from the web-supplied pairs,
    ''' then runs it; every failure closes the application instead of being logged.
    ''' </summary>
    Public Sub ExecuteAPIView()
        Try
            Dim CQVName() As String
            ' Only the text after the last "/" is kept, so "a/b/Sales.cqv" opens "Sales.cqv"; an
            ' argument with no "/" is used whole.
            CQVName = Split(CommandLineArgs(0), "/", , vbTextCompare)
            CQVFileName = CQVName(CQVName.Count() - 1)
            OpenView(CQVFileName, False)
            Dim Report As ViewInfo
            ' Read only after OpenView has run, so it refers to the view just opened.
            Report = RunInfo.ReturnView

            ' A view with no parameters gives -1 here, so the loop body never runs and the search
            ' is still clicked.
            Dim ParameterCount As Integer = Report.Parameters.Count - 1
            For k = 0 To ParameterCount
                ' Without web parameters the loop ends at once and the view runs with its stored
                ' values.
                If WebViewParameters Is Nothing Then
                    Exit For
                Else
                    Dim WebParameterCount As Integer = WebViewParameters.Count() - 1
                    For i = 0 To WebParameterCount
                        Dim ParameterValue As String()
                        ' Each entry is "name!!value", so "Region!!West" splits into "Region" and
                        ' "West"; entries without "!!" give one element and are skipped below.
                        ParameterValue = Split(WebViewParameters(i), "!!", , vbTextCompare)
                        If ParameterValue.Count() > 1 Then
                            ' Stored names carry "?" markers, so "?Region?" matches "Region"; if
                            ' several entries match one parameter, the last one wins.
                            If Report.Parameters(k).Name.Replace("?", "") = ParameterValue(0) Then
                                Dim wvp As ViewParameter = Report.Parameters(k)
                                Select Case wvp.Type
                                    Case "Combobox"
                                        Select Case wvp.DataType
                                            Case "None"
                                                wvp.Value = ParameterValue(1)
                                            Case "String"
                                                If wvp.ObjectIdentifier <> "" Then
                                                    ' Strips any identifier the caller already added
                                                    ' before wrapping once, so with identifier "'" both
                                                    ' "West" and "'West'" become "'West'".
                                                    wvp.Value = wvp.ObjectIdentifier & ParameterValue(1).Replace(wvp.ObjectIdentifier, "") & wvp.ObjectIdentifier
                                                Else
                                                    ' The identifier is empty on this branch, so the
                                                    ' value passes through unchanged.
                                                    wvp.Value = wvp.ObjectIdentifier & ParameterValue(1) & wvp.ObjectIdentifier
                                                End If
                                            Case "DateTime"
                                                If wvp.ObjectIdentifier <> "" Then
                                                    wvp.Value = wvp.ObjectIdentifier & ParameterValue(1).Replace(wvp.ObjectIdentifier, "") & wvp.ObjectIdentifier
                                                Else
                                                    wvp.Value = wvp.ObjectIdentifier & ParameterValue(1) & wvp.ObjectIdentifier
                                                End If
                                            Case Else
                                                wvp.Value = ParameterValue(1)
                                        End Select
                                    Case "Value"
                                        Select Case wvp.DataType
                                            Case "None"
                                                wvp.Value = ParameterValue(1)
                                            Case "String"
                                                If wvp.ObjectIdentifier <> "" Then
                                                    wvp.Value = wvp.ObjectIdentifier & ParameterValue(1).Replace(wvp.ObjectIdentifier, "") & wvp.ObjectIdentifier
                                                Else
                                                    wvp.Value = wvp.ObjectIdentifier & ParameterValue(1) & wvp.ObjectIdentifier
                                                End If
                                            Case "DateTime"
                                                If wvp.ObjectIdentifier <> "" Then
                                                    wvp.Value = wvp.ObjectIdentifier & ParameterValue(1).Replace(wvp.ObjectIdentifier, "") & wvp.ObjectIdentifier
                                                Else
                                                    wvp.Value = wvp.ObjectIdentifier & ParameterValue(1) & wvp.ObjectIdentifier
                                                End If
                                            Case Else
                                                wvp.Value = ParameterValue(1)
                                        End Select
                                    Case "Date Time Picker"
                                        Select Case wvp.DataType
                                            Case "None"
                                                wvp.Value = ParameterValue(1)
                                            Case "String"
                                                If wvp.ObjectIdentifier <> "" Then
                                                    wvp.Value = wvp.ObjectIdentifier & ParameterValue(1).Replace(wvp.ObjectIdentifier, "") & wvp.ObjectIdentifier
                                                Else
                                                    wvp.Value = wvp.ObjectIdentifier & ParameterValue(1) & wvp.ObjectIdentifier
                                                End If
                                            Case "DateTime"
                                                If wvp.ObjectIdentifier <> "" Then
                                                    ' CDate parses with the current culture; text it
                                                    ' cannot parse throws and falls to the handler that
                                                    ' exits the application.
                                                    Dim dt As Date = CDate(ParameterValue(1).Replace(wvp.ObjectIdentifier, ""))
                                                    If VDMSettings.NLSDates = True Then
                                                        ' With NLSDates on, the date is rewritten as
                                                        ' year-month-day digits, independent of the
                                                        ' machine's regional format.
                                                        wvp.Value = wvp.ObjectIdentifier & dt.ToString("yyyy-MM-dd") & wvp.ObjectIdentifier
                                                    Else
                                                        ' Concatenating a Date converts it with the current
                                                        ' culture's default format, which can include a time
                                                        ' part.
                                                        wvp.Value = wvp.ObjectIdentifier & dt & wvp.ObjectIdentifier
                                                    End If
                                                Else
                                                    Dim dt As Date = CDate(ParameterValue(1))
                                                    If VDMSettings.NLSDates = True Then
                                                        wvp.Value = wvp.ObjectIdentifier & dt.ToString("yyyy-MM-dd") & wvp.ObjectIdentifier
                                                    Else
                                                        wvp.Value = wvp.ObjectIdentifier & dt & wvp.ObjectIdentifier
                                                    End If
                                                End If
                                            Case Else
                                                wvp.Value = ParameterValue(1)
                                        End Select
                                    ' IN-style, Open Dialog and unmatched DataType values are
                                    ' taken verbatim, so the caller must supply any quoting or
                                    ' list separators; a Type not listed here leaves the parameter
                                    ' unchanged.
                                    Case "IN"
                                        wvp.Value = ParameterValue(1)
                                    Case "IN No Parenthesis"
                                        wvp.Value = ParameterValue(1)
                                    Case "Open Dialog"
                                        wvp.Value = ParameterValue(1)
                                End Select
                            End If
                        End If
                    Next
                End If
            Next
            ' Runs the view through the search button's handler, which uses the parameter values
            ' set above.
            btnSearch.PerformClick()
        Catch ex As Exception
            ' Sets CloseVDM before exiting so the rest of the program can tell the shutdown was
            ' requested.
            CloseVDM = True
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Opens, without running, the view whose path is the whole argument string; quotes are
    ''' stripped so a quoted path containing spaces still resolves.
    ''' </summary>
    Public Sub OpenCommandLineView()
        Try
            CQVFileName = Command()
            WriteLog(ProcessID, "", $"Opening Command View: {CQVFileName.Replace("""", "")}", False, "", "Info", 7021, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            OpenView(CQVFileName.Replace("""", ""), False)

        Catch ex As Exception
            ' Failures are both logged and shown in a message box, unlike the API entry points,
            ' which do not show UI on error.
            WriteLog(ProcessID, "", $"Error opening command view. " & ex.Message, False, "OpenCommandLineView - VDMMain", "Error", 20, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            DevExpress.XtraEditors.XtraMessageBox.Show("Error opening command view. " & ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Marks the run as a master job before handing control to ProcASJob; errors are only logged.
    ''' </summary>
    Public Sub ExecuteAPIASView()
        Try
            RunInfo.MasterJob = True
            ProcASJob(False)
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error running command-line view. " & ex.Message, False, "ExecuteAPIASView - VDMMain", "Error", 20, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    Public Sub ExecuteAPIKeyView()
        Try
            ' Unlike ExecuteAPIView, the first argument is used verbatim as the file name, with no
            ' "/" splitting.
            CQVFileName = CommandLineArgs(0)
            OpenView(CQVFileName, False)
            btnSearch.PerformClick()
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error running command-line view. " & ex.Message, False, "ExecuteAPIKeyView - VDMMain", "Error", 20, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Queues one named execution of one view from a scheduler job and runs it in a separate
    ''' session.
    ''' </summary>
    Public Sub ExecuteCommandView()
        Try
            Dim CQVName() As String
            CQVName = Split(CommandLineArgs(0), "/", , vbTextCompare)
            ' The last "/" segment must hold three "||" parts, e.g. "Nightly||Jobs1||Sales" gives
            ' job "Nightly", scheduler job "Jobs1" and view "Sales"; fewer parts throw
            ' IndexOutOfRangeException, which is logged.
            Dim path() As String = Split(CQVName(CQVName.Count() - 1), "||", , vbTextCompare)
            Dim JobName As String = path(0)
            Dim SSJobName As String = path(1)
            Dim ViewName As String = path(2)
            Dim vdmJob As New SchedulerJob
            vdmJob.Open(SSJobName)
            ' Every view with the matching name is checked, and the Exit For below leaves only the
            ' inner loop, so at most one execution is queued per matching view.
            For Each p As SchedulerView In vdmJob.Views
                If p.View = ViewName Then
                    For Each i As SchedulerExecution In p.Executions
                        If i.JobName = JobName Then
                            Dim q As New ASQueueJob
                            q.Job = i
                            q.Job.SSJobName = SSJobName
                            RunInfo.SchedulerQueue.Jobs.Add(q)
                            RunInfo.SS = True
                            Exit For
                        End If
                    Next
                End If
            Next
            ' Called even when nothing matched, so ProcASJob then gets an unchanged queue and
            ' RunInfo.SS keeps its earlier value.
            ProcASJob(False)

        Catch ex As Exception
            WriteLog(ProcessID, "", $"Error reading job name(separate session). " & ex.Message, False, "ExecuteCommandView - VDMMain", "Error", 20, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

        End Try

    End Sub
    ''' <summary>
    ''' Queues every execution of every view in the scheduler job named by the first "||" part; any
    ''' further parts are ignored.
    ''' </summary>
    Public Sub ExecuteCommandViewMS()
        Try
            Dim CQVName() As String
            CQVName = Split(CommandLineArgs(0), "/", , vbTextCompare)
            Dim path() As String = Split(CQVName(CQVName.Count() - 1), "||", , vbTextCompare)
            Dim SSJobName As String = path(0)
            Dim vdmJob As New SchedulerJob
            vdmJob.Open(SSJobName)
            For Each p As SchedulerView In vdmJob.Views
                For Each i As SchedulerExecution In p.Executions
                    Dim q As New ASQueueJob
                    q.Job = i
                    q.Job.SSJobName = SSJobName
                    RunInfo.SchedulerQueue.Jobs.Add(q)
                    ' Set only when at least one execution exists; a job with no executions leaves
                    ' RunInfo.SS as it was.
                    RunInfo.SS = True

                Next
            Next
            ProcASJob(False)

        Catch ex As Exception
            WriteLog(ProcessID, "", $"Error reading job name(separate session). " & ex.Message, False, "ExecuteCommandView - VDMMain", "Error", 20, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

        End Try

    End Sub
    ''' <summary>
    ''' Adds expression placeholders as parameters, then replaces Nothing slots with blank
    ''' parameters whose Order is the 1-based position.
    ''' </summary>
    Private Sub ViewReview()
        Dim Report As ViewInfo
        Report = RunInfo.ReturnView
        ' Views with no parameters at all are skipped, so their expression placeholders are not
        ' added here.
        If Report.Parameters.Count <> 0 Then
            PopulateExpressionAndFormulaParameters(Report)
        End If
        For k = 0 To Report.Parameters.Count - 1
            Dim Param As ViewParameter = Report.Parameters(k)
            If Param Is Nothing Then
                Report.Parameters(k) = New ViewParameter With {.Order = k + 1}
            End If
        Next
    End Sub
    ''' <summary>
    ''' Expressions are read from RunInfo.View, while the new parameters go into the Report passed
    ''' in.
    ''' </summary>
    Public Sub PopulateExpressionAndFormulaParameters(Report As ViewInfo)
        Try
            For i = 0 To RunInfo.View.ViewExpressions.Count - 1
                If RunInfo.View.ViewExpressions(i).Expression IsNot Nothing Then
                    If RunInfo.View.ViewExpressions(i).Expression.Contains("?") Then
                        Dim arr() As String = RunInfo.View.ViewExpressions(i).Expression.Split("?")

                        ' One parameter per "?" character, so expression "Total" with text "a > ?
                        ' and b < ?" yields "?Total- Exp 1?" and "?Total- Exp 2?".
                        Dim n = GetExpressionParameterCount(RunInfo.View.ViewExpressions(i).Expression, "?"c)
                        For j = 0 To n - 1
                            Dim CurParam As New ViewParameter
                            CurParam.Name = "?" & RunInfo.View.ViewExpressions(i).Name & "- Exp " & j + 1 & "?"
                            CurParam.Type = "Value"
                            Dim newP As Boolean = True
                            ' The name check keeps repeated calls from adding the same placeholder
                            ' twice; under Option Compare Text it ignores case.
                            For p As Integer = 0 To Report.Parameters.Count - 1
                                If Report.Parameters(p).Name = CurParam.Name Then
                                    newP = False
                                    Exit For
                                End If
                            Next
                            If newP = True Then
                                ' New placeholders are appended after the existing parameters, so
                                ' earlier positions and orders are kept.
                                Report.Parameters.Add(CurParam)
                            End If

                        Next
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    Public Sub PopulateExpressionAndFormulaParametersLegacy()
        Try
            For i = 0 To RunInfo.View.ViewExpressions.Count - 1
                If RunInfo.View.ViewExpressions(i).Expression.Contains("?") Then
                    Dim arr() As String = RunInfo.View.ViewExpressions(i).Expression.Split("?")

                    Dim n = GetExpressionParameterCount(RunInfo.View.ViewExpressions(i).Expression, "?"c)
                    For j = 0 To n - 1
                        Dim CurParam As New ViewParameter
                        CurParam.Name = "?" & RunInfo.View.ViewExpressions(i).Name & "- Exp " & j + 1 & "?"
                        CurParam.Type = "Value"
                    Next
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Counts occurrences of ch in Value, e.g. "a=? or b=?" with "?" gives 2; an empty string gives
    ''' 0, and callers check for Nothing before calling.
    ''' </summary>
    Public Function GetExpressionParameterCount(Value As String, ch As Char) As Integer
        GetExpressionParameterCount = 0
        For Each c In Value
            If c = ch Then GetExpressionParameterCount += 1
        Next
    End Function
End Class
