' Handles the main ribbon form's toolbar events. It bulk-loads table lists into the file tree and
' copies visualization and slide-show settings onto the current view. A timer runs a periodic
' database check, and four handlers drive the license deactivate, reactivate, convert and view
' flows. The license handlers bump a counter on goUsage and prompt through PELLANIAYesNoCancel or
' PELLANIAInputBox. They then call goLicense with the company ID, machine name, user domain and
' product version. On some replies they delete the local license file, set bSessionClose and close
' the form. Option Compare Text makes the string comparisons here, including every Select Case on
' server replies, case-insensitive.
Option Compare Text

Imports DevExpress.XtraBars
Imports System.ServiceProcess
Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Commands
Imports DevExpress.XtraScheduler.UI
Imports DevExpress.XtraScheduler.Reporting
Imports DevExpress.XtraPivotGrid
Imports DevExpress.Dashboard

Namespace PELLANIA
Partial Public Class PELLANIAMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Parent node whose children are walked by BtnLoadAllTables when goParam.MultipleDatabase is
    ''' set; if it is Nothing at that point the loop throws and the outer Catch reports the error.
    ''' </summary>
    Private tnServerName As DevExpress.XtraTreeList.Nodes.TreeListNode

    Friend WithEvents ChkAutoRefreshVisualize As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents ChkEnableSlideShow As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents ChkRestoreBetweenSlides As DevExpress.XtraBars.BarCheckItem
    Friend WithEvents GridView1 As DevExpress.XtraGrid.Views.Grid.GridView

    ''' <summary>
    ''' Counts the days from startDate to endDate, both ends included, that are not Saturday or
    ''' Sunday. Example: Friday to Monday gives TotalDays 4 and WeekendDays 2, so it returns 2. If
    ''' endDate is earlier than startDate, TotalDays is zero or negative, the loop never runs and
    ''' that value is returned as is.
    ''' </summary>
    Public Shared Function Weekdays(ByRef startDate As Date, ByRef endDate As Date) As Integer
        Dim days, TotalDays, WeekendDays As Integer

        ' The +1 makes the range inclusive, so a single day (start = end) counts as 1.
        TotalDays = DateDiff(DateInterval.Day, startDate, endDate) + 1

        For days = 1 To TotalDays
            ' DatePart defaults to Sunday as the first day of the week, which is why comparing
            ' against vbSunday and vbSaturday picks out weekends.
            If DatePart(DateInterval.Weekday, startDate) = vbSunday Then
                WeekendDays = WeekendDays + 1
            End If
            If DatePart(DateInterval.Weekday, startDate) = vbSaturday Then
                WeekendDays = WeekendDays + 1
            End If
            ' startDate is ByRef, so this advances the caller's own variable; after the call it
            ' holds one day past the last counted day.
            startDate = DateAdd("d", 1, startDate)
        Next days

        Return TotalDays - WeekendDays

    End Function

