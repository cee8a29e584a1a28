Partial Public Class Visualize

    ' Fields of the closure classes in Visualize.ClosureClasses.vb that its file reads but does not declare.
    Partial Friend NotInheritable Class CandidateCapture
        ' candidate: the candidate captured for the request; baselineCandidate: the one holding the baseline snapshot.
        ' Held as Object: VisualizeDesignerCandidate is private to Visualize and these classes are Friend.
        Friend candidate As Object
        Friend baselineCandidate As Object
    End Class

    Partial Friend NotInheritable Class DetachedCandidateRender
        Friend candidate As Object
        Friend completion As New TaskCompletionSource(Of Object)()
    End Class

    ' The row shapes the closures in Visualize.ClosureClasses.vb build: a measure's ID, column, summary and value.
    Friend NotInheritable Class MeasureRow(Of TId, TDataMember, TSummaryType, TValue)
        Public Sub New(id As TId, dataMember As TDataMember, summaryType As TSummaryType, value As TValue)
            Me.ID = id : Me.DataMember = dataMember : Me.SummaryType = summaryType : Me.Value = value
        End Sub
        Public ReadOnly Property ID As TId
        Public ReadOnly Property DataMember As TDataMember
        Public ReadOnly Property SummaryType As TSummaryType
        Public ReadOnly Property Value As TValue
    End Class

    ' A dimension column and its value.
    Friend NotInheritable Class DimensionRow(Of TDataMember, TValue)
        Public Sub New(dataMember As TDataMember, value As TValue)
            Me.DataMember = dataMember : Me.Value = value
        End Sub
        Public ReadOnly Property DataMember As TDataMember
        Public ReadOnly Property Value As TValue
    End Class

    ' An axis point's argument and its measures.
    Friend NotInheritable Class AxisPointRow(Of TArgument, TMeasures)
        Public Sub New(argument As TArgument, measures As TMeasures)
            Me.Argument = argument : Me.Measures = measures
        End Sub
        Public ReadOnly Property Argument As TArgument
        Public ReadOnly Property Measures As TMeasures
    End Class

    ' A measure ID and its value.
    Friend NotInheritable Class MeasureValueRow(Of TId, TValue)
        Public Sub New(id As TId, value As TValue)
            Me.ID = id : Me.Value = value
        End Sub
        Public ReadOnly Property ID As TId
        Public ReadOnly Property Value As TValue
    End Class

    ' A command and its parent path in the designer's menus.
    Friend NotInheritable Class CommandParentPath(Of TCommand, TParentPath)
        Public Sub New(command As TCommand, parentPath As TParentPath)
            Me.Command = command : Me.ParentPath = parentPath
        End Sub
        Public ReadOnly Property Command As TCommand
        Public ReadOnly Property ParentPath As TParentPath
    End Class
End Class
