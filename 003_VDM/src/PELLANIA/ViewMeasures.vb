' Pairs a Name with an Integer Datatype, which defaults to zero.
Namespace PELLANIA
Public Class ViewMeasures
    Public Property Name As String
    Public Property Datatype As Integer
End Class
End Namespace
