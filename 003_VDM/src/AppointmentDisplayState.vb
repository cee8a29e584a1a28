''' <summary>
''' Display states for an appointment, including a combined failed-and-running state.
''' </summary>
Public Enum AppointmentDisplayState
    None
    Running
    Completed
    Failed
    FailedAndRunning
End Enum
