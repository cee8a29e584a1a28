' Holds the uploaded file ids for the current asynchronous flow, so deeper code can read them
' without passing them along. BeginScope swaps in a cleaned list and returns a Scope whose Dispose
' restores the earlier list. Scopes therefore nest and must be disposed in reverse order.
#Region "Imports"

Imports System.Threading

#End Region


#Region "ReportBuilderUploadedFileContext"

Friend Module ReportBuilderUploadedFileContext

#Region "Fields"

    ''' <summary>
    ''' AsyncLocal gives each asynchronous flow its own value; a value set inside an awaited async
    ''' method does not flow back to its caller.
    ''' </summary>
    Private ReadOnly CurrentUploadedFileIds As New AsyncLocal(Of IReadOnlyList(Of String))()

#End Region

#Region "Complex Functions"

    Friend Function BeginScope(uploadedFileIds As IEnumerable(Of String)) As IDisposable
        Dim previous As IReadOnlyList(Of String) = CurrentUploadedFileIds.Value
        CurrentUploadedFileIds.Value = Normalize(uploadedFileIds)
        Return New Scope(previous)
    End Function

    Friend Function GetCurrentFileIds() As IReadOnlyList(Of String)
        Return If(CurrentUploadedFileIds.Value, Array.Empty(Of String)())
    End Function

    Private Function Normalize(uploadedFileIds As IEnumerable(Of String)) As IReadOnlyList(Of String)
        If uploadedFileIds Is Nothing Then Return Array.Empty(Of String)()
        ' Drops null and blank ids, trims the rest and removes exact duplicates case-sensitively,
        ' so " a", "a", "A" and "" yield two ids: a and A.
        Return uploadedFileIds.
            Where(Function(fileId) Not String.IsNullOrWhiteSpace(fileId)).
            Select(Function(fileId) fileId.Trim()).
            Distinct(StringComparer.Ordinal).
            ToList()
    End Function

#End Region

#Region "Nested Types"

    Private NotInheritable Class Scope
        Implements IDisposable

#Region "Fields"

        Private ReadOnly _previous As IReadOnlyList(Of String)
        Private _disposed As Boolean

#End Region

#Region "Constructors"

        Friend Sub New(previous As IReadOnlyList(Of String))
            _previous = previous
        End Sub

#End Region

#Region "Methods"

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated Dispose calls do nothing, so a second call cannot overwrite a newer scope's
            ' value.
            If _disposed Then Return
            _disposed = True
            CurrentUploadedFileIds.Value = _previous
        End Sub

#End Region

    End Class

#End Region

End Module

#End Region
