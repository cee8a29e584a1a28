' Runs the main ribbon form from command-line and API input. Each Execute... entry point reads the
' first command-line item held in oAPI, opens a view or a scheduled job, and then runs it through
' the search button or through btnOpenAS_Click. ExecuteAPIView also copies name=value command-line
' parameters onto the view's parameters after OpenView, reading them from
' oAPI.CurrentJob.ReturnView. The parameter helpers add Selection parameters for "{?" placeholders
' in view expressions and fill empty parameter slots. Option Compare Text makes every string
' equality and Select Case match here case-insensitive, including parameter-name and job-name
' matching.
Option Compare Text
Option Explicit On

Imports System.Windows.Forms
Imports DevExpress.XtraRichEdit.Services.Implementation
Imports PELLANIA.PELLANIALicensingService

Namespace PELLANIA
Partial Public Class PELLANIAMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Clicked in code by ExecuteAPIView and ExecuteAPIKeyView so a view opened from the command
    ''' line is searched at once.
    ''' </summary>
    Friend WithEvents btnSearch As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' Opens the view named by the first command-line item, fills its parameters from the
    ''' command-line name=value pairs, then runs the search; any exception sets
    ''' oAPI.CommandLineError and ends the application.
    ''' </summary>
    Public Sub ExecuteAPIView()
        Try

            Dim t() As String
            ' The item may hold several segments separated by Chr(128); only the last segment is
            ' used as the shared key.
            t = Strings.Split(oAPI.CommandLineItems(0), Chr(128), , CompareMethod.Text)
            oAPI.AVSharedKey = t(t.Count - 1)
            OpenView(oAPI.AVSharedKey, False)
            Dim view As ViewInfo
            view = oAPI.CurrentJob.ReturnView
            Dim i As Integer
            For i = 0 To view.Parameters.Count - 1
                ' With no command-line parameters, Exit For leaves the outer loop at once, so the
                ' search runs with the view's parameters untouched.
                If oAPI.CommandLineParameters IsNot Nothing Then
                    Dim c As Integer
                    For c = 0 To oAPI.CommandLineParameters.Count - 1
                        Dim value() As String
                        value = Strings.Split(oAPI.CommandLineParameters(c), "=", , CompareMethod.Text)
                        If value.Count > 0 Then
                            ' Replace removes both "{?" markers, so a stored name such as
                            ' "{?CalcParameter1{?" is compared as "CalcParameter1"; Option Compare
                            ' Text makes the match case-insensitive.
                            Select Case view.Parameters(i).Name.Replace("{?", "")
                                Case value(0)
                                    Dim param As ViewParameter
                                    param = view.Parameters(i)
                                    Select Case param.Type
                                        Case "Dashboard"
                                            Select Case param.DataType
                                                Case "Integer"
                                                    ' A pair without "=" splits into one element, so
                                                    ' value(1) throws and the Catch exits the
                                                    ' application.
                                                    param.Value = value(1)
                                                Case "String"
                                                    If param.ObjectIdentifier <> "" Then
                                                        ' Any identifier characters the caller already sent
                                                        ' are stripped before wrapping, so with identifier '
                                                        ' both 'abc' and abc become 'abc'.
                                                        param.Value = param.ObjectIdentifier & value(1).Replace(param.ObjectIdentifier, "") & param.ObjectIdentifier
                                                    Else
                                                        ' The identifier is empty here, so the value is
                                                        ' stored exactly as passed.
                                                        param.Value = param.ObjectIdentifier & value(1) & param.ObjectIdentifier
                                                    End If
                                                Case "Date"
                                                    If param.ObjectIdentifier <> "" Then
                                                        param.Value = param.ObjectIdentifier & value(1).Replace(param.ObjectIdentifier, "") & param.ObjectIdentifier
                                                    Else
                                                        param.Value = param.ObjectIdentifier & value(1) & param.ObjectIdentifier
                                                    End If
                                                Case Else
                                                    param.Value = value(1)
                                            End Select
                                        Case "Selection"
                                            Select Case param.DataType
                                                Case "Integer"
                                                    param.Value = value(1)
                                                Case "String"
                                                    If param.ObjectIdentifier <> "" Then
                                                        param.Value = param.ObjectIdentifier & value(1).Replace(param.ObjectIdentifier, "") & param.ObjectIdentifier
                                                    Else
                                                        param.Value = param.ObjectIdentifier & value(1) & param.ObjectIdentifier
                                                    End If
                                                Case "Date"
                                                    If param.ObjectIdentifier <> "" Then
                                                        param.Value = param.ObjectIdentifier & value(1).Replace(param.ObjectIdentifier, "") & param.ObjectIdentifier
                                                    Else
                                                        param.Value = param.ObjectIdentifier & value(1) & param.ObjectIdentifier
                                                    End If
                                                Case Else
                                                    param.Value = value(1)
                                            End Select
                                        Case "Area"
                                            Select Case param.DataType
                                                Case "Integer"
                                                    param.Value = value(1)
                                                Case "String"
                                                    If param.ObjectIdentifier <> "" Then
                                                        param.Value = param.ObjectIdentifier & value(1).Replace(param.ObjectIdentifier, "") & param.ObjectIdentifier
                                                    Else
                                                        param.Value = param.ObjectIdentifier & value(1) & param.ObjectIdentifier
                                                    End If
                                                Case "Date"
                                                    If param.ObjectIdentifier <> "" Then
                                                        ' With NLSDates the input is parsed by CDate under
                                                        ' the current culture and rewritten as day,
                                                        ' abbreviated month name and four-digit year;
                                                        ' without it the Date is turned back into a string
                                                        ' by the default conversion.
                                                        If oSettings.NLSDates = True Then
                                                            Dim d As Date
                                                            d = CDate(value(1).Replace(param.ObjectIdentifier, ""))
                                                            param.Value = param.ObjectIdentifier & d.ToString("dd-MMM-yyyy") & param.ObjectIdentifier
                                                        Else
                                                            param.Value = param.ObjectIdentifier & CDate(value(1).Replace(param.ObjectIdentifier, "")) & param.ObjectIdentifier
                                                        End If
                                                    Else
                                                        If oSettings.NLSDates = True Then
                                                            Dim d As Date
                                                            d = CDate(value(1))
                                                            param.Value = param.ObjectIdentifier & d.ToString("dd-MMM-yyyy") & param.ObjectIdentifier
                                                        Else
                                                            param.Value = param.ObjectIdentifier & CDate(value(1)) & param.ObjectIdentifier
                                                        End If
                                                    End If
                                                Case Else
                                                    param.Value = value(1)
                                            End Select
                                        ' Range, Grid and List parameters take the raw text with
                                        ' no wrapping or conversion; any other Type is left
                                        ' unchanged.
                                        Case "Range"
                                            param.Value = value(1)
                                        Case "Grid"
                                            param.Value = value(1)
                                        Case "List"
                                            param.Value = value(1)
                                    End Select
                            End Select
                        End If
                    Next
                Else
                    Exit For
                End If
            Next
            btnSearch.PerformClick()
        Catch ex As Exception
            oAPI.CommandLineError = True
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Opens a view whose shared key is the whole raw command line; failures are swallowed without
    ''' setting CommandLineError.
    ''' </summary>
    Public Sub OpenCommandLineView()
        Try

            ' The key is stored with any quotes, but quotes are removed before logging and before
            ' OpenView.
            oAPI.AVSharedKey = Command()
            journal(GroupVerboseLogging, "", $"OpenCommandLineView Fired: {oAPI.AVSharedKey.Replace("""", "")}", False, "", "Main", 7021, oConnection.ReturnConnection(oConnection.SelectedConnection))
            OpenView(oAPI.AVSharedKey.Replace("""", ""), False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marks the current job as the master job and hands control to btnOpenAS_Click; on failure
    ''' only the error flag is set and the application keeps running.
    ''' </summary>
    Public Sub ExecuteAPIASView()
        Try

            oAPI.CurrentJob.MasterJob = True
            btnOpenAS_Click(False)
        Catch ex As Exception
            oAPI.CommandLineError = True
        End Try
    End Sub

    ''' <summary>
    ''' Unlike ExecuteAPIView, the whole first command-line item is the shared key, with no
    ''' splitting and no parameter copying.
    ''' </summary>
    Public Sub ExecuteAPIKeyView()
        Try

            oAPI.AVSharedKey = oAPI.CommandLineItems(0)
            OpenView(oAPI.AVSharedKey, False)
            btnSearch.PerformClick()
        Catch ex As Exception
            oAPI.CommandLineError = True
        End Try
    End Sub

    ''' <summary>
    ''' Queues one execution of a scheduled job for a single view and then runs the queue through
    ''' btnOpenAS_Click; errors are only written to the journal.
    ''' </summary>
    Public Sub ExecuteCommandView()
        Try

            Dim items() As String
            items = Strings.Split(oAPI.CommandLineItems(0), Chr(128), , CompareMethod.Text)
            Dim details() As String
            ' The last Chr(128) segment is split on Chr(134) into three fields in the order job
            ' name, scheduled job, view shared key; fewer than three fields throws and is logged.
            details = Strings.Split(items(items.Count - 1), Chr(134), , CompareMethod.Text)
            Dim jobName As String
            jobName = details(0)
            Dim scheduledJob As String
            scheduledJob = details(1)
            Dim viewSharedKey As String
            viewSharedKey = details(2)
            Dim j As New SchedulerJob
            j.Open(scheduledJob)
            For Each view As SchedulerView In j.Views
                ' Every view whose key matches is checked, because the Exit For below leaves only
                ' the inner executions loop.
                If view.View = viewSharedKey Then
                    For Each execution As SchedulerExecution In view.Executions
                        ' Only the first execution with this job name in each matching view is
                        ' queued.
                        If execution.JobName = jobName Then
                            Select Case 1
                                Case 1
                                    Dim q As New ASQueueJob
                                    q.Job = execution
                                    ' The scheduled job name is recorded on the queued job, and
                                    ' the SS flag plus the ExecutionsAdded counter are updated for
                                    ' each job added.
                                    q.Job.SSJobName = scheduledJob
                                    oAPI.CurrentJob.SchedulerQueue.Jobs.Add(q)
                                    oAPI.Usage.ExecutionsAdded += 1
                                    oAPI.CurrentJob.SS = True
                            End Select
                            Exit For
                        End If
                    Next
                End If
            Next
            ' Runs even when nothing matched, in which case the queue gains no jobs from this
            ' call.
            btnOpenAS_Click(False)
        Catch ex As Exception
            journal(GroupVerboseLogging, "", "ExecuteCommandView Error: " & ex.Message, False, "ExecuteCommandView", "PELLANIAMain", 20, oConnection.ReturnConnection(oConnection.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Queues every execution of every view in the scheduled job named by the first Chr(134) field
    ''' of the last Chr(128) segment, then runs the queue.
    ''' </summary>
    Public Sub ExecuteCommandViewMS()
        Try

            Dim items() As String
            items = Strings.Split(oAPI.CommandLineItems(0), Chr(128), , CompareMethod.Text)
            Dim details() As String
            details = Strings.Split(items(items.Count - 1), Chr(134), , CompareMethod.Text)
            Dim scheduledJob As String
            scheduledJob = details(0)
            Dim j As New SchedulerJob
            j.Open(scheduledJob)
            For Each view As SchedulerView In j.Views
                For Each execution As SchedulerExecution In view.Executions
                    Select Case 1
                        Case 1
                            Dim q As New ASQueueJob
                            q.Job = execution
                            q.Job.SSJobName = scheduledJob
                            oAPI.CurrentJob.SchedulerQueue.Jobs.Add(q)
                            oAPI.Usage.ExecutionsAdded += 1
                            oAPI.CurrentJob.SS = True
                    End Select
                Next
            Next
            btnOpenAS_Click(False)
        Catch ex As Exception
            journal(GroupVerboseLogging, "", "ExecuteCommandView Error: " & ex.Message, False, "ExecuteCommandView", "PELLANIAMain", 20, oConnection.ReturnConnection(oConnection.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Adds expression parameters to the current view and replaces any Nothing entries in its
    ''' parameter list with blank parameters.
    ''' </summary>
    Private Sub SetParamsToDefaultValue()
        Dim view As ViewInfo
        view = oAPI.CurrentJob.ReturnView
        ' Returns before expression parameters are added when the view has none, so a view whose
        ' only parameters would come from expressions gets none here.
        If view.Parameters.Count = 0 Then
            Exit Sub
        End If
        PopulateExpressionAndFormulaParameters(view)
        Dim i As Integer
        ' The loop bound is read after PopulateExpressionAndFormulaParameters has appended, so
        ' appended entries are covered too.
        For i = 0 To view.Parameters.Count - 1
            Dim param As ViewParameter
            param = view.Parameters(i)
            If param Is Nothing Then
                Dim p As New ViewParameter
                ' Order is 1-based: the slot at index 2 gets Order 3.
                p.Order = i + 1
                param = p
                view.Parameters(i) = p
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads expressions from oAPI.CurrentJob.View but appends the new parameters to Report, so the
    ''' two must belong to the same view; exceptions are swallowed and parameters added before a
    ''' failure stay.
    ''' </summary>
    Public Sub PopulateExpressionAndFormulaParameters(Report As ViewInfo)
        Try
            Dim i As Integer
            For i = 0 To oAPI.CurrentJob.View.ViewExpressions.Count - 1
                If oAPI.CurrentJob.View.ViewExpressions.Item(i).Expression IsNot Nothing Then
                    Select Case 1
                        Case 1
                            If oAPI.CurrentJob.View.ViewExpressions.Item(i).Expression.Contains("{?") Then
                                Dim e() As String
                                e = oAPI.CurrentJob.View.ViewExpressions.Item(i).Expression.Split("?")
                                Dim ParameterCount As Integer
                                ' Every "?" in the expression counts, not just those after "{", so
                                ' "x={?a} and y={?b}" gives 2 while "{?a}?" gives 2 as well.
                                ParameterCount = GetExpressionParameterCount(oAPI.CurrentJob.View.ViewExpressions.Item(i).Expression, "?")
                                Dim j As Integer
                                For j = 0 To ParameterCount - 1
                                    Dim NewParam As New ViewParameter
                                    ' For an expression named Calc with two placeholders this
                                    ' yields "{?CalcParameter1{?" and "{?CalcParameter2{?", the
                                    ' form ExecuteAPIView strips back to CalcParameter1.
                                    NewParam.Name = "{?" & oAPI.CurrentJob.View.ViewExpressions.Item(i).Name & "Parameter" & j + 1 & "{?"
                                    NewParam.Type = "Selection"
                                    Dim pa As ViewParameter
                                    pa = NewParam
                                    Dim Addp As Boolean
                                    Addp = True
                                    Dim c As Integer
                                    ' Skips names already present (compared case-insensitively),
                                    ' so repeated calls do not add the same parameter twice.
                                    For c = 0 To Report.Parameters.Count - 1
                                        If Report.Parameters(c).Name = pa.Name Then
                                            Addp = False
                                            Exit For
                                        End If
                                    Next
                                    If Addp = True Then
                                        Report.Parameters.Add(pa)
                                    End If
                                Next
                            End If
                    End Select
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks the same expressions and builds the same named Selection parameters as
    ''' PopulateExpressionAndFormulaParameters, without the Nothing check; a Nothing expression
    ''' throws, and the empty Catch ends the walk.
    ''' </summary>
    Public Sub PopulateExpressionAndFormulaParametersLegacy()
        Try
            Dim i As Integer
            For i = 0 To oAPI.CurrentJob.View.ViewExpressions.Count - 1
                If oAPI.CurrentJob.View.ViewExpressions.Item(i).Expression.Contains("{?") Then
                    Dim e() As String
                    e = oAPI.CurrentJob.View.ViewExpressions.Item(i).Expression.Split("?")
                    Dim ParameterCount As Integer
                    ParameterCount = GetExpressionParameterCount(oAPI.CurrentJob.View.ViewExpressions.Item(i).Expression, "?")
                    Dim j As Integer
                    For j = 0 To ParameterCount - 1
                        Dim NewParam As New ViewParameter
                        NewParam.Name = "{?" & oAPI.CurrentJob.View.ViewExpressions.Item(i).Name & "Parameter" & j + 1 & "{?"
                        NewParam.Type = "Selection"
                        Dim pa As ViewParameter
                        pa = NewParam
                    Next
                End If
            Next
            Select Case 1
                Case 1

            End Select
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Counts how many characters of Value equal ch by scanning every character once; an empty
    ''' string gives 0.
    ''' </summary>
    Public Function GetExpressionParameterCount(Value As String, ch As Char) As Integer
        Dim count As Integer = 0
        For Each c As Char In Value
            If c = ch Then count += 1
        Next
        Return count
    End Function

End Class
End Namespace
