' A ribbon form that builds its designer controls on construction, holds a named report DataSet
' and three Boolean flags, and releases its designer components when disposed.
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Utils

Namespace VDM
Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Required by the Windows Form Designer

    Private IsClosing As Boolean = False
    Public UpdateData As Boolean = False
    Private TableNameSorted As Boolean = False

    Private reportDataSet As New DataSet With {.DataSetName = lr(83377)}

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The component list is released only on explicit disposal, and the Nothing check covers a
        ' form with no designer components.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base form's own cleanup runs on every path, whichever branch was taken above.
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
