' Loads an Insights XML data file into a DataSet, searches a control tree for a control by name,
' and looks up scheduler jobs in the form's LoadedJobs list. Because of Option Compare Text, every
' name comparison here ignores case.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils

Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Jobs this form has already opened; JobOpened and GetScheduleJob search it by name, and the
    ''' first match wins.
    ''' </summary>
    Dim LoadedJobs As New List(Of SchedulerJob)
#Region "Functions"
    Private Function LoadData(Pane As InsightsPane, ScheduleName As String, View As String, Execution As String, File As String) As DataSet
        Dim DataSet As New DataSet
        ' Plain concatenation, so InsightsDirectory needs a trailing backslash to form a valid
        ' path.
        Dim filename As New IO.FileInfo(VDMSettings.InsightsDirectory & ScheduleName & "\" & View & "\" & Execution & "\" & File)
        ' For a missing file, CreationTime returns a default value instead of throwing, so the
        ' error only appears at ReadXml.
        Pane.DataFile = filename.CreationTime
        WriteLog(ProcessID, "", "Reading Data File: " & VDMSettings.InsightsDirectory & ScheduleName & "\" & View & "\" & Execution & "\" & File, False, "", "Info", 9000, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        DataSet.ReadXml(VDMSettings.InsightsDirectory & ScheduleName & "\" & View & "\" & Execution & "\" & File)
        WriteLog(ProcessID, "", "Data file read sucessfully.", False, "", "Info", 9003, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        Return DataSet
    End Function
    ''' <summary>
    ''' Depth-first search that checks each child and then its descendants before the next sibling,
    ''' returning Nothing if no control matches.
    ''' </summary>
    Private Function ReturnControl(MC As Control, Name As String) As Control
        For Each c As Control In MC.Controls
            If Name = c.Name Then
                Return c
            Else
                If c.Controls.Count > 0 Then
                    Dim res As Control = ReturnControl(c, Name)
                    If Not res Is Nothing Then
                        Return res
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function
    Private Function JobOpened(Name As String) As Boolean
        For i = 0 To LoadedJobs.Count - 1
            If Name = LoadedJobs.Item(i).Name Then
                Return True
            End If
        Next
        Return False
    End Function
    Private Function GetScheduleJob(Name As String) As SchedulerJob
        For x = 0 To LoadedJobs.Count - 1
            If Name = LoadedJobs.Item(x).Name Then
                Return LoadedJobs.Item(x)
            End If
        Next
        ' If no loaded job matches, a new job is opened and returned but not added to LoadedJobs.
        Dim sjob As New SchedulerJob
        sjob.Open(Name)
        Return sjob
    End Function
#End Region
End Class
