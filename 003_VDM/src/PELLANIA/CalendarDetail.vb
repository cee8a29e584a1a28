' Declares CalendarDetail in PELLANIA as a class with no members.
Namespace PELLANIA
Public Class CalendarDetail
End Class
End Namespace
