' Plain data holders for the saved-calendar tools, with no methods of their own. A request carries
' tool arguments, and a change pairs a target appointment with a patch of JSON values plus review
' and commit state. A snapshot ties a revision and an XML document to its list of entries, each of
' which keeps its source element. VdmMcpSavedCalendarFields holds two fixed string arrays of eight
' field names and eight tool names.
Imports System.Text.Json
Imports System.Xml.Linq

''' <summary>
''' Arguments of the saved-calendar tools. Operation defaults to "update" and Limit to 50.
''' </summary>
Friend NotInheritable Class VdmMcpSavedCalendarRequest
    Friend Property AppointmentId As String
    Friend Property CalendarRevision As String
    Friend Property Scope As String
    ''' <summary>
    ''' Nullable, so Nothing (no index given) stays distinct from 0, the first occurrence.
    ''' </summary>
    Friend Property OccurrenceIndex As Integer?
    Friend Property OccurrenceStartLocal As String
    Friend Property FromLocal As String
    Friend Property ToLocal As String
    Friend Property ChangeId As String
    Friend Property ExpectedRevision As String
    Friend Property Operation As String = "update"
    Friend Property Confirm As Boolean
    Friend Property Settings As Dictionary(Of String, JsonElement)
    ''' <summary>
    ''' Offset is 0 when not set, while Limit starts at 50.
    ''' </summary>
    Friend Property Offset As Integer
    Friend Property Limit As Integer = 50
End Class

''' <summary>
''' Each instance gets its own Id and Revision as 32-digit hex GUID strings.
''' </summary>
Friend NotInheritable Class VdmMcpSavedCalendarChange
    Friend Id As String = Guid.NewGuid.ToString("N")
    Friend Revision As String = Guid.NewGuid.ToString("N")
    Friend TargetId As String
    Friend Scope As String
    ''' <summary>
    ''' Nothing here means no occurrence index was recorded, not index 0.
    ''' </summary>
    Friend OccurrenceIndex As Integer?
    Friend OccurrenceStartLocal As String
    Friend TargetRevision As String
    Friend Original As Object
    ''' <summary>
    ''' Patch keys match case-sensitively, unlike Jobs below, which ignores case.
    ''' </summary>
    Friend Patch As New Dictionary(Of String, JsonElement)(StringComparer.Ordinal)
    Friend ReviewedOperation As String
    Friend ReviewedRevision As String
    Friend ReviewedCalendar As String
    ''' <summary>
    ''' Job keys ignore case, so "Nightly" and "nightly" address the same entry, and adding both
    ''' through Add throws.
    ''' </summary>
    Friend Jobs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend Receipt As Object
    Friend CommittedOperation As String
    Friend CommitUncertain As Boolean
End Class

Friend NotInheritable Class VdmMcpSavedCalendarEntry
    Friend Id As String
    Friend Key As Object
    Friend Values As Dictionary(Of String, Object)
    Friend Node As XElement
    Friend Type As Integer
    Friend SeriesId As String
    Friend SeriesKey As String
    Friend Recurrence As XElement
    Friend Supported As Boolean
End Class

Friend NotInheritable Class VdmMcpSavedCalendarSnapshot
    Friend Revision As String
    Friend Xml As XDocument
    ''' <summary>
    ''' The list is created with the snapshot, so Entries is empty rather than Nothing before
    ''' anything is added.
    ''' </summary>
    Friend Entries As New List(Of VdmMcpSavedCalendarEntry)
End Class

Friend NotInheritable Class VdmMcpSavedCalendarFields
    Friend Shared ReadOnly Names As String() = {
        "subject",
        "description",
        "location",
        "start_local",
        "duration_minutes",
        "time_zone",
        "job_names",
        "recurrence"
    }

    Friend Shared ReadOnly Tools As String() = {
        "list_saved_calendar_appointments",
        "list_saved_calendar_occurrences",
        "open_saved_calendar_appointment",
        "get_saved_calendar_appointment_change",
        "update_saved_calendar_appointment_draft",
        "validate_saved_calendar_appointment_change",
        "save_saved_calendar_appointment",
        "delete_saved_calendar_appointment"
    }
End Class
