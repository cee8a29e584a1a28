' Wraps one scheduled job for a queue: a SchedulerExecution, the Appointment it belongs to, a
' recurrence flag and error tracking (a flag, a list of messages and a failure value). All members
' are plain properties over their fields, and nothing in this class keeps HadErrors and ErrorList
' in step.
Imports DevExpress.XtraScheduler
Namespace VDM
Public Class ASQueueJob


    ''' <summary>
    ''' Starts with a new SchedulerExecution, so Job is never Nothing unless a caller sets it.
    ''' </summary>
    Private _JobProp As New SchedulerExecution
    ''' <summary>
    ''' Nothing until a caller assigns Schedule.
    ''' </summary>
    Private _ScheduleProp As Appointment
    Private _FailedJobValue As String
    Private _HadErrors As Boolean = False
    ''' <summary>
    ''' Starts empty. The setter replaces the whole list rather than copying items into it.
    ''' </summary>
    Private _ErrorList As New List(Of String)
    Private _IsRecurrence As Boolean



    Sub New()

    End Sub
    Public Property IsRecurrence() As Boolean
        Get
            Return Me._IsRecurrence
        End Get

        Set(ByVal Value As Boolean)
            Me._IsRecurrence = Value
        End Set
    End Property

    Public Property ErrorList() As List(Of String)
        Get
            Return Me._ErrorList
        End Get

        Set(ByVal Value As List(Of String))
            Me._ErrorList = Value
        End Set
    End Property


    Public Property HadErrors() As Boolean
        Get
            Return Me._HadErrors
        End Get

        Set(ByVal Value As Boolean)
            Me._HadErrors = Value
        End Set
    End Property
    Public Property FailedJobValue() As String
        Get
            Return Me._FailedJobValue
        End Get

        Set(ByVal Value As String)
            Me._FailedJobValue = Value
        End Set
    End Property

    Public Property Schedule() As Appointment
        Get
            Return Me._ScheduleProp
        End Get

        Set(ByVal Value As Appointment)
            Me._ScheduleProp = Value
        End Set
    End Property
    Public Property Job() As SchedulerExecution
        Get
            Return Me._JobProp
        End Get

        Set(ByVal Value As SchedulerExecution)
            Me._JobProp = Value
        End Set
    End Property
End Class
End Namespace
