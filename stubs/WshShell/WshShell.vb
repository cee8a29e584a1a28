' Stands in for IWshRuntimeLibrary (WshShell.CreateShortcut, IWshShortcut): a shortcut is saved as a text file holding what was set on it.
Namespace IWshRuntimeLibrary

    Public Interface IWshShortcut
        Property TargetPath As String
        Property WindowStyle As Integer
        Property Description As String
        Property IconLocation As String
        Sub Save()
    End Interface

    Public Class WshShell
        Public Function CreateShortcut(PathLink As String) As Object
            Return New WshShortcut(PathLink)
        End Function
    End Class

    Public Class WshShortcut
        Implements IWshShortcut

        Private ReadOnly _path As String

        Public Sub New(pathLink As String)
            _path = pathLink.Replace("\"c, Path.DirectorySeparatorChar)
        End Sub

        Public Property TargetPath As String Implements IWshShortcut.TargetPath
        Public Property WindowStyle As Integer Implements IWshShortcut.WindowStyle
        Public Property Description As String Implements IWshShortcut.Description
        Public Property IconLocation As String Implements IWshShortcut.IconLocation

        ' The desktop folder that Windows always has is made when missing.
        Public Sub Save() Implements IWshShortcut.Save
            Dim folder = Path.GetDirectoryName(Path.GetFullPath(_path))
            Directory.CreateDirectory(folder)
            File.WriteAllLines(_path, {"TargetPath=" & TargetPath, "WindowStyle=" & WindowStyle, "Description=" & Description, "IconLocation=" & IconLocation})
        End Sub
    End Class
End Namespace
