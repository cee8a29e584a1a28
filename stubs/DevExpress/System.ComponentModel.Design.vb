' Stands in for the designer-host helpers DevExpress puts in System.ComponentModel.Design: taking a component out of a design surface.
Imports System.Runtime.CompilerServices

Namespace System.ComponentModel.Design

    Public Module IDesignerHostExtentions

        ''' <summary>A report control leaves its parent's controls, then the component leaves the host's container.</summary>
        <Extension>
        Public Sub RemoveFromContainer(host As IDesignerHost, component As IComponent)
            If component Is Nothing Then Return
            Dim control = TryCast(component, DevExpress.XtraReports.UI.XRControl)
            If control?.Parent IsNot Nothing Then control.Parent.Controls.Remove(control)
            host?.Container?.Remove(component)
        End Sub

    End Module

End Namespace
