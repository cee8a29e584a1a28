' Holds scheduled export jobs to be run in order. ASQueueJob bundles one job's execution settings
' with its calendar appointment and its error state. ASQueue hands out jobs front first, but
' launches separate-session jobs as new processes of this program instead of returning them.
' VoVQueue is a plain first-in, first-out list of strings.
Option Compare Text

Imports DevExpress.XtraScheduler

Public Class ASQueueJob
    Private m_Job As New SchedulerExecution

    Private m_Schedule As Appointment
    Private m_FailedJobValue As String
    Private m_HadErrors As Boolean = False

    Private m_ErrorList As New List(Of String)

    Private m_IsRecurrence As Boolean

    Property IsRecurrence As Boolean
        Set(value As Boolean)
            Me.m_IsRecurrence = value
        End Set
        Get
            IsRecurrence = Me.m_IsRecurrence
        End Get
    End Property

    Property ErrorList As List(Of String)
        Set(value As List(Of String))
            Me.m_ErrorList = value
        End Set
        Get
            ErrorList = Me.m_ErrorList
        End Get
    End Property

    Property HadErrors As Boolean
        Set(value As Boolean)
            Me.m_HadErrors = value
        End Set
        Get
            HadErrors = Me.m_HadErrors
        End Get
    End Property

    Property FailedJobValue As String
        Set(value As String)
            Me.m_FailedJobValue = value
        End Set
        Get
            FailedJobValue = Me.m_FailedJobValue
        End Get
    End Property

    Property Schedule As Appointment
        Set(value As Appointment)
            Me.m_Schedule = value
        End Set
        Get
            Schedule = Me.m_Schedule
        End Get
    End Property

    Property Job As SchedulerExecution
        Set(value As SchedulerExecution)
            m_Job = value
        End Set
        Get
            Job = Me.m_Job
        End Get
    End Property
End Class

Public Class ASQueue

    Private m_Jobs As New List(Of ASQueueJob)
    Property Jobs As List(Of ASQueueJob)
        Set(value As List(Of ASQueueJob))
            m_Jobs = value
        End Set
        Get
            Jobs = m_Jobs
        End Get
    End Property

    ''' <summary>
    ''' Removes and returns the first job, and an empty list throws on the index. If a job needs a
    ''' separate session while RunInfo.SS is False, it is started in its own process and its
    ''' schedule is counted. The method then recurses for the next job, or returns Nothing when
    ''' RunInfo.SchedulerQueue is empty. Callers therefore receive only jobs to run in this process.
    ''' </summary>
    Public Function NextJob()
        Dim Results As ASQueueJob

        Results = m_Jobs(0)
        m_Jobs.RemoveAt(0)

        If Results.Job.SeparateSession And RunInfo.SS = False Then
            RunSS(Results)
            ' SchedulesThatRan holds each appointment only once, so several jobs from one schedule
            ' add just 1 to Usage.SchedulesRan.
            If RunInfo.SchedulesThatRan.Contains(Results.Schedule) = False Then
                Usage.SchedulesRan += 1
                RunInfo.SchedulesThatRan.Add(Results.Schedule)
            End If

            If RunInfo.SchedulerQueue.Jobs.Count > 0 Then
                Results = NextJob()
            Else
                Results = Nothing
            End If
        End If

        NextJob = Results
    End Function

    ''' <summary>
    ''' Starts this program's executable again with three arguments: a quoted "profile/job||session
    ''' job||view" string, the word SS, and the quoted service process value, e.g. "P1/J1||S1||V1"
    ''' SS "svc". The new process is not waited for, and exceptions are caught here rather than
    ''' passed to the caller.
    ''' </summary>
    Public Sub RunSS(Job As ASQueueJob)
        Dim P() As String
        Dim F As String

        Try
            P = Split(Application.ExecutablePath, "\")
            F = P(P.Count - 1)

            Process.Start(Application.StartupPath & "\" & F, Chr(34) & Job.Job.ConnectionProfileName & "/" & Job.Job.JobName & "||" & Job.Job.SSJobName & "||" & Job.Job.View & Chr(34) & " SS " & Chr(34) & RunInfo.ServiceProcess & Chr(34))?.Dispose()
        Catch ex As Exception
        End Try
    End Sub

End Class

Public Class VoVQueue

    Private m_Jobs As New List(Of String)
    Property Jobs As List(Of String)
        Set(value As List(Of String))
            m_Jobs = value
        End Set
        Get
            Jobs = m_Jobs
        End Get
    End Property

    ''' <summary>
    ''' Removes and returns the first string. Calling it on an empty list throws on the index.
    ''' </summary>
    Public Function NextJob()
        Dim Results As String

        Results = m_Jobs(0)
        m_Jobs.RemoveAt(0)

        NextJob = Results
    End Function
End Class
