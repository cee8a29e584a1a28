' Holds the Insights layout as pages, each with a template and panes that refer to a schedule,
' view, execution and data file. SelectedPage marks the current page.
Option Compare Text

Public Class InsightsSettings
    Public Property SelectedPage As InsightsPage
    Public Property Pages As New List(Of InsightsPage)

    ''' <summary>
    ''' Returns the first page whose name matches, ignoring case under Option Compare Text, or
    ''' Nothing. With no As clause, the result is typed Object.
    ''' </summary>
    Public Function ReturnPage(Name As String)
        For Each page In Me.Pages
            If Name = page.Name Then Return page
        Next
        Return Nothing
    End Function
End Class

Public Class InsightsPage
    ''' <summary>
    ''' A new page uses template "1" until another value is assigned.
    ''' </summary>
    Public Property Template As String = "1"
    Public Property Panes As New List(Of InsightsPane)
    Public Property Name As String
    Public Property Caption As String
    Public Property Created As Boolean
End Class

Public Class InsightsPane
    Public Property ControlType As String
    Public Property Schedule As String
    Public Property Execution As String
    Public Property PaneLocation As String
    Public Property Name As String
    Public Property View As String
    Public Property DataFile As String
End Class
