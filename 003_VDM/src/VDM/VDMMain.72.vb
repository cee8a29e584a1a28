' Part of the VDM ribbon form. It prepares view-of-views jobs by filling in each job's view path
' and connection before creating it, and it drives the formula editor controls and the undo/redo
' of the advanced SQL editor. It also encrypts credentials into form fields, loads job names from
' a master report file and runs the search start-up calls in a fixed order. Option Compare Text
' makes the = and Select Case string matches below case-insensitive, including connection-name
' lookups, formula function names, credential variable names and master report node types.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraEditors
Imports VDM.Classes

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Variables"

    ''' <summary>
    ''' Filled by PopulateArrayTransformationFields. Undo rebuilds the SQL editor from it when it
    ''' holds any entries.
    ''' </summary>
    Dim arrTransformationFields As ArrayList
    Dim blnExecuteAdvancedSQLChange As Boolean
    ''' <summary>
    ''' Receives one view name per job in ProcessVoVJobs, so it must already be created before that
    ''' method runs.
    ''' </summary>
    Dim VDMNames As ArrayList
    ''' <summary>
    ''' This field and the five below hold only Simple3Des output written by PasswordEncoding, never
    ''' the plain text.
    ''' </summary>
    Dim MasterJobUserID As String
    Dim MasterJobExportUserID As String
    Dim MasterJobPassword As String
    Dim connectionUserID As String
    Dim MasterJobEmail As String
    Dim connectionPassword As String
#End Region

