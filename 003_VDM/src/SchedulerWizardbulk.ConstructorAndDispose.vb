Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    'Required by the Windows Form Designer

    Private PageInfo As New List(Of WizardPageInfo)
    Private FirstControl As New List(Of Control)
    Private RequiredParameterMissing As Boolean = False
    Private FirstDynamic As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit Dispose; the finalizer path skips
        ' them.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs on both paths so the base form still releases its own resources.
        MyBase.Dispose(disposing)
    End Sub

End Class
