' Serializes any value to JSON and returns its UTF-8 bytes, which the reader's byte path parses
' back.
Imports System.Text.Json
Imports System.Text

Namespace PELLANIA.Models.Scheduler
Public NotInheritable Class SchedulerCustomFieldWriter

    Public Shared Function WriteCustomField(Of T)(ByVal value As T) As Byte()
        Dim json As String = JsonSerializer.Serialize(value)
        Return Encoding.UTF8.GetBytes(json)
    End Function

End Class
End Namespace
