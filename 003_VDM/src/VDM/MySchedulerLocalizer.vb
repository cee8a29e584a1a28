' Replaces three scheduler captions (view switcher, work-time-only and whole-day toggles) with
' Spanish text; every other string id falls through to the base SchedulerLocalizer's default.
Imports DevExpress.XtraScheduler.Localization
Namespace VDM
Public Class MySchedulerLocalizer
    Inherits SchedulerLocalizer
    Public Overrides Function GetLocalizedString(ByVal id As SchedulerStringId) As String
        Select Case id
            Case SchedulerStringId.SwitchView
                Return "Vistas para el Encuentro"
            Case SchedulerStringId.ShowWorkTimeOnly
                Return "Mostrar solo el Tiempo de Trabajo"
            Case SchedulerStringId.ShowWholeDay
                Return "Mostrar todo el Dia"
        End Select
        Return MyBase.GetLocalizedString(id)
    End Function
End Class
End Namespace
