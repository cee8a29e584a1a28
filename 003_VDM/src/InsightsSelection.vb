' Lets the user pick a job, view and execution by walking three levels of subfolders under the
' Insights directory. Schedule folders, except one named "Navigation", fill LstSchedules on load.
' Picking a schedule fills LstViews, and picking a view fills LstExecutions. Each pick is stored
' in the matching InsightsAS field, and a higher-level pick clears the lower ones. After the form
' closes, the caller reads the flags: OK clears ClosedManually, Cancel also sets Canceled, and
' closing the window leaves ClosedManually True.
Option Compare Text

Imports System.IO

Public Class InsightsSelection
    Public InsightsASJob As String
    Public InsightsASView As String
    Public InsightsASExecution As String
    Public Canceled As Boolean
    Public ClosedManually As Boolean = True
    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        Me.ClosedManually = False
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Canceled = True
        Me.ClosedManually = False
        Me.Close()
    End Sub

    Private Sub InsightsSelection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Any failure while listing folders, such as a missing directory, is swallowed, which
        ' leaves the schedule list empty or only partly filled.
        Try
            Dim Folder As New DirectoryInfo(GlobalVars.VDMSettings.InsightsDirectory)
            For Each File In Folder.GetDirectories
                ' Option Compare Text makes this comparison ignore case, so "navigation" is
                ' skipped as well.
                If Not (File.Name = "Navigation") Then
                    Me.LstSchedules.Items.Add(File.Name)
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    Private Sub LstViews_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstViews.SelectedIndexChanged
        If Me.LstViews.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Me.InsightsASView = Me.LstViews.SelectedItem.ToString
        ' The execution list is rebuilt for the new view, so an execution picked under the
        ' previous view is dropped.
        Me.InsightsASExecution = Nothing


        ' The path is InsightsDirectory, then the schedule, a backslash and the view. No separator
        ' is added after InsightsDirectory, so the setting must already end with one.
        Dim Folder As New DirectoryInfo(GlobalVars.VDMSettings.InsightsDirectory & Me.LstSchedules.SelectedItem.ToString & "\" & Me.LstViews.SelectedItem.ToString)
        Dim SubFolders = Folder.GetDirectories
        Me.LstExecutions.Items.Clear()
        For Each File In SubFolders
            Me.LstExecutions.Items.Add(File.Name)
        Next

    End Sub


    Private Sub LstExecutions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstExecutions.SelectedIndexChanged
        If Me.LstExecutions.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Me.InsightsASExecution = Me.LstExecutions.SelectedItem.ToString

    End Sub

    Private Sub LstSchedules_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstSchedules.SelectedIndexChanged
        Try

            Me.InsightsASJob = Me.LstSchedules.SelectedItem.ToString
            ' Clearing the view, the execution and both lower lists keeps choices made under the
            ' previous schedule from carrying over.
            Me.InsightsASView = Nothing
            Me.InsightsASExecution = Nothing
            Me.LstViews.Items.Clear()
            Me.LstExecutions.Items.Clear()

            Dim Folder As New DirectoryInfo(GlobalVars.VDMSettings.InsightsDirectory & Me.LstSchedules.SelectedItem.ToString)
            Dim SubFolders = Folder.GetDirectories
            For Each File In SubFolders
                Me.LstViews.Items.Add(File.Name)
            Next

        Catch ex As Exception

        End Try
    End Sub
End Class
