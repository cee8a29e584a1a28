''' <summary>One data row a Visualize Designer preview rests on: its data source and the values of the fields the request needs.</summary>
Friend NotInheritable Class VisualizeDesignerAssistantEvidence
    Public Property Source As String = ""
    Public Property Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Overrides Function ToString() As String
        Return Source & ": " & String.Join(", ", Values.Select(Function(pair) $"{pair.Key}={If(pair.Value Is Nothing OrElse TypeOf pair.Value Is DBNull, "null", Convert.ToString(pair.Value, Globalization.CultureInfo.InvariantCulture))}"))
    End Function
End Class
