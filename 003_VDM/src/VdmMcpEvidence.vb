''' <summary>
''' Stable visualize evidence contract shared by native GCL controls.
''' </summary>
Friend NotInheritable Class VdmMcpVisualizeItemEvidence
    Public Property image As Integer
    Public Property item As String
    Public Property item_type As String
    Public Property source As String
    Public Property source_filter As String
    Public Property item_filter As String
    Public Property visible_data_filter As String
    Public Property status As String
    Public Property reason As String
    Public Property complete As Boolean
    ''' <summary>
    ''' Nullable count that starts at 1 on every new instance rather than 0; Nothing is a separate
    ''' state from any number, so callers can leave the count unset.
    ''' </summary>
    Public Property coordinate_count As Long? = 1
    Public Property coordinates_complete As Boolean
    Public Property measure_count As Integer
    Public Property measures_complete As Boolean
    ''' <summary>
    ''' This flag starts True, while coordinates_complete, measures_complete, values_complete and
    ''' complete start False as plain Booleans, so only dimension coverage counts as complete until
    ''' a caller clears it.
    ''' </summary>
    Public Property dimensions_complete As Boolean = True
    Public Property values_complete As Boolean
    ''' <summary>
    ''' Defaults are 128 cells, 16 measures, 16 dimensions and 512 text characters; nothing in this
    ''' class trims the lists or strings to these bounds, so whoever fills them must apply the
    ''' limits.
    ''' </summary>
    Public Property cell_limit As Integer = 128
    Public Property measure_limit As Integer = 16
    Public Property dimension_limit As Integer = 16
    Public Property text_limit As Integer = 512
    ''' <summary>
    ''' All four lists start empty, so a caller can Add to them straight away without creating them
    ''' first.
    ''' </summary>
    Public Property axes As List(Of VdmMcpVisualizeAxisEvidence) = New List(Of VdmMcpVisualizeAxisEvidence)()
    Public Property measures As List(Of VdmMcpVisualizeMeasureEvidence) = New List(Of VdmMcpVisualizeMeasureEvidence)()
    Public Property native_totals As List(Of VdmMcpVisualizeValueEvidence) = New List(Of VdmMcpVisualizeValueEvidence)()
    Public Property native_cells As List(Of VdmMcpVisualizeCellEvidence) = New List(Of VdmMcpVisualizeCellEvidence)()
    ''' <summary>
    ''' Every instance carries this fixed text saying that unavailable values are not zero and that
    ''' nonadditive cells must not be summed into totals.
    ''' </summary>
    Public Property scope As String = "Native grouped cells for this image's bounded-preview interaction state, including last-level dimension paths and cross-axis coordinates. These are SDK values, not independent source validation. Root totals may be unavailable. Null/unavailable values are never zero. Coverage is limited to the stated cells/measures/dimensions/text, not all query rows, other interactions or QuaneVo execution. Never sum nonadditive cells to manufacture a total."
End Class

''' <summary>
''' Axis-level native coordinate metadata without returning all repeated category labels.
''' </summary>
Friend NotInheritable Class VdmMcpVisualizeAxisEvidence
    Public Property name As String
    Public Property point_count As Integer
End Class

Friend NotInheritable Class VdmMcpVisualizeMeasureEvidence
    Public Property id As String
    Public Property field As String
    Public Property name As String
    Public Property summary As String
End Class

''' <summary>
''' Shared metric value shape. Grand totals, series totals and point values use
''' the same value_type/status contract so agents do not need per-control parsers.
''' </summary>
Friend NotInheritable Class VdmMcpVisualizeValueEvidence
    Public Property id As String
    ''' <summary>
    ''' Typed as Object so any value fits; value_type and status travel with it to describe that
    ''' value.
    ''' </summary>
    Public Property value As Object
    Public Property value_type As String
    Public Property status As String
End Class

Friend NotInheritable Class VdmMcpVisualizeCoordinateEvidence
    Public Property axis As String
    Public Property id As String
    Public Property field As String
    ''' <summary>
    ''' Uses the same value, value_type and status trio as the value class, plus axis and field to
    ''' place the coordinate.
    ''' </summary>
    Public Property value As Object
    Public Property value_type As String
    Public Property status As String
End Class

Friend NotInheritable Class VdmMcpVisualizeCellEvidence
    ''' <summary>
    ''' Each cell pairs its coordinates across axes with the measure values found there.
    ''' </summary>
    Public Property coordinates As List(Of VdmMcpVisualizeCoordinateEvidence) = New List(Of VdmMcpVisualizeCoordinateEvidence)()
    Public Property values As List(Of VdmMcpVisualizeValueEvidence) = New List(Of VdmMcpVisualizeValueEvidence)()
End Class
