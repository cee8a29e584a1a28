''' <summary>
''' Supplies the Visualize capability manifest, navigation index, and capability cards.
''' </summary>
Public Interface IVisualizeCapabilityCatalog

    ReadOnly Property ProductVersion As String
    ReadOnly Property Manifest As VisualizeDesignerCapabilityManifest

    Function BuildNavigationIndex() As String
    ''' <summary>
    ''' Returns the cards for all the given capability ids as one string.
    ''' </summary>
    Function BuildCapabilityCards(capabilityIds As IEnumerable(Of String)) As String
    Function NormalizeSelection(selection As VisualizeDesignerCapabilitySelection) As VisualizeDesignerCapabilitySelection
    Function CreateCompleteSelection() As VisualizeDesignerCapabilitySelection
    ''' <summary>
    ''' The manifest is available both as the typed Manifest property and as JSON text from this
    ''' method.
    ''' </summary>
    Function BuildManifestJson() As String
    Function BuildMutationSchemaJson() As String
    Function BuildCoverageReport() As String

End Interface
