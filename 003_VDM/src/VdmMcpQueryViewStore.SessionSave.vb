Option Compare Text

Partial Friend NotInheritable Class VdmMcpQueryViewStore

    ''' <summary>
    ''' Saves the queries and parameter definitions in the session's Views folder, stamped with
    ''' the session's application version, and returns the saved file's path.
    ''' </summary>
    Friend Shared Function Save(session As VdmMcpRuntimeConfiguration, connectionId As String, viewName As String,
                                queries As List(Of VdmMcpViewQuery), parameters As List(Of VdmMcpViewParameter)) As String
        Save(session.ViewRoot, connectionId, Nothing, viewName, session.ApplicationVersion, Nothing, queries, parameters)
        Return ResolvePath(session.ViewRoot, viewName)
    End Function

    ''' <summary>
    ''' As ResolvePath, for a view that may be a VoV view (.vdmv): a name given with .vdm or .vdmv
    ''' keeps it; a bare name of a VoV view gets .vdmv.
    ''' </summary>
    Friend Shared Function ResolvePath(root As String, viewName As String, voV As Boolean) As String
        If Not voV OrElse If(viewName, "").EndsWith(".vdm", StringComparison.OrdinalIgnoreCase) Then Return ResolvePath(root, viewName)
        Dim baseName = If(If(viewName, "").EndsWith(".vdmv", StringComparison.OrdinalIgnoreCase), viewName.Substring(0, viewName.Length - 5), viewName)
        Return IO.Path.ChangeExtension(ResolvePath(root, baseName), ".vdmv")
    End Function

End Class
