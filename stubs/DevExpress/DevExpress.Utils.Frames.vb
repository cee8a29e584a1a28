' Stands in for DevExpress DevExpress.Utils.Frames: the linking editor keeps its view.
Imports System.ComponentModel

Namespace DevExpress.Utils.Frames

    Public Class LinkingEditor
        Public Property View As Object
    End Class

End Namespace
