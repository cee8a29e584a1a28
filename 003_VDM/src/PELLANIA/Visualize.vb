Namespace PELLANIA
Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " Codigo generado por el Diseñador de Windows Forms "

    ''' <summary>
    ''' Runs once before any instance, so bonus skins and form skinning are set before the first
    ''' form is built.
    ''' </summary>
    Shared Sub New()
        DevExpress.UserSkins.BonusSkins.Register()
        DevExpress.Skins.SkinManager.EnableFormSkins()
    End Sub

    Public Sub New()
        MyBase.New()

        'El Diseñador de Windows Forms requiere esta llamada.
        InitializeComponent()

    End Sub

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are freed only when disposing is true, not during finalization.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

#End Region

    Dim dcatastrofe As Boolean = False
    Dim dindustria As Boolean = False
End Class
End Namespace
