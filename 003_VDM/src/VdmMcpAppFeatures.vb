''' <summary>
''' Desktop features the MCP application tools reuse: a parameter of VDM's parameter library
''' turned into an MCP view parameter.
''' </summary>
Friend Module VdmMcpAppFeatures

    ''' <summary>
    ''' Reads the parameter library (VDM's parameters folder, the root MCP captures), finds the
    ''' named parameter in the category and converts it, renamed to targetName when one is given.
    ''' </summary>
    Friend Function ApplyLibraryParameter(category As String, parameterName As String, targetName As String) _
        As (Parameter As VdmMcpViewParameter, Category As String)
        Dim snapshot = ParameterLibraryStore.Read(GlobalVars.VDMSettings.DefaultParametersDirectory)
        Dim canonicalCategory = VdmMcpParameterLibrary.FindCategory(snapshot.Document, category)
        Return (VdmMcpParameterLibrary.ToMcp(VdmMcpParameterLibrary.FindParameter(snapshot.Document, canonicalCategory, parameterName), targetName),
                canonicalCategory)
    End Function

End Module
