' Makes the file-name picker's open dialog start in the scheduler's default view directory and use
' the scheduler's filters.
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Namespace VDM
Public Class CustomFileNameEditor
    Inherits FileNameEditor
    Protected Overrides Sub InitializeDialog(ByVal openFileDialog As OpenFileDialog)
        ' Base setup runs first, so the directory and filter set below replace its defaults.
        MyBase.InitializeDialog(openFileDialog)
        openFileDialog.InitialDirectory = SchedulerSettings.DefaultViewDirectory
        openFileDialog.Filter = SchedulerSettings.FileDialogFilter & GetResourceString("Resources(194339)")
    End Sub
End Class
End Namespace
