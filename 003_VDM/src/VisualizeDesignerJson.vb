' Shared System.Text.Json settings that read property names case-insensitively; IndentedOptions
' also writes indented output.
Imports System.Text.Json

Friend Module VisualizeDesignerJson
    Friend ReadOnly Options As New JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True
    }

    Friend ReadOnly IndentedOptions As New JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True,
        .WriteIndented = True
    }
End Module
