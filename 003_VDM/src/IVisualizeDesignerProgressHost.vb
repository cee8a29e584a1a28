''' <summary>
''' Publishes progress text asynchronously, together with a host-ownership delegate.
''' </summary>
Friend Interface IVisualizeDesignerProgressHost
    Function PublishProgressAsync(statusText As String, ownsHost As Func(Of Boolean)) As Threading.Tasks.Task
End Interface
