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

    Partial Friend NotInheritable Class cow
        Public afbq As DevExpress.Data.Filtering.Helpers.ExpressionEvaluator

        Friend Function afbr([row] As DataRowView) As Boolean
            ' A Nothing result converts to False, so such rows are filtered out.
            Return Convert.ToBoolean(Me.afbq.Evaluate([row]), CultureInfo.InvariantCulture)
        End Function
    End Class

    Friend NotInheritable Class cox
        Public afbs As DataColumn

        Public Sub New(other As cox)
            If other Is Nothing Then
                Return
            End If

            Me.afbs = other.afbs
        End Sub

        Friend Function afbt([row] As DataRowView) As Boolean
            ' Rows with DBNull in the column should be excluded before afbu, which cannot convert
            ' DBNull.
            Return Not [row].Row.IsNull(Me.afbs)
        End Function

        Friend Function afbu([row] As DataRowView) As Decimal
            ' The invariant culture means a string value such as "1.5" is read with a period as
            ' the decimal separator whatever the user's locale.
            Return Convert.ToDecimal([row](Me.afbs.ColumnName), CultureInfo.InvariantCulture)
        End Function
    End Class

    Friend NotInheritable Class coy
        Public afbv As MultiDimensionalData
        Public afbw As List(Of MeasureDescriptor)
        Public afbx As Func(Of AxisPoint, aco(Of Object, List(Of acp(Of String, Object))))

        Public Sub New(other As coy)
            If other Is Nothing Then
                Return
            End If

            Me.afbv = other.afbv
            Me.afbw = other.afbw
        End Sub

        Friend Function afby(measure As MeasureDescriptor) As acl(Of String, String, String, Object)
            Dim measureValue = Me.afbv.GetValue(measure)

            ' A missing measure value gives Nothing instead of throwing.
            Return New acl(Of String, String, String, Object)(measure.ID, measure.DataMember, measure.SummaryType.ToString(), If(measureValue Is Nothing, Nothing, measureValue.Value))
        End Function

        Friend Function afbz(point As AxisPoint) As aco(Of Object, List(Of acp(Of String, Object)))
            Dim closure As New cpb(Nothing)
            closure.afci = Me
            closure.afch = point

            Return New aco(Of Object, List(Of acp(Of String, Object)))(closure.afch.Value, Me.afbw.[Select](New Func(Of MeasureDescriptor, acp(Of String, Object))(AddressOf closure.afcj)).ToList())
        End Function
    End Class

    Friend NotInheritable Class coz
        Public afca As MeasureDescriptor
        Public afcb As coy

        Public Sub New(other As coz)
            If other Is Nothing Then
                Return
            End If

            Me.afca = other.afca
        End Sub

        Friend Function afcc(value As DevExpress.DashboardCommon.Measure) As Boolean
            ' Exact ID match, case-insensitive under Option Compare Text.
            Return value.ID = Me.afca.ID
        End Function

        Friend Function afcd(value As DevExpress.DashboardCommon.Measure) As Boolean
            ' Matches a measure on the same column and summary type even when its ID differs.
            Return value.DataMember = Me.afca.DataMember AndAlso value.SummaryType = Me.afca.SummaryType
        End Function

        Friend Function afce(point As AxisPoint) As Object
            Dim measureValue = Me.afcb.afbv.GetSlice(point).GetValue(Me.afca)
            ' No value for this point in the slice gives Nothing.
            Return If(measureValue Is Nothing, Nothing, CObj(measureValue.Value))
        End Function
    End Class

    Friend NotInheritable Class cpa
        Public afcf As AxisPoint

        Public Sub New(other As cpa)
            If other Is Nothing Then
                Return
            End If

            Me.afcf = other.afcf
        End Sub

        Friend Function afcg(dimension As DimensionDescriptor) As acn(Of String, Object)
            Dim dimensionValue = Me.afcf.GetDimensionValue(dimension)

            ' Keyed by DataMember; a dimension with no value at this point maps to Nothing.
            Return New acn(Of String, Object)(dimension.DataMember, If(dimensionValue Is Nothing, Nothing, CObj(dimensionValue.Value)))
        End Function
    End Class

    Friend NotInheritable Class cpb
        Public afch As AxisPoint
        Public afci As coy

        Public Sub New(other As cpb)
            If other Is Nothing Then
                Return
            End If

            Me.afch = other.afch
        End Sub

        Friend Function afcj(measure As MeasureDescriptor) As acp(Of String, Object)
            Dim measureValue = Me.afci.afbv.GetSlice(Me.afch).GetValue(measure)

            Return New acp(Of String, Object)(measure.ID, If(measureValue Is Nothing, Nothing, CObj(measureValue.Value)))
        End Function
    End Class

    Friend NotInheritable Class cpc
        Public afck As VisualizeDesignerOperation

        Friend Function afcl(value As DashboardObjectDataSource) As Boolean
            ' Option Compare Text makes this = case-insensitive, so a source matches by either
            ' Name or ComponentName regardless of case.
            Return value.Name = Me.afck.dataSourceName OrElse value.ComponentName = Me.afck.dataSourceName
        End Function

        Friend Function afcm(value As DataItem) As Boolean
            ' Case-insensitive under Option Compare Text.
            Return value.UniqueId = Me.afck.dataItemId
        End Function
    End Class

    Friend NotInheritable Class cpd
        Public afcn As String
        Public afco As Func(Of Boolean)
        Public afcp As Visualize

        Friend Function afcq() As Task
            Return Me.afcp.PublishVisualizeDesignerProgressOnUiAsync(Me.afcn, Me.afco)
        End Function
    End Class

    Friend NotInheritable Class cpe
        Public afcr As Func(Of Boolean)
        Public afcs As DevExpress.AIIntegration.WinForms.Chat.AIChatControl
        Public afct As Visualize

        Friend Function afcu() As Boolean
            ' Disposal is checked first and AndAlso short-circuits, so later checks never touch a
            ' disposed form or chat. The chat must also still be the form's current
            ' designerAiChat.
            Return Not Me.afct.IsDisposed AndAlso Not Me.afct.Disposing AndAlso Me.afcr() AndAlso Me.afcs IsNot Nothing AndAlso Not Me.afcs.IsDisposed AndAlso ReferenceEquals(Me.afct.designerAiChat, Me.afcs) AndAlso My.Forms.BridgeIt_Form.IsStandaloneContextActive(Me.afcs, BridgitChatType.VizDesigner, Me.afct)
        End Function
    End Class

    Friend NotInheritable Class cpf(Of T0)
        Public afcv As TaskCompletionSource(Of T0)
        Public afcw As Func(Of T0)
        Public afcx As EventHandler
        Public afcy As Visualize

        Friend Sub afcz(sender As Object, args As EventArgs)
            ' Runs if the form is disposed first; TrySet means whichever of this and afda finishes
            ' first decides the task, and the later call is ignored.
            Me.afcv.TrySetException(New OperationCanceledException("The Visualize Designer closed before the UI action ran."))
        End Sub

        Friend Sub afda()
            Try
                Me.afcv.TrySetResult(Me.afcw())
            Catch ex As Exception
                Me.afcv.TrySetException(ex)
            Finally
                ' Unhooked in every case so the disposed form no longer calls back into this
                ' completed closure.
                RemoveHandler Me.afcy.Disposed, Me.afcx
            End Try
        End Sub
    End Class

    Partial Friend NotInheritable Class cpg
        Public afdb As VisualizeDesignerAssistantContract
        Public afdc As CancellationToken
        Public afdd As Func(Of Boolean)
        Public afdg As Visualize

        Private Function afdh() As Task(Of Visualize.VisualizeDesignerCandidate)
            Return Me.afdg.CaptureVisualizeDesignerCandidateAsync(Me.afdb, Me.afdc, Me.afdd)
        End Function

        Friend Function afdi() As VisualizeDesignerApplyResult
            ' Checked before the candidate is read, so a cancelled or superseded request never
            ' stores a candidate.
            Me.afdc.ThrowIfCancellationRequested()
            If Not Me.afdd() Then
                Throw New OperationCanceledException("The Visualize Designer request changed.", Me.afdc)
            End If

            Dim result As VisualizeDesignerApplyResult
            If Not Me.afde.Result.Success Then
                result = Me.afde.Result
            ElseIf Not ReferenceEquals(Me.afdg.DashboardDesigner1.Dashboard, Me.afdf.Baseline.DashboardReference) OrElse Me.afdg.GetVisualizeDesignerStateRevision().Revision <> Me.afdf.Baseline.Revision Then
                result = New VisualizeDesignerApplyResult() With {
                                .StaleState = True,
                                .ErrorMessage = "The dashboard changed during rendered preview. The candidate was discarded."
                            }
            Else
                ' The "N" format gives 32 hex digits with no hyphens.
                Me.afde.Result.CandidateId = Guid.NewGuid().ToString("N")
                Me.afde.Result.StateRevision = Me.afdf.Baseline.Revision
                ' A candidate is registered only on this path; failed and stale results get no
                ' CandidateId.
                Me.afdg.visualizeDesignerCandidates(Me.afde.Result.CandidateId) = Me.afde
                result = Me.afde.Result
            End If

            Return result
        End Function
    End Class

    Partial Friend NotInheritable Class cph
        Public afdk As CancellationToken
        Public afdl As Func(Of Boolean)

        Friend Sub afdn()
            Try
                Dim closure As New cpi()
                closure.afdp = Me
                closure.afdo = New ApplicationContext()

                Using closure.afdo
                    Using anchor As New Control()
                        ' Reading Handle forces the window handle to be created on this thread, so
                        ' BeginInvoke below has a target; without a handle BeginInvoke throws.
                        Dim forceHandle = anchor.Handle

                        ' Queued before Application.Run, so the render starts only once this
                        ' thread's message loop is pumping, and it runs on this thread rather than
                        ' the main UI thread.
                        anchor.BeginInvoke(New Action(AddressOf closure.afdq))
                        Application.Run(closure.afdo)
                    End Using
                End Using
            Catch ex As Exception
                ' Only failures while setting up the context or message loop reach here; render
                ' failures are handled inside afdq.
                Me.afdm.TrySetException(ex)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class cpi
        Public afdo As ApplicationContext
        Public afdp As cph

        ''' <summary>
        ''' Async Sub, so nothing can be awaited by the caller; every outcome must end in afdm or
        ''' the waiting task never completes.
        ''' </summary>
        Friend Async Sub afdq()
            Try
                Me.afdp.afdj = Await Visualize.RenderVisualizeDesignerCandidateOnUiAsync(Me.afdp.afdj, Me.afdp.afdk, Me.afdp.afdl)
                Me.afdp.afdm.TrySetResult(Me.afdp.afdj)
            Catch ex As OperationCanceledException
                ' Cancellation faults the task so callers can tell it apart from a render error.
                Me.afdp.afdm.TrySetException(ex)
            Catch ex As Exception
                ' Any other failure is turned into a normal result carrying ErrorMessage, so the
                ' task still completes successfully.
                Me.afdp.afdj.Result = New VisualizeDesignerApplyResult() With {
                                .ErrorMessage = "The detached dashboard could not be rendered: " & ex.Message
                            }
                Me.afdp.afdm.TrySetResult(Me.afdp.afdj)
            Finally
                ' Ends the loop started by Application.Run in afdn, which lets its Using blocks
                ' dispose the anchor control and the context.
                Me.afdo.ExitThread()
            End Try
        End Sub
    End Class

    Friend NotInheritable Class cpj
        Public afdr As Boolean
        Public afds As Visualize

        Friend Sub afdt()
            Me.afds.HideStandaloneBridgitDock(Me.afdr)
        End Sub
    End Class

    Friend NotInheritable Class cpk
        Public afdu As DevExpress.AIIntegration.WinForms.Chat.AIChatControl
        Public afdv As Boolean
        Public afdw As Visualize

        Friend Sub afdx()
            Me.afdw.AttachStandaloneVisualizeDesignerChat(Me.afdu, Me.afdv)
        End Sub
    End Class

    Friend NotInheritable Class cpl
        Public afdy As DevExpress.AIIntegration.WinForms.Chat.AIChatControl
        Public afdz As Visualize

        Friend Sub afea()
            Me.afdz.DetachStandaloneVisualizeDesignerChat(Me.afdy)
        End Sub
    End Class

    Friend NotInheritable Class cpm
        Public afeb As VisualizeDesignerContextRequest
        Public afec As Visualize

        Public Sub New(other As cpm)
            If other Is Nothing Then
                Return
            End If

            Me.afeb = other.afeb
        End Sub

        Friend Function afed() As String
            Return Me.afec.BuildVisualizeDesignerBridgitContext(Me.afeb)
        End Function
    End Class

    Friend NotInheritable Class cpn
        Public afee As DashboardItem

        Public Sub New(other As cpn)
            If other Is Nothing Then
                Return
            End If

            Me.afee = other.afee
        End Sub

        Friend Function afef([existing] As DashboardItem) As Boolean
            Return ReferenceEquals([existing], Me.afee)
        End Function
    End Class

    Friend NotInheritable Class cpo
        Public afeg As DashboardItemGroup

        Public Sub New(other As cpo)
            If other Is Nothing Then
                Return
            End If

            Me.afeg = other.afeg
        End Sub

        Friend Function afeh([existing] As DashboardItem) As Boolean
            Return ReferenceEquals([existing], Me.afeg)
        End Function
    End Class

    Friend NotInheritable Class cpp
        Public afei As DashboardTabPage

        Public Sub New(other As cpp)
            If other Is Nothing Then
                Return
            End If

            Me.afei = other.afei
        End Sub

        Friend Function afej([existing] As DashboardItem) As Boolean
            Return ReferenceEquals([existing], Me.afei)
        End Function
    End Class

    Friend NotInheritable Class cpq
        Public afek As Dictionary(Of BarItem, HashSet(Of String))

        Public Sub New(other As cpq)
            If other Is Nothing Then
                Return
            End If

            Me.afek = other.afek
        End Sub

        Friend Function afel(command As BarItem) As Boolean
            Return IsConnectedNativeVisualizeDesignerCommand(command, Me.afek)
        End Function

        Friend Function afem(command As BarItem) As Boolean
            ' Guarded because indexing the dictionary with an unknown command would throw
            ' KeyNotFoundException.
            If Not Me.afek.ContainsKey(command) Then
                Return False
            End If

            Return Me.afek(command).Any(Function(path) path.StartsWith("Context/", StringComparison.Ordinal))
        End Function

        Friend Function afen(command As BarItem) As Boolean
            If Not Me.afek.ContainsKey(command) Then
                Return False
            End If

            Return Me.afek(command).Any(Function(path) path.StartsWith("Popup Menu/", StringComparison.Ordinal))
        End Function

        Friend Function afeo(command As BarItem) As acu(Of BarItem, String)
            Dim knownPaths As HashSet(Of String) = Nothing

            Me.afek.TryGetValue(command, knownPaths)

            ' Lowest priority wins, then alphabetical ignoring case, so the choice is repeatable.
            ' An unknown command uses an empty set, giving Nothing as the path.
            Dim representativePath = If(knownPaths, New HashSet(Of String)(StringComparer.Ordinal)).[OrderBy](Function(path) GetNativeVisualizeDesignerCommandPathPriority(path)).ThenBy(Function(path) path, StringComparer.OrdinalIgnoreCase).FirstOrDefault()

            Return New acu(Of BarItem, String)(command, GetNativeVisualizeDesignerCommandParentPath(representativePath))
        End Function
    End Class

    Friend NotInheritable Class cpr
        Public afep As String

        Public Sub New(other As cpr)
            If other Is Nothing Then
                Return
            End If

            Me.afep = other.afep
        End Sub

        Friend Function afeq(candidate As String) As Boolean
            ' Only the candidate is trimmed and null-safe; afep must already be trimmed, or
            ' nothing ever matches.
            Return String.Equals(If(candidate, String.Empty).Trim(), Me.afep, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class cps
        Public afer As String

        Friend Function afes(candidate As PropertyInfo) As Boolean
            ' Indexers are skipped, so the matched property can be read without index arguments.
            Return String.Equals(candidate.Name, Me.afer, StringComparison.Ordinal) AndAlso candidate.GetIndexParameters().Length = 0
        End Function
    End Class

    Friend NotInheritable Class cpt
        Public afet As Type

        Friend Function afeu(candidate As PropertyInfo) As Boolean
            ' Only properties declared directly on afet, not inherited ones.
            Return candidate.DeclaringType Is Me.afet
        End Function
    End Class

    Friend NotInheritable Class cpu
        Public afev As Dictionary(Of BarItem, HashSet(Of String))
        Public afew As String

        Friend Function afex(item As BarItem) As Boolean
            ' The name test runs last, after the executable and connected checks.
            Return IsExecutableNativeVisualizeDesignerCommand(item) AndAlso IsConnectedNativeVisualizeDesignerCommand(item, Me.afev) AndAlso String.Equals(item.Name, Me.afew, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class cpv
        Public afey As TaskCompletionSource(Of VisualizeDesignerApplyResult)
        Public afez As cpw

        ''' <summary>
        ''' Async Sub: exceptions are caught here because none can reach a caller.
        ''' </summary>
        Friend Async Sub affa()
            Try
                Me.afey.TrySetResult(Await Me.afez.affe.ApplyVisualizeDesignerContractOnUiAsync(Me.afez.affb, Me.afez.affc, Me.afez.affd))
            Catch ex As OperationCanceledException
                ' Cancellation completes the task as cancelled, with afez.affc as its token.
                Me.afey.TrySetCanceled(Me.afez.affc)
            Catch ex As Exception
                ' Other errors become a failed result instead of a faulted task.
                Me.afey.TrySetResult(New VisualizeDesignerApplyResult() With {
                                .Success = False,
                                .ErrorMessage = ex.Message
                            })
            End Try
        End Sub
    End Class

    Friend NotInheritable Class cpw
        Public affb As VisualizeDesignerAssistantContract
        Public affc As CancellationToken
        Public affd As Func(Of Boolean)
        Public affe As Visualize
    End Class

    Friend NotInheritable Class cpx
        Public afff As String
        Public affg As Visualize
    End Class

    Partial Friend NotInheritable Class cpy
        Public affh As TaskCompletionSource(Of Boolean)
        Public affi As cpx

        Friend Async Sub affj()
            Await Me.affi.affg.PublishVisualizeDesignerProgressOnUiAsync(Me.affi.afff, Function() True)
            Me.affh.TrySetResult(True)
        End Sub
    End Class

End Class
