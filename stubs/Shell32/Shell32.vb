' Stands in for Shell32's Shell.Application (no COM here). NameSpace gives a folder, or a zip file seen as a
' folder; CopyHere copies a folder's items into another, unpacking them from a zip file.
Namespace Shell32

    <Runtime.InteropServices.ProgId("Shell.Application")>
    Public Class Shell
        Public Function [NameSpace](path As Object) As Folder
            Return New Folder(CStr(path))
        End Function
    End Class

    Public Class Folder
        Friend ReadOnly Path As String

        Friend Sub New(path As String)
            Me.Path = path
        End Sub

        Public Function Items() As FolderItems
            Return New FolderItems(Me)
        End Function

        ' Options such as 16 (yes to all) only answer prompts, and none are shown here: files are replaced.
        Public Sub CopyHere(items As Object, Optional options As Object = Nothing)
            Dim source = DirectCast(items, FolderItems).Folder.Path
            If IO.File.Exists(source) Then
                Using archive = IO.Compression.ZipFile.OpenRead(source)
                    For Each entry In archive.Entries
                        Dim target = IO.Path.Combine(Path, entry.FullName)
                        If entry.Name = "" Then
                            IO.Directory.CreateDirectory(target)
                        Else
                            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                            IO.Compression.ZipFileExtensions.ExtractToFile(entry, target, True)
                        End If
                    Next
                End Using
            Else
                For Each file In IO.Directory.GetFiles(source, "*", IO.SearchOption.AllDirectories)
                    Dim target = IO.Path.Combine(Path, file.Substring(source.Length).TrimStart(IO.Path.DirectorySeparatorChar))
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                    IO.File.Copy(file, target, True)
                Next
            End If
        End Sub
    End Class

    Public Class FolderItems
        Friend ReadOnly Folder As Folder

        Friend Sub New(folder As Folder)
            Me.Folder = folder
        End Sub
    End Class

End Namespace
