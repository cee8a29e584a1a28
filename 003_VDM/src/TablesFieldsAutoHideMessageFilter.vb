Partial Class VDMMain
    ''' <summary>
    ''' Application-wide message filter: every message is handed to the form, which collapses the
    ''' auto-hidden tables-and-fields panel on a click outside it. No message is swallowed.
    ''' </summary>
    Private NotInheritable Class TablesFieldsAutoHideMessageFilter
        Implements IMessageFilter

        Private ReadOnly owner As VDMMain

        Public Sub New(owner As VDMMain)
            Me.owner = owner
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            owner.HandleTablesFieldsAutoHideClickMessage(m)
            Return False
        End Function
    End Class
End Class
