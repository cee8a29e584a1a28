' Replaces four DevExpress scheduler captions and messages so they speak of a Schedule; every
' other string id falls through to the base localizer unchanged.
Imports DevExpress.XtraScheduler.Localization

Public Class MySchedulerLocalizer
    Inherits SchedulerLocalizer

    Public Overrides Function GetLocalizedString(id As SchedulerStringId) As String

        Select Case id
            Case SchedulerStringId.ResourceDialogTitle
                ' The {0} placeholder is kept so that the caller can format its own value into the
                ' title.
                Return "{0} - Schedule"
            Case SchedulerStringId.Msg_OtherUserRemoveAppointment
                Return "The Schedule has been deleted by another user."
            Case SchedulerStringId.NextDayActionCaption
                Return "Next Schedule"
            Case SchedulerStringId.PrevDayActionCaption
                Return "Previous Schedule"
            Case Else
                Return MyBase.GetLocalizedString(id)
        End Select

    End Function
End Class
