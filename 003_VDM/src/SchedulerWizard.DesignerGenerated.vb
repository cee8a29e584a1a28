Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm



End Class
