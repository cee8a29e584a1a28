' Option Compare Text makes the "=" tests and Select Case keys below case-insensitive, so "sum",
' "yes" or "server" match as well. The code turns configured summary fields into aggregate
' requests for ProcessVDMTotals, reshapes data into DataTables, and writes one grid column to a
' list file. It also aborts running searches on a background task, turns animation angles on a
' timer, and reads connection and email profiles from "!!"-separated text files. Some shared form
' state steers these steps: SelectedGrid chooses which grid is exported, the animation fields are
' advanced only by the timer, and ConnectionProfileLoadFailed is reset and then set by each
' profile load.
Option Compare Text

Imports System.IO
Imports System.Reflection
Imports DevExpress.XtraEditors

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' The timer wraps these angles before it adds one, so a value can reach 181 (or 91) for one
    ''' tick before it becomes -180 (or -90) and then -179 (or -89).
    ''' </summary>
    Private AnimationRotation As Integer
    Private AnimationInclination As Integer
    ''' <summary>
    ''' CreateVDMList exports only when this is "Details" or "Summary"; any other value writes no
    ''' file but still shows the completion message.
    ''' </summary>
    Private SelectedGrid As String

    ''' <summary>
    ''' Clears the detail grid and dtSumDetail, then makes one ProcessVDMTotals call for each field
    ''' whose function is Sum, Count or Avg. Other functions are skipped. An exception, such as an
    ''' out-of-range part index, stops the remaining fields and is only logged.
    ''' </summary>
    Private Sub ProcessTotalsUpdate()
        Try
            Dvgsumdetail.DataSource = Nothing
            dtSumDetail.Clear()
            For x = 0 To VDMCSSummaryFieldsName.Count - 1
                ' Picks the column part by position. With PrefixSchema, "SUM(dbo.Orders.Amount)"
                ' splits into {"SUM(dbo","Orders","Amount)"}, so Field(2) is used and the ")" is
                ' stripped, giving "Amount". Without it, "SUM(Orders.Amount)" gives Field(1) =
                ' "Amount".
                Dim Field = VDMCSSummaryFieldsName(x).Value.Split(".")
                If VDMCSSummaryFieldsName(x).SelectedFunction = "Sum" Then
                    ' Rebuilds the @VDMEX name so it keeps its prefix. "SUM(@VDMEX.Col)" becomes
                    ' Field(0) "@VDMEX" and Field(1) "@VDMEX.Col)". Because Field(0) contains
                    ' "@VDM", Field(1) is used and the value passed is "@VDMEX.Col".
                    If VDMCSSummaryFieldsName(x).Value.StartsWith("SUM(@VDMEX.") Then
                        Field(0) = Field(0).Replace("SUM(", "")
                        Field(1) = Field(0) & "." & Field(1)
                    End If
                    If AppConnections.PrefixSchema = True Then
                        If Field(0).Contains("@VDM") = True Then
                            ProcessVDMTotals("SUM", Replace(Field(1), ")", ""), "Search")
                        Else
                            ProcessVDMTotals("SUM", Replace(Field(2), ")", ""), "Search")
                        End If
                    Else
                        ProcessVDMTotals("SUM", Replace(Field(1), ")", ""), "Search")
                    End If
                End If
                If VDMCSSummaryFieldsName(x).SelectedFunction = "Count" Then
                    If AppConnections.PrefixSchema = True Then
                        If Field(0).Contains("@VDM") = True Then
                            ProcessVDMTotals("COUNT", Replace(Field(1), ")", ""), "Search")
                        Else
                            ProcessVDMTotals("COUNT", Replace(Field(2), ")", ""), "Search")
                        End If
                    Else
                        ProcessVDMTotals("COUNT", Replace(Field(1), ")", ""), "Search")
                    End If
                End If
                If VDMCSSummaryFieldsName(x).SelectedFunction = "Avg" Then
                    If AppConnections.PrefixSchema = True Then
                        If Field(0).Contains("@VDM") = True Then
                            ProcessVDMTotals("AVG", Replace(Field(1), ")", ""), "Search")
                        Else
                            ProcessVDMTotals("AVG", Replace(Field(2), ")", ""), "Search")
                        End If
                    Else
                        ProcessVDMTotals("AVG", Replace(Field(1), ")", ""), "Search")
                    End If
                End If
            Next x
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Processing Totals" & ex.Message, False, "ProcessTotalsUpdate", "Info", 1551, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Splits Table into tables of at most Range rows. Clone copies only the schema, and Copy takes
    ''' a snapshot before NewDt is cleared and reused. With 5 rows and Range 2 the result holds 2, 2
    ''' and 1 rows. An empty table gives one empty table. With Range 0 the first table is empty and
    ''' the second holds every row.
    ''' </summary>
    Private Function GetBuckets(ByVal Range As Integer, ByVal Table As DataTable, ByVal SetName As String) As DataSet
        Dim NewDs As New DataSet(SetName)
        Dim NewDt As DataTable = Table.Clone()
        Dim RecordCount As Integer = 0
        For Row As Integer = 0 To Table.Rows.Count - 1
            If RecordCount = Range Then
                NewDs.Tables.Add(NewDt.Copy)
                NewDt.Clear()
                RecordCount = 0
            End If
            NewDt.ImportRow(Table.Rows(Row))
            RecordCount += 1
        Next
        NewDs.Tables.Add(NewDt.Copy)
        Return NewDs
    End Function

    ''' <summary>
    ''' Builds one column per public field of T, typed by that field's type, and one row per item.
    ''' Each item is cast to T, so an item of another type throws. Unlike LINQToDataTable, Nullable
    ''' field types are not unwrapped here.
    ''' </summary>
    Private Function ConvertToDatatable(Of T)(ByVal List As IList) As DataTable
        Dim table As New DataTable()
        Dim fields() = GetType(T).GetFields()
        For Each field In fields
            table.Columns.Add(field.Name, field.FieldType)
        Next
        For Each item As T In List
            Dim row As DataRow = table.NewRow()
            For Each field In fields
                row(field.Name) = field.GetValue(item)
            Next
            table.Rows.Add(row)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Takes the column schema from the runtime type of the first record, not from T, and reuses
    ''' those PropertyInfo objects for every later record. A Nothing or empty sequence returns a
    ''' table with no columns.
    ''' </summary>
    Private Function LINQToDataTable(Of T)(ByVal varlist As IEnumerable(Of T)) As DataTable
        Dim dtReturn As New DataTable()

        ' column names 
        Dim oProps As PropertyInfo() = Nothing
        If varlist Is Nothing Then Return dtReturn
        For Each rec As T In varlist
            ' Use reflection to get property names, to create table, Only first time, others will follow 
            If oProps Is Nothing Then
                oProps = rec.[GetType]().GetProperties()
                For Each pi As PropertyInfo In oProps
                    Dim colType As Type = pi.PropertyType

                    ' DataColumn cannot be typed as Nullable(Of X), so an Integer? property
                    ' becomes an Integer column and its Nothing values are stored as DBNull.
                    If (colType.IsGenericType) AndAlso (colType.GetGenericTypeDefinition() = GetType(
                        Nullable(Of))) Then
                        colType = colType.GetGenericArguments()(0)
                    End If

                    dtReturn.Columns.Add(New DataColumn(pi.Name, colType))
                Next
            End If

            Dim dr = dtReturn.NewRow()

            For Each pi As PropertyInfo In oProps
                dr(pi.Name) = If(pi.GetValue(rec, Nothing) Is Nothing, DBNull.Value, pi.GetValue(rec, Nothing))
            Next

            dtReturn.Rows.Add(dr)
        Next
        Return dtReturn
    End Function

    Private Sub CreateLocalListToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CreateLocalListToolStripMenuItem.ItemClick
        CreateVDMList()
    End Sub

    Private Sub CreateVDMList()
        Try
            ' Cancelling the dialog returns before ListFileName or any file is touched. On OK the
            ' StreamWriter overwrites an existing file at that path.
            Dim sfd As SaveFileDialog = New SaveFileDialog()
            sfd.Filter = ""
            sfd.InitialDirectory = VDMSettings.ListsDirectory
            sfd.FileName = ""
            If sfd.ShowDialog() <> DialogResult.OK Then Exit Sub
            ListFileName = sfd.FileName

            DvgSummaryView = dvgSummary.MainView
            Select Case SelectedGrid
                Case "Details"
                    Using oWrite As StreamWriter = New StreamWriter(ListFileName)
                        DvgReportResultsColumnView = dvgReportResults.MainView
                        With DvgReportResultsColumnView
                            For x = 0 To .DataRowCount - 1
                                ' Writes the focused column's value for each data row, one per line;
                                ' with no focused column this throws, the file is closed and the
                                ' error message is shown.
                                oWrite.Write(.GetRowCellValue(x, DvgReportResultsColumnView.Columns(DvgReportResultsColumnView.FocusedColumn.AbsoluteIndex)) & vbNewLine)
                            Next
                        End With
                    End Using
                ' Exports the summary grid the same way as the Details branch, using the focused
                ' column of the summary view.
                Case "Summary"
                    Using oWrite As StreamWriter = New StreamWriter(ListFileName)
                        With DvgSummaryView
                            For x = 0 To .DataRowCount - 1
                                oWrite.Write(.GetRowCellValue(x, DvgSummaryView.Columns(DvgSummaryView.FocusedColumn.AbsoluteIndex)) & vbNewLine)
                            Next
                        End With
                    End Using
            End Select
            DevExpress.XtraEditors.XtraMessageBox.Show("List generation is complete.")
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error creating list. " & ex.Message, False, "CreateVDMList", "Error", 1552, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            DevExpress.XtraEditors.XtraMessageBox.Show("Error creating list.")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' The abort happens only on a "Yes" answer. Connections are gathered first, then the abort
    ''' flag is raised on the UI thread, and only then is AbortSearch queued with Task.Run so the
    ''' form stays responsive. Any exception in this part is swallowed.
    ''' </summary>
    Private Sub BtnAbortSearch_Click(sender As Object, e As EventArgs) Handles btnAbortSearch.ItemClick
        Dim VDMYesNoMessageBox As New VDMYesNoMessageBox
        VDMYesNoMessageBox.LabelControl1.Text = "Are you sure you'd like to abort this search?  Aborting the search may take a few minutes and you will be notified once completed."
        VDMYesNoMessageBox.YesNoType = "Abort Search"
        VDMYesNoMessageBox.ShowDialog()
        If VDMYesNoMessageBox.Response = "Yes" Then
            Try
                Dim Connections = GetAbortSearchConnections()
                ' Request abort immediately on the UI thread.
                AppConnections.SearchAbortRequested = True
                Task.Run(Sub() AbortSearch(Connections))
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies ConnectionsInSearch through ToArray before looping, skips Nothing entries and drops
    ''' repeats. If that gives nothing, or the copy throws, it falls back to the selected
    ''' connection, so the result can be empty only when that too is Nothing.
    ''' </summary>
    Private Function GetAbortSearchConnections() As List(Of ConnectionSchema)
        Dim Connections As New List(Of ConnectionSchema)
        Try
            If AppConnections.ConnectionsInSearch IsNot Nothing Then
                For Each Connection In AppConnections.ConnectionsInSearch.ToArray()
                    If Connection IsNot Nothing AndAlso Not Connections.Contains(Connection) Then
                        Connections.Add(Connection)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        If Connections.Count = 0 Then
            Dim CurrentConnection = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
            If CurrentConnection IsNot Nothing Then
                Connections.Add(CurrentConnection)
            End If
        End If
        Return Connections
    End Function

    ''' <summary>
    ''' The angles advance only while chkAnimate is checked. Unchecking it disables the timer, which
    ''' stays off until Enabled is set again.
    ''' </summary>
    Private Sub TmrAnimation_Tick(sender As Object, e As EventArgs) Handles tmrAnimation.Tick
        If chkAnimate.Checked Then
            If AnimationRotation > 180 Then AnimationRotation = -180
            If AnimationRotation < -180 Then AnimationRotation = 180
            If AnimationInclination > 90 Then AnimationInclination = -90
            If AnimationInclination < -90 Then AnimationInclination = 90
            AnimationRotation += 1
            AnimationInclination += 1
        Else
            tmrAnimation.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Clicking the tray icon shows the form and restores it from the minimized state.
    ''' </summary>
    Private Sub VDMNotifyIcon_MouseClick(sender As Object, e As MouseEventArgs) Handles VDMNotifyIcon.MouseClick
        Me.Show()
        Me.WindowState = FormWindowState.Normal
    End Sub

    ''' <summary>
    ''' Reads ProfilesDirectory &amp; "Connections\" &amp; name &amp; ".vdmcp", so ProfilesDirectory
    ''' must end with a separator. On each line, part 1 is the key and part 2 the encoded value.
    ''' Unknown keys are ignored. A line without "!!" throws at Command(1), which sets
    ''' ConnectionProfileLoadFailed, logs the error and skips the remaining lines.
    ''' </summary>
    Public Sub GetConnectionProfile(ByVal ProfileName As String)
        Try
            ProfileName = ProfileName & ".vdmcp"
            ConnectionProfileLoadFailed = False
            Dim Contents() = IO.File.ReadAllLines(VDMSettings.ProfilesDirectory & "Connections\" & ProfileName)
            ' The decoding key is this seed plus a fixed suffix. It starts as the machine name, is
            ' replaced by the roaming seed when CheckRoaming is true, and a ServiceAccount line
            ' replaces it with domain and company ID. That last change affects only the lines
            ' after it, so line order matters.
            Dim Seed = System.Environment.MachineName
            If CheckRoaming(Contents) = True Then Seed = GetRoamingSeed()
            For x = 0 To Contents.Count - 1
                Dim Command = Microsoft.VisualBasic.Split(Contents(x), "!!")
                Select Case Command(1)
                    Case "ServiceAccount"
                        ' Outside the API and setup, a ServiceAccount line marks the load as
                        ' failed and stops before any later lines are decoded.
                        If RunningAPI = False And ServiceAccountOpenWithSetup = False Then
                            XtraMessageBox.Show("Service account can only be used with the API.", "Access Denied")
                            ConnectionProfileLoadFailed = True
                            Exit Sub
                        End If
                        Seed = System.Environment.UserDomainName & VDMSettings.CompanyID
                    Case "Server" : ConnectionProfileDecoding(Command(2), Seed & "-XrO0VtQa*$2", "Server")
                    Case "Database" : ConnectionProfileDecoding(Command(2), Seed & "-XrO0VtQa*$2", "Database")
                    Case "DatabaseLoginUserName" : ConnectionProfileDecoding(Command(2), Seed & "-XrO0VtQa*$2", "DatabaseLoginUserName")
                    Case "DatabaseLoginPassword" : ConnectionProfileDecoding(Command(2), Seed & "-XrO0VtQa*$2", "DatabaseLoginPassword")
                    Case "TrustedConnection" : ConnectionProfileDecoding(Command(2), Seed & "-XrO0VtQa*$2", "TrustedConnection")
                    Case "ConnectionType" : ConnectionProfileDecoding(Command(2), Seed & "-XrO0VtQa*$2", "ConnectionType")
                    Case "DSN" : ConnectionProfileDecoding(Command(2), Seed & "-XrO0VtQa*$2", "DSN")
                    Case "SelectProduct" : ConnectionProfileDecoding(Command(2), Seed & "-XrO0VtQa*$2", "SelectProduct")
                    Case "PrefixSchema" : ConnectionProfileDecoding(Command(2), Seed & "-XrO0VtQa*$2", "PrefixSchema")
                    Case "QuickLogon" : ConnectionProfileDecoding(Command(2), Seed & "-XrO0VtQa*$2", "QuickLogon")
                End Select
            Next
        Catch ex As Exception
            ConnectionProfileLoadFailed = True
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error loading connection profile. " & ex.Message, False, "GetConnectionProfile", "Error", 3000, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Reads ProfilesDirectory &amp; "Email\" &amp; name &amp; ".vdmem" and decodes every value
    ''' with one constant key, with no machine seed. On any error it returns the profile filled so
    ''' far, without logging.
    ''' </summary>
    Public Function GetEmailProfile(ByVal ProfileName As String) As EmailProfile
        Dim Profile As New EmailProfile
        With Profile
            Try
                ProfileName = ProfileName & ".vdmem"
                Dim Contents() = IO.File.ReadAllLines(VDMSettings.ProfilesDirectory & "Email\" & ProfileName)
                For x = 0 To Contents.Count - 1
                    Dim Command = Microsoft.VisualBasic.Split(Contents(x), "!!")
                    Select Case Command(1)
                        Case "MailServer" : .MailServer = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                        Case "MailServerPort" : .Port = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                        Case "MailServerUserName" : .UserName = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                        Case "MailServerPassword" : .Password = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                        Case "MailRecipient" : .Recipient = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                        Case "MailFrom" : .From = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                        Case "MailSSL" : .SSL = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                        Case "EmailTransport"
                            Dim TransportText As String = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                            Dim Transport As EmailTransport
                            ' TryParse ignores case, and IsDefined rejects numeric text such as
                            ' "7" that parses but names no member. Anything else falls back to
                            ' Smtp.
                            If [Enum].TryParse(Of EmailTransport)(TransportText, True, Transport) AndAlso [Enum].IsDefined(GetType(EmailTransport), Transport) Then
                                .Transport = Transport
                            Else
                                .Transport = EmailTransport.Smtp
                            End If
                        Case "GraphTenantId" : .GraphTenantId = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                        Case "GraphClientId" : .GraphClientId = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                        Case "GraphClientSecret" : .GraphClientSecret = CustomView.PasswordDecoding(Command(2), "NorvaVel")
                    End Select
                Next
                Return Profile
            Catch ex As Exception
                Return Profile
            Finally
            End Try
        End With
    End Function

    Private MailServerPassword As String
    Private DatabaseLoginPassword As String
    Private Port As String
    Private UserName As String
    Private MailServer As String
    Private MailRecipient As String
    Private MailFrom As String
    Private MailSSL As String

    ''' <summary>
    ''' Sets each VoV job's Parameters to RunInfo.VoV.Parameters. When there are no parameters the
    ''' outer loop never runs, so the jobs keep their existing Parameters.
    ''' </summary>
    Private Sub SetVoVViewParameters()
        For x = 0 To RunInfo.VoV.Parameters.Count - 1
            Dim Parameter = RunInfo.VoV.Parameters(x)
            For y = 0 To RunInfo.VoV.VoVJobs.Count - 1
                Dim VoVJob = RunInfo.VoV.VoVJobs(y)
                VoVJob.Parameters = RunInfo.VoV.Parameters
                VoVJob.Parameters = RunInfo.VoV.Parameters
            Next
        Next
    End Sub

End Class
