Imports DevExpress.XtraEditors

Partial Friend NotInheritable Class VdmMcpClientSetupForm
    Inherits XtraForm
End Class