#Region "VDM FILTERS/FORMS FUNCTIONALITY"


    Private Sub ProcessVoVJobs()
        Try

            ' The start value is derived from the current data row, so an iDataRow of 2 gives 50.
            ' The running counter is reset for this pass.
            gintVoVStart = 25 * iDataRow
            gintVoVCurrent = 0


            For x As Integer = 0 To gVDMOutput.VoVJobs.Count - 1


                VDMNames.Add(gVDMOutput.VoVJobs(x).ViewName)
                gVDMOutput.VoVJobs(x).VoVViewSettings.Type = gVDMOutput.VoVJobs(x).VoVSummaryType
                ' Path and view name are filled in only when no path was set, so settings a job
                ' already carries are kept. A name ending in .JRV is used whole as the path.
                If gVDMOutput.VoVJobs(x).VoVViewSettings.ViewPath = "" Then
                    If gVDMOutput.VoVJobs(x).ViewName.ToUpper.EndsWith(".JRV") Then
                        gVDMOutput.VoVJobs(x).VoVViewSettings.ViewPath = gVDMOutput.VoVJobs(x).ViewName
                    Else
                        ' This keeps the folder without its trailing backslash, so
                        ' "C:\Views\Sales.vw" gives "C:\Views". A name with no backslash gives
                        ' an empty path.
                        Dim len As Int32 = Math.Max(gVDMOutput.VoVJobs(x).ViewName.LastIndexOf("\"), 0)
                        gVDMOutput.VoVJobs(x).VoVViewSettings.ViewPath = gVDMOutput.VoVJobs(x).ViewName.Substring(0, len)
                    End If

                    gVDMOutput.VoVJobs(x).VoVViewSettings.ViewName = gVDMOutput.VoVJobs(x).ViewName
                End If

                ' Each list entry is read as "file;connection". The first entry whose file part
                ' matches the job's file name wins. For example, "Sales.vw;DSN1" against
                ' C:\Views\Sales.vw sets DSN1.
                If gVDMOutput.VoVJobs(x).VoVViewSettings.Connection = "" Then
                    For i As Integer = 0 To gVDMOutput.ViewConnectionList.Count - 1
                        ' An entry without a ';' has no second part and throws. The per-entry Try
                        ' skips that entry and keeps searching.
                        Try
                            Dim vConnection As String
                            Dim arrConnection() As String
                            vConnection = gVDMOutput.ViewConnectionList.Item(i)
                            arrConnection = Split(vConnection, ";")
                            If arrConnection(0) = Path.GetFileName(gVDMOutput.VoVJobs(x).ViewName) Then
                                gVDMOutput.VoVJobs(x).VoVViewSettings.Connection = arrConnection(1)
                                Exit For

                            End If

                        Catch ex As Exception

                        End Try
                    Next
                End If

                ' The job is created only after its path and connection have been resolved above.
                CreateVoVView(gVDMOutput.VoVJobs(x))
            Next

            ''Here for VoV in Advanced VDM

            gVDMOutput.VoVSettings.VoVOption = gVDMOutput.VoVOption

            PropertyGridVoV.SelectedObject = gVDMOutput.VoVSettings

            PanelVoVs.Invalidate()
        Catch ex As Exception

            ' Any failure stops the remaining jobs and shows the message. Jobs already created
            ' stay created.
            Dim p As DialogResult = XtraMessageBox.Show(g_ErrorHeader2 & ex.Message, g_VDMVoVsError)
        End Try
    End Sub

    Private Sub txtFormulaName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtFormulaName.KeyPress
        ' Only letters and digits are accepted. Control characters pass so Backspace still works,
        ' and every other key is swallowed with a warning.
        If Not (Char.IsDigit(e.KeyChar) Or Char.IsLetter(e.KeyChar) Or Char.IsControl(e.KeyChar)) Then
            e.Handled = True
            XtraMessageBox.Show(g_IncorrectFieldName, g_IncorrectFieldValue)

        End If
    End Sub
    Private Sub cmbFormulaFunction_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFormulaFunction.SelectedIndexChanged


        ' A selection that matches none of the listed functions, including a cleared one, empties
        ' the example label.
        Select Case cmbFormulaFunction.EditValue

            Case g_Active
                lblExample.Text = g_ActiveExample
            Case g_AGO
                lblExample.Text = g_AGOExample
            Case g_Anniversary
                lblExample.Text = g_AnniversaryExample
            Case g_Average
                lblExample.Text = g_AverageExample
            Case g_AverageDistinct
                lblExample.Text = g_AverageDistinctExample
            Case g_Boolean
                lblExample.Text = g_BooleanExample
            Case g_Cbet
                lblExample.Text = g_CbetExample
            Case g_Ceiling
                lblExample.Text = g_CeilingExample
            Case g_Character
                lblExample.Text = g_CharacterExample
            Case Else
                lblExample.Text = ""

        End Select

    End Sub
    Private Sub tvFormulas_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvFormulas.DoubleClick

        Try
            ' Mid starts at position 11, so the first ten characters of the node's string form are
            ' dropped and the rest is used. The text is appended only if the formula doesn't
            ' already contain it. With no node selected, the exception is swallowed.
            If InStr(txtFormula.Text, Mid(tvFormulas.SelectedNode.ToString(), 11, tvFormulas.SelectedNode.ToString().Length)) <> 0 Then


            Else
                txtFormula.Text = txtFormula.Text & Mid(tvFormulas.SelectedNode.ToString(), 11, tvFormulas.SelectedNode.ToString().Length)
            End If


        Catch ex As Exception

        End Try

    End Sub

    Private Sub ClearFormulaFields()

        txtFormulaName.Text = ""
        txtFormula.Text = ""
        lblExample.Text = ""
        ' Detail is the default formula kind after a reset.
        chkDetailFormula.Checked = True
        chkSummaryFormula.Checked = False
        cmbFormulaFunction.EditValue = Nothing
        cmbDataType.EditValue = Nothing
        txtFormulaName.Focus()
    End Sub


    ''' <summary>
    ''' These two handlers make the boxes mutually exclusive, but both can be left unchecked.
    ''' Setting the other box to False fires its handler, which does nothing, so no loop occurs.
    ''' </summary>
    Private Sub chkDetailFormula_CheckedChanged(sender As Object, e As EventArgs) Handles chkDetailFormula.CheckedChanged
        If chkDetailFormula.Checked = True Then
            chkSummaryFormula.Checked = False
        End If

    End Sub
    Private Sub chkSummaryFormula_CheckedChanged(sender As Object, e As EventArgs) Handles chkSummaryFormula.CheckedChanged
        If chkSummaryFormula.Checked = True Then
            chkDetailFormula.Checked = False
        End If

    End Sub

#End Region

#Region "UNDO/REDO"

    ''' <summary>
    ''' Undo restores the pre-transformation SQL. It lists the transformation fields when any exist,
    ''' otherwise it uses the selected connection's stored query with trailing whitespace removed.
    ''' </summary>
    Private Sub btnUndoSQL_Click(sender As Object, e As EventArgs)
        Dim myConnectionSchema As ConnectionSchema
        ' Cleared before the editor text is rewritten below.
        blnExecuteAdvancedSQLChange = False
        myConnectionSchema = gConnectionManagerClass.ReturnConnection(gConnectionManagerClass.SelectedConnection)

        PopulateArrayTransformationFields()
        If arrTransformationFields.Count > 0 Then

            txtSQLAdvancedDetails.Text = ""
            For i As Integer = 0 To arrTransformationFields.Count - 1

                ' Each field is appended to the cleared editor, followed by a blank line.
                txtSQLAdvancedDetails.Text = txtSQLAdvancedDetails.Text & arrTransformationFields.Item(i) & vbCrLf & vbCrLf

            Next
        Else

            txtSQLAdvancedDetails.Text = myConnectionSchema.Query.TrimEnd()
        End If

    End Sub

    ''' <summary>
    ''' Redo shows the transformation query held in gstrTransformationSQLQuery, after refreshing the
    ''' field list.
    ''' </summary>
    Private Sub btnRedoSQL_Click(sender As Object, e As EventArgs)
        blnExecuteAdvancedSQLChange = False

        PopulateArrayTransformationFields()


        txtSQLAdvancedDetails.Text = gstrTransformationSQLQuery.TrimEnd()

    End Sub
#End Region

#Region "NEW VDM"

    ''' <summary>
    ''' Encrypts PlainText with a Simple3Des keyed by Password, then stores it in the field chosen
    ''' by VariableName. A name matching none of the six cases discards the result.
    ''' </summary>
    Sub PasswordEncoding(PlainText As String, Password As String, VariableName As String)

        Dim tripleDES As New Simple3Des(Password)


        Dim Output As String = tripleDES.EncryptData(PlainText)

        Select Case VariableName

            Case g_MasterJobUserID
                MasterJobUserID = Output
            Case g_MasterJobExportUserID
                MasterJobExportUserID = Output
            Case g_MasterJobPassword
                MasterJobPassword = Output
            Case g_MasterJobEmail
                MasterJobEmail = Output
            Case g_UserID
                connectionUserID = Output
            Case g_ConnectionPassword
                connectionPassword = Output
        End Select

    End Sub

    ''' <summary>
    ''' Same encryption as PasswordEncoding, but the cipher text is returned to the caller instead
    ''' of stored.
    ''' </summary>
    Private Function PasswordEncoding22(PlainText As String, Password As String) As String

        Dim tripleDES As New Simple3Des(Password)
        Dim Output As String = tripleDES.EncryptData(PlainText)

        Return Output


    End Function


#End Region

#Region "Menu File"

    ''' <summary>
    ''' Resets both file dialogs, the window title, the job list and the master job globals, so the
    ''' next master job starts empty.
    ''' </summary>
    Private Sub ClearSelectedMasterJob()

        OpenFileDialogAS.FileName = ""
        OpenFileDialogMasterJob.FileName = ""
        Me.Text = gUserPreferencesID & " : VDM : Virtual DataMart : New Report"

        lstJobNames.Items.Clear()

        gstrMasterJobName = ""
        gblnAddToMasterJobList = False
    End Sub

    ''' <summary>
    ''' Each line is split on commas. When the second field equals g_ReportNode, the third field is
    ''' added as a job name, so "x,&lt;node&gt;,Job1" adds Job1.
    ''' </summary>
    Private Sub OpenMasterReportDefinition()
        Dim lines() As String
        Dim parts() As String
        Dim i As Integer
        Try


            lines = File.ReadAllLines(OpenFileDialogMasterJob.FileName)

            Do While i < lines.Count()

                ' A line with fewer than two fields throws here. Loading stops at that line, names
                ' already added stay, and the error is reported.
                parts = Split(lines(i), ","c)

                Select Case parts(1)

                    Case g_ReportNode
                        lstJobNames.Items.Add(parts(2))

                End Select


                i = i + 1
            Loop
        Catch ex As Exception
            ProcessMasterJobError(gReportsLocation, gViewSchema.View.ViewName, g_MenuListError1 & ex.Message, False, "", g_ProcessingMasterReportHeader, MsgBoxIcon, gConnectionManagerClass.ReturnConnection(gConnectionManagerClass.SelectedConnection))

        End Try



    End Sub

    ''' <summary>
    ''' Double-clicking removes the selected job and marks the master list as changed. With nothing
    ''' selected the index is -1, and the resulting exception is swallowed.
    ''' </summary>
    Private Sub lstJobNames_DoubleClick(sender As Object, e As EventArgs) Handles lstJobNames.DoubleClick

        Try
            lstJobNames.Items.RemoveAt(lstJobNames.SelectedIndex)
            gblnAddToMasterJobList = True
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Focusing the master job page always starts from a cleared selection.
    ''' </summary>
    Private Sub NavPageMasterJob_GotFocus(sender As Object, e As EventArgs) Handles NavPageMasterJob.GotFocus

        ClearSelectedMasterJob()

    End Sub

#End Region

#Region "VDM Initialization"

    ''' <summary>
    ''' The MAC variables are refreshed and the fat-filter flag is cleared before the formula items
    ''' and the view are rebuilt.
    ''' </summary>
    Public Sub VDMInitiateSearch()
        RefreshMACVariable()


        gblnUpdateViewWithFatFilters = False

        PopulateFormulaItems()

        RefreshVDMView()


    End Sub
#End Region


End Class
End Namespace
