' Bridges MCP requests to the VDM desktop window and turns view parameter definitions into a
' delimited native record. Job-run reads run on the thread pool. View and master-job requests are
' posted to the window's UI thread with BeginInvoke and completed through a TaskCompletionSource
' that cancellation can also settle. Each UI-bound request first checks that the window is alive
' and has a handle, because BeginInvoke needs one. VdmMcpViewParameter holds a parameter as read
' from JSON, and NativeFields and NativeRecord flatten it; Option Compare Text makes its DataType
' tests case-insensitive.
Option Compare Text

Imports System.Globalization
Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpUiBridge
    Implements IVdmMcpUserInterface
    Implements IVdmMcpJobRunResults

    ''' <summary>
    ''' The form that every call is forwarded to; all UI work is marshalled onto its thread.
    ''' </summary>
    Private ReadOnly owner As VDMMain

    Friend Sub New(mainForm As VDMMain)
        owner = mainForm
    End Sub

    ''' <summary>
    ''' Runs the form's lookup on a pool thread. The token only stops a run that has not started
    ''' yet, because GetMcpJobRun does not receive it.
    ''' </summary>
    Public Function GetJobRunAsync(runId As String, offset As Integer, limit As Integer, cancellationToken As Threading.CancellationToken) As Task(Of Object) Implements IVdmMcpJobRunResults.GetJobRunAsync
        cancellationToken.ThrowIfCancellationRequested()
        Return Task.Run(Function() owner.GetMcpJobRun(runId, offset, limit), cancellationToken)
    End Function

    Public Function ReadJobOutputAsync(runId As String, outputId As String, offsetBytes As Integer, maxBytes As Integer, cancellationToken As Threading.CancellationToken) As Task(Of Object) Implements IVdmMcpJobRunResults.ReadJobOutputAsync
        cancellationToken.ThrowIfCancellationRequested()
        ' Unlike GetJobRunAsync, the token is also passed to the read itself, so a long read can
        ' observe it.
        Return Task.Run(Function() owner.ReadMcpJobOutput(runId, outputId, offsetBytes, maxBytes, cancellationToken), cancellationToken)
    End Function

    Public Function RunMasterJobAsync(plan As VdmMcpMasterJobRunPlan, verify As Action, cancellationToken As Threading.CancellationToken) As Task(Of Object) Implements IVdmMcpUserInterface.RunMasterJobAsync
        cancellationToken.ThrowIfCancellationRequested()
        If owner.IsDisposed OrElse owner.Disposing OrElse Not owner.IsHandleCreated Then
            Throw New McpException("VDM's desktop window is unavailable.")
        End If

        ' BeginInvoke posts the dispatched work to the UI thread. The disposal check is repeated
        ' there because the window can start closing between queuing and running. verify is handed
        ' on to StartMcpMasterJob rather than called here.
        Return DispatchMasterJobAsync(Sub(verified) owner.BeginInvoke(CType(Sub() verified(), MethodInvoker)), Function()
                                                                                                                   If owner.IsDisposed OrElse owner.Disposing Then Throw New McpException("VDM is closing.")
                                                                                                                   Return owner.StartMcpMasterJob(plan, verify)
                                                                                                               End Function, cancellationToken)
    End Function

    ''' <summary>
    ''' Completes with the result of action run through dispatch, or with cancellation, but never
    ''' both. status starts at Requested, and the first CompareExchange away from it decides the
    ''' outcome. If the token fires first, the queued work later sees Canceled and skips action. If
    ''' the work starts first, a later cancel no longer affects the task.
    ''' </summary>
    Friend Shared Async Function DispatchMasterJobAsync(dispatch As Action(Of Action), action As Func(Of Object), token As Threading.CancellationToken) As Task(Of Object)
        Const Requested As Integer = 0
        Const Completed As Integer = 1
        Const Canceled As Integer = 2
        token.ThrowIfCancellationRequested()
        ' RunContinuationsAsynchronously keeps the awaiting code from running inline inside
        ' TrySetResult on the dispatching thread.
        Dim completion As New TaskCompletionSource(Of Object)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim status As Integer = Requested
        Dim registration = token.Register(Sub()
                                              If Threading.Interlocked.CompareExchange(status, Canceled, Requested) = Requested Then
                                                  completion.TrySetCanceled(token)
                                              End If
                                          End Sub)
        Try
            Try
                dispatch(Sub()
                             If Threading.Interlocked.CompareExchange(status, Completed, Requested) <> Requested Then Return
                             Try
                                 completion.TrySetResult(action())
                             Catch ex As Exception
                                 completion.TrySetException(ex)
                             End Try
                         End Sub)
            Catch ex As Exception
                ' If queuing the work throws, for example from BeginInvoke, the task faults with
                ' that exception unless cancellation already claimed it.
                If Threading.Interlocked.CompareExchange(status, Canceled, Requested) = Requested Then
                    completion.TrySetException(ex)
                End If
            End Try
            Return Await completion.Task.ConfigureAwait(False)
        Finally
            ' Disposing the registration stops a late cancel callback from running once the call
            ' has returned.
            registration.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same posting pattern as ShowViewAsync, but calls verify on the UI thread before
    ''' opening the saved document.
    ''' </summary>
    Public Async Function ShowSavedViewAsync(connectionId As String, document As VdmMcpNativeViewDocument, verify As Action, cancellationToken As Threading.CancellationToken) As Task(Of Object) Implements IVdmMcpUserInterface.ShowSavedViewAsync
        cancellationToken.ThrowIfCancellationRequested()
        If owner.IsDisposed OrElse owner.Disposing OrElse Not owner.IsHandleCreated Then
            Throw New McpException("VDM's desktop window is unavailable.")
        End If
        Dim completion As New TaskCompletionSource(Of Object)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim registration = cancellationToken.Register(Sub() completion.TrySetCanceled(cancellationToken))
        Try
            owner.BeginInvoke(CType(Sub()
                                        ' Skips the work if cancellation already completed the
                                        ' task before the UI thread reached this point.
                                        If completion.Task.IsCompleted Then Return
                                        Try
                                            cancellationToken.ThrowIfCancellationRequested()
                                            verify()
                                            ' Exceptions from verify or the open become the task's
                                            ' fault. Cancellation can still complete the task
                                            ' while the open runs, and the later TrySetResult is
                                            ' then ignored.
                                            completion.TrySetResult(owner.OpenMcpSavedView(connectionId, document))
                                        Catch ex As Exception
                                            completion.TrySetException(ex)
                                        End Try
                                    End Sub, MethodInvoker))
            Return Await completion.Task.ConfigureAwait(False)
        Finally
            registration.Dispose()
        End Try
    End Function

    Public Async Function ShowViewAsync(connectionId As String, sql As String, savedPath As String, cancellationToken As Threading.CancellationToken, Optional parameters As List(Of VdmMcpViewParameter) = Nothing) As Task(Of Object) Implements IVdmMcpUserInterface.ShowViewAsync
        cancellationToken.ThrowIfCancellationRequested()
        If owner.IsDisposed OrElse owner.Disposing OrElse Not owner.IsHandleCreated Then
            Throw New McpException("VDM's desktop window is unavailable.")
        End If

        Dim completion As New TaskCompletionSource(Of Object)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim registration = cancellationToken.Register(Sub() completion.TrySetCanceled(cancellationToken))
        Try
            owner.BeginInvoke(CType(Sub()
                                        If completion.Task.IsCompleted Then Return
                                        Try
                                            cancellationToken.ThrowIfCancellationRequested()
                                            ' Checked again here because the form may have started
                                            ' closing after the request was queued.
                                            If owner.IsDisposed OrElse owner.Disposing Then Throw New McpException("VDM is closing.")
                                            completion.TrySetResult(owner.OpenMcpQueryView(connectionId, sql, savedPath, parameters))
                                        Catch ex As Exception
                                            completion.TrySetException(ex)
                                        End Try
                                    End Sub, MethodInvoker))
            Return Await completion.Task.ConfigureAwait(False)
        Finally
            registration.Dispose()
        End Try
    End Function
End Class
''' <summary>
''' A view parameter as exchanged in JSON. Multi-word properties map to snake_case names, and
''' Required and ListParentheses default to True.
''' </summary>
Friend NotInheritable Class VdmMcpViewParameter
    Public Property Name As String
    <Text.Json.Serialization.JsonPropertyName("data_type")> Public Property DataType As String
    Public Property Description As String = ""
    Public Property Required As Boolean = True
    <Text.Json.Serialization.JsonPropertyName("default_value")> Public Property DefaultValue As String
    <Text.Json.Serialization.JsonPropertyName("default_value_mode")> Public Property DefaultValueMode As String
    <Text.Json.Serialization.JsonPropertyName("is_list")> Public Property IsList As Boolean
    <Text.Json.Serialization.JsonPropertyName("list_parentheses")> Public Property ListParentheses As Boolean = True
    <Text.Json.Serialization.JsonPropertyName("list_options")> Public Property ListOptions As List(Of VdmMcpParameterOption)

    ''' <summary>
    ''' Builds the 34 positional fields of the native parameter record; slots not set here stay
    ''' empty strings. Example: DataType "integer", not a list, order 2 gives fields(1) "Value",
    ''' fields(6) "Integer", an empty fields(7) and fields(10) "2".
    ''' </summary>
    Friend Function NativeFields(order As Integer) As String()
        Dim isDate = DataType = "date" OrElse DataType = "datetime"
        ' Under Option Compare Text, "Date" or "STRING" also match. Any type other than date,
        ' datetime, string, integer or boolean falls back to "Decimal".
        Dim nativeDataType = If(isDate, "DateTime", If(DataType = "string", "String", If(DataType = "integer" OrElse DataType = "boolean", "Integer", "Decimal")))
        Dim fields = Enumerable.Repeat("", 34).ToArray()
        fields(0) = "?" & Name & "?"
        ' List parameters use the IN forms whatever their type; otherwise dates get "Date Time
        ' Picker" and everything else "Value".
        fields(1) = If(IsList, If(ListParentheses, "IN", "IN No Parenthesis"), If(isDate, "Date Time Picker", "Value"))
        fields(2) = "False"
        fields(3) = If(DefaultValue, "")
        ' Options are joined as value||description pairs separated by commas. A null ListOptions
        ' yields an empty field.
        If IsList Then fields(4) = String.Join(",", If(ListOptions, New List(Of VdmMcpParameterOption)).Select(Function(item) item.Value & "||" & item.Description))
        ' For booleans, BooleanValue decides the default, and the result replaces the text set
        ' into fields(3) above with "1" or "0".
        If DataType = "boolean" AndAlso DefaultValue IsNot Nothing Then fields(3) = If(VdmMcpParameterService.BooleanValue(Text.Json.JsonSerializer.SerializeToElement(DefaultValue), Name), "1", "0")
        fields(6) = nativeDataType
        ' String and date values get a single quote as their quoting character; numeric types get
        ' none.
        fields(7) = If(isDate OrElse DataType = "string", "'", "")
        fields(8) = If(Description, "")
        fields(9) = "1"
        fields(10) = order.ToString(CultureInfo.InvariantCulture)
        fields(11) = "True"
        fields(12) = "False"
        fields(13) = "False"
        ' Boolean.ToString gives "True" or "False", matching the other flag fields.
        fields(16) = Required.ToString()
        fields(20) = If(DataType = "datetime", "Date and Time", "Date")
        fields(21) = "yyyy-MM-dd"
        fields(22) = "HH:mm:ss"
        For Each index In {24, 25, 27, 28, 29, 33}
            fields(index) = "False"
        Next
        Return fields
    End Function

    Friend Function NativeRecord(order As Integer) As String
        ' Example: fields "a", "", "c" give "!!Parameter!!a!!!!c", so empty slots still keep their
        ' position as back-to-back separators.
        Return "!!Parameter!!" & String.Join("!!", NativeFields(order))
    End Function
End Class
Friend NotInheritable Class VdmMcpParameterOption
    Public Property Value As String
    Public Property Description As String = ""
End Class
''' <summary>
''' Both lists start empty, so callers can add to them without a null check.
''' </summary>
Friend NotInheritable Class VdmMcpViewDocument
    Friend Property Queries As List(Of VdmMcpViewQuery) = New List(Of VdmMcpViewQuery)
    Friend Property Parameters As List(Of VdmMcpViewParameter) = New List(Of VdmMcpViewParameter)
End Class
