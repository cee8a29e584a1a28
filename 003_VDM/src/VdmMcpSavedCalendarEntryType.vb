''' <summary>
''' The native appointment type numbers that a saved calendar entry's Type carries (the
''' scheduler's own Normal, Pattern, Occurrence, ChangedOccurrence and DeletedOccurrence).
''' </summary>
Friend Enum VdmMcpSavedCalendarEntryType
    Normal = 0
    Series = 1
    Occurrence = 2
    ChangedOccurrence = 3
    DeletedOccurrence = 4
End Enum
