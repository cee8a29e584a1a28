' Loads log files into three tables and manages which database connection is active, updating the
' main window to match. ReadLogs picks the top-level files in the log directory whose creation
' dates fall in the window's date range. It splits each line into " | " segments and sends the
' line to the web-request, scheduler-service or session table, mapping "Key: value" segments to
' fixed column positions. SetConnection stores the chosen name, looks the connection up through
' GlobalVars.AppConnections, and switches UI elements by connection type. For connections other
' than the DeepSee types, it then runs CheckForMM, reloads historical links and loads
' per-connection field formats. Option Compare Text makes every "=" test and Select Case here
' case-insensitive, but String.Contains stays case-sensitive.
Option Compare Text

Imports System.IO

Partial Public Class ApplicationConnections

    ''' <summary>
    ''' Connection entries walked by Clear, which replaces the list with a new empty one afterwards.
    ''' </summary>
    Private m_Connections As List(Of ConnectionSchema)
    Private m_LogonConnection As DatabaseConnection
    ''' <summary>
    ''' Name of the active connection, set by SetConnection and SetToFirstConnection and reset to an
    ''' empty string by Clear.
    ''' </summary>
    Private m_SelectedConnection As String
    Private m_FirstConnection As String
    Private m_MDSConnection As Microsoft.Data.SqlClient.SqlConnection
    Private m_MDSDBFilesConnection As Microsoft.Data.SqlClient.SqlConnection

    ''' <summary>
    ''' ReadLogs fills these three tables by hardcoded column index, so their column order must
    ''' match the indices used there.
    ''' </summary>
    Private m_SessionLogs As DataTable
    Private m_WRLogs As DataTable
    Private m_ServiceLogs As DataTable

    Private m_OriginalConnection As String

#Region "Logs"
    ''' <summary>
    ''' Any exception outside the per-line handler ends the method silently. For example, a missing
    ''' log directory fails at GetFiles before the tables are initiated, so they keep their previous
    ''' contents.
    ''' </summary>
    Public Sub ReadLogs()
        Try
            Dim myDI As DirectoryInfo
            Dim myFiles As FileInfo()
            myDI = New DirectoryInfo(GlobalVars.VDMSettings.LogsDirectory)
            ' GetFiles lists only the top level of the directory, without recursion.
            myFiles = myDI.GetFiles
            InitiateSessionLogsTable()
            InitiateWRTable()
            InitiateServiceTable()
            Dim LogsToShow As Integer

            ' A non-numeric entry leaves LogsToShow at 0 because the conversion error is
            ' swallowed.
            Try
                LogsToShow = CInt(VDMMain.TxtLogDays.Text)
            Catch ex As Exception

            End Try
            ' Files are chosen by their creation date, not by the timestamps inside them, and both
            ' ends of the range are inclusive.
            For Each MyFile As FileInfo In myFiles
                If MyFile.CreationTime.Date >= VDMMain.DTPLogStartDate.EditValue.Date Then
                    If MyFile.CreationTime.Date <= VDMMain.DTPLogEndDate.EditValue Then
                        Dim MyStr As String()
                        ' Reads through a shared stream so that files the logger still holds open
                        ' can be read.
                        Dim FileStr As String() = ReadSharedLines(MyFile.FullName)
                        For Each FileLine In FileStr
                            ' Each line has its own handler. If a segment throws, for example a
                            ' keyed segment with no colon where Item(1) does not exist, that
                            ' line's row is never added and the next line is read.
                            Try

                                ' Needs at least four segments so that indices 2 and 3 exist for
                                ' the routing tests below. For example, "t | Log Type: Info | Web
                                ' API Request | Message: x" gives four segments.
                                MyStr = Split(FileLine, " | ")

                                If MyStr.Count > 3 Then

                                    ' A line goes to the web-request table when segment 2 or 3
                                    ' contains "Web API Request" or "QuaneVo". The match is
                                    ' case-sensitive because it uses Contains.
                                    If (MyStr(3).Contains("Web API Request") Or MyStr(2).Contains("QuaneVo") Or MyStr(2).Contains("Web API Request") Or MyStr(3).Contains("QuaneVo")) Then
                                        Dim MyRowLog As DataRow = m_WRLogs.NewRow
                                        ' The first segment is taken as the timestamp. The date
                                        ' filter at the end reads it as [Log Time].
                                        MyRowLog(0) = MyStr(0).Trim
                                        For Each line In MyStr
                                            ' Splitting on every colon breaks values that hold
                                            ' colons, so Message and Error take the whole segment
                                            ' with the prefix replaced instead of Item(1).
                                            Dim Item As String() = line.Split(":")
                                            ' "Connection Information" and "Location" are
                                            ' recognised but write nothing.
                                            Select Case Item(0).Trim
                                                Case "Log Type"
                                                    MyRowLog(1) = Item(1).Trim
                                                Case "Version"
                                                    MyRowLog(2) = Item(1).Trim
                                                Case "Process ID"
                                                    MyRowLog(3) = Item(1).Trim
                                                Case "Sessions Open"
                                                    MyRowLog(4) = Item(1).Trim
                                                Case "User"
                                                    MyRowLog(5) = Item(1).Trim
                                                Case "Workstation"
                                                    MyRowLog(6) = Item(1).Trim
                                                Case "Log ID"
                                                    MyRowLog(7) = Item(1).Trim
                                                Case "Type"
                                                    MyRowLog(8) = Item(1).Trim
                                                Case "Connection Information"
                                                Case "Name"
                                                    ' For "Name: Prod, Server: X", Item(1) is " Prod,
                                                    ' Server", which trims to "Prod, Server" and becomes
                                                    ' "Prod".
                                                    MyRowLog(9) = Item(1).Trim.Replace(", Server", "")
                                                Case "Location"
                                                Case "Message"
                                                    ' Replace removes every occurrence of "Message: ",
                                                    ' and removes nothing if the segment has no space
                                                    ' after the colon.
                                                    MyRowLog(11) = line.Replace("Message: ", "")
                                                Case "Error"
                                                    MyRowLog(11) = line.Replace("Error: ", "")
                                                Case "Job"
                                                    ' Job text goes to SetSchedulerLogJobColumns after
                                                    ' RemoveLogFieldPrefix strips "Job: ", and that call
                                                    ' decides which columns it sets.
                                                    SetSchedulerLogJobColumns(MyRowLog, RemoveLogFieldPrefix(line, "Job: "))
                                            End Select
                                        Next
                                        ' QuaneVo lines replace column 11 with segments 4 onward
                                        ' joined without separators. For five segments only
                                        ' segment 4 is used, and for four segments column 11 keeps
                                        ' whatever the loop set.
                                        If MyStr(2).Contains("QuaneVo") Then
                                            If MyStr.Count > 5 Then
                                                MyRowLog(11) = ""
                                                For I As Integer = 4 To MyStr.Count - 1

                                                    ' An empty segment comes from back-to-back
                                                    ' delimiters and is written as "||". For example,
                                                    ' segments "a", "", "b" give "a||b".
                                                    If MyStr(I) = "" Then MyStr(I) = "||"
                                                    MyRowLog(11) &= MyStr(I)
                                                Next
                                            ElseIf MyStr.Count > 4 Then
                                                MyRowLog(11) = MyStr(4)
                                            End If
                                        End If

                                        ' Rows that had no Type field get "QuaneVo" in column
                                        ' 8.
                                        If IsDBNull(MyRowLog(8)) Then MyRowLog(8) = "QuaneVo"

                                        ' The row is added only after every segment has parsed, so
                                        ' a failing segment drops the whole line.
                                        m_WRLogs.Rows.Add(MyRowLog)

                                    ElseIf (MyStr(3).Contains("Scheduler Service") Or MyStr(2).Contains("Scheduler Service") Or MyStr(2).Contains("Scheduler Service") OrElse (MyStr.Count > 11 AndAlso MyStr(11).Contains("Service"))) Then
                                        ' The service table uses a different layout from the
                                        ' web-request table: columns 5–7 hold memory, 8–12 hold
                                        ' user through name, and 14 holds message or error.
                                        Dim MyRowLog As DataRow = m_ServiceLogs.NewRow
                                        MyRowLog(0) = MyStr(0).Trim
                                        For Each line In MyStr
                                            Dim Item As String() = line.Split(":")
                                            Select Case Item(0).Trim
                                                Case "Log Type"
                                                    MyRowLog(1) = Item(1).Trim
                                                Case "Version"
                                                    MyRowLog(2) = Item(1).Trim
                                                Case "Process ID"
                                                    MyRowLog(3) = Item(1).Trim
                                                Case "Sessions Open"
                                                    MyRowLog(4) = Item(1).Trim
                                                Case "User"
                                                    MyRowLog(8) = Item(1).Trim
                                                Case "Workstation"
                                                    MyRowLog(9) = Item(1).Trim
                                                Case "Log ID"
                                                    MyRowLog(10) = Item(1).Trim
                                                Case "Type"
                                                    MyRowLog(11) = Item(1).Trim
                                                Case "Connection Information"
                                                Case "Name"
                                                    MyRowLog(12) = Item(1).Trim.Replace(", Server", "")
                                                Case "Location"
                                                Case "Message"
                                                    MyRowLog(14) = line.Replace("Message: ", "")
                                                Case "Error"
                                                    MyRowLog(14) = line.Replace("Error: ", "")
                                                Case "Job"
                                                    SetSchedulerLogJobColumns(MyRowLog, RemoveLogFieldPrefix(line, "Job: "))
                                                ' Memory values are kept as the raw text after the
                                                ' prefix, units included.
                                                Case "Mem Usage"
                                                    MyRowLog(5) = line.Replace("Mem Usage: ", "")
                                                Case "Available Memory"
                                                    MyRowLog(6) = line.Replace("Available Memory: ", "")
                                                Case "Total Memory"
                                                    MyRowLog(7) = line.Replace("Total Memory: ", "")
                                            End Select
                                        Next

                                        m_ServiceLogs.Rows.Add(MyRowLog)

                                    Else
                                        ' Every four-plus-segment line that matches neither test
                                        ' above lands in the session table, which uses the same
                                        ' column layout as the service table.
                                        Dim MyRowLog As DataRow = m_SessionLogs.NewRow
                                        MyRowLog(0) = MyStr(0).Trim
                                        For Each line In MyStr
                                            Dim Item As String() = line.Split(":")
                                            Select Case Item(0).Trim
                                                Case "Log Type"
                                                    MyRowLog(1) = Item(1).Trim
                                                Case "Version"
                                                    MyRowLog(2) = Item(1).Trim
                                                Case "Process ID"
                                                    MyRowLog(3) = Item(1).Trim
                                                Case "Sessions Open"
                                                    MyRowLog(4) = Item(1).Trim
                                                Case "User"
                                                    MyRowLog(8) = Item(1).Trim
                                                Case "Workstation"
                                                    MyRowLog(9) = Item(1).Trim
                                                Case "Log ID"
                                                    MyRowLog(10) = Item(1).Trim
                                                Case "Type"
                                                    MyRowLog(11) = Item(1).Trim
                                                Case "Connection Information"
                                                Case "Name"
                                                    MyRowLog(12) = Item(1).Trim.Replace(", Server", "")
                                                Case "Location"
                                                Case "Message"
                                                    MyRowLog(14) = line.Replace("Message: ", "")
                                                Case "Error"
                                                    MyRowLog(14) = line.Replace("Error: ", "")
                                                Case "Job"
                                                    SetSchedulerLogJobColumns(MyRowLog, RemoveLogFieldPrefix(line, "Job: "))
                                                Case "Mem Usage"
                                                    MyRowLog(5) = line.Replace("Mem Usage: ", "")
                                                Case "Available Memory"
                                                    MyRowLog(6) = line.Replace("Available Memory: ", "")
                                                Case "Total Memory"
                                                    MyRowLog(7) = line.Replace("Total Memory: ", "")
                                            End Select
                                        Next
                                        m_SessionLogs.Rows.Add(MyRowLog)
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If
            Next

            ' The picker values are joined into the filter as quoted literals, so the comparison
            ' depends on the [Log Time] column type and on how those values turn into text.
            Dim dv As Data.DataView = New DataView(m_SessionLogs)
            dv.RowFilter = "[Log Time] >= '" & VDMMain.DTPLogStartDate.EditValue & "' AND [Log Time] <= '" & VDMMain.DTPLogEndDate.EditValue & "'"
            ' ToTable builds a new table. A reference taken earlier through SessionLogs still
            ' points to the unfiltered table.
            m_SessionLogs = dv.ToTable()

            dv = New DataView(m_ServiceLogs)
            dv.RowFilter = "[Log Time] >= '" & VDMMain.DTPLogStartDate.EditValue & "' AND [Log Time] <= '" & VDMMain.DTPLogEndDate.EditValue & "'"
            m_ServiceLogs = dv.ToTable

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' FileShare.ReadWrite and Delete let the file be opened while another process writes, renames
    ''' or deletes it, which File.ReadAllLines does not allow. A line still being written may come
    ''' back partly written.
    ''' </summary>
    Private Shared Function ReadSharedLines(path As String) As String()
        Dim lines As New List(Of String)
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Using sr As New StreamReader(fs)
                Dim l As String = sr.ReadLine()
                Do While l IsNot Nothing
                    lines.Add(l)
                    l = sr.ReadLine()
                Loop
            End Using
        End Using
        Return lines.ToArray()
    End Function

    ''' <summary>
    ''' Returns the live table that ReadLogs fills.
    ''' </summary>
    Public Property WRLogs As DataTable
        Get

            Return m_WRLogs

        End Get
        Set(value As DataTable)

            m_WRLogs = value
        End Set
    End Property

    Public Property SessionLogs As DataTable
        Get

            Return m_SessionLogs

        End Get
        Set(value As DataTable)

            m_SessionLogs = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Stored and returned only. Clear does not close or reset either MDS connection.
    ''' </summary>
    Public Property MDSConnection As Microsoft.Data.SqlClient.SqlConnection
        Get

            Return m_MDSConnection

        End Get
        Set(value As Microsoft.Data.SqlClient.SqlConnection)

            m_MDSConnection = value
        End Set
    End Property

    Public Property MDSDBFilesConnection As Microsoft.Data.SqlClient.SqlConnection
        Get

            Return m_MDSDBFilesConnection

        End Get
        Set(value As Microsoft.Data.SqlClient.SqlConnection)

            m_MDSDBFilesConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Closes open connections, then resets the list, the logon connection and the selection. If
    ''' the loop throws, for example because m_Connections is Nothing, the reset lines are skipped.
    ''' </summary>
    Public Sub Clear()
        Try
            For Each item In m_Connections
                If Not item.DConnection.Connection Is Nothing Then
                    ' These four types are left exactly as they are, connection object included.
                    If item.DConnection.Type = "RevQ SaaS" Then

                        Continue For
                    End If
                    If item.DConnection.Type = "InterProse ACE" Then

                        Continue For
                    End If
                    If item.DConnection.Type = "InterSystems DeepSee" Then

                        Continue For
                    End If
                    If item.DConnection.Type = "InterSystems IRIS BI" Then

                        Continue For
                    End If
                    Try
                        ' Only an open connection is closed and released. A connection in any
                        ' other state keeps its object unless checking or closing it throws.
                        If item.DConnection.Connection.State = ConnectionState.Open Then
                            item.DConnection.Connection.Close()
                            item.DConnection.Connection = Nothing
                        End If
                    Catch ex As Exception
                        item.DConnection.Connection = Nothing
                    End Try
                End If
            Next
            ' The old schemas are no longer referenced from this class once the list is replaced.
            m_Connections = New List(Of ConnectionSchema)
            m_LogonConnection = New DatabaseConnection
            m_SelectedConnection = ""
        Catch ex As Exception

        End Try
    End Sub

    Public Property OriginalConnection As String
        Get

            Return m_OriginalConnection

        End Get
        Set(value As String)

            m_OriginalConnection = value
        End Set
    End Property

    Public Property FirstConnection As String
        Get

            Return m_FirstConnection

        End Get
        Set(value As String)

            m_FirstConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Changes only the stored name and does none of the UI or format updates that SetConnection
    ''' performs.
    ''' </summary>
    Public Sub SetToFirstConnection()

        m_SelectedConnection = m_FirstConnection

    End Sub

    ''' <summary>
    ''' Reads the provider's DataSourceInformation schema. In the standard ADO.NET layout, column 1
    ''' is DataSourceProductName and column 2 is DataSourceProductVersion, so ConnectionVersion
    ''' becomes "(ProductName - ProductVersion)".
    ''' </summary>
    Private Sub UpdateConnectionInfo()
        Try
            ' Connections of type "Microsoft OLE DB for ODBC" are skipped. Errors such as a closed
            ' connection are swallowed and leave ConnectionVersion and the PostgreSQL flag
            ' unchanged.
            If GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Type = "Microsoft OLE DB for ODBC" Then Exit Sub

            Dim MySchema As DataTable = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.Connection.GetSchema("DataSourceInformation")
            Dim InstallVersion As String
            Dim MajorVersion As String


            InstallVersion = MySchema.Rows(0)(1)

            MajorVersion = MySchema.Rows(0)(2)
            GlobalVars.ConnectionVersion = "(" & InstallVersion & " - " & MajorVersion & ")"
            ' Any product name containing "POSTGRESQL" in any case sets the connection's
            ' PostgreSQL flag. The flag is never cleared here.
            If InstallVersion.ToUpper.Contains("POSTGRESQL") Then
                GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.PostgreSQL = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The UI updates follow a fixed order: type flags and grid columns first, then status, the
    ''' QuaneVo ribbon and the DeepSee layout. For types other than DeepSee, CheckForMM, historical
    ''' links and formats come last.
    ''' </summary>
    Public Sub SetConnection(Name As String)

        m_SelectedConnection = Name
        ' The lookup goes through GlobalVars.AppConnections.SelectedConnection rather than the
        ' Name parameter. When nothing matches, the Else branch below only clears DeepSeeEngaged.
        Dim TempCon = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
        If Not TempCon Is Nothing Then
            ' "InterSystems DeepSee" and "InterSystems IRIS BI" both switch to the cube layout
            ' that is applied further down.
            If TempCon.DConnection.Type = "InterSystems DeepSee" Then
                GlobalVars.AppConnections.DeepSeeEngaged = True
            Else
                If TempCon.DConnection.Type = "InterSystems IRIS BI" Then
                    GlobalVars.AppConnections.DeepSeeEngaged = True
                Else
                    GlobalVars.AppConnections.DeepSeeEngaged = False
                End If
            End If

            If TempCon.DConnection.Type = "MS Access" Then
                GlobalVars.AppConnections.IsAccess = True
            Else
                GlobalVars.AppConnections.IsAccess = False
            End If

            ' The Caché family is recognised by Type or by any of several ReturnType spellings,
            ' and for those the description column is shown.
            If TempCon.DConnection.Type = "InterSystems Caché" OrElse TempCon.DConnection.ReturnType = "InterSystems Caché" OrElse TempCon.DConnection.ReturnType = "InterSystems Cache" OrElse TempCon.DConnection.ReturnType = "Cache Client" OrElse TempCon.DConnection.ReturnType = "Cache" OrElse TempCon.DConnection.ReturnType = "InterSystems IRIS" Then
                If TempCon.ConnectionIsFACS Then
                    VDMMain.tvColumnDescription.Caption = "FACS Field"
                Else
                    VDMMain.tvColumnDescription.Caption = "Description"
                End If

                If VDMMain.tvColumnDescription.Visible = False Then
                    VDMMain.tvColumnDescription.Visible = True
                    VDMMain.tvFiles.OptionsView.ShowColumns = True
                End If
            Else
                If TempCon.DConnection.Type = "Oracle" Then
                    VDMMain.tvColumnDescription.Caption = "Description"
                    VDMMain.tvColumnDescription.Visible = True
                    VDMMain.tvFiles.OptionsView.ShowColumns = True
                Else
                    VDMMain.tvColumnDescription.Visible = False
                    VDMMain.tvFiles.OptionsView.ShowColumns = True
                End If
            End If

            ' Runs after the block above, so for Datasent it overrides that block and shows the
            ' column captioned "ID".
            If TempCon.DConnection.Type = "Datasent" Then
                VDMMain.tvColumnDescription.Caption = "ID"
                VDMMain.tvColumnDescription.Visible = True
                VDMMain.tvFiles.OptionsView.ShowColumns = True
            End If

            ' Enables the table alias option for every Type except Rocket U2, and the QuaneVo
            ' branch below decides it again.
            If TempCon.DConnection.Type = "Rocket U2" Then
                VDMMain.ChkUseTableAlias.Enabled = False

            Else
                VDMMain.ChkUseTableAlias.Enabled = True
            End If
            VDMMain.UpdateAceDataTypeOptionVisibility()
        Else
            GlobalVars.AppConnections.DeepSeeEngaged = False
            VDMMain.UpdateAceDataTypeOptionVisibility()


        End If

        ' Called even when no connection matched, with the result of the same lookup.
        GlobalVars.SetConnectionStatusAndInfo(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), True)

        If Not TempCon Is Nothing Then
            If TempCon.DConnection.Type = "QuaneVo" Then
                VDMMain.QuaneVoRibbonPage.Visible = True
                VDMMain.PrepUDFS()
                VDMMain.BarSubDefinedFields.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                ' Type is "QuaneVo" here, so the earlier Rocket U2 check enabled the alias
                ' option. The setting is decided again from ReturnType.
                If TempCon.DConnection.ReturnType = "Rocket U2" Then
                    VDMMain.ChkUseTableAlias.Enabled = False

                Else
                    VDMMain.ChkUseTableAlias.Enabled = True
                End If
            Else
                ' When no connection matched, the QuaneVo ribbon and sub-defined fields keep
                ' their earlier state.
                VDMMain.QuaneVoRibbonPage.Visible = False
                VDMMain.BarSubDefinedFields.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            End If
        End If

        ' DeepSee connections show the cube layout and leave here, so CheckForMM, historical links
        ' and field formats are not refreshed for them.
        If GlobalVars.AppConnections.DeepSeeEngaged = True Then
            VDMMain.lstReportFields.Visible = False
            VDMMain.nbiLinking.Enabled = False
            VDMMain.nbiFSGS.Enabled = False
            VDMMain.nbiViewOfViews.Enabled = False
            VDMMain.nbiSummary.Enabled = False
            VDMMain.SplitContainerDeepSee.Visible = True
            VDMMain.TLMDXFields.Visible = True
            VDMMain.SetCubeSizes()
            VDMMain.BtnSendToPivotTab.Visible = True
            VDMMain.TxtNullValueText.Visible = True
            VDMMain.LblNullValueText.Visible = True
            Exit Sub
        Else
            VDMMain.lstReportFields.Visible = True
            VDMMain.nbiLinking.Enabled = True
            VDMMain.nbiFSGS.Enabled = True
            VDMMain.nbiViewOfViews.Enabled = True
            VDMMain.nbiSummary.Enabled = True
            VDMMain.SplitContainerDeepSee.Visible = False
            VDMMain.TLMDXFields.Visible = False
            VDMMain.BtnSendToPivotTab.Visible = False
            VDMMain.TxtNullValueText.Visible = False
            VDMMain.LblNullValueText.Visible = False
        End If


        ' Runs only for connections other than DeepSee because of the exit above.
        CheckForMM(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection))

        GlobalVars.ReadHistoricalLinks()

        Try
            ' The path is built by plain concatenation, so the directory setting must end with a
            ' separator. For example, "Formats\" and "Sales" give "Formats\Sales_FORMATS". If the
            ' file is missing, FieldFormats keeps the previous connection's formats.
            If System.IO.File.Exists(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS") Then
                GlobalVars.FieldFormats = System.IO.File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormatDirectory & GlobalVars.AppConnections.SelectedConnection & "_FORMATS")
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Makes no changes when Con is Nothing. The MM ribbon is shown when the connection has a
    ''' non-empty SelectedProduct.
    ''' </summary>
    Private Sub CheckForMM(Con As ConnectionSchema)
        Try
            If Not Con Is Nothing Then
                If Con.DConnection.SelectedProduct <> "" Then
                    VDMMain.rbnMMOptions.Visible = True
                Else
                    VDMMain.rbnMMOptions.Visible = False
                End If
                ' Unlike SetConnection, this tests only Type, so a Caché match through ReturnType
                ' alone hides the Caché functions.
                If Con.DConnection.Type = "InterSystems Caché" Then
                    VDMMain.brlcCacheFunctions.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                Else
                    VDMMain.brlcCacheFunctions.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub


End Class
