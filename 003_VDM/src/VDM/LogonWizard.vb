' Sets up a DevExpress form that holds a connection name, lists of checked profile and schema
' names and a ConnectionSchema, and releases its component container when disposed.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraWizard
Imports DevExpress.XtraEditors.Repository

Namespace VDM
Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ConnectionName As String = ""
    Public CheckedProfiles As New List(Of String)
    Public CheckedSchemas As New List(Of String)
    ''' <summary>
    ''' Starts True, set before the constructor runs InitializeComponent.
    ''' </summary>
    Private IgnoreEvents As Boolean = True
    Private Schema As New ConnectionSchema

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Skipped when components is Nothing or during finalization.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
