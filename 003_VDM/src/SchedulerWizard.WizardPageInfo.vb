' Nested WizardPageInfo pairs a DevExpress wizard page with an integer count of added controls,
' both passed straight through to m_Page and m_ControlsAdded without checks.
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    Partial Public Class WizardPageInfo

        Public Property Page As DevExpress.XtraWizard.WizardPage
            Get
                Return m_Page
            End Get
            Set(value As DevExpress.XtraWizard.WizardPage)
                ' Stores a reference to the caller's page object, and Nothing is accepted.
                m_Page = value
            End Set
        End Property

        Public Property ControlsAdded As Integer
            Get
                Return m_ControlsAdded
            End Get
            Set(value As Integer)
                ' Any integer is kept as given, including zero or negatives.
                m_ControlsAdded = value
            End Set
        End Property

    End Class

End Class
