''' <summary>
''' Holds the flags and counters that describe how one log capture went: which limits were reached,
''' which lines were skipped, malformed or redacted, and which byte range of the source was read.
''' </summary>
Friend NotInheritable Class VdmMcpLogDiagnostics

    Public Sub New()
        ' The capture is taken as complete until code clears this flag; every other flag starts
        ' False and every count starts at zero.
        complete_source = True
        ' Notices start as an empty array rather than Nothing.
        notices = Array.Empty(Of String)()
    End Sub

    Public Property complete_source As Boolean
    Public Property tail_window_used As Boolean
    Public Property line_limit_reached As Boolean
    Public Property record_limit_reached As Boolean
    Public Property time_limit_reached As Boolean
    Public Property incomplete_final_line_ignored As Boolean
    Public Property leading_partial_line_ignored As Boolean
    Public Property malformed_records As Integer
    Public Property oversized_lines As Integer
    Public Property unscoped_or_other_profile_records As Integer
    Public Property redacted_records As Integer
    Public Property scanned_complete_lines As Integer
    Public Property bytes_captured As Integer
    ''' <summary>
    ''' The start byte and source size are Long, while bytes_captured is an Integer.
    ''' </summary>
    Public Property captured_start_byte As Long
    Public Property source_bytes_at_capture As Long
    Public Property file_changed_during_capture As Boolean
    Public Property notices As String()

End Class
