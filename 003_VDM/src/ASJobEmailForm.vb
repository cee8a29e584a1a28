' Edits the email settings of the shared scheduler job in SchedulerVariables.ASJob by binding the
' form's controls straight to that object, so edits reach the job while the user types. Load saves
' six email fields into a restore action, and each control's change handler marks the form dirty.
' When a dirty form closes, the user is asked to keep the changes, restore the saved values or
' stay open. To and CC tokens pass an address check that parses the address and tests each host
' label.
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit

Public Class ASJobEmailForm

    Private Function ShowDevExpressYesNoCancelPrompt(message As String, caption As String) As DialogResult
        Return XtraMessageBox.Show(
        Me,
        message,
        caption,
        MessageBoxButtons.YesNoCancel,
        MessageBoxIcon.Warning)
    End Function

    ''' <summary>
    ''' Any control handler sets this flag. Load resets it at its end, so values the new bindings
    ''' push into the controls don't count as edits.
    ''' </summary>
    Private ChangesMade As Boolean = False
    ''' <summary>
    ''' The caller reads this after closing. It is true when the form closes with no pending changes
    ''' or when the user answers Yes.
    ''' </summary>
    Public Saved As Boolean = False
    Dim ASTempJob As SchedulerJob
    Private RestoreJobEmail As Action
    Private Sub TokenEditTo_ValidateToken(sender As Object, e As TokenEditValidateTokenEventArgs) Handles TokenEditCC.ValidateToken, TokenEditTo.ValidateToken
        Dim email As String = e.Description.Trim()
        If IsLikelyEmail(email) Then
            e.IsValid = True

            Dim idx As Integer = email.LastIndexOf("@"c)
            If idx > 0 Then
                e.Description = email.Substring(0, idx) & "@" & email.Substring(idx + 1).ToLowerInvariant()
            End If
        Else
            e.IsValid = False
        End If
    End Sub

    Private Sub ASJobEmailForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ASTempJob = SchedulerVariables.ASJob
        ' These locals are read before any binding exists, and the restore closure below captures
        ' them, so it restores the values as they were at load.
        Dim origSendMasterEmail = ASTempJob.SendMasterEmail
        Dim origEmailCC = ASTempJob.EmailCC
        Dim origEmail = ASTempJob.Email
        Dim origEmailTo = ASTempJob.EmailTo
        Dim origMailBody = ASTempJob.MailBody
        Dim origMailSubject = ASTempJob.MailSubject
        RestoreJobEmail = Sub()
                              SchedulerVariables.ASJob.SendMasterEmail = origSendMasterEmail
                              SchedulerVariables.ASJob.EmailCC = origEmailCC
                              SchedulerVariables.ASJob.Email = origEmail
                              SchedulerVariables.ASJob.EmailTo = origEmailTo
                              SchedulerVariables.ASJob.MailBody = origMailBody
                              SchedulerVariables.ASJob.MailSubject = origMailSubject
                          End Sub
        Dim EmailProfiles As GlobalVars.EmailProfiles = New GlobalVars.EmailProfiles()
        ToggleEnableEmail.DataBindings.Add("IsOn", SchedulerVariables.ASJob, "SendMasterEmail")
        ToggleEnableAnalysis.DataBindings.Add("IsOn", SchedulerVariables.ASJob, "AIAnalysis")
        CmbEmailDeliveryProfile.DataBindings.Add("Text", SchedulerVariables.ASJob, "Email")
        CmbEmailDeliveryProfile.Properties.Items.AddRange(EmailProfiles.GetStandardValues())
        TxtSubject.DataBindings.Add("Text", SchedulerVariables.ASJob, "MailSubject")
        TxtBody.DataBindings.Add("HtmlText", SchedulerVariables.ASJob, "MailBody")

        Dim emailToBinding As New Binding("EditValue", SchedulerVariables.ASJob, "EmailTo", True, DataSourceUpdateMode.OnPropertyChanged)
        AddHandler emailToBinding.Parse, Sub(s, c)
                                             If c.Value IsNot Nothing Then
                                                 c.Value = c.Value.ToString().Replace(",", ";")
                                             End If
                                         End Sub
        TokenEditTo.DataBindings.Add(emailToBinding)

        Dim ccBinding As New Binding("EditValue", SchedulerVariables.ASJob, "EmailCC", True, DataSourceUpdateMode.OnPropertyChanged)
        AddHandler ccBinding.Parse, Sub(s, c)
                                        If c.Value IsNot Nothing Then
                                            c.Value = c.Value.ToString().Replace(",", ";")
                                        End If
                                    End Sub
        TokenEditCC.DataBindings.Add(ccBinding)
        ChangesMade = False
    End Sub
    Private Sub ASJobEmailForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If ChangesMade = True Then
            Dim result As DialogResult =
            ShowDevExpressYesNoCancelPrompt("Want to save your changes to the email?", "Save Changes")
            Select Case result
                Case DialogResult.Yes
                    Saved = True
                    ' Validate commits the focused control's pending edit to its binding before
                    ' the form goes away.
                    Me.Validate()
                    Exit Sub
                Case DialogResult.No
                    ' This restores the listed fields to the values they held when the form loaded.
                    RestoreJobEmail()
                Case DialogResult.Cancel
                    ' Cancelling the close keeps the form open with the job still holding the
                    ' edited values.
                    e.Cancel = True
                    Exit Sub
            End Select
        Else
            Saved = True
            Me.Validate()
        End If

    End Sub

    Private Function IsLikelyEmail(input As String) As Boolean
        If String.IsNullOrWhiteSpace(input) Then Return False

        Dim candidate As String = input.Trim().Trim(","c, ";"c)

        Try
            Dim ma = New MailAddress(candidate)

            ' The host is converted to its ASCII form so that the letter, digit and hyphen test
            ' below also accepts internationalised domains.
            Dim idn = New Globalization.IdnMapping()
            Dim asciiHost As String = idn.GetAscii(ma.Host)

            Dim labels = asciiHost.Split("."c)
            ' Requires at least one dot, so "user@localhost" fails.
            If labels.Length < 2 Then Return False

            For Each lbl In labels
                ' Each label must be 1 to 63 characters long. An empty label, as in "a@x..com",
                ' fails here.
                If lbl.Length = 0 OrElse lbl.Length > 63 Then Return False
                If lbl.StartsWith("-"c) OrElse lbl.EndsWith("-"c) Then Return False
                If Not Regex.IsMatch(lbl, "^[A-Za-z0-9-]+$") Then Return False
            Next

            Dim tld As String = labels(labels.Length - 1)
            If tld.Length < 2 OrElse tld.Length > 63 Then Return False

            If ma.Address.Length > 254 Then Return False

            Return True
        Catch
            Return False
        End Try
    End Function
    Private Sub BtnSave_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnSave.ItemClick
        ' Clearing the flag first makes FormClosing skip the prompt and take the branch that sets
        ' Saved.
        ChangesMade = False
        Me.Close()
    End Sub

    Private Sub TxtBody_TextChanged(sender As Object, e As EventArgs) Handles TxtBody.TextChanged
        ChangesMade = True
    End Sub

    Private Sub TokenEditTo_TextChanged(sender As Object, e As EventArgs) Handles TokenEditTo.TextChanged
        ChangesMade = True
    End Sub

    Private Sub TokenEditCC_TextChanged(sender As Object, e As EventArgs) Handles TokenEditCC.TextChanged
        ChangesMade = True
    End Sub

    Private Sub TxtSubject_TextChanged(sender As Object, e As EventArgs) Handles TxtSubject.TextChanged
        ChangesMade = True
    End Sub

    Private Sub ToggleEnableEmail_Toggled(sender As Object, e As EventArgs) Handles ToggleEnableEmail.Toggled
        ChangesMade = True
    End Sub

    Private Sub CmbEmailDeliveryProfile_SelectedValueChanged(sender As Object, e As EventArgs) Handles CmbEmailDeliveryProfile.SelectedValueChanged
        ChangesMade = True
    End Sub
End Class
