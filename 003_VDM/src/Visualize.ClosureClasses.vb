' Small nested helper classes of the Visualize form, each holding a few public fields that callers
' fill in before passing one of its instance methods on as a delegate for filtering, matching,
' projecting dashboard data into row objects, or running work on the UI thread. Option Compare
' Text makes every string comparison done with = in this file case-insensitive; the explicit
' String.Equals calls set their own rules. Data projection starts in
' MultiDimensionalDataRows.ToAxisPointRow, which builds an AxisPointMeasures pointing back at
' itself and maps each measure through ToMeasureValueRow. The asynchronous helpers report through
' a TaskCompletionSource with TrySet calls, so only the first outcome counts.
' DetachedCandidateRender starts a message loop on the calling thread, and DetachedRenderStep ends
' it once rendering finishes.
Option Compare Text

Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardCommon.ViewerData
Imports DevExpress.XtraBars

Partial Public Class Visualize : Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost
    Implements IVisualizeDesignerRequestPublicationHost
    Implements IVisualizeDesignerProgressHost
    Implements IVisualizeDesignerBridgitHost
    Implements IVisualizeDesignerCancellableHost

    Partial Friend NotInheritable Class ExpressionRowFilter
        ''' <summary>
        ''' Must be set before Matches is called; it is evaluated against each DataRowView it is
        ''' given.
        ''' </summary>
        Public evaluator As DevExpress.Data.Filtering.Helpers.ExpressionEvaluator

        ''' <summary>
        ''' Convert.ToBoolean turns a Nothing result into False and a string result such as "True"
        ''' into True; a string that is not a Boolean throws FormatException.
        ''' </summary>
        Friend Function Matches([row] As DataRowView) As Boolean
            Return Convert.ToBoolean(Me.evaluator.Evaluate([row]), CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Callers check HasValue before ReadValue, both against the same column.
    ''' </summary>
    Friend NotInheritable Class DecimalColumnValue
        Public column As DataColumn

        ''' <summary>
        ''' A Nothing argument leaves column unset, so it must be assigned before either method
        ''' runs.
        ''' </summary>
        Public Sub New(other As DecimalColumnValue)
            If other Is Nothing Then
                Return
            End If

            Me.column = other.column
        End Sub

        Friend Function HasValue([row] As DataRowView) As Boolean
            ' Rows with DBNull in the column should be excluded before ReadValue, which cannot convert
            ' DBNull.
            Return Not [row].Row.IsNull(Me.column)
        End Function

        ''' <summary>
        ''' The value is looked up by column name and converted with the invariant culture, so a
        ''' string "1.5" reads as 1.5 whatever the current culture is.
        ''' </summary>
        Friend Function ReadValue([row] As DataRowView) As Decimal
            Return Convert.ToDecimal([row](Me.column.ColumnName), CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Shared source for measure and axis-point projections; the copy constructor copies data and
    ''' measures but not pointRow.
    ''' </summary>
    Friend NotInheritable Class MultiDimensionalDataRows
        Public data As MultiDimensionalData
        Public measures As List(Of MeasureDescriptor)
        Public pointRow As Func(Of AxisPoint, AxisPointRow(Of Object, List(Of MeasureValueRow(Of String, Object))))

        Public Sub New(other As MultiDimensionalDataRows)
            If other Is Nothing Then
                Return
            End If

            Me.data = other.data
            Me.measures = other.measures
        End Sub

        ''' <summary>
        ''' Reads the measure from data as a whole, with no slice, unlike ToMeasureValueRow;
        ''' SummaryType becomes its enum name text, and a missing value becomes Nothing in the last
        ''' field.
        ''' </summary>
        Friend Function ToMeasureRow(measure As MeasureDescriptor) As MeasureRow(Of String, String, String, Object)
            Dim measureValue = Me.data.GetValue(measure)

            Return New MeasureRow(Of String, String, String, Object)(measure.ID, measure.DataMember, measure.SummaryType.ToString(), If(measureValue Is Nothing, Nothing, measureValue.Value))
        End Function

        Friend Function ToAxisPointRow(point As AxisPoint) As AxisPointRow(Of Object, List(Of MeasureValueRow(Of String, Object)))
            ' Built from Nothing so the copy constructor returns at once, then both fields are set
            ' by hand; dataRows must be Me so ToMeasureValueRow slices this same data.
            Dim closure As New AxisPointMeasures(Nothing)
            closure.dataRows = Me
            closure.point = point

            ' One MeasureValueRow per measure, in the order of measures, each sliced at this
            ' point; an empty measures list gives an empty list.
            Return New AxisPointRow(Of Object, List(Of MeasureValueRow(Of String, Object)))(closure.point.Value, Me.measures.[Select](New Func(Of MeasureDescriptor, MeasureValueRow(Of String, Object))(AddressOf closure.ToMeasureValueRow)).ToList())
        End Function
    End Class

    ''' <summary>
    ''' The copy constructor copies only measure, so dataRows must be set separately before ValueAt
    ''' is used.
    ''' </summary>
    Friend NotInheritable Class MeasureMatch
        Public measure As MeasureDescriptor
        Public dataRows As MultiDimensionalDataRows

        Public Sub New(other As MeasureMatch)
            If other Is Nothing Then
                Return
            End If

            Me.measure = other.measure
        End Sub

        ''' <summary>
        ''' Under Option Compare Text, IDs differing only in letter case count as equal.
        ''' </summary>
        Friend Function HasSameId(value As DevExpress.DashboardCommon.Measure) As Boolean
            Return value.ID = Me.measure.ID
        End Function

        ''' <summary>
        ''' The DataMember comparison is also case-insensitive, while SummaryType must match exactly
        ''' as an enum value.
        ''' </summary>
        Friend Function HasSameColumnAndSummary(value As DevExpress.DashboardCommon.Measure) As Boolean
            Return value.DataMember = Me.measure.DataMember AndAlso value.SummaryType = Me.measure.SummaryType
        End Function

        ''' <summary>
        ''' Slices data at the point first, so the value is the measure's value for that point
        ''' alone; Nothing when the slice has none.
        ''' </summary>
        Friend Function ValueAt(point As AxisPoint) As Object
            Dim measureValue = Me.dataRows.data.GetSlice(point).GetValue(Me.measure)
            Return If(measureValue Is Nothing, Nothing, CObj(measureValue.Value))
        End Function
    End Class

    Friend NotInheritable Class AxisPointDimensions
        Public point As AxisPoint

        Public Sub New(other As AxisPointDimensions)
            If other Is Nothing Then
                Return
            End If

            Me.point = other.point
        End Sub

        ''' <summary>
        ''' Keyed by the dimension's DataMember; the value is Nothing when the point carries no
        ''' value for that dimension.
        ''' </summary>
        Friend Function ToDimensionRow(dimension As DimensionDescriptor) As DimensionRow(Of String, Object)
            Dim dimensionValue = Me.point.GetDimensionValue(dimension)

            Return New DimensionRow(Of String, Object)(dimension.DataMember, If(dimensionValue Is Nothing, Nothing, CObj(dimensionValue.Value)))
        End Function
    End Class

    ''' <summary>
    ''' Like MeasureMatch, the copy constructor copies only point, so dataRows must be assigned
    ''' before ToMeasureValueRow runs.
    ''' </summary>
    Friend NotInheritable Class AxisPointMeasures
        Public point As AxisPoint
        Public dataRows As MultiDimensionalDataRows

        Public Sub New(other As AxisPointMeasures)
            If other Is Nothing Then
                Return
            End If

            Me.point = other.point
        End Sub

        ''' <summary>
        ''' Takes the slice again on each call, once per measure of the row being built.
        ''' </summary>
        Friend Function ToMeasureValueRow(measure As MeasureDescriptor) As MeasureValueRow(Of String, Object)
            Dim measureValue = Me.dataRows.data.GetSlice(Me.point).GetValue(measure)

            Return New MeasureValueRow(Of String, Object)(measure.ID, If(measureValue Is Nothing, Nothing, CObj(measureValue.Value)))
        End Function
    End Class

    ''' <summary>
    ''' Selects the data source and data item that an operation names, using operation's
    ''' dataSourceName and dataItemId.
    ''' </summary>
    Friend NotInheritable Class OperationTargetMatch
        Public operation As VisualizeDesignerOperation

        Friend Function IsTargetDataSource(value As DashboardObjectDataSource) As Boolean
            ' A data source qualifies if either its Name or its ComponentName equals the
            ' operation's name, ignoring case under Option Compare Text.
            Return value.Name = Me.operation.dataSourceName OrElse value.ComponentName = Me.operation.dataSourceName
        End Function

        Friend Function IsTargetDataItem(value As DataItem) As Boolean
            Return value.UniqueId = Me.operation.dataItemId
        End Function
    End Class

    ''' <summary>
    ''' Hands statusText and the ownsHost check to the owner's UI-thread progress publisher
    ''' unchanged.
    ''' </summary>
    Friend NotInheritable Class ProgressPublication
        Public statusText As String
        Public ownsHost As Func(Of Boolean)
        Public owner As Visualize

        Friend Function PublishAsync() As Task
            Return Me.owner.PublishVisualizeDesignerProgressOnUiAsync(Me.statusText, Me.ownsHost)
        End Function
    End Class

    Friend NotInheritable Class StandaloneChatCheck
        Public ownsHost As Func(Of Boolean)
        Public chat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl
        Public owner As Visualize

        ''' <summary>
        ''' AndAlso stops at the first false test, so ownsHost is not called once the owner is
        ''' disposing, chat.IsDisposed is not read when chat is Nothing, and the final context
        ''' lookup runs only for the chat still held as the owner's designerAiChat.
        ''' </summary>
        Friend Function IsActive() As Boolean
            Return Not Me.owner.IsDisposed AndAlso Not Me.owner.Disposing AndAlso Me.ownsHost() AndAlso Me.chat IsNot Nothing AndAlso Not Me.chat.IsDisposed AndAlso ReferenceEquals(Me.owner.designerAiChat, Me.chat) AndAlso My.Forms.BridgeIt_Form.IsStandaloneContextActive(Me.chat, BridgitChatType.VizDesigner, Me.owner)
        End Function
    End Class

    ''' <summary>
    ''' Runs action once and reports its result, or its exception, through completion;
    ''' disposedHandler must be the same delegate instance attached to owner.Disposed, since Run
    ''' removes exactly that instance.
    ''' </summary>
    Friend NotInheritable Class UiActionCompletion(Of T0)
        Public completion As TaskCompletionSource(Of T0)
        Public action As Func(Of T0)
        Public disposedHandler As EventHandler
        Public owner As Visualize

        Friend Sub OnOwnerDisposed(sender As Object, args As EventArgs)
            ' Runs if the form is disposed first; TrySet means whichever of this and Run finishes
            ' first decides the task, and the later call is ignored.
            Me.completion.TrySetException(New OperationCanceledException("The Visualize Designer closed before the UI action ran."))
        End Sub

        Friend Sub Run()
            Try
                ' Exceptions from action go into the task rather than out of Run, so whoever
                ' awaits completion sees them.
                Me.completion.TrySetResult(Me.action())
            Catch ex As Exception
                Me.completion.TrySetException(ex)
            Finally
                ' In Finally so the Disposed handler is detached on both success and failure
                ' paths.
                RemoveHandler Me.owner.Disposed, Me.disposedHandler
            End Try
        End Sub
    End Class

    Partial Friend NotInheritable Class CandidateCapture
        Public contract As VisualizeDesignerAssistantContract
        Public cancellationToken As CancellationToken
        Public ownsHost As Func(Of Boolean)
        Public owner As Visualize

        Private Function CaptureAsync() As Task(Of Visualize.VisualizeDesignerCandidate)
            Return Me.owner.CaptureVisualizeDesignerCandidateAsync(Me.contract, Me.cancellationToken, Me.ownsHost)
        End Function

        ''' <summary>
        ''' Checks run in order: cancellation, then host ownership, then the candidate's own result;
        ''' a failed candidate result is returned unchanged and never stored.
        ''' </summary>
        Friend Function RegisterCandidate() As VisualizeDesignerApplyResult
            Me.cancellationToken.ThrowIfCancellationRequested()
            If Not Me.ownsHost() Then
                Throw New OperationCanceledException("The Visualize Designer request changed.", Me.cancellationToken)
            End If

            Dim result As VisualizeDesignerApplyResult
            If Not Me.candidate.Result.Success Then
                result = Me.candidate.Result
            ElseIf Not ReferenceEquals(Me.owner.DashboardDesigner1.Dashboard, Me.baselineCandidate.Baseline.DashboardReference) OrElse Me.owner.GetVisualizeDesignerStateRevision().Revision <> Me.baselineCandidate.Baseline.Revision Then
                result = New VisualizeDesignerApplyResult() With {
                                .StaleState = True,
                                .ErrorMessage = "The dashboard changed during rendered preview. The candidate was discarded."
                            }
            Else
                ' The "N" format gives 32 hex digits with no hyphens, and the candidate's revision
                ' is stamped from its baseline.
                Me.candidate.Result.CandidateId = Guid.NewGuid().ToString("N")
                Me.candidate.Result.StateRevision = Me.baselineCandidate.Baseline.Revision
                ' Assigning through the indexer adds the entry, or replaces one stored under the
                ' same ID.
                Me.owner.visualizeDesignerCandidates(Me.candidate.Result.CandidateId) = Me.candidate
                result = Me.candidate.Result
            End If

            Return result
        End Function
    End Class

    Partial Friend NotInheritable Class DetachedCandidateRender
        Public cancellationToken As CancellationToken
        Public ownsHost As Func(Of Boolean)

        ''' <summary>
        ''' Blocks the calling thread until Render calls ExitThread on the context, and completion
        ''' is set on every path that ends the loop.
        ''' </summary>
        Friend Sub RunMessageLoop()
            Try
                Dim closure As New DetachedRenderStep()
                closure.detachedRender = Me
                closure.context = New ApplicationContext()

                Using closure.context
                    Using anchor As New Control()
                        ' Reading Handle creates the window handle on this thread; BeginInvoke
                        ' needs one to post to, and Render then runs on this thread.
                        Dim forceHandle = anchor.Handle

                        ' The posted call runs only once Application.Run starts processing
                        ' messages on the next line.
                        anchor.BeginInvoke(New Action(AddressOf closure.Render))
                        Application.Run(closure.context)
                    End Using
                End Using
            Catch ex As Exception
                ' Only failures while setting up the context or message loop reach here; render
                ' failures are handled inside Render.
                Me.completion.TrySetException(ex)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class DetachedRenderStep
        Public context As ApplicationContext
        Public detachedRender As DetachedCandidateRender

        ''' <summary>
        ''' Async Sub, so nothing can be awaited by the caller; every outcome must end in completion or
        ''' the waiting task never completes.
        ''' </summary>
        Friend Async Sub Render()
            Try
                ' The result replaces the stored candidate before completion is set, so both hold
                ' the rendered candidate.
                Me.detachedRender.candidate = Await Visualize.RenderVisualizeDesignerCandidateOnUiAsync(Me.detachedRender.candidate, Me.detachedRender.cancellationToken, Me.detachedRender.ownsHost)
                Me.detachedRender.completion.TrySetResult(Me.detachedRender.candidate)
            Catch ex As OperationCanceledException
                Me.detachedRender.completion.TrySetException(ex)
            Catch ex As Exception
                ' Any other failure becomes an error message on the candidate's Result, and the
                ' task still completes with the candidate rather than faulting.
                Me.detachedRender.candidate.Result = New VisualizeDesignerApplyResult() With {
                                .ErrorMessage = "The detached dashboard could not be rendered: " & ex.Message
                            }
                Me.detachedRender.completion.TrySetResult(Me.detachedRender.candidate)
            Finally
                ' Ends the loop started by Application.Run in RunMessageLoop, which lets its Using blocks
                ' dispose the anchor control and the context.
                Me.context.ExitThread()
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Carries savePreference to the owner's dock-hiding method so it can run later as a plain
    ''' delegate.
    ''' </summary>
    Friend NotInheritable Class BridgitDockHide
        Public savePreference As Boolean
        Public owner As Visualize

        Friend Sub Hide()
            Me.owner.HideStandaloneBridgitDock(Me.savePreference)
        End Sub
    End Class

    ''' <summary>
    ''' Carries the chat control and includeLayout flag to the owner's attach method so the call can
    ''' be deferred.
    ''' </summary>
    Friend NotInheritable Class DesignerChatAttach
        Public viewChat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl
        Public includeLayout As Boolean
        Public owner As Visualize

        Friend Sub Attach()
            Me.owner.AttachStandaloneVisualizeDesignerChat(Me.viewChat, Me.includeLayout)
        End Sub
    End Class

    ''' <summary>
    ''' Carries the chat to detach so the owner's detach method can run later as a plain delegate.
    ''' </summary>
    Friend NotInheritable Class DesignerChatDetach
        Public chat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl
        Public owner As Visualize

        Friend Sub Detach()
            Me.owner.DetachStandaloneVisualizeDesignerChat(Me.chat)
        End Sub
    End Class

    Friend NotInheritable Class BridgitContextBuild
        Public request As VisualizeDesignerContextRequest
        Public owner As Visualize

        ''' <summary>
        ''' Copies request but not owner, which must be set before Build is called.
        ''' </summary>
        Public Sub New(other As BridgitContextBuild)
            If other Is Nothing Then
                Return
            End If

            Me.request = other.request
        End Sub

        Friend Function Build() As String
            Return Me.owner.BuildVisualizeDesignerBridgitContext(Me.request)
        End Function
    End Class

    Friend NotInheritable Class DashboardItemMatch
        Public item As DashboardItem

        ''' <summary>
        ''' Matching is by object identity, so an item that is equal in content but a different
        ''' instance does not match.
        ''' </summary>
        Public Sub New(other As DashboardItemMatch)
            If other Is Nothing Then
                Return
            End If

            Me.item = other.item
        End Sub

        Friend Function IsSameItem([existing] As DashboardItem) As Boolean
            Return ReferenceEquals([existing], Me.item)
        End Function
    End Class

    Friend NotInheritable Class DashboardGroupMatch
        Public itemGroup As DashboardItemGroup

        ''' <summary>
        ''' Like DashboardItemMatch, only the exact same group instance matches, even though
        ''' candidates are typed as DashboardItem.
        ''' </summary>
        Public Sub New(other As DashboardGroupMatch)
            If other Is Nothing Then
                Return
            End If

            Me.itemGroup = other.itemGroup
        End Sub

        Friend Function IsSameGroup([existing] As DashboardItem) As Boolean
            Return ReferenceEquals([existing], Me.itemGroup)
        End Function
    End Class

    Friend NotInheritable Class DashboardTabPageMatch
        Public page As DashboardTabPage

        ''' <summary>
        ''' Only the exact same tab page instance matches.
        ''' </summary>
        Public Sub New(other As DashboardTabPageMatch)
            If other Is Nothing Then
                Return
            End If

            Me.page = other.page
        End Sub

        Friend Function IsSamePage([existing] As DashboardItem) As Boolean
            Return ReferenceEquals([existing], Me.page)
        End Function
    End Class

    ''' <summary>
    ''' commandPaths maps each command to the set of menu paths where it appears; the methods below
    ''' read it but never change it.
    ''' </summary>
    Friend NotInheritable Class NativeCommandPaths
        Public commandPaths As Dictionary(Of BarItem, HashSet(Of String))

        Public Sub New(other As NativeCommandPaths)
            If other Is Nothing Then
                Return
            End If

            Me.commandPaths = other.commandPaths
        End Sub

        Friend Function IsConnected(command As BarItem) As Boolean
            Return IsConnectedNativeVisualizeDesignerCommand(command, Me.commandPaths)
        End Function

        ''' <summary>
        ''' A command missing from the map is not in any context menu; the prefix test is ordinal
        ''' and so case-sensitive.
        ''' </summary>
        Friend Function IsInContextMenu(command As BarItem) As Boolean
            If Not Me.commandPaths.ContainsKey(command) Then
                Return False
            End If

            Return Me.commandPaths(command).Any(Function(path) path.StartsWith("Context/", StringComparison.Ordinal))
        End Function

        ''' <summary>
        ''' Same rule as IsInContextMenu, with the "Popup Menu/" prefix.
        ''' </summary>
        Friend Function IsInPopupMenu(command As BarItem) As Boolean
            If Not Me.commandPaths.ContainsKey(command) Then
                Return False
            End If

            Return Me.commandPaths(command).Any(Function(path) path.StartsWith("Popup Menu/", StringComparison.Ordinal))
        End Function

        ''' <summary>
        ''' Picks one path per command: the lowest priority value first, then alphabetical ignoring
        ''' case, so with equal priority "ribbon/A" wins over "Ribbon/b".
        ''' </summary>
        Friend Function WithParentPath(command As BarItem) As CommandParentPath(Of BarItem, String)
            Dim knownPaths As HashSet(Of String) = Nothing

            ' TryGetValue leaves knownPaths as Nothing for an unknown command, and the empty set
            ' then makes representativePath Nothing.
            Me.commandPaths.TryGetValue(command, knownPaths)

            Dim representativePath = If(knownPaths, New HashSet(Of String)(StringComparer.Ordinal)).[OrderBy](Function(path) GetNativeVisualizeDesignerCommandPathPriority(path)).ThenBy(Function(path) path, StringComparer.OrdinalIgnoreCase).FirstOrDefault()

            Return New CommandParentPath(Of BarItem, String)(command, GetNativeVisualizeDesignerCommandParentPath(representativePath))
        End Function
    End Class

    Friend NotInheritable Class TrimmedNameMatch
        Public name As String

        Public Sub New(other As TrimmedNameMatch)
            If other Is Nothing Then
                Return
            End If

            Me.name = other.name
        End Sub

        ''' <summary>
        ''' For example, a candidate of " Sales " matches a name of "sales", and a Nothing candidate
        ''' is compared as an empty string.
        ''' </summary>
        Friend Function Matches(candidate As String) As Boolean
            ' Only the candidate is trimmed and null-safe; name must already be trimmed, or
            ' nothing ever matches.
            Return String.Equals(If(candidate, String.Empty).Trim(), Me.name, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class PropertyNameMatch
        Public name As String

        Friend Function Matches(candidate As PropertyInfo) As Boolean
            ' Name must match exactly, including case, and indexed properties such as an
            ' Item(index) are skipped even when the name matches.
            Return String.Equals(candidate.Name, Me.name, StringComparison.Ordinal) AndAlso candidate.GetIndexParameters().Length = 0
        End Function
    End Class

    Friend NotInheritable Class DeclaringTypeMatch
        Public declaringType As Type

        Friend Function Matches(candidate As PropertyInfo) As Boolean
            ' Only properties declared directly on declaringType, not inherited ones.
            Return candidate.DeclaringType Is Me.declaringType
        End Function
    End Class

    Friend NotInheritable Class NamedCommandMatch
        Public commandPaths As Dictionary(Of BarItem, HashSet(Of String))
        Public name As String

        ''' <summary>
        ''' A match needs all three: executable, connected through commandPaths, and a name equal to
        ''' name ignoring case.
        ''' </summary>
        Friend Function Matches(item As BarItem) As Boolean
            Return IsExecutableNativeVisualizeDesignerCommand(item) AndAlso IsConnectedNativeVisualizeDesignerCommand(item, Me.commandPaths) AndAlso String.Equals(item.Name, Me.name, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class ContractApplication
        Public completion As TaskCompletionSource(Of VisualizeDesignerApplyResult)
        Public request As ContractApplicationRequest

        ''' <summary>
        ''' Async Sub, so outcomes reach callers only through completion: a result on success, a
        ''' cancelled task on cancellation, and a failed result with the exception message for any
        ''' other error.
        ''' </summary>
        Friend Async Sub Apply()
            Try
                Me.completion.TrySetResult(Await Me.request.owner.ApplyVisualizeDesignerContractOnUiAsync(Me.request.contract, Me.request.cancellationToken, Me.request.ownsHost))
            Catch ex As OperationCanceledException
                ' Cancellation completes the task as cancelled, with request.cancellationToken as its token.
                Me.completion.TrySetCanceled(Me.request.cancellationToken)
            Catch ex As Exception
                Me.completion.TrySetResult(New VisualizeDesignerApplyResult() With {
                                .Success = False,
                                .ErrorMessage = ex.Message
                            })
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Groups the inputs that ContractApplication passes to the owner's UI-thread apply call.
    ''' </summary>
    Friend NotInheritable Class ContractApplicationRequest
        Public contract As VisualizeDesignerAssistantContract
        Public cancellationToken As CancellationToken
        Public ownsHost As Func(Of Boolean)
        Public owner As Visualize
    End Class

    Friend NotInheritable Class ProgressMessage
        Public statusText As String
        Public owner As Visualize
    End Class

    Partial Friend NotInheritable Class ProgressPublicationOnUi
        Public completion As TaskCompletionSource(Of Boolean)
        Public message As ProgressMessage

        ''' <summary>
        ''' Passes a check that always returns True, so this publication does not depend on host
        ''' ownership; completion is set only after publishing finishes.
        ''' </summary>
        Friend Async Sub Publish()
            Await Me.message.owner.PublishVisualizeDesignerProgressOnUiAsync(Me.message.statusText, Function() True)
            Me.completion.TrySetResult(True)
        End Sub
    End Class

End Class
