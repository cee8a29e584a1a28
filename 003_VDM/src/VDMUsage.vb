' Plain data record of usage figures for one activity period. It holds identifying values such as
' date, installation, version, application id, start time, operating system and .NET version, then
' Integer counters and a Decimal total search time. It has only public fields and no logic, so
' code that uses it does the counting and storing.
Imports Microsoft.Win32

Public Class VDMUsage

    Public ActivityDate As Date
    Public InstallationID As String
    Public Version As String
    Public ApplicationID As Integer

    ''' <summary>
    ''' Apart from DotNetVersion, OperatingSystem, StartTime and TotalSearchTime, the fields from
    ''' here on are Integer counters that start at zero by Visual Basic default.
    ''' </summary>
    Public AdvQuery As Integer
    Public ClearedFailedExecutions As Integer
    Public ClearedRunningExecutions As Integer
    Public Detail As Integer
    Public DotNetVersion As String
    Public ExecutionsRan As Integer
    Public ExecutionsFailed As Integer
    Public FailedExecutionsRan As Integer
    Public FinishedReportsDesigner As Integer
    Public FinishedReportsViewer As Integer
    Public InsightsOpened As Integer
    Public InsightsSaved As Integer
    Public LoginFailure As Integer
    Public LoginSuccess As Integer
    Public MasterJobsOpened As Integer
    Public MasterJobsRan As Integer
    Public Notes As Integer
    Public OperatingSystem As String
    Public PivotGrid As Integer
    Public RunFailedExecutions As Integer
    Public SchedulesRan As Integer
    Public SchedulesRunNow As Integer
    Public StartTime As Date
    Public Summary As Integer
    Public TotalSearchTime As Decimal
    Public Updated As Integer
    Public ViewSavedWithData As Integer
    Public ViewsOpened As Integer
    Public ViewsSaved As Integer
    Public ViewsSearched As Integer
    Public VisualizeDesigner As Integer
    Public VisualizeViewer As Integer
    Public VoVsOpened As Integer
    Public VoVsSearched As Integer

End Class
