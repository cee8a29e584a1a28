' Stands in for DevExpress DevExpress.Utils.Behaviors: a behavior manager that keeps nothing (behaviors are look-only).
Imports System.ComponentModel

Namespace DevExpress.Utils.Behaviors

    Public Class BehaviorManager
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public Sub Attach(Of T)(target As Object, Optional setup As Action(Of Object) = Nothing)
        End Sub
        Public Sub Detach(target As Object)
        End Sub
    End Class

End Namespace
