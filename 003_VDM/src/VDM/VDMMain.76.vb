Option Compare Text

Imports System.IO
Imports System.Runtime.CompilerServices
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraCharts
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTabbedMdi
Imports DevExpress.XtraVerticalGrid.Rows
Imports System.Data.OleDb
Imports DevExpress.XtraPrintingLinks
Imports DevExpress.XtraReports.UI

Imports DevExpress.XtraReports.Controls
Imports System.Data.SqlClient
Imports DevExpress.XtraReports
Imports DevExpress.XtraTreeList.Columns
Imports VDM.PD2200
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports VDM.PD2000
Imports VDM.VDMViews
Imports System.Text
Imports DevExpress.Spreadsheet

Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.XtraTreeList
Imports System.Web
Imports Newtonsoft.Json
Imports System.Net
Imports DevExpress.Dashboard
Imports DevExpress.Dashboard.Printing
Imports DevExpress.DataAccess.Excel
Imports DevExpress.XtraRichEdit.Mouse
Imports System.Net.Mail
Imports DevExpress.Office.Constants

Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.iCalendar.ExportTasks
Imports DevExpress.XtraScheduler.iCalendar.Components
Imports DevExpress.XtraScheduler.iCalendar
Imports DevExpress.XtraScheduler.Reporting

Namespace VDM
Partial Public Class VDMMain

	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

	Private strODBCPassword As String
	Private strDSNName As String
	Private strODBCUserName As String
	Private strUseDSN As String
	Private strUseTrusted As String
	Private strODBCSrvr As String
	Private strODBCDatabase As String


	''' <summary>
	''' sender is a profile kind rather than the event source. Option Compare Text makes "ODBC" and
	''' "Postgres" match in any case, and any other value saves nothing.
	''' </summary>
	Private Sub SaveProfile(ByVal sender As String)
		Select Case sender
			Case "ODBC"
				Try
					' The subfolder name is appended directly, so ProfilesDirectory has to end
					' with a path separator.
					sfdProfile.InitialDirectory = Globals.ProfilesDirectory & "ODBC"
					sfdProfile.Filter = "VDM ODBC Profile (*.imp)|*.imp"
					Dim SaveFDResult As DialogResult = sfdProfile.ShowDialog
					' Only OK or Cancel come back from this dialog. The empty-name check guards
					' against an OK with no file chosen.
					If SaveFDResult <> DialogResult.Cancel Then
						If sfdProfile.FileName <> "" Then
							' StreamWriter overwrites an existing profile of the same name rather
							' than appending to it.
							Dim writ As New StreamWriter(sfdProfile.FileName)  ' open the file to write to

							' Values are written unescaped, so a value holding a line break would
							' split its entry across two lines.
							writ.Write("Use DSN           = " & strUseDSN & vbCrLf)       ' write a line in the file
							writ.Write("DSN Name         = " & strDSNName & vbCrLf)
							writ.Write("User Name        = " & strODBCUserName & vbCrLf)
							writ.Write("Password         = " & strODBCPassword & vbCrLf)
							writ.Write("Use Trusted      = " & strUseTrusted & vbCrLf)
							writ.Write("Server           = " & strODBCSrvr & vbCrLf)
							writ.Write("Database         = " & strODBCDatabase & vbCrLf)

							writ.Close()
						End If
					End If
				Catch ex As Exception
					SendAuditMessage(modAuditAlert, utils.View.ViewName, "Generic Error:" & ex.Message, False, "", "VDMMain", 3146, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
				End Try
			Case "Postgres"
				Try
					sfdProfile.InitialDirectory = Globals.ProfilesDirectory & "Postgres"
					sfdProfile.Filter = "VDM Postgres Profile (*.imp)|*.imp"
					Dim SaveFDResult As DialogResult = sfdProfile.ShowDialog
					If SaveFDResult <> DialogResult.Cancel Then
						If sfdProfile.FileName <> "" Then
							Dim writ As New StreamWriter(sfdProfile.FileName)  ' open the file to write to
							' When the ODBC driver is not in use this line is left out entirely
							' rather than written as False.
							If UseODBCDriver Then
								writ.Write("Use ODBCDriver    = True" & vbCrLf)
							End If

							writ.Write("PG Server        = " & LoginInfo.LoginServer & vbCrLf)
							writ.Write("Database         = " & LoginInfo.LoginDatabase & vbCrLf)
							writ.Write("User Name        = " & LoginInfo.LoginUserName & vbCrLf)
							writ.Write("Password         = " & LoginInfo.LoginPassword & vbCrLf)
							writ.Write("Use Trusted      = " & LoginInfo.LoginTrustedConnection & vbCrLf)
							writ.Write("Connection Type  = " & LoginInfo.LoginConnectionType & vbCrLf)
							writ.Write("DSN Name         = " & LoginInfo.LoginDSN & vbCrLf)
							writ.Write("SelectedDB       = " & LoginInfo.LoginSelectProduct & vbCrLf)
							writ.Write("Prefix Schema    = " & LoginInfo.LoginPrefixSchema & vbCrLf)
							writ.Write("Quick Logon      = " & LoginInfo.LoginQuickLogon & vbCrLf)

							writ.Close()
						End If
					End If
				Catch ex As Exception
					SendAuditMessage(modAuditAlert, utils.View.ViewName, "Generic Error:" & ex.Message, False, "", "VDMMain", 3147, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
				End Try
		End Select


	End Sub

	''' <summary>
	''' Focus goes back to the server field so the profile can be typed in again from the top.
	''' </summary>
	Private Sub ClearEmailProfile()
		txtProfileMailServerPassword.Text = ""
		txtProfileMailServerPort.Text = ""
		txtProfileMailServerUserName.Text = ""
		txtProfileMailServer.Text = ""
		txtProfileRecipient.Text = ""
		txtProfileFrom.Text = ""
		chkEmailProfileSSL.Checked = False
		txtProfileMailServer.Focus()
	End Sub

	Private Sub txtProfileRecipient_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtProfileRecipient.KeyPress
		' Swallowing Enter keeps the recipient memo on one line, so addresses stay separated only
		' by semicolons and no line break ends up inside an address given to To.Add below.
		If e.KeyChar = Convert.ToChar(13) Then e.Handled = True
	End Sub


	Private Sub NavPageFSGS_CustomButtonChecked(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs) Handles NavPageFSGS.CustomButtonChecked
		' Switching advanced filtering on starts from an empty criteria list, an empty statement
		' and no view parameters.
		FilterCriteria.Clear()
		ClearFilterStatement()
		Globals.ImpliedandOption = False
		ImpliedANDToolStripMenuItem.Checked = False
		' Counts each time advanced filtering is switched on. The Unchecked handler does not
		' count.
		Usage.AdvFiltering += 1
		Dim thisview As ViewInfo = utils.ReturnView
		thisview.Parameters.Clear()
	End Sub

	Private Sub NavPageFSGS_CustomButtonUnchecked(sender As Object, e As DevExpress.XtraBars.Docking2010.ButtonEventArgs) Handles NavPageFSGS.CustomButtonUnchecked
		Dim thisview As ViewInfo = utils.ReturnView
		' This gets the view while its Parameters are still filled. They are only cleared at the
		' end of this handler.
		PopulateExpressionAndFormulaParameters(thisview)
		FilterCriteria.Clear()
		utils.View.AdvancedFilteringOption = False
		' Unchecking turns implied AND back on and the Checked handler turns it off, so the global
		' option and the menu check always move together.
		Globals.ImpliedandOption = True
		ImpliedANDToolStripMenuItem.Checked = True
		' Puts the statement editor behind the other controls now that advanced filtering is off.
		txtFilterStatement.SendToBack()

		thisview.Parameters.Clear()
	End Sub

	Private Sub btnSendTestEmail_Click(sender As Object, e As EventArgs) Handles btnSendTestEmail.Click
		Try
			Dim message As MailMessage = New MailMessage()
			Dim smtpClient As SmtpClient = New SmtpClient()
			' MailAddress throws here on an empty or malformed sender, so a bad From field fails
			' before any SMTP setting is applied.
			Dim fromMailAddress As MailAddress = New MailAddress(txtProfileFrom.Text)
			Dim htmlBody As AlternateView = AlternateView.CreateAlternateViewFromString(txtProfileRecipient.Text, Nothing, "text/html")

			Dim ProductName = ""

			' Option Compare Text makes these product-name matches ignore case.
			Select Case Application.ProductName
				Case "VDM"
					ProductName = "SELSARIA"
				Case "ECS"
					ProductName = "ECS"
				Case Else
					ProductName = "ViDaMan"
			End Select

			Dim plainBody As AlternateView = AlternateView.CreateAlternateViewFromString("Please visit the www." & ProductName & ".example to see the Test Email.", Nothing, "text/plain")
			message.AlternateViews.Add(htmlBody)
			message.AlternateViews.Add(plainBody)
			message.From = fromMailAddress
			' InStr gives the 1-based position of the first semicolon, or 0 if there is none, and
			' a nonzero position counts as True. Every piece of the split goes to To.Add,
			' including an empty piece after a trailing semicolon. An address that To.Add rejects
			' throws into the catch below, and then nothing is sent.
			If InStr(txtProfileRecipient.Text, ";", CompareMethod.Text) Then
				Dim TosArray As String() = txtProfileRecipient.Text.Split(";"c)
				For Each recipient As String In TosArray
					message.To.Add(recipient)
				Next
			Else
				message.To.Add(txtProfileRecipient.Text)
			End If

			message.Subject = EmailSubject & " Test Email"
			message.IsBodyHtml = True
			message.BodyEncoding = System.Text.Encoding.UTF8
			smtpClient.Host = txtProfileMailServer.Text
			' CInt throws on an empty or non-numeric port. That error lands in the catch below and
			' is shown as "Email Failed" before any connection is tried.
			smtpClient.Port = CInt(txtProfileMailServerPort.Text)
			smtpClient.DeliveryMethod = SmtpDeliveryMethod.Network

			smtpClient.Credentials = New System.Net.NetworkCredential(txtProfileMailServerUserName.Text, txtProfileMailServerPassword.Text)
			' System.Net.Mail only does explicit TLS upgrade on the given port, so this box only
			' works with servers that offer that.
			smtpClient.EnableSsl = chkEmailProfileSSL.Checked
			' Send is synchronous, so the window stays blocked until the server answers or
			' SmtpClient's timeout runs out.
			smtpClient.Send(message)
			Dim SendResults = XtraMessageBox.Show("Test Email sent. ", "VDM Support")
		Catch ex As Exception
			' The codes 3146, 3147 and 3148 tell apart the ODBC save, the Postgres save and the
			' test e-mail in the audit log.
			SendAuditMessage(modAuditAlert, utils.View.ViewName, "Generic Error:" & ex.Message, False, "", "VDMMain", 3148, DBConnections.ReturnConnection(DBConnections.SelectedConnection))
			Dim SendResults = XtraMessageBox.Show(ex.Message, "Email Failed")
		End Try


	End Sub

	'08/13/12  Changed to a filter 1 - 31
	Private Sub btnAtDate_Click(sender As Object, e As ItemClickEventArgs) Handles btnAtDate.ItemClick
		Try
			' The expression goes into column index 2 of the focused node. With no focused node
			' this throws, the empty catch swallows it, and the click does nothing.
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "DAY(%ColName%) = %DayofMonth%")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub

	Private Sub btnAtLastDayofLastMonth_Click(sender As Object, e As ItemClickEventArgs) Handles btnAtLastDayofLastMonth.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "MONTH(%ColName%) =	MONTH(NOW() - INTERVAL 1 MONTH) and year(%ColName%)=YEAR(NOW() - INTERVAL 1 MONTH) and DATE(%ColName%) =Date_add(CURDATE(),interval -day(CURDATE())day)")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub


	Private Sub btnAtLastMonth_Click(sender As Object, e As ItemClickEventArgs) Handles btnAtLastMonth.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "MONTH(%ColName%) = MONTH(NOW() - INTERVAL 1 MONTH) and year(%ColName%)=YEAR(NOW() - INTERVAL 1 MONTH)")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub

	Private Sub btnAtThisMonth_Click(sender As Object, e As ItemClickEventArgs) Handles btnAtThisMonth.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "MONTH(%ColName%) = MONTH(NOW()) and year(%ColName%)=YEAR(now())")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub

	Private Sub btnAtWeeksAgo_Click(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtWeeksAgo.ItemClick
		Try
			' The "Ago" buttons negate their count and the "Out" buttons do not. With %Weeks% at 2
			' the right side is -2 * 7 = -14. The %...% tokens are stored as typed here.
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "DATEDIFF(%ColName%, NOW()) = -%Weeks% * 7")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub

	Private Sub btnAtWeeksOut_Click(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtWeeksOut.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "DATEDIFF(%ColName%, NOW()) = %Weeks% * 7")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub

	Private Sub btnAtXDaysAgo_Click(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXDaysAgo.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "DATEDIFF(%ColName%, NOW()) = -%Days%")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub

	Private Sub btnAtXDaysOut_Click(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXDaysOut.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "DATEDIFF(%ColName%, NOW()) = %Days%")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub


	Private Sub btnAtXDayYMonthsAgo_Click(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXDayYMonthsAgo.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "Day(%ColName%)=%Days% and MONTH(%ColName%) = MONTH(NOW()) - %Months%")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub

	Private Sub btnAtXDayYMonthsOut_Click(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXDayYMonthsOut.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "(Day(%ColName%) = %Days% and MONTH(%ColName%) = MONTH(NOW()) + %Months%)")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub


	Private Sub btnAtXMonthsAgo_Click(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXMonthsAgo.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "MONTH(%ColName%) = MONTH(NOW()) - %Months%")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub

	Private Sub btnAtXMonthsOut_Click(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXMonthsOut.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "MONTH(%ColName%) = MONTH(NOW()) +   %Months% and year(%ColName%)=YEAR(now()) ")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub

	Private Sub btnAtXYearsAgo_Click(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXYearsAgo.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "YEAR(%ColName%) = YEAR(Now()) - %Years%")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub

	Private Sub btnAtXYearsOut_Click(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnAtXYearsOut.ItemClick
		Try
			TLFilter.FocusedNode.SetValue(TLFilter.Columns(2), "YEAR(%ColName%) = YEAR(NOW()) + %Years%")
			TLFilter.Focus()
		Catch ex As Exception
			'20200624 - give users a chance to get back to the form if they get off in a no mans land.
		End Try
	End Sub


#Region "Mail Server"


#End Region

End Class
End Namespace
