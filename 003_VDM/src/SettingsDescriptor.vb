' Filters and orders the settings a Properties grid shows by wrapping another type descriptor.
' Both GetProperties overloads take the same path: the base properties pass through ShouldShow,
' then are sorted by category, then by position in a fixed key list, then by display name. Option
' Compare Text makes the Select Case name matches in ShouldShow ignore case.
Option Compare Text

Imports System.ComponentModel

''' <summary>Orders the settings shown in a Properties grid, placing the key Bridgit settings first within each category.</summary>
Friend Class SettingsDescriptor : Inherits CustomTypeDescriptor

    Public Sub New(parent As ICustomTypeDescriptor)
        MyBase.New(parent)
    End Sub

    Public Overrides Function GetProperties() As PropertyDescriptorCollection
        ' Routing through the attribute overload means both calls filter and sort the same way.
        Return GetProperties(New Attribute() {})
    End Function

    Public Overrides Function GetProperties(attributes As Attribute()) As PropertyDescriptorCollection
        Dim keyOrder = New String() {"Bridgit_AnalysisModel", "Bridgit_AnalysisReasoningEffort",
                                    "Bridgit_ChatModel", "Bridgit_ChatReasoningEffort",
                                    "Bridgit_FinishedReportsDesignerModel", "Bridgit_FinishedReportsDesignerReasoningEffort",
                                    "Bridgit_QueryModel", "Bridgit_QueryReasoningEffort",
                                    "Bridgit_VisualizeDesignerModel", "Bridgit_VisualizeDesignerReasoningEffort"}
        Dim all = MyBase.GetProperties(attributes)
        Dim visible As New List(Of PropertyDescriptor)
        For Each p As PropertyDescriptor In all
            If ShouldShow(p) Then visible.Add(p)
        Next
        ' Ranking is one of three ordered keys, so the key list only reorders properties inside
        ' one category.
        Dim sorted = visible.OrderBy(Function(p) p.Category, StringComparer.CurrentCultureIgnoreCase).
                             ThenBy(Function(p)
                                        ' Array.IndexOf compares names case-sensitively; listed
                                        ' names rank 0 to 9 (Bridgit_ChatModel is 2), and every
                                        ' other name ranks 10, after all listed ones.
                                        Dim index = Array.IndexOf(keyOrder, p.Name)
                                        If index >= 0 Then Return index
                                        Return keyOrder.Length
                                    End Function).
                             ThenBy(Function(p) p.DisplayName, StringComparer.CurrentCultureIgnoreCase)
        ' The True argument makes the returned collection read-only.
        Return New PropertyDescriptorCollection(sorted.ToArray, True)
    End Function

    ' Show service-only settings only on the service's settings and hide the
    ' client calendar location there; keep everything visible when the owner
    ' can't be resolved.
    Private Function ShouldShow(p As PropertyDescriptor) As Boolean
        Dim settings = TryCast(GetPropertyOwner(p), Settings)
        ' Owners that are not Settings skip the service checks.
        If settings Is Nothing Then Return True
        Dim serviceSetting As Boolean = settings.ServiceSetting
        Select Case p.Name
            Case "EnableServiceTimerLogging", "AppointmentDiagnosticLogging", "ServiceCalendarlocationRaw", "ServiceDefaultConnection", "SchedulerHistoricalDataRetention"
                Return serviceSetting
            Case "CalendarLocationRaw"
                Return Not serviceSetting
            Case Else
                Return True
        End Select
    End Function

End Class
