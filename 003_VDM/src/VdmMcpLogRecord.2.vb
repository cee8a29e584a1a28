''' <summary>
''' Holds one log entry: its source position and time, category and level, process and run context,
''' related job and view details, message, and any redaction reasons.
''' </summary>
Friend NotInheritable Class VdmMcpLogRecord

    Public Property record_id As String
    ''' <summary>
    ''' source_line and log_id are nullable, so a record can lack either, while process_id defaults
    ''' to zero.
    ''' </summary>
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
    ''' Unlike the Public members, LocalTime is Friend; it keeps the time as a Date beside the text
    ''' in log_time_local.
    ''' </summary>
    Friend Property LocalTime As Date

End Class
