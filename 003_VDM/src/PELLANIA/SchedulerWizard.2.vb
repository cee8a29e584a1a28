' Partial XtraForm class holding the wizard's page-info list, a control list, two flags that start
' False, and a component container that Dispose releases before the base form's own cleanup.
Imports System.Drawing.Text
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraWizard
Imports System.Runtime.CompilerServices
Imports System.Drawing.Printing

Namespace PELLANIA
Partial Public Class SchedulerWizard
    Inherits XtraForm

    Private cecc0fd835eb01c0dadc96093f6d5dafb As System.ComponentModel.IContainer
    ''' <summary>
    ''' Both lists are created at declaration, so they start empty rather than Nothing.
    ''' </summary>
    Private ce5daabd05cffe86a071d067a8bafb949 As List(Of SchedulerWizard.WizardPageInfo) = New List(Of SchedulerWizard.WizardPageInfo)()
    Private cd78c0da778193e3f2bfbda7d4f865599 As List(Of Control) = New List(Of Control)()
    Private c77e4091076a0602dd0783744288b0c23 As Boolean = False
    Private cb08b78c9dc0d68caa90b6252e8c06b05 As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container is released only on an explicit Dispose call (disposing True), and only if
        ' one was assigned.
        If disposing AndAlso cecc0fd835eb01c0dadc96093f6d5dafb IsNot Nothing Then cecc0fd835eb01c0dadc96093f6d5dafb.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
