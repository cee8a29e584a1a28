''' <summary>
''' Optional capability for hosts whose authoritative JSON capture can block on UI or I/O
''' and therefore must run off the UI thread before synchronous apply uses the result.
''' </summary>
Friend Interface IFinishedReportDesignerAsyncContextHost

    ''' <summary>
    ''' Same arguments as CaptureContext; callers await this form when the host implements it.
    ''' </summary>
    Function CaptureContextAsync(
        componentNames As IEnumerable(Of String),
        allComponents As Boolean) As Threading.Tasks.Task(Of FinishedReportDesignerSnapshot)

End Interface
