''' <summary>
''' Carries one log entry as settable properties with no logic of its own. source_line and log_id
''' are nullable, so an entry can omit them. process_id is a plain Integer and reads as zero when
''' unset. redaction_reasons is an array, so one record can hold several reasons.
''' </summary>
Friend NotInheritable Class VdmMcpLogRecord
    Public Property record_id As String
    Public Property source_line As Integer?
    Public Property log_time_local As String
    Public Property category As String
    Public Property level As String
    Public Property application_version As String
    Public Property process_id As Integer
    Public Property log_id As Integer?
    Public Property run_type As String
    Public Property connection_id As String
    Public Property appointment_master_job As String
    Public Property appointment_window As String
    Public Property job As String
    Public Property view As String
    Public Property execution As String
    Public Property location As String
    Public Property message As String
    Public Property redaction_reasons As String()
    ''' <summary>
    ''' Friend, so default JSON serializers skip it. Only the public snake_case properties are
    ''' written.
    ''' </summary>
    Friend Property LocalTime As Date
End Class
