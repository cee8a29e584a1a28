' Defines the JSON shapes a calendar request may carry, along with the in-memory request and draft
' state and a conflict exception. The appointment and recurrence classes reject any unknown JSON
' property. Their defaults describe a 30-minute one-time appointment with empty description and
' location, and Build relies on these defaults when fields are omitted.
Imports System.Text.Json.Serialization

<JsonUnmappedMemberHandling(JsonUnmappedMemberHandling.Disallow)>
Friend NotInheritable Class VdmMcpAppointmentDefinition
    <JsonPropertyName("subject")> Public Property Subject As String
    <JsonPropertyName("job_names")> Public Property JobNames As String()
    <JsonPropertyName("start_local")> Public Property StartLocal As String
    <JsonPropertyName("time_zone")> Public Property TimeZone As String
    <JsonPropertyName("duration_minutes")> Public Property DurationMinutes As Integer = 30
    <JsonPropertyName("description")> Public Property Description As String = ""
    <JsonPropertyName("location")> Public Property Location As String = ""
    <JsonPropertyName("recurrence")> Public Property Recurrence As VdmMcpAppointmentRecurrence
End Class

<JsonUnmappedMemberHandling(JsonUnmappedMemberHandling.Disallow)>
Friend NotInheritable Class VdmMcpAppointmentRecurrence
    ''' <summary>
    ''' These defaults mean the one-time case, which Build requires when no other recurrence field
    ''' is set.
    ''' </summary>
    <JsonPropertyName("frequency")> Public Property Frequency As String = "none"
    <JsonPropertyName("interval")> Public Property Interval As Integer = 1
    <JsonPropertyName("week_days")> Public Property WeekDays As String()
    <JsonPropertyName("day_of_month")> Public Property DayOfMonth As Integer?
    <JsonPropertyName("week_of_month")> Public Property WeekOfMonth As String
    <JsonPropertyName("month")> Public Property Month As Integer?
    <JsonPropertyName("occurrence_count")> Public Property OccurrenceCount As Integer?
    <JsonPropertyName("until_date")> Public Property UntilDate As String
End Class

Friend NotInheritable Class VdmMcpCalendarRequest
    Friend Property DraftId As String
    Friend Property ExpectedRevision As String
    Friend Property CalendarRevision As String
    Friend Property Activate As Boolean
    Friend Property Definition As VdmMcpAppointmentDefinition
    Friend Property Offset As Integer
    ''' <summary>
    ''' Paging defaults to 50 items starting at offset 0.
    ''' </summary>
    Friend Property Limit As Integer = 50
End Class

''' <summary>
''' Id and Revision each start as a new 32-character hex GUID. Build uses Id as the appointment's
''' id.
''' </summary>
Friend NotInheritable Class VdmMcpCalendarDraft
    Friend Id As String = Guid.NewGuid.ToString("N")
    Friend Revision As String = Guid.NewGuid.ToString("N")
    Friend Definition As VdmMcpAppointmentDefinition
    ''' <summary>
    ''' Job names are matched here ignoring case.
    ''' </summary>
    Friend JobRevisions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend ValidatedRevision As String
    Friend ValidatedCalendarRevision As String
    Friend Receipt As Object
    Friend CommitUncertain As Boolean
End Class

''' <summary>
''' The message doubles as Code, so handlers can branch on the same text the exception reports.
''' </summary>
Friend NotInheritable Class VdmMcpCalendarConflict : Inherits Exception
    Friend ReadOnly Code As String
    Friend Sub New(value As String)
        MyBase.New(value)
        Code = value
    End Sub
End Class
