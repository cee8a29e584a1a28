' Edits the e-mail settings of the current job in My.vars.CurJob by binding the form's controls
' straight to that object, so edits reach the job while the form is open. OnLoad first copies the
' e-mail fields into a separate SchedulerJob, and every control change sets a dirty flag. On
' closing, that flag decides whether to prompt: No writes the copy back, Yes or an unchanged form
' sets Saved, and Cancel keeps the form open. Option Compare Text makes the Select Case response
' checks case-insensitive.
Option Compare Text
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports System.Net.Mail
Namespace PELLANIA
Public Class ASJobEmailForm
    ''' <summary>
    ''' Reset at the end of OnLoad, so change events raised while the new bindings fill the controls
    ''' are not counted as edits.
    ''' </summary>
    Dim IsRecordChanged As Boolean = False
    ''' <summary>
    ''' Read by the caller after the form closes. It is True when the user answered Yes, or when the
    ''' form closed with no recorded changes.
    ''' </summary>
    Public Saved As Boolean = False
    ''' <summary>
    ''' Holds SendMasterEmail, EmailCC, Email, EmailTo, MailBody and MailSubject only. EmailProfile
    ''' is not captured, so the No branch does not restore it.
    ''' </summary>
    Private _SchedulerJob As SchedulerJob
    Private Function Validation_EmailCC(ByVal AddressString As String) As Boolean
        If String.IsNullOrWhiteSpace(AddressString) Then
            Return False  ' Change to True if you allow empty but valid e-mail fields
        End If
        Dim trimmedEmail As String = AddressString.Trim.Trim(New Char() {","c, ";"c}) 'Trim Comma and Semicolon
        Try
            Dim addr As New MailAddress(trimmedEmail)

            'Validate Host for Punicode Character Ascii Set
            Dim idn As New System.Globalization.IdnMapping()
            ' Converts a Unicode host to its ASCII (punycode) form so the label rules below apply
            ' to it. An invalid host throws here and returns False.
            Dim asciiHost As String = idn.GetAscii(addr.Host)

            ' Split the hostname into labels (parts)
            Dim labels As String() = asciiHost.Split("."c)

            ' Rule 1: Must have at least two labels (e.g., "example.com")
            If labels.Length < 2 Then Return False

            ' Rule 2: Validate each label
            For Each label As String In labels
                ' Rule 2a: Label cannot be empty and no more than 63 characters.
                If label.Length = 0 OrElse label.Length > 63 Then Return False

                ' Rule 2b: Label cannot begin or end with a hyphen
                If label.StartsWith("-") OrElse label.EndsWith("-") Then Return False

                'Rule 2C: Regex, each Hostname must contain only alphabetical letters, number, or hyphens, and must not start or end with a hyphen.
                If Not System.Text.RegularExpressions.Regex.IsMatch(label, "^[a-zA-Z0-9]([a-zA-Z0-9-]{0,61}[a-zA-Z0-9])?$") Then Return False

            Next

            ' Rule 3: Domain (TLD) validation
            Dim domain As String = labels(labels.Length - 1)
            If domain.Length < 2 OrElse domain.Length > 63 Then Return False

            ' Rule 4: Check for address length. RFC 5321 total string limit is 254 octets.
            If addr.Address.Length > 254 Then Return False

            Return True
        Catch
            Return False
        End Try
    End Function

    Private Sub TokenEditTo_ValidateToken(sender As Object, e As TokenEditValidateTokenEventArgs) Handles TokenEditCC.ValidateToken, TokenEditTo.ValidateToken
        Dim EmailAddress As String = e.Description.Trim
        Dim IsValid As Boolean = Validation_EmailCC(EmailAddress)

        If IsValid Then
            e.IsValid = True

            'Lowercase the domain name
            Dim Separateindex As Integer = EmailAddress.LastIndexOf("@"c)
            If Separateindex > 0 Then
                e.Description = EmailAddress.Substring(0, Separateindex) & "@" & EmailAddress.Substring(Separateindex + 1).ToLowerInvariant
            End If

        Else
            e.IsValid = False
        End If
    End Sub
    ''' <summary>
    ''' The copy must be taken before the bindings are added, because the To and CC bindings write
    ''' back on every property change.
    ''' </summary>
    Private Sub OnLoad(sender As Object, e As EventArgs) Handles Me.Load

        ' A copy of the e-mail fields, so No on closing can put them back.
        _SchedulerJob = New SchedulerJob With {.SendMasterEmail = PELLANIA.My.vars.CurJob.SendMasterEmail, .EmailCC = PELLANIA.My.vars.CurJob.EmailCC, .Email = PELLANIA.My.vars.CurJob.Email,
            .EmailTo = PELLANIA.My.vars.CurJob.EmailTo, .MailBody = PELLANIA.My.vars.CurJob.MailBody, .MailSubject = PELLANIA.My.vars.CurJob.MailSubject}
        Dim EmailProfile As New CLS.EmailProfiles
        ToggleEnableEmail.DataBindings.Add("IsOn", PELLANIA.My.vars.CurJob, "SendMasterEmail")
        CmbEmailDeliveryProfile.DataBindings.Add("Text", PELLANIA.My.vars.CurJob, "EmailProfile")
        CmbEmailDeliveryProfile.Properties.Items.AddRange(EmailProfile.GetStandardValues)
        Me.TxtSubject.DataBindings.Add("Text", PELLANIA.My.vars.CurJob, "MailSubject")
        Me.TxtBody.DataBindings.Add("Text", PELLANIA.My.vars.CurJob, "MailBody")

        'EmailTo
        Dim EmailBinding As New Binding("EditValue", PELLANIA.My.vars.CurJob, "EmailTo", True, DataSourceUpdateMode.OnPropertyChanged)
        AddHandler EmailBinding.Parse, Sub(obj As Object, args As ConvertEventArgs)
                                           If args.Value IsNot Nothing Then args.Value = args.Value.ToString.Replace(",", ";")
                                       End Sub
        Me.TokenEditTo.DataBindings.Add(EmailBinding)

        'EmailCC
        Dim CCBinding As New Binding("EditValue", PELLANIA.My.vars.CurJob, "EmailCC", True, DataSourceUpdateMode.OnPropertyChanged)
        AddHandler CCBinding.Parse, Sub(obj As Object, args As ConvertEventArgs)
                                        If args.Value IsNot Nothing Then args.Value = args.Value.ToString.Replace(",", ";")
                                    End Sub
        Me.TokenEditCC.DataBindings.Add(CCBinding)

        IsRecordChanged = False
    End Sub

    Private Sub OnFormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If IsRecordChanged Then
            Dim YesNoDialog As New PELLANIAYesNoCancel
            With YesNoDialog
                .LabelControl1.Text = "There are unsaved changes, would you like to save before closing?"
                .YesNoType = "Save/Revert/Cancel"
            End With
            YesNoDialog.ShowDialog()
            Select Case YesNoDialog.Response
                Case "Yes"
                    Saved = True
                    ' Validate commits the focused control. The subject, body and profile bindings
                    ' use the default update mode, so their values reach CurJob only on
                    ' validation.
                    Me.Validate()
                ' The bound edits are already in CurJob, so each field is overwritten from the
                ' copy taken in OnLoad.
                Case "No"
                    PELLANIA.My.vars.CurJob.SendMasterEmail = _SchedulerJob.SendMasterEmail
                    PELLANIA.My.vars.CurJob.EmailCC = _SchedulerJob.EmailCC
                    PELLANIA.My.vars.CurJob.Email = _SchedulerJob.Email
                    PELLANIA.My.vars.CurJob.EmailTo = _SchedulerJob.EmailTo
                    PELLANIA.My.vars.CurJob.MailBody = _SchedulerJob.MailBody
                    PELLANIA.My.vars.CurJob.MailSubject = _SchedulerJob.MailSubject

                Case "Cancel"
                    ' Leaves Saved untouched and keeps the form open.
                    e.Cancel = True
            End Select
        Else
            Saved = True 'Flag is false if no changes were made. Reset the save flag
            Me.Validate()
        End If

    End Sub

    ''' <summary>
    ''' Clearing the flag sends OnFormClosing down the no-prompt branch, which sets Saved and
    ''' commits the focused control.
    ''' </summary>
    Private Sub Btn_Save_Clicked(sender As Object, e As ItemClickEventArgs) Handles BtnSave.ItemClick
        IsRecordChanged = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' This handler and the five below it each mark the record dirty when their control changes.
    ''' </summary>
    Private Sub RecordHasChanged_OnBodyChanged(sender As Object, e As EventArgs) Handles TxtBody.TextChanged
        IsRecordChanged = True
    End Sub

    Private Sub RecordHasChanged_OnToChanged(sender As Object, e As EventArgs) Handles TokenEditTo.TextChanged
        IsRecordChanged = True
    End Sub

    Private Sub RecordHasChanged_OnCCChanged(sender As Object, e As EventArgs) Handles TokenEditCC.TextChanged
        IsRecordChanged = True
    End Sub

    Private Sub RecordHasChanged_OnSubjectChanged(sender As Object, e As EventArgs) Handles TxtSubject.TextChanged
        IsRecordChanged = True
    End Sub

    Private Sub RecordHasChanged_OnToggleEnableChanged(sender As Object, e As EventArgs) Handles ToggleEnableEmail.Toggled
        IsRecordChanged = True
    End Sub

    Private Sub RecordHasChanged_OnComboboxChanged(sender As Object, e As EventArgs) Handles CmbEmailDeliveryProfile.SelectedValueChanged
        IsRecordChanged = True
    End Sub

End Class
End Namespace
