''' <summary>
''' Records one setting path's configured and effective values, a reason and a conflict flag.
''' </summary>
Friend NotInheritable Class VdmMcpSchedulerOptionEffect
    Friend Path As String
    Friend ConfiguredValue As Object
    Friend EffectiveValue As Object
    Friend Reason As String
    Friend Conflict As Boolean
End Class
