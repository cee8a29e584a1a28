' Lets a property grid pick a view file, with the open dialog starting in the configured default
' view directory and showing only .vdm and .vdmv files.
Imports System.Windows.Forms.Design

'Custom file name editor.  Changes default view location
Public Class CustomFileNameEditor
    Inherits FileNameEditor

    Protected Overrides Sub InitializeDialog(ByVal openFileDialog As System.Windows.Forms.OpenFileDialog)
        MyBase.InitializeDialog(openFileDialog)
        openFileDialog.InitialDirectory = VDMSettings.DefaultViewDirectory
        openFileDialog.Filter = ApplicationName & "Views (*.vdm; *.vdmv)|*.vdm; *.vdmv"
    End Sub
End Class
