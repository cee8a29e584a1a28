' Holds small shared types: a usage record of public fields, a query error holder, a check of the
' installed .NET Framework release read from the registry, and a scheduler localizer.
' GetDotNetVersion.Main reads the Release value under the framework's v4 Full setup key in the
' 32-bit registry view, compares it with a threshold, logs the result and stores the raw release
' number in DotNetVersion. MySchedulerLocalizer swaps a handful of DevExpress scheduler strings so
' they say Schedule instead of Appointment and leaves every other string to the base localizer.
Imports Microsoft.Win32

''' <summary>
''' Plain data record with public fields only; nothing in it fills, validates or resets the values.
''' </summary>
Public Class VDMUsage

    Public Version As String
    Public InstallationID As String
    Public ApplicationID As Integer
    Public ActivityDate As Date
    Public StartTime As Date
    Public TotalSearchTime As Decimal
    Public AdvQuery As Integer
    Public ViewsSearched As Integer
    Public ViewsSaved As Integer
    Public ViewSavedWithData As Integer
    Public Updated As Integer
    Public ExecutionsRan As Integer
    Public ExecutionsFailed As Integer
    Public ClearedFailedExecutions As Integer
    Public ClearedRunningExecutions As Integer
    Public FailedExecutionsRan As Integer
    Public SchedulesRan As Integer
    Public MasterJobsRan As Integer
    Public SchedulesRunNow As Integer
    Public RunFailedExecutions As Integer
    Public FinishedReportsDesigner As Integer
    Public FinishedReportsViewer As Integer
    Public Detail As Integer
    Public Summary As Integer
    Public PivotGrid As Integer
    Public VisualizeDesigner As Integer
    Public VisualizeViewer As Integer
    Public VoVsOpened As Integer
    Public ViewsOpened As Integer
    Public InsightsOpened As Integer
    Public MasterJobsOpened As Integer
    Public LoginSuccess As Integer
    Public LoginFailure As Integer
    Public VoVsSearched As Integer
    Public InsightsSaved As Integer
    Public Notes As Integer
    Public OperatingSystem As String
    Public DotNetVersion As String

End Class


''' <summary>
''' Pairs an error message with a connection name and a database failure value, all settable.
''' </summary>
Public Class QueryError

    Private m_Error As String
    Private m_Connection As String

    Public Property _Error As String
        Get
            Return m_Error
        End Get
        Set(ByVal value As String)
            m_Error = value
        End Set
    End Property

    Public Property Connection As String
        Get
            Return m_Connection
        End Get
        Set(ByVal value As String)
            m_Connection = value
        End Set
    End Property

    Friend Property DatabaseFailure As ReportBuilderDatabaseFailure

End Class

Public Class GetDotNetVersion

    Public Shared Function Main() As Boolean

        ' Check .Net 4.5 and above version in Registry
        Return Get45PlusFromRegistry()

    End Function

    Private Shared Function Get45PlusFromRegistry() As Boolean

        Const subkey As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\"

        ' RegistryView.Registry32 opens the 32-bit view of HKLM, and the Using block disposes the
        ' key even on the early return.
        Using ndpKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(subkey)

            ' A missing key or Release value returns False without logging anything or setting
            ' DotNetVersion.
            If ndpKey Is Nothing OrElse ndpKey.GetValue("Release") Is Nothing Then
                Return False
            End If

            ' CInt converts the stored Release value to Integer before the threshold comparison.
            Dim Result As Boolean = CheckFor45PlusVersion((CInt(ndpKey.GetValue("Release"))))

            Return Result

        End Using

    End Function

    ''' <summary>
    ''' Both branches log and store the raw release number in DotNetVersion; only the log text and
    ''' return value differ. For example 394254 returns True and 394253 returns False.
    ''' </summary>
    Private Shared Function CheckFor45PlusVersion(ByVal releaseKey As Integer) As Boolean

        'https://stackoverflow.com/questions/9442643/full-list-of-net-framework-release-key-dword-values-in-windows-registry

        If releaseKey >= 394254 Then

            WriteLog(ProcessID, "", ".NET v" & releaseKey, False, "", "Info", 20012, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            DotNetVersion = CStr(releaseKey)
            Return True

        Else

            WriteLog(ProcessID, "", ".NET Version is not 4.6.1 or higher.  Please install .NET 4.6.1 or higher.", False, "", "Info", 20024, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            DotNetVersion = CStr(releaseKey)
            Return False

        End If

    End Function

End Class

Public Class MySchedulerLocalizer
    Inherits DevExpress.XtraScheduler.Localization.SchedulerLocalizer
    ''' <summary>
    ''' The first Select Case renames the form caption, keeping its {0} placeholder, and the
    ''' deleted-object message; the second renames the next and previous captions. An id matched by
    ''' neither falls through to the base localizer's text.
    ''' </summary>
    Public Overrides Function GetLocalizedString(id As DevExpress.XtraScheduler.Localization.SchedulerStringId) As String
        Select Case id

            Case DevExpress.XtraScheduler.Localization.SchedulerStringId.Form_AppointmentForm
                Return "{0} - Schedule"
            Case DevExpress.XtraScheduler.Localization.SchedulerStringId.Msg_ErrorObjectDeleted
                Return "The Schedule has been deleted by another user."
        End Select
        Select Case id
            Case DevExpress.XtraScheduler.Localization.SchedulerStringId.Caption_NextAppointment
                Return "Next Schedule"
            Case DevExpress.XtraScheduler.Localization.SchedulerStringId.Caption_PrevAppointment
                Return "Previous Schedule"
        End Select
        Return MyBase.GetLocalizedString(id)
    End Function
End Class
