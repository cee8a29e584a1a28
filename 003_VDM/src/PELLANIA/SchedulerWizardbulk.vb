' A DevExpress wizard form holding page-info and visible-page lists plus two flags; the
' constructor builds its controls, and Dispose frees the component container.
Imports DevExpress.Entity.Model.Metadata

Imports DevExpress.Mvvm.Native

Imports DevExpress.Spreadsheet
Imports DevExpress.Xpo.DB.Helpers

Namespace PELLANIA
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    Private components As System.ComponentModel.IContainer
    ' Store page info
    Private pages As New List(Of WizardPageInfo)
    ' Track visible pages
    Private visiblePages As New List(Of Control)
    Private m_CheckingDrillDowns As Boolean = False
    Private m_SetupMultipleIntervals As Boolean = False
    Public Sub New()
        InitializeComponent()

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on explicit disposal, not from a finalizer, and the null
        ' check covers forms that have no container.
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub


End Class
End Namespace
