' Holds a page layout: a set of named pages, each with panes that record a control type, a job
' schedule, a view, an execution, a data file and a location.
Option Compare Text
Namespace VDM
Public Class InsightsSettings
    Public Property SelectedPage() As InsightsPage = Nothing
    Public Property Pages() As New List(Of InsightsPage)
    ''' <summary>
    ''' Returns the first page whose name matches, ignoring case because of Option Compare Text, or
    ''' Nothing when no page matches.
    ''' </summary>
    Public Function ReturnPage(Name As String)
        For Each Page In Pages
            If Name = Page.Name Then
                Return Page
            End If
        Next
        Return Nothing
    End Function


End Class
Public Class InsightsPage
#Region "Properties"
    Public Property Created As Boolean
    Public Property Caption As String
    Public Property Name As String
    ''' <summary>
    ''' New pages use the "Default" template until one is set.
    ''' </summary>
    Public Property Template As String = "Default"
    Public Property Panes() As New List(Of InsightsPane)
#End Region
#Region "Methods"

#End Region
End Class
Public Class InsightsPane
#Region "Properties"
    Public Property ControlType As String
    Public Property Schedule As String
    Public Property Execution As String
    Public Property PaneLocation As String
    Public Property Name As String
    Public Property View As String
    Public Property DataFile As String
#End Region
#Region "Methods"

#End Region
End Class
End Namespace
