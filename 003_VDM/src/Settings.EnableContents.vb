Partial Public Class Settings

    ''' <summary>
    ''' After a registration: the settings just changed (company ID, installer ID, implied AND) are
    ''' written to the OPTIONS file, before the licence is read again and the main window enabled.
    ''' </summary>
    Public Sub EnableContents()
        UpdateOptionsFile.WriteOptions()
    End Sub

End Class
