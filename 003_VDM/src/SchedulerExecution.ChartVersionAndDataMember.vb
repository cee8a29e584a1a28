Option Compare Text

Imports System.Text.Json.Serialization
Imports BRATAREX.Metadata
Imports System.Xml.Serialization

Partial Public Class SchedulerExecution

    Private Function CheckChartVersion(ByVal Report As Object) As Boolean
        Dim ReportVersion As System.Version = New System.Version(Report.Version.ToString)
        Dim ChartVersion As System.Version = New System.Version(9, 1, 0, 0)

        If ReportVersion < ChartVersion Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function GetDataMember(ByVal Components As List(Of FinishedReporting.ComponentInfo), ByVal Type As String, ByVal Name As String) As Object

        Dim dmValue As String = ""

        For i As Integer = 0 To Components.Count - 1

            ' The first matching component wins; if none matches, an empty string is returned
            ' instead.
            If Components(i).Name = Name Then
                Return Components(i).Member
            End If

        Next

        Return dmValue

    End Function

End Class

Public Class TemplateParameters
    Property Name As String
    Property Parameters As TemplateParameter
End Class
Public Class TemplateParameter
    Property Parameters As List(Of String)
End Class
