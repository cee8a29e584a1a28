Option Compare Text

Partial Public Class FinishedReporting

    ''' <summary>
    ''' Runs the function on the UI thread and hands back its result.
    ''' </summary>
    Private Overloads Function Invoke(Of T)(method As Func(Of T)) As T
        Return DirectCast(MyBase.Invoke(method), T)
    End Function

    ''' <summary>
    ''' The UI-thread part of context preparation: the live snapshot for the asked-for components,
    ''' a copy of the filtered binding table and the attachment it was taken under. Nothing when
    ''' the designer has no context.
    ''' </summary>
    Private Function CaptureFinishedDesignerContext(capabilities As IEnumerable(Of String)) As FinishedReportDesignerCapturedContext
        Dim snapshot = CaptureFinishedDesignerContext(capabilities, False)
        If snapshot Is Nothing Then Return Nothing
        Return New FinishedReportDesignerCapturedContext With {
            .Snapshot = snapshot,
            .Filtered = GlobalVars.AppConnections.BindingTableFiltered?.Copy(),
            .Metadata = If(capabilities, Enumerable.Empty(Of String)()).ToArray(),
            .AttachmentId = designerAttachmentId,
            .UndoRevision = snapshot.ContentRevision}
    End Function

    ''' <summary>
    ''' The snapshot handed to Bridgit; without data its DataSet keeps the tables' columns but
    ''' no rows.
    ''' </summary>
    Private Shared Function BuildFinishedDesignerSnapshot(context As FinishedReportDesignerCapturedContext, includeData As Boolean) As FinishedReportDesignerSnapshot
        Dim snapshot = context.Snapshot
        If Not includeData AndAlso snapshot.Data IsNot Nothing Then snapshot.Data = snapshot.Data.Clone()
        Return snapshot
    End Function

    ''' <summary>
    ''' True while the report, its revision and the attachment are those the context was taken
    ''' from.
    ''' </summary>
    Private Function FinishedDesignerContextIsStillCurrent(context As FinishedReportDesignerCapturedContext) As Boolean
        Dim current = CaptureFinishedDesignerContext(Nothing, False)
        Return current IsNot Nothing AndAlso
               current.Revision = context.Snapshot.Revision AndAlso
               Object.ReferenceEquals(current.ActiveReport, context.Snapshot.ActiveReport) AndAlso
               designerAttachmentId = context.AttachmentId
    End Function

    ''' <summary>
    ''' Progress that is announced in the chat, as the host interface publishes it.
    ''' </summary>
    Private Function PublishFinishedDesignerProgressAsync(statusText As String, ownsHost As Func(Of Boolean)) As Task
        Return PublishFinishedDesignerProgressOnUiAsync(statusText, ownsHost, True)
    End Function

    ''' <summary>True while the designer shows a report and can take a Bridgit loaded-view message.</summary>
    Friend Function CanStartBridgitLoadedViewMessage() As Boolean
        Return Not IsDisposed AndAlso Not Disposing AndAlso ReportDesigner1?.ActiveDesignPanel?.Report IsNot Nothing
    End Function

    ''' <summary>
    ''' Pins Bridgit to this designer for the view it has loaded; not opened when the request no
    ''' longer owns it or the designer cannot take the message.
    ''' </summary>
    Friend Function PointBridgitAtLoadedView(token As Threading.CancellationToken, owns As Func(Of Boolean)) As Task(Of BridgitWorkContextOpenResult)
        token.ThrowIfCancellationRequested()
        If Not owns() OrElse Not CanStartBridgitLoadedViewMessage() Then Return Task.FromResult(New BridgitWorkContextOpenResult With {.Opened = False})
        PinStandaloneBridgitToFinishedReportDesigner()
        Return Task.FromResult(New BridgitWorkContextOpenResult With {.Opened = True, .Owner = Me})
    End Function

End Class
