' Handles saving and discarding of Insights layouts and tracks unsaved changes. SaveAs asks for a
' .lay path and writes the settings table, with its schema, to that path. It also saves the nav
' bar layout as an .xml file of the same name in the layout directory; Save repeats both writes to
' the remembered path. A dirty flag, shown as a trailing asterisk on the caption, is cleared after
' a save or reset. NewLayout and closing the form check the flag and offer to save, discard or
' cancel.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraBars

Namespace VDM
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Dim InsightsSettingsObject As InsightsSettings
    Dim InsightsSettingsVariable As DataTable
    ''' <summary>
    ''' An empty name means the layout has never been saved, so a Yes answer goes to SaveAs rather
    ''' than Save.
    ''' </summary>
    Dim LayoutNameVariable As String
    ''' <summary>
    ''' The Yes branches read this after saving: both save routines catch their own errors and
    ''' return early on cancel, so a flag still set means nothing was saved.
    ''' </summary>
    Dim LayoutIsDirtyVariable As Boolean
    ''' <summary>
    ''' Set only by SaveAs; Save writes the settings table back to this path.
    ''' </summary>
    Dim LayoutFileVariable As String

    Private Sub SaveAs()
        Dim SaveFileDialog As New DevExpress.XtraEditors.XtraSaveFileDialog
        SaveFileDialog.InitialDirectory = MySettings.InsightsLayoutDirectory
        SaveFileDialog.Filter = "VDM Insights Layouts (*.lay)|*.lay"
        SaveFileDialog.DefaultExt = ".lay"
        Dim Result As DialogResult = SaveFileDialog.ShowDialog()
        ' Returning here changes no state, so the dirty flag stays set and callers treat the save
        ' as not done.
        If Result = Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If
        Try
            VDMUsageInfo.InsightsSavedAs += 1
            LayoutNameVariable = System.IO.Path.GetFileNameWithoutExtension(SaveFileDialog.FileName)
            LayoutFileVariable = SaveFileDialog.FileName
            If Directory.Exists(MySettings.InsightsLayoutDirectory) = False Then Directory.CreateDirectory(MySettings.InsightsLayoutDirectory)
            GetInsightsSettingsTable().WriteXml(SaveFileDialog.FileName, System.Data.XmlWriteMode.WriteSchema)
            ' The nav bar layout always goes to the layout directory under the chosen name, even
            ' if the .lay file was saved in another folder.
            NavBarControlInsights.SaveToXml(MySettings.InsightsLayoutDirectory & "\" & LayoutNameVariable & ".xml")
            ' Reached only when both writes succeed; an exception skips it and the form stays
            ' dirty.
            ClearDirtyFlagOnFormAndSettingsFile()
        Catch ex As Exception
            ShowError(CurrentError, "", "Unable to Save Form" & ex.Message, False, "", "Insights", 7021, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    Private Sub Save()
        Try
            VDMUsageInfo.InsightsSaved += 1
            If Directory.Exists(MySettings.InsightsLayoutDirectory) = False Then
                Directory.CreateDirectory(MySettings.InsightsLayoutDirectory)
                'Message that a directory was created.  (Probably will never happen as a list of files is needed to get to the save point.)
            End If
            ' This overwrites the file chosen in the earlier Save As without asking.
            GetInsightsSettingsTable().WriteXml(LayoutFileVariable, System.Data.XmlWriteMode.WriteSchema)
            NavBarControlInsights.SaveToXml(MySettings.InsightsLayoutDirectory & "\" & LayoutNameVariable & ".xml")
            ClearDirtyFlagOnFormAndSettingsFile()
        Catch ex As Exception
            ShowError(CurrentError, "", "Unable to Save Form" & ex.Message, False, "", "Insights", 7020, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    Private Sub SetDirtyFlagOnFormAndSettingsFile()
        ' Stripping any asterisk before appending keeps exactly one, so calling this twice on
        ' "Sales" still gives "Sales*".
        Me.Text = Me.Text.Replace("*", "")
        Me.Text = Me.Text & "*"
        LayoutIsDirtyVariable = True
    End Sub

    Private Sub ClearDirtyFlagOnFormAndSettingsFile()
        ' This replaces the whole caption with the layout name, which is empty after RefreshForm.
        Me.Text = LayoutNameVariable
        LayoutIsDirtyVariable = False
    End Sub

    Private Sub RefreshForm()
        LayoutNameVariable = ""
        InsightsSettingsObject = New InsightsSettings
        For Each WorkPage As NavigationPageBase In NavigationPaneInsights.Pages
            ' Disposing a control removes it from its parent's collection, so counting down keeps
            ' the remaining indexes valid.
            For i = WorkPage.Controls.Count - 1 To 0 Step -1
                WorkPage.Controls(i).Dispose()
            Next
            WorkPage.Controls.Clear()
        Next
        NavigationPaneInsights.Pages.Clear()
        NavBarControlInsights.Items.Clear()
        NavBarControlInsights.Groups.Clear()
        InsightsSettingsVariable = New DataTable
        ClearDirtyFlagOnFormAndSettingsFile()
    End Sub

    Private Sub NewLayout(sender As Object, e As ItemClickEventArgs) Handles BtnNewLayout.ItemClick
        If LayoutIsDirtyVariable = True Then
            Dim Notification As VDMYesNoCancel = New VDMYesNoCancel
            Notification.LabelControl1.Text = "Save Changes?"
            Notification.YesNoType = "Save"
            Dim DoCloseNotification As DialogResult = Notification.ShowDialog()
            Select Case Notification.Response
                Case "Yes"
                    If LayoutNameVariable = "" Then
                        SaveAs()
                    Else
                        Save()
                    End If
                    ' Still dirty means SaveAs was cancelled or the save failed, so the current
                    ' layout is kept.
                    If LayoutIsDirtyVariable Then Exit Sub
                    RefreshForm()
                Case "No"
                    RefreshForm()
                Case "Cancel"
            End Select
        Else
            RefreshForm()
        End If

    End Sub

    Private Sub Insights_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If LayoutIsDirtyVariable = True Then
            Dim Notification As VDMYesNoCancel = New VDMYesNoCancel
            Notification.LabelControl1.Text = "Save Changes?"
            Notification.YesNoType = "Save"
            Notification.ShowDialog()
            Select Case Notification.Response
                Case "Yes"
                    If LayoutNameVariable = "" Then
                        SaveAs()
                    Else
                        Save()
                    End If
                    ' Cancel, or Yes with a save that did not happen, keeps the form open.
                    If LayoutIsDirtyVariable Then e.Cancel = True
                Case "No"
                Case "Cancel"
                    ' Cancel, or Yes with a save that did not happen, keeps the form open.
                    e.Cancel = True
            End Select
        End If


    End Sub

End Class
End Namespace
