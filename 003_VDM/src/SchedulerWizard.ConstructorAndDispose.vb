' Holds the wizard form's per-instance state, builds its designer controls in the constructor, and
' releases the designer component container when the form is disposed.
Imports DevExpress.Utils

Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Variables"
    Private PageInfo As New List(Of SchedulerWizard.WizardPageInfo)
    Private FirstControl As New List(Of Control)
    Private RequiredParameterMissing As Boolean = False
    Private FirstDynamic As Boolean = False
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on an explicit dispose and only if the designer created a
        ' container.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base form's dispose runs in every case.
        MyBase.Dispose(disposing)
    End Sub

End Class
