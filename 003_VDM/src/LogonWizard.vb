Partial Public Class LogonWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Initialised empty, not Nothing, so callers can read these before any choice.
    ''' </summary>
    Public ConnectionName As String = ""
    Public CheckedProfiles As New List(Of String)
    Public CheckedSchemas As New List(Of String)


    ''' <summary>
    ''' Starts True, so the wizard counts as cancelled unless set to False.
    ''' </summary>
    Dim Canceled As Boolean = True
    Dim Con As New ConnectionSchema

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
