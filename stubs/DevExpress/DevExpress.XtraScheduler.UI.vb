' Stands in for DevExpress DevExpress.XtraScheduler.UI: the scheduler's ribbon items and groups (plain bar items; a SchedulerBarController makes the command items act on its SchedulerControl).
Namespace DevExpress.XtraScheduler.UI
    Public Class ChangeSnapToCellsUIItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class GroupByDateItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class GroupByNoneItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class GroupByResourceItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchCellsAutoHeightItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchCompressWeekendItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchShowWorkTimeOnlyItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchToAgendaViewItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchToDayViewItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchToFullWeekViewItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchToGanttViewItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchToMonthViewItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchToTimelineViewItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchToWeekViewItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class SwitchToWorkWeekViewItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class ToggleRecurrenceItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class ChangeAppointmentLabelItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ChangeAppointmentReminderItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ChangeAppointmentStatusItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class DeleteAppointmentsItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class EditAppointmentQueryItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class SwitchTimeScalesItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ChangeScaleWidthItem : Inherits DevExpress.XtraBars.BarEditItem : End Class
    Public Class DeleteOccurrenceItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DeleteSeriesItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditOccurrenceUICommandItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditSeriesUICommandItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GotoTodayItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class NavigateViewBackwardItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class NavigateViewForwardItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class NewAppointmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class NewRecurringAppointmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SplitAppointmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SwitchTimeScalesCaptionItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ViewZoomInItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ViewZoomOutItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ActionsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ActiveViewRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class AppointmentRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class LayoutRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class NavigatorRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class OptionsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TimeScaleRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    ''' <summary>Ties the scheduler's bar items to a SchedulerControl: a click on a command item acts on Control
    ''' through the control's own methods (which honour its OptionsCustomization); items the control has no
    ''' method for do nothing.</summary>
    Public Class SchedulerBarController
        Inherits System.ComponentModel.Component
        Public Property Control As SchedulerControl
        Public ReadOnly Property BarItems As New SchedulerBarItemCollection(Me)
        Friend Sub ItemClicked(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
            Dim c = Control
            If c Is Nothing Then Return
            Select Case True
                Case TypeOf e.Item Is NewAppointmentItem : c.CreateNewAppointment(c.Start.Add(DateTime.Now.TimeOfDay))
                ' Both edit items open the selected row through EditSelected, which opens an
                ' occurrence's whole pattern. In DevExpress the occurrence item edits that
                ' occurrence alone.
                Case TypeOf e.Item Is EditOccurrenceUICommandItem, TypeOf e.Item Is EditSeriesUICommandItem : c.EditSelected()
                ' Both delete items go through DeleteSelected, which removes an occurrence's
                ' entire pattern. In DevExpress, DeleteOccurrenceItem removes only the selected
                ' occurrence.
                Case TypeOf e.Item Is DeleteOccurrenceItem, TypeOf e.Item Is DeleteSeriesItem : c.DeleteSelected()
                ' Back and forward always move the shown day by exactly one day here. In
                ' DevExpress they move by the active view's interval, such as a whole week in the
                ' week view.
                Case TypeOf e.Item Is NavigateViewBackwardItem : c.Start = c.Start.AddDays(-1)
                Case TypeOf e.Item Is NavigateViewForwardItem : c.Start = c.Start.AddDays(1)
                Case TypeOf e.Item Is GotoTodayItem : c.GoToDate(DateTime.Today)
            End Select
        End Sub
    End Class
    Public Class SchedulerBarItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of DevExpress.XtraBars.BarItem)
        Private ReadOnly owner As SchedulerBarController
        Friend Sub New(owner As SchedulerBarController)
            Me.owner = owner
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As DevExpress.XtraBars.BarItem)
            MyBase.InsertItem(index, item)
            AddHandler item.ItemClick, AddressOf owner.ItemClicked
        End Sub
        Public Sub AddRange(items As DevExpress.XtraBars.BarItem())
            For Each i In items : Add(i) : Next
        End Sub
    End Class
    Public Class RepositoryItemDuration : Inherits DevExpress.XtraEditors.Repository.RepositoryItemComboBox : End Class
End Namespace
