Imports DevExpress.LookAndFeel

''' <summary>
''' Adaptive color palette for the RichEdit SQL syntax highlighter.
''' Detects whether the active UserLookAndFeel skin is dark and returns
''' suitable ForeColor values for every SqlTokenKind.
''' </summary>
Friend NotInheritable Class SqlEditorColorPalette
    ' ---- Instances are created through Create ----
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The skin is read once, when Create is called. An instance already built keeps its colours
    ''' after a later skin change.
    ''' </summary>
    Public Shared Function Create() As SqlEditorColorPalette
        Dim isDark As Boolean = IsDarkSkin()

        If isDark Then
            Return New SqlEditorColorPalette With {
                .DefaultText = Color.FromArgb(220, 220, 220),    ' Light gray
                .Keyword = Color.Blue, ' Blue
                .DataType = Color.Blue, ' Blue
                .FunctionName = Color.FromArgb(78, 201, 176), ' Soft teal
                .OperatorText = Color.Green, ' Green
                .NumberText = Color.FromArgb(220, 220, 220), ' Light gray
                .StringText = Color.Red, ' Red
                .Identifier = Color.FromArgb(220, 220, 220), ' Light gray
                .CommentText = Color.Green, ' Green
                .Parameter = Color.Orange, ' Orange
                .VdmToken = Color.Orange      ' Orange (same as Parameter)
                    }
        Else
            Return New SqlEditorColorPalette With {
                .DefaultText = Color.Black, ' Black
                .Keyword = Color.Blue, ' Blue
                .DataType = Color.Blue, ' Blue
                .FunctionName = Color.DarkCyan, ' Dark cyan
                .OperatorText = Color.Green, ' Green
                .NumberText = Color.Black, ' Black
                .StringText = Color.Red, ' Red
                .Identifier = Color.Black, ' Black
                .CommentText = Color.Green, ' Green
                .Parameter = Color.Orange, ' Orange
                .VdmToken = Color.Orange    ' Orange (same as Parameter)
            }
        End If
    End Function

    Public Property DefaultText As Color
    Public Property Keyword As Color
    Public Property DataType As Color
    Public Property FunctionName As Color
    Public Property OperatorText As Color
    Public Property NumberText As Color
    Public Property StringText As Color
    Public Property Identifier As Color
    Public Property CommentText As Color
    Public Property Parameter As Color
    Public Property VdmToken As Color

    ' -----------------------------------------------------------------------

    Private Shared Function IsDarkSkin() As Boolean
        Try
            ' A null skin name is treated as empty. Empty matches no pattern, so it gets the light
            ' palette.
            Dim name As String = If(UserLookAndFeel.Default.ActiveSkinName, "")
            ' This is a case-insensitive substring test, so any skin name that contains "dark" or
            ' "black" counts as dark.
            Return name.IndexOf("dark", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   name.IndexOf("black", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   name.IndexOf("visual studio 2013 dark", StringComparison.OrdinalIgnoreCase) >= 0
        Catch
            ' If reading the skin fails, the light palette is used.
            Return False
        End Try
    End Function
End Class
