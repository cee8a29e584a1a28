' A dialog lets the user pick a path through three levels of folders under the configured Insights
' directory: job folders, then the view folders inside the chosen job, then the execution folders
' inside the chosen view. Loading fills the job list, choosing a job refills the view list, and
' choosing a view refills the execution list. The chosen names are kept in public fields for the
' caller to read after the dialog closes.
Option Compare Text
Imports DevExpress.XtraEditors
Imports System.IO

Namespace VDM
Public Class InsightsSelection
    ''' <summary>
    ''' Stays True unless OK or Cancel closed the form, so the caller can tell a window-close apart
    ''' from a button.
    ''' </summary>
    Public ClosedManually As Boolean = True
    Public InsightsASJob As String
    Public InsightsASView As String
    Public InsightsASExecution As String
    Public Canceled As Boolean
    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        ClosedManually = False
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Canceled = True
        ClosedManually = False
        Me.Close()
    End Sub

    Private Sub InsightsSelection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim FileDirectory As DirectoryInfo = New DirectoryInfo(My.Settings.InsightsDirectory)
            Dim Jobs As DirectoryInfo() = FileDirectory.GetDirectories()
            For Each Job In Jobs
                ' Option Compare Text makes this match case-insensitive, so a folder named
                ' "templates" is also skipped.
                If Job.Name = "Templates" Then Continue For
                LstSchedules.Items.Add(Job.Name)
            Next
        Catch ex As Exception

        End Try

    End Sub

    Private Sub LstViews_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstViews.SelectedIndexChanged
        If LstViews.SelectedItem Is Nothing Then Exit Sub
        InsightsASView = LstViews.SelectedItem.ToString
        ' A new view makes any earlier execution choice stale.
        InsightsASExecution = Nothing
        ' The path is joined by plain concatenation, so the setting must end with a backslash.
        Dim FileDirectory As DirectoryInfo = New DirectoryInfo(My.Settings.InsightsDirectory & LstSchedules.SelectedItem.ToString & "\" & LstViews.SelectedItem.ToString)
        Dim Executions As DirectoryInfo() = FileDirectory.GetDirectories()
        LstExecutions.Items.Clear()
        For Each Execution In Executions
            Dim X As Integer = LstExecutions.Items.Add(Execution.Name)
        Next

    End Sub

    Private Sub LstExecutions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstExecutions.SelectedIndexChanged
        If LstExecutions.SelectedItem Is Nothing Then Exit Sub
        InsightsASExecution = LstExecutions.SelectedItem.ToString
    End Sub

    Private Sub LstSchedules_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstSchedules.SelectedIndexChanged
        Try
            InsightsASJob = LstSchedules.SelectedItem.ToString
            ' Clearing the view and execution choices keeps them from pointing into the previously
            ' chosen job.
            InsightsASView = Nothing
            InsightsASExecution = Nothing
            LstViews.Items.Clear()
            LstExecutions.Items.Clear()
            Dim FileDirectory As DirectoryInfo = New DirectoryInfo(My.Settings.InsightsDirectory & LstSchedules.SelectedItem.ToString)
            Dim Views As DirectoryInfo() = FileDirectory.GetDirectories()
            For Each View In Views
                Dim X As Integer = LstViews.Items.Add(View.Name)
            Next
        Catch ex As Exception

        End Try


    End Sub
End Class
End Namespace
