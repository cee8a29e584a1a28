' Part of the Insights ribbon form. It applies template 5 to the selected navigation page, reads
' pane data from XML files kept in per-page folders, finds nested controls by name and looks up
' scheduler jobs. Option Compare Text makes every name comparison here case-insensitive, so
' "Grid1" matches "GRID1".
Option Compare Text

Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraPivotGrid


Imports System.IO
Imports System.ComponentModel

Namespace PELLANIA
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Scheduler jobs that IsJobOpen and GetSchedulerJob search by Name.
    ''' </summary>
    Dim _SchedulerJobs As List(Of SchedulerJob)


    Private Sub BtnTemplate5_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnTemplate5.ItemClick
        Dim currentPage As DevExpress.XtraBars.Navigation.NavigationPage = NavigationPaneInsights.SelectedPage

        ' The selected page's Name is the key for its stored settings; when no settings page
        ' matches, the click does nothing.
        Dim InsightsPage As InsightsPage = _InsightsSettings.ReturnPage(currentPage.Name)

        If InsightsPage IsNot Nothing Then
            ' Template is set before loadPane so that the reload receives template 5.
            InsightsPage.Template = 5
            loadPane(InsightsPage, currentPage)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Any failure, including a folder with no XML files where First throws, is logged and an
    ''' empty DataSet is returned.
    ''' </summary>
    Private Function GetDataset(Pane As InsightsPane, schema As String, category As String, pagename As String) As DataSet
        Dim ds As New DataSet()

        Try
            ' The path is built by plain concatenation, so InsightsDirectory must end with a
            ' separator.
            Dim orddir As New DirectoryInfo(GlobalInsightsSettings.InsightsDirectory & schema & "\" & category & "\" & pagename & "\")

            ' Find the most recent XML file
            Dim latestFile = orddir.GetFiles("*.xml") _
                                 .OrderByDescending(Function(f) f.CreationTime) _
                                 .First()

            ' The newest file by creation time wins; of files created at 09:00 and 10:00, the
            ' 10:00 one is read. DataFile is set before ReadXml, so a file that fails to parse
            ' still leaves its time on the pane.
            Pane.DataFile = latestFile.CreationTime

            LogEvent(AppEventLog, "", "Loading insights dataset file: " & latestFile.FullName, False, "", "", 9001, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

            ' Generate ALL datasets from this file
            Dim xmlmode = ds.ReadXml(latestFile.FullName)

            LogEvent(AppEventLog, "", "Insights dataset file read", False, "", "", 9003, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))

        Catch ex As Exception
            LogEvent(AppEventLog, "", "Error reading insights dataset file: " & ex.Message, False, "", "Error", 9001, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try

        Return ds

    End Function

    Private Function GetDataset(Pane As InsightsPane, schema As String, category As String, pagename As String, file As String) As DataSet
        Dim ds As New DataSet()
        ' This overload has no Try, so a missing or unreadable file throws to the caller.
        Dim orddir As New FileInfo(GlobalInsightsSettings.InsightsDirectory & schema & "\" & category & "\" & pagename & "\" & file)

        Pane.DataFile = orddir.CreationTime

        LogEvent(AppEventLog, "", "Loading insights dataset file: " & GlobalInsightsSettings.InsightsDirectory & schema & "\" & category & "\" & pagename & "\" & file, False, "", "", 9000, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        Dim xmlmode As System.Data.XmlReadMode = ds.ReadXml(GlobalInsightsSettings.InsightsDirectory & schema & "\" & category & "\" & pagename & "\" & file)
        LogEvent(AppEventLog, "", "Insights dataset file read", False, "", "", 9003, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))


        Return ds
    End Function

    ''' <summary>
    ''' Depth-first: each child is compared before its own children are searched, so the first match
    ''' in Controls order wins. Root itself is never compared.
    ''' </summary>
    Private Function FindControlRecursively(root As Control, name As String) As Control
        For Each item As Control In root.Controls
            If (name = item.Name) Then
                Return item
            Else
                If (item.Controls.Count > 0) Then
                    Dim result As Control = FindControlRecursively(item, name)

                    If (result IsNot Nothing) Then
                        Return result
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    Private Function IsJobOpen(controlName As String) As Boolean
        ' If no name matches, the loop ends without a Return and VB yields the default False.
        For i As Integer = 0 To _SchedulerJobs.Count - 1
            If controlName = _SchedulerJobs(i).Name Then
                Return True
            End If
        Next
    End Function

    Private Function GetSchedulerJob(controlName As String) As SchedulerJob
        For i As Integer = 0 To _SchedulerJobs.Count - 1
            If controlName = _SchedulerJobs(i).Name Then
                Return _SchedulerJobs(i)
            End If
        Next

        ' A job opened here is not added to _SchedulerJobs, so IsJobOpen still returns False for
        ' this name.
        Dim joblayout As New SchedulerJob
        joblayout.Open(controlName)

        Return joblayout
    End Function

End Class
End Namespace
