' Loads the application's log files into three in-memory tables and keeps the connection list, the
' selected connection and the main window's connection-dependent controls in step. ReadLogs
' prepares the tables, reads each file whose creation date lies in the range picked on VDMMain,
' splits each line into " | " fields, sends it to the web-request, service or session table by
' marker text, and then filters the session and service tables on Log Time. SetConnection stores
' the chosen name, looks the connection up through AppConnections, and switches VDMMain controls
' by the connection's Type and ReturnType. It then calls SetConnectionStatusAndInfo and, unless
' DeepSeeEngaged is set, goes on to CheckForMM, ReadHistoricalLinks and the per-connection field
' formats. Clear closes open connections and resets the list, logon connection and selection.
' Option Compare Text makes the =, <> and Select Case string tests in this file case-insensitive,
' but not String.Contains or Replace.
Option Compare Text

Imports Microsoft.Data.SqlClient

Partial Public Class ApplicationConnections

    ''' <summary>
    ''' Every error is swallowed by the outer Try, so a failure partway through leaves the tables
    ''' holding only what was parsed so far, and the caller gets no report of it.
    ''' </summary>
    Public Sub ReadLogs()
        Try
            'Read all logfiles and parse fields
            'If the logfile creation date is inside the selected range, add to list
            Dim VDMDI As New IO.DirectoryInfo(GlobalVars.VDMSettings.LogsDirectory)
            ' GetFiles with no arguments lists only files directly in LogsDirectory, not files in
            ' its subfolders.
            Dim VDMFI() As IO.FileInfo = VDMDI.GetFiles

            ' Rows built below write to columns 0 through 11 of the web-request table and 0
            ' through 14 of the other two tables. Those columns must exist before the loop, or
            ' every line fails in its own Try and is dropped.
            InitiateSessionLogsTable()
            InitiateWRTable()
            InitiateServiceTable()

            Try
                Dim exLogDays As Integer = VDMMain.TxtLogDays.Text
            Catch ex As Exception

            End Try

            For Each fi As IO.FileInfo In VDMFI
                ' Files are chosen by creation date, not by the timestamps inside them, and both
                ' bounds are inclusive. A file created before the start date is skipped whole,
                ' even if it holds later lines.
                If fi.CreationTime.Date >= VDMMain.DTPLogStartDate.EditValue.Date Then
                    If fi.CreationTime.Date <= VDMMain.DTPLogEndDate.EditValue Then
                        ' The whole file is read into memory as lines before any line is parsed.
                        Dim CurrentFile() As String = ReadSharedLines(fi.FullName)
                        For Each LogLine As String In CurrentFile
                            ' The per-line Try drops only the failing line. For example, a field
                            ' "Log Type" with no colon matches a Case below, Col(1) is out of
                            ' range, and the half-built row is discarded because Rows.Add is never
                            ' reached.
                            Try
                                ' A line "T | A | QuaneVo | Log Type: Info" becomes four
                                ' fields, with the date/time in field 0.
                                Dim Table() As String = Split(LogLine, " | ", -1, CompareMethod.Text)
                                ' Lines with fewer than four fields are ignored, since fields 2
                                ' and 3 are tested next. "a | b | c" splits into three fields and
                                ' is skipped.
                                If Table.Count > 3 Then


                                    ' Web-request lines are those whose field 2 or 3 contains "Web
                                    ' API Request" or "QuaneVo". Contains is case-sensitive even
                                    ' under Option Compare Text, so "quanevo" would fall through
                                    ' to the later branches.
                                    If Table(3).Contains("Web API Request") Or Table(2).Contains("QuaneVo") Or Table(2).Contains("Web API Request") Or
                                        Table(3).Contains("QuaneVo") Then

                                        Dim wrLogRow As DataRow = m_WRLogs.NewRow

                                        wrLogRow(0) = Table(0).Trim  'date/time

                                        ' Each field, field 0 included, is keyed by its text
                                        ' before the first colon. Field 0 holds the date/time, so
                                        ' its key matches no Case and it adds nothing here.
                                        For Each Item As String In Table
                                            Dim Col() As String = Item.Split(":", StringSplitOptions.None)

                                            ' Because of Option Compare Text, "log type" or "LOG
                                            ' TYPE" would match these cases too.
                                            Select Case Col(0).Trim
                                                Case "Log Type"
                                                    wrLogRow(1) = Col(1).Trim
                                                Case "Version"
                                                    wrLogRow(2) = Col(1).Trim
                                                Case "Process ID"
                                                    wrLogRow(3) = Col(1).Trim
                                                Case "Sessions Open"
                                                    wrLogRow(4) = Col(1).Trim
                                                Case "User"
                                                    wrLogRow(5) = Col(1).Trim
                                                Case "Workstation"
                                                    wrLogRow(6) = Col(1).Trim
                                                Case "Log ID"
                                                    wrLogRow(7) = Col(1).Trim
                                                Case "Type"
                                                    wrLogRow(8) = Col(1).Trim
                                                Case "Connection Information"
                                                    'added with sql logs 
                                                Case "Name"
                                                    ' Col(1) stops at the next colon, and the Replace
                                                    ' removes a trailing server part. "Name: Sales,
                                                    ' Server: X" gives Col(1) " Sales, Server", which
                                                    ' becomes "Sales".
                                                    wrLogRow(9) = Col(1).Trim.Replace(", Server", "")
                                                Case "Location"
                                                    'wr does not use location
                                                Case "Message"
                                                    ' The whole field is used here instead of Col(1), so
                                                    ' colons inside the text survive. "Message: at 10:15
                                                    ' failed" stores "at 10:15 failed", where Col(1)
                                                    ' would give only " at 10". Message and Error share
                                                    ' column 11, so the one that comes later on the line
                                                    ' wins.
                                                    wrLogRow(11) = Item.Replace("Message: ", "")
                                                Case "Error"
                                                    wrLogRow(11) = Item.Replace("Error: ", "")
                                                Case "Job"
                                                    ' Job is the one key whose columns are filled by
                                                    ' helpers. The same two calls appear in all three
                                                    ' branches.
                                                    SetSchedulerLogJobColumns(wrLogRow, RemoveLogFieldPrefix(Item, "Job: "))

                                            End Select
                                        Next
                                        ' For QuaneVo lines, fields 4 onward are joined
                                        ' without separators, and an empty field becomes "||".
                                        ' Fields "x", "", "y" give "x||y".
                                        If Table(2).Contains("QuaneVo") Then
                                            If Table.Count > 5 Then
                                                ' For QuaneVo lines with six or more fields, this
                                                ' overwrites any Message or Error value set in the
                                                ' loop. Column 11 is reset first so the appends
                                                ' start from empty.
                                                wrLogRow(11) = ""
                                                For i = 4 To Table.Count - 1
                                                    Dim colval As String = Table(i)
                                                    If colval = "" Then
                                                        colval = "||"
                                                    End If
                                                    wrLogRow(11) = wrLogRow(11) & colval
                                                Next
                                            ElseIf Table.Count > 4 Then
                                                ' With exactly five fields, field 4 is copied as is.
                                                ' With four fields, the value from the loop is kept.
                                                wrLogRow(11) = Table(4)
                                            End If

                                        End If
                                        ' A new row's column holds DBNull until it is set, so any
                                        ' web-request line without a "Type:" field, QuaneVo or
                                        ' not, is labelled "QuaneVo".
                                        If IsDBNull(wrLogRow(8)) Then
                                            wrLogRow(8) = "QuaneVo"
                                        End If
                                        m_WRLogs.Rows.Add(wrLogRow)

                                    ElseIf Table(3).Contains("Scheduler Service") Or Table(2).Contains("Scheduler Service") Or Table(2).Contains("Scheduler Service") Or (Table.Count > 11 AndAlso Table(11).Contains("Service")) Then

                                        ' Service and session rows share one layout: Log Type
                                        ' through Sessions Open in 0–3, memory in 5–7, User
                                        ' through Name in 8–12, and Message or Error in 14. No
                                        ' Case here writes column 13.
                                        Dim serviceLogRow As DataRow = m_ServiceLogs.NewRow

                                        serviceLogRow(0) = Table(0).Trim ' data/time

                                        For Each Item As String In Table
                                            Dim Col() As String = Item.Split(":", StringSplitOptions.None)

                                            Select Case Col(0).Trim
                                                Case "Log Type"
                                                    serviceLogRow(1) = Col(1).Trim
                                                Case "Version"
                                                    serviceLogRow(2) = Col(1).Trim
                                                Case "Process ID"
                                                    serviceLogRow(3) = Col(1).Trim
                                                Case "Sessions Open"
                                                    serviceLogRow(4) = Col(1).Trim
                                                Case "User"
                                                    serviceLogRow(8) = Col(1).Trim
                                                Case "Workstation"
                                                    serviceLogRow(9) = Col(1).Trim
                                                Case "Log ID"
                                                    serviceLogRow(10) = Col(1).Trim
                                                Case "Type"
                                                    serviceLogRow(11) = Col(1).Trim
                                                Case "Connection Information"
                                                    'added with sql logs 
                                                Case "Name"
                                                    serviceLogRow(12) = Col(1).Trim.Replace(", Server", "")
                                                Case "Location"

                                                Case "Message"
                                                    serviceLogRow(14) = Item.Replace("Message: ", "")
                                                Case "Error"
                                                    serviceLogRow(14) = Item.Replace("Error: ", "")
                                                Case "Job"
                                                    SetSchedulerLogJobColumns(serviceLogRow, RemoveLogFieldPrefix(Item, "Job: "))
                                                Case "Mem Usage"
                                                    ' The memory fields also keep the whole field text
                                                    ' after the prefix is removed, so a value that
                                                    ' contains a colon is not cut short.
                                                    serviceLogRow(5) = Item.Replace("Mem Usage: ", "")
                                                Case "Available Memory"
                                                    serviceLogRow(6) = Item.Replace("Available Memory: ", "")
                                                Case "Total Memory"
                                                    serviceLogRow(7) = Item.Replace("Total Memory: ", "")
                                            End Select

                                        Next
                                        m_ServiceLogs.Rows.Add(serviceLogRow)

                                    Else

                                        ' Any line with at least four fields that matched neither
                                        ' marker becomes a session row, with the same column
                                        ' mapping as the service branch.
                                        Dim sessionLogRow As DataRow = m_SessionLogs.NewRow
                                        sessionLogRow(0) = Table(0).Trim 'date/time

                                        For Each Item As String In Table
                                            Dim Col() As String = Item.Split(":", StringSplitOptions.None)

                                            Select Case Col(0).Trim
                                                Case "Log Type"
                                                    sessionLogRow(1) = Col(1).Trim
                                                Case "Version"
                                                    sessionLogRow(2) = Col(1).Trim
                                                Case "Process ID"
                                                    sessionLogRow(3) = Col(1).Trim
                                                Case "Sessions Open"
                                                    sessionLogRow(4) = Col(1).Trim
                                                Case "User"
                                                    sessionLogRow(8) = Col(1).Trim
                                                Case "Workstation"
                                                    sessionLogRow(9) = Col(1).Trim
                                                Case "Log ID"
                                                    sessionLogRow(10) = Col(1).Trim
                                                Case "Type"
                                                    sessionLogRow(11) = Col(1).Trim
                                                Case "Connection Information"
                                                    'added with sql logs 
                                                Case "Name"
                                                    sessionLogRow(12) = Col(1).Trim.Replace(", Server", "")
                                                Case "Location"

                                                Case "Message"
                                                    sessionLogRow(14) = Item.Replace("Message: ", "")
                                                Case "Error"
                                                    sessionLogRow(14) = Item.Replace("Error: ", "")
                                                Case "Job"
                                                    SetSchedulerLogJobColumns(sessionLogRow, RemoveLogFieldPrefix(Item, "Job: "))
                                                Case "Mem Usage"
                                                    sessionLogRow(5) = Item.Replace("Mem Usage: ", "")
                                                Case "Available Memory"
                                                    sessionLogRow(6) = Item.Replace("Available Memory: ", "")
                                                Case "Total Memory"
                                                    sessionLogRow(7) = Item.Replace("Total Memory: ", "")
                                            End Select

                                        Next
                                        m_SessionLogs.Rows.Add(sessionLogRow)
                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                        Next

                    End If
                End If
            Next


            'removing rows outside of desired range
            Dim dv = New DataView(m_SessionLogs)
            ' Only session and service rows are filtered by time. Web-request rows keep every line
            ' from the selected files.
            dv.RowFilter = "[Log Time] >= '" & VDMMain.DTPLogStartDate.EditValue & "' AND [Log Time] <= '" & VDMMain.DTPLogEndDate.EditValue & "'"
            ' ToTable builds a new table and replaces the field. Anyone holding the old table from
            ' before this call still sees the unfiltered rows.
            m_SessionLogs = dv.ToTable()

            dv = New DataView(m_ServiceLogs)
            dv.RowFilter = "[Log Time] >= '" & VDMMain.DTPLogStartDate.EditValue & "' AND [Log Time] <= '" & VDMMain.DTPLogEndDate.EditValue & "'"
            m_ServiceLogs = dv.ToTable()

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Plain accessors. Assigning a table replaces the one that ReadLogs fills and filters.
    ''' </summary>
    Public Property WRLogs() As DataTable
        Get
            Return m_WRLogs
        End Get
        Set(ByVal value As DataTable)
            m_WRLogs = value
        End Set
    End Property

    Public Property SessionLogs() As DataTable
        Get
            Return m_SessionLogs
        End Get
        Set(ByVal value As DataTable)
            m_SessionLogs = value
        End Set
    End Property

    ''' <summary>
    ''' Setting either connection property only stores the reference. It neither opens nor closes
    ''' the connection.
    ''' </summary>
    Public Property MDSConnection() As SqlConnection
        Get
            Return m_MDSConnection
        End Get
        Set(ByVal Value As SqlConnection)
            m_MDSConnection = Value
        End Set
    End Property

    Public Property MDSDBFilesConnection() As SqlConnection
        Get
            Return m_MDSDBFilesConnection
        End Get
        Set(ByVal Value As SqlConnection)
            m_MDSDBFilesConnection = Value
        End Set
    End Property
    ''' <summary>
    ''' Closes connections before the list is dropped. Connections of the four listed types are
    ''' skipped, and their Connection is left as it is.
    ''' </summary>
    Public Sub Clear()
        Try
            'Make sure that we close all of the connections
            'before we delete the object

            For Each ConX As ConnectionSchema In m_Connections
                ' Entries with no connection object are skipped, so a Nothing Connection does not
                ' throw.
                If ConX.DConnection.Connection IsNot Nothing Then
                    If ConX.DConnection.Type <> "RevQ SaaS" AndAlso ConX.DConnection.Type <> "InterProse ACE" AndAlso
                        ConX.DConnection.Type <> "InterSystems DeepSee" AndAlso ConX.DConnection.Type <> "InterSystems IRIS BI" Then
                        Try
                            ' Only an Open connection is closed and released. A connection in any
                            ' other state keeps its reference. If Close throws, the reference is
                            ' still cleared so the loop can go on.
                            If ConX.DConnection.Connection.State = ConnectionState.Open Then
                                ConX.DConnection.Connection.Close()
                                ConX.DConnection.Connection = Nothing
                            End If
                        Catch ex As Exception
                            ConX.DConnection.Connection = Nothing
                        End Try
                    End If
                End If
            Next

            ' A new list replaces the old one rather than clearing it, so code holding the old
            ' list still sees its entries.
            m_Connections = New List(Of ConnectionSchema)
            m_LogonConnection = New DatabaseConnection
            m_SelectedConnection = ""
        Catch ex As Exception

        End Try
    End Sub
    Public Property OriginalConnection() As String
        Get
            Return m_OriginalConnection
        End Get
        Set(ByVal Value As String)
            m_OriginalConnection = Value
        End Set
    End Property
    Public Property FirstConnection() As String
        Get
            Return m_FirstConnection
        End Get
        Set(ByVal Value As String)
            m_FirstConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the stored name changes. None of SetConnection's UI updates run here.
    ''' </summary>
    Public Sub SetToFirstConnection()
        m_SelectedConnection = m_FirstConnection
    End Sub

    ''' <summary>
    ''' Reads the provider's DataSourceInformation schema, where item 1 is the product name and item
    ''' 2 is its version, and shows them as "(name - version)". The PostgreSQL flag is only ever set
    ''' here, never cleared. ODBC connections are skipped.
    ''' </summary>
    Private Sub UpdateConnectionInfo()
        Try
            If AppConnections.ReturnConnection(AppConnections.SelectedConnection).DConnection.Type <> "Microsoft OLE DB for ODBC" Then

                Dim dt As DataTable = AppConnections.ReturnConnection(AppConnections.SelectedConnection).DConnection.Connection.GetSchema("DataSourceInformation")
                Dim dbProviderName As String = dt.Rows(0).Item(1)
                Dim dbProviderVersion As String = dt.Rows(0).Item(2)
                ConnectionVersion = "(" & dbProviderName & " - " & dbProviderVersion & ")"

                If dbProviderName.ToUpper.Contains("POSTGRESQL") Then
                    AppConnections.ReturnConnection(AppConnections.SelectedConnection).DConnection.PostgreSQL = True
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    Public Sub SetConnection(ByVal Name As String)

        ' The name is stored first, and the connection is then looked up through the shared
        ' AppConnections instance.
        m_SelectedConnection = Name
        Dim ConnectionCollection As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)

        If ConnectionCollection IsNot Nothing Then


            ' DeepSeeEngaged is true only for the two InterSystems BI types. It later decides
            ' whether the method stops early after the cube layout is set up.
            If ConnectionCollection.DConnection.Type = "InterSystems DeepSee" Then
                AppConnections.DeepSeeEngaged = True
            ElseIf ConnectionCollection.DConnection.Type = "InterSystems IRIS BI" Then
                AppConnections.DeepSeeEngaged = True
            Else
                AppConnections.DeepSeeEngaged = False
            End If

            If ConnectionCollection.DConnection.Type = "MS Access" Then
                AppConnections.IsAccess = True
            Else : AppConnections.IsAccess = False
            End If

            ' The Caché and IRIS family is matched on Type or ReturnType. For this family the
            ' description column is captioned by whether the connection is FACS.
            If ConnectionCollection.DConnection.Type = "InterSystems Caché" OrElse
                                ConnectionCollection.DConnection.ReturnType = "InterSystems Caché" OrElse
                                ConnectionCollection.DConnection.ReturnType = "InterSystems Cache" OrElse
                                 ConnectionCollection.DConnection.ReturnType = "Cache Client" OrElse
                                ConnectionCollection.DConnection.ReturnType = "Cache" OrElse
                               ConnectionCollection.DConnection.ReturnType = "InterSystems IRIS" Then

                If ConnectionCollection.ConnectionIsFACS Then
                    VDMMain.tvColumnDescription.Caption = "FACS Field"
                Else
                    VDMMain.tvColumnDescription.Caption = "Description"
                End If


                ' The column and its headers are shown only if they were hidden, so a visible
                ' column is left alone.
                If VDMMain.tvColumnDescription.Visible = False Then
                    VDMMain.tvColumnDescription.Visible = True
                    VDMMain.tvFiles.OptionsView.ShowColumns = True
                End If


            Else
                If ConnectionCollection.DConnection.Type = "Oracle" Then
                    VDMMain.tvColumnDescription.Caption = "Description"
                    VDMMain.tvColumnDescription.Visible = True
                    VDMMain.tvFiles.OptionsView.ShowColumns = True
                Else

                    ' For every other type the description column is hidden, but column headers
                    ' stay on.
                    VDMMain.tvColumnDescription.Visible = False
                    VDMMain.tvFiles.OptionsView.ShowColumns = True

                End If
            End If

            ' This runs after the block above, so for Datasent the "ID" caption and visible column
            ' win over what was set there.
            If ConnectionCollection.DConnection.Type = "Datasent" Then
                VDMMain.tvColumnDescription.Caption = "ID"
                VDMMain.tvColumnDescription.Visible = True
                VDMMain.tvFiles.OptionsView.ShowColumns = True
            End If

            ' The QuaneVo block below may set this again from ReturnType, so it must stay
            ' after this step.
            If ConnectionCollection.DConnection.Type = "Rocket U2" Then
                VDMMain.ChkUseTableAlias.Enabled = False
            Else
                VDMMain.ChkUseTableAlias.Enabled = True
            End If
            ' Both branches refresh the ACE data type option after the flags above are set.
            VDMMain.UpdateAceDataTypeOptionVisibility()
        Else
            ' With no matching connection only DeepSee is turned off. IsAccess and the column
            ' settings keep their earlier values.
            GlobalVars.AppConnections.DeepSeeEngaged = False
            VDMMain.UpdateAceDataTypeOptionVisibility()
        End If

        ' Called even when the lookup returned Nothing, so SetConnectionStatusAndInfo must accept
        ' Nothing.
        SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), True)


        If ConnectionCollection IsNot Nothing Then
            ' PrepUDFS runs every time a QuaneVo connection is selected. When there is no
            ' connection, the ribbon page keeps its earlier visibility.
            If ConnectionCollection.DConnection.Type = "QuaneVo" Then
                VDMMain.QuaneVoRibbonPage.Visible = True
                VDMMain.PrepUDFS()
                VDMMain.BarSubDefinedFields.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                If ConnectionCollection.DConnection.ReturnType = "Rocket U2" Then
                    VDMMain.ChkUseTableAlias.Enabled = False
                Else
                    VDMMain.ChkUseTableAlias.Enabled = True
                End If


            Else
                VDMMain.QuaneVoRibbonPage.Visible = False
                VDMMain.BarSubDefinedFields.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            End If
        End If

        ' The DeepSee layout swaps the field list for the cube controls, and Exit Sub skips
        ' CheckForMM, the historical links and the field formats.
        If AppConnections.DeepSeeEngaged = True Then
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
            CheckForMM(AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End If


        ReadHistoricalLinks()
        Try
            ' The path is a plain concatenation, so DefaultFormatDirectory must end with a
            ' separator. "Formats\" and "Sales" give "Formats\Sales_FORMATS". If the file is
            ' missing, FieldFormats keeps the previous connection's formats.
            If IO.File.Exists(GlobalVars.VDMSettings.DefaultFormatDirectory & AppConnections.SelectedConnection & "_FORMATS") Then
                GlobalVars.FieldFormats = IO.File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormatDirectory & AppConnections.SelectedConnection & "_FORMATS")
            End If

        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Shows the MM options ribbon when a product is selected. The Caché functions show only when
    ''' Type itself is "InterSystems Caché", whatever the ReturnType. A Nothing connection changes
    ''' nothing.
    ''' </summary>
    Private Sub CheckForMM(ByVal Con As ConnectionSchema)
        Try
            If Con IsNot Nothing Then

                If Con.DConnection.SelectedProduct <> "" Then
                    VDMMain.rbnMMOptions.Visible = True
                Else
                    VDMMain.rbnMMOptions.Visible = False
                End If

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