#Region "Events"
    ''' <summary>
    ''' Loads table entries for every tree node that has no children yet. It starts from
    ''' tnServerName's children when several databases are in use, otherwise from tvFiles' root
    ''' nodes. With PrefixSchema the tree is read two levels deep, passing the parent's value as
    ''' prefix and the child's as name. Without PrefixSchema only one level is read and the prefix
    ''' is empty.
    ''' </summary>
    Private Sub BtnLoadAllTables_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnLoadAllTables.ItemClick
        Try
            Dim splashScreenManager As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
            Try
                splashScreenManager = ShowImageDialog()
                ' Uses the first selected node, so an empty selection throws here before any
                ' loading starts and ends up in the outer Catch.
                RefreshCustomData(tvFiles.Selection(0), 0)
                ' m_Loading stays True for the whole loop and is cleared on success here or on
                ' failure in the outer Catch.
                m_Loading = True
                If goParam.MultipleDatabase Then
                    For Each itm_tn As DevExpress.XtraTreeList.Nodes.TreeListNode In tnServerName.Nodes
                        If goRegistry.PrefixSchema Then
                            For Each itm_tfn As DevExpress.XtraTreeList.Nodes.TreeListNode In itm_tn.Nodes
                                ' Nodes that already have children are skipped, so only
                                ' unpopulated leaves trigger a load.
                                If itm_tfn.Nodes.Count = 0 Then
                                    LoadClassFilesJustTables(goRegistry.ReturnConnection(goRegistry.SelectedConnection), itm_tfn, itm_tn.GetValue(0), itm_tfn.GetValue(0))
                                End If
                            Next
                        Else

                            If itm_tn.Nodes.Count = 0 Then
                                LoadClassFilesJustTables(goRegistry.ReturnConnection(goRegistry.SelectedConnection), itm_tn, "", itm_tn.GetValue(0))
                            End If
                        End If
                    Next
                Else
                    For Each itm_tn As DevExpress.XtraTreeList.Nodes.TreeListNode In tvFiles.Nodes
                        If goRegistry.PrefixSchema Then
                            For Each itm_tfn As DevExpress.XtraTreeList.Nodes.TreeListNode In itm_tn.Nodes
                                If itm_tfn.Nodes.Count = 0 Then
                                    LoadClassFilesJustTables(goRegistry.ReturnConnection(goRegistry.SelectedConnection), itm_tfn, itm_tn.GetValue(0), itm_tfn.GetValue(0))
                                End If
                            Next
                        Else
                            If itm_tn.Nodes.Count = 0 Then
                                LoadClassFilesJustTables(goRegistry.ReturnConnection(goRegistry.SelectedConnection), itm_tn, "", itm_tn.GetValue(0))
                            End If
                        End If

                    Next
                End If

                m_Loading = False

            Finally
                ' The overlay is closed whether loading finished or failed; the exception then
                ' propagates to the outer Catch.
                CloseImageDialog(splashScreenManager)
            End Try
        Catch ex As Exception
            m_Loading = False
            DevExpress.XtraEditors.XtraMessageBox.Show("Error Occurred." & ex.Message, gsWord)
        End Try
    End Sub

    Private Sub ChkAutoRefreshVisualize_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkAutoRefreshVisualize.CheckedChanged
        ' Each checkbox handler copies its checked state straight onto the view returned by
        ' goView.ReturnView.
        Dim tView = goView.ReturnView
        tView.VisualizeAutoRefresh = ChkAutoRefreshVisualize.Checked
    End Sub

    Private Sub ChkEnableSlideShow_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkEnableSlideShow.CheckedChanged
        Dim tView = goView.ReturnView
        tView.VisualizeSlideShow = ChkEnableSlideShow.Checked
    End Sub

    Private Sub ChkRestoreBetweenSlides_CheckedChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkRestoreBetweenSlides.CheckedChanged
        Dim tView = goView.ReturnView
        tView.RestoreBetweenSlides = ChkRestoreBetweenSlides.Checked
    End Sub

    Private Sub TmrUsage_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrUsage.Tick
        ' Runs CheckDatabaseForInsert on every timer tick.
        CheckDatabaseForInsert()
    End Sub

#End Region

#Region "Deactivate Reactivate Modules"



    Private Sub BtnDeactivateLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDeactivateLicense.Click
        Dim bDelete As Boolean = True

        Try
            ' Counted before the prompt, so declined attempts are counted too.
            goUsage.DeactivateLicenses += 1

            Dim frmYesNo As New PELLANIAYesNoCancel
            frmYesNo.LabelControl1.Text = "Do you want to deactivate this module?"
            frmYesNo.YesNoType = "Deactivate"
            frmYesNo.btnYes.Text = "Yes"
            frmYesNo.btnNo.Text = "No"
            Dim rType = frmYesNo.ShowDialog()
            ' Only a "Yes" response proceeds; any other response leaves the license untouched.
            Select Case frmYesNo.Response
                Case "Yes"

                    Dim lDeactivate = goLicense.ReleaseLicense(goParam.CompanyID, _
System.Environment.MachineName, _
System.Environment.UserDomainName, _
System.Windows.Forms.Application.ProductVersion)

                    If Not lDeactivate Then
                        Dim rmsg = DevExpress.XtraEditors.XtraMessageBox.Show("Sorry but the license is no longer active in our system. Consider purchasing a new license through store.example", gsWord)
                    ElseIf lDeactivate = bDelete Then
                        Try
                            ' A failed delete, such as a missing file, is swallowed, and the
                            ' success message and shutdown still follow.
                            Microsoft.VisualBasic.FileSystem.Kill(goParam.AppData & "\license.lic")
                        Catch ex As Exception
                        End Try
                        Dim rmsg = DevExpress.XtraEditors.XtraMessageBox.Show("Your module has been successfully deactivated. Restart the application and reactivate with the module redemption code or Purchase a new license through store.example", "Licensing")
                        ' bSessionClose is set before Close so the closing logic sees this as an
                        ' intentional session end.
                        bSessionClose = True
                        Me.Close()
                    End If

            End Select
        Catch ex As Exception
            Dim rmsg = DevExpress.XtraEditors.XtraMessageBox.Show("Error Occurred." & ex.Message, gsWord)
        End Try


    End Sub

    ''' <summary>
    ''' Asks for a password and, if one was entered, sends it with the machine identity to
    ''' ReActivateLicense. An empty input skips the call entirely.
    ''' </summary>
    Private Sub BtnReactivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnReactivate.Click
        Try

            Dim frm As New PELLANIAInputBox

            frm.InputQuestion = "Password:"
            frm.InputType = "Password"
            frm.txtInput.Properties.PasswordChar = "*"c
            Dim rtype = frm.ShowDialog()
            If frm.InputValue <> "" Then
                Dim x = goLicense.ReActivateLicense(goParam.CompanyID, _
System.Environment.MachineName, _
System.Environment.UserDomainName, _
System.Windows.Forms.Application.ProductVersion, frm.InputValue)

                Select Case x
                    ' Both the success reply and the no-module reply end the session; every other
                    ' reply is shown as an error with any "Error: " prefix stripped.
                    Case "Success"
                        DevExpress.XtraEditors.XtraMessageBox.Show(x, "Licensing")
                        bSessionClose = True
                        Me.Close()
                    Case "No User License Module Available"
                        DevExpress.XtraEditors.XtraMessageBox.Show(x, "Licensing")
                        bSessionClose = True
                        Me.Close()
                    Case Else
                        Dim rmsg = DevExpress.XtraEditors.XtraMessageBox.Show("Error encountered when reactivating." & x.ToString.Replace("Error: ", ""), gsWord)

                End Select

            End If
        Catch ex As Exception
            Dim rmsg = DevExpress.XtraEditors.XtraMessageBox.Show("Error encountered when reactivating." & ex.Message, gsWord)
        End Try
    End Sub

#End Region

#Region "Convert License"
    Private Sub BtnConvertLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnConvertLicense.Click
        Try
            ' Incremented before the password prompt, so canceled conversions are counted as well.
            goUsage.ConvertLicenses += 1
            Dim frm As New PELLANIAInputBox

            frm.InputQuestion = "Password:"
            frm.InputType = "Password"
            frm.txtInput.Properties.PasswordChar = "*"c
            Dim rtype = frm.ShowDialog()
            If frm.InputValue <> "" Then
                Dim x = goLicense.ConvertLicense(goParam.CompanyID, _
System.Environment.MachineName, _
System.Environment.UserDomainName, _
System.Windows.Forms.Application.ProductVersion, frm.InputValue)


                Select Case x
                    ' Both recognized replies remove the local license file and close the session;
                    ' a failed delete is ignored.
                    Case "No User License Module Available"
                        Try
                            Microsoft.VisualBasic.FileSystem.Kill(goParam.AppData & "\license.lic")
                        Catch ex As Exception
                        End Try
                        DevExpress.XtraEditors.XtraMessageBox.Show(x, "Licensing")
                        bSessionClose = True
                        Me.Close()
                    Case "Ended License Usage for this module."
                        Try
                            Microsoft.VisualBasic.FileSystem.Kill(goParam.AppData & "\license.lic")
                        Catch ex As Exception
                        End Try
                        DevExpress.XtraEditors.XtraMessageBox.Show(x, "Licensing")
                        bSessionClose = True
                        Me.Close()
                    ' Any other reply, whatever its text, is treated as an error and the form
                    ' stays open.
                    Case Else
                        Dim rmsg = DevExpress.XtraEditors.XtraMessageBox.Show("Error encountered when reactivating." & x.ToString.Replace("Error: ", ""), gsWord)


                End Select
            End If

        Catch ex As Exception
            Dim rmsg = DevExpress.XtraEditors.XtraMessageBox.Show("Error encountered when reactivating." & ex.Message, gsWord)
        End Try

    End Sub
#End Region

#Region "View Licenses"
    Private Sub BtnViewLicenses_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnViewLicenses.Click
        Dim frm As PELLANIAInputBox
        Dim LicenseStatus As DataTable
        Try
            ' Counted whether or not the prompt is later canceled.
            goUsage.ViewLicenses += 1
            frm = New PELLANIAInputBox
            frm.InputQuestion = "Password:"
            frm.InputType = "Password"
            frm.txtInput.Properties.PasswordChar = "*"c

            Dim rtype = _
                frm.ShowDialog()

            ' Unlike the other license handlers this checks Canceled rather than an empty value,
            ' so an empty password is still sent to GetLicenseCount.
            If Not frm.Canceled Then
                LicenseStatus = goLicense.GetLicenseCount(goParam.CompanyID, frm.InputValue)

                ' A Nothing result shows a message and stops; a non-empty table is bound to a new
                ' Licenses window shown modelessly.
                If LicenseStatus Is Nothing Then
                    DevExpress.XtraEditors.XtraMessageBox.Show("No Result Found", gsWord)
                    Exit Sub
                End If

                Dim frm1 As New Licenses
                frm1.dvgLicenseResults.DataSource = LicenseStatus
                frm1.GridView1.BestFitColumns()
                frm1.Show()
            End If

        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show("ERROR ENCOUNTERED: " & ex.Message, gsWord)
        End Try

    End Sub
#End Region

#Region "Slide Show"
    ''' <summary>
    ''' Keeps the view's refresh interval at 1 or more. An empty entry sets the interval to 1 but
    ''' leaves the editor empty. A 0 sets both the interval and the editor value to 1, so typing 0
    ''' displays 1. Any other value is passed through unchanged.
    ''' </summary>
    Private Sub RefreshIntervalText_EditValueChanging(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ChangingEventArgs) Handles TxtRefreshInterval.EditValueChanging
        Dim tView = goView.ReturnView
        Try
            If e.NewValue = "" Then
                tView.VisualizeInterval = 1
            ElseIf e.NewValue = 0 Then
                tView.VisualizeInterval = 1
                e.NewValue = 1
            Else
                tView.VisualizeInterval = e.NewValue
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Same rules as the refresh interval, applied to the slide-show interval: empty gives 1
    ''' without changing the editor, 0 becomes 1 in both places, and anything else is copied
    ''' through.
    ''' </summary>
    Private Sub SlideShowInterval_EditValueChanging(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ChangingEventArgs) Handles TxtSlideShowInterval.EditValueChanging
        Dim tView = goView.ReturnView
        Try
            If e.NewValue = "" Then
                tView.VisualizeSlideShowInterval = 1
            ElseIf e.NewValue = 0 Then
                tView.VisualizeSlideShowInterval = 1
                e.NewValue = 1
            Else
                tView.VisualizeSlideShowInterval = e.NewValue
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region


End Class
End Namespace
