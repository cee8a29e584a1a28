' Holds the shared state of the connection manager: lists of connections that are busy in each
' kind of background work, status flags, the binding tables, and three in-memory log tables. The
' ConnectionInUse overloads test whether a connection sits in any of the busy lists, and
' CheckConnectionInUse polls one of them until the connection frees up or the attempts run out.
' The log tables get a fixed column set plus scheduler columns. SetSchedulerLogJobColumns splits a
' raw job string into those scheduler columns, and ArrangeSchedulerLogColumns moves them next to
' "Connection". Option Compare Text makes string Select Case matching in this file
' case-insensitive.
Option Compare Text

Imports System.Net.Mail
Imports System.Text.Json
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports Microsoft.Data.SqlClient
Imports Microsoft.Web.WebView2.WinForms
Imports System.Runtime.InteropServices
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList
Imports DevExpress.Data.Filtering
Imports Newtonsoft.Json
Imports DevExpress.Utils

Partial Public Class ApplicationConnections

    Private m_BindingTable As DataTable
    Private m_BindingTableFiltered As DataTable
    ''' <summary>
    ''' Unlike BindingTable and BindingTableFiltered, the two transposed tables are not created by
    ''' the constructor, so they stay Nothing until something assigns them through their properties.
    ''' </summary>
    Private m_BindingTableFilteredTransposed As DataTable
    Private m_BindingTableSummaryTransposed As DataTable
    Private m_Connecting As Boolean
    Private m_SearchInProgress As Boolean
    Private m_SearchAbortRequested As Boolean
    Private m_MainLoading As Boolean
    Private m_MDSLoadedByView As Boolean
    Private m_MinorErrors As Integer
    Private m_MajorErrors As Integer
    ''' <summary>
    ''' These eight lists record connections that are busy in a particular operation. The
    ''' ConnectionInUse overloads check membership with List.Contains, so a match depends on
    ''' ConnectionSchema equality, which is reference equality unless the type overrides Equals.
    ''' </summary>
    Private m_ConnectionsInHeartbeat As List(Of ConnectionSchema)
    Private m_LoadingConnectionTables As List(Of ConnectionSchema)
    Private m_LoadingTableFields As List(Of ConnectionSchema)
    Private m_ConnectionsInSearch As List(Of ConnectionSchema)
    Private m_LoadingSchemas As List(Of ConnectionSchema)
    Private m_ConnectionsTryingToReopen As List(Of ConnectionSchema)
    Private m_ConnectionsTryingToOpen As List(Of ConnectionSchema)
    Private m_ConnectionsInLinking As List(Of ConnectionSchema)
    Private m_InThread As Boolean
    Private m_AddTableToList As Boolean
    Private m_AddTableToListName As String
    Private m_DeepSeeEngaged As Boolean
    Private m_OpenedByOpenConnection As Boolean
    Private m_IsAccess As Boolean
    ''' <summary>
    ''' This list is created at its declaration, while the constructor creates the other lists.
    ''' </summary>
    Private m_LoadSelected As New List(Of String)
    Private m_LoadSelection As Boolean

    ''' <summary>
    ''' The setter replaces the table built by InitiateServiceTable as it is, without adding any
    ''' columns to the new table.
    ''' </summary>
    Public Property ServiceLogs As DataTable
        Get
            Return m_ServiceLogs
        End Get
        Set(ByVal Value As DataTable)
            m_ServiceLogs = Value
        End Set
    End Property

    Public Property IsAccess As Boolean
        Get
            Return m_IsAccess
        End Get
        Set(ByVal value As Boolean)
            m_IsAccess = value
        End Set
    End Property

    Public Property OpenedByOpenConnection As Boolean
        Get
            Return m_OpenedByOpenConnection
        End Get
        Set(ByVal value As Boolean)
            m_OpenedByOpenConnection = value
        End Set
    End Property

    Public Property DBFileConnection As ConnectionSchema
        Get
            Return m_DBFileConnection
        End Get
        Set(ByVal value As ConnectionSchema)
            m_DBFileConnection = value
        End Set
    End Property

    Public Property InThread As Boolean
        Get
            Return m_InThread
        End Get
        Set(ByVal value As Boolean)
            m_InThread = value
        End Set
    End Property
    Public Property ConnectionsInLinking() As List(Of ConnectionSchema)
        Get
            Return m_ConnectionsInLinking
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            m_ConnectionsInLinking = Value
        End Set
    End Property
    Public Property ConnectionsTryingToOpen() As List(Of ConnectionSchema)
        Get
            Return m_ConnectionsTryingToOpen
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            m_ConnectionsTryingToOpen = Value
        End Set
    End Property
    Public Property ConnectionsTryingToReopen() As List(Of ConnectionSchema)
        Get
            Return m_ConnectionsTryingToReopen
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            m_ConnectionsTryingToReopen = Value
        End Set
    End Property

    Public Property LoadingSchemas() As List(Of ConnectionSchema)
        Get
            Return m_LoadingSchemas
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            m_LoadingSchemas = Value
        End Set
    End Property

    Public Property ConnectionsInSearch() As List(Of ConnectionSchema)
        Get
            Return m_ConnectionsInSearch
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            m_ConnectionsInSearch = Value
        End Set
    End Property

    Public Property LoadingTableFields() As List(Of ConnectionSchema)
        Get
            Return m_LoadingTableFields
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            m_LoadingTableFields = Value
        End Set
    End Property

    Public Property LoadingConnectionTables() As List(Of ConnectionSchema)
        Get
            Return m_LoadingConnectionTables
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            m_LoadingConnectionTables = Value
        End Set
    End Property

    Public Property ConnectionsInHeartbeat() As List(Of ConnectionSchema)
        Get
            Return m_ConnectionsInHeartbeat
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            m_ConnectionsInHeartbeat = Value
        End Set
    End Property

    Public Property MajorErrors() As Integer
        Get
            Return m_MajorErrors
        End Get
        Set(ByVal Value As Integer)
            m_MajorErrors = Value
        End Set
    End Property

    Public Property MinorErrors() As Integer
        Get
            Return m_MinorErrors
        End Get
        Set(ByVal Value As Integer)
            m_MinorErrors = Value
        End Set
    End Property
    Public Property MDSLoadedByView() As Boolean
        Get
            Return m_MDSLoadedByView
        End Get
        Set(ByVal Value As Boolean)
            m_MDSLoadedByView = Value
        End Set
    End Property
    Public Property SearchInProgress() As Boolean
        Get
            Return m_SearchInProgress
        End Get
        Set(ByVal Value As Boolean)
            m_SearchInProgress = Value
        End Set
    End Property
    Public Property SearchAbortRequested() As Boolean
        Get
            Return m_SearchAbortRequested
        End Get
        Set(ByVal Value As Boolean)
            m_SearchAbortRequested = Value
        End Set
    End Property
    Public Property MDSDatabaseConnection() As DatabaseConnection
        Get
            Return m_MDSDatabaseConnection
        End Get
        Set(ByVal Value As DatabaseConnection)
            m_MDSDatabaseConnection = Value
        End Set
    End Property
    Public Property Connecting() As Boolean
        Get
            Return m_Connecting
        End Get
        Set(ByVal Value As Boolean)
            m_Connecting = Value
        End Set
    End Property
    Public Property BindingTableFiltered() As DataTable
        Get
            Return m_BindingTableFiltered
        End Get
        Set(ByVal Value As DataTable)
            m_BindingTableFiltered = Value
        End Set
    End Property
    Public Property BindingTableFilteredTransposed() As DataTable
        Get
            Return m_BindingTableFilteredTransposed
        End Get
        Set(ByVal Value As DataTable)
            m_BindingTableFilteredTransposed = Value
        End Set
    End Property
    Public Property BindingTableSummaryTransposed() As DataTable
        Get
            Return m_BindingTableSummaryTransposed
        End Get
        Set(ByVal Value As DataTable)
            m_BindingTableSummaryTransposed = Value
        End Set
    End Property
    Public Property BindingTable() As DataTable
        Get
            Return m_BindingTable
        End Get
        Set(ByVal Value As DataTable)
            m_BindingTable = Value
        End Set
    End Property
    Public Property MainLoading() As Boolean
        Get
            Return m_MainLoading
        End Get
        Set(ByVal Value As Boolean)
            m_MainLoading = Value
        End Set
    End Property
    Public Property AddTableToList() As Boolean
        Get
            Return m_AddTableToList
        End Get
        Set(ByVal Value As Boolean)
            m_AddTableToList = Value
        End Set
    End Property
    Public Property AddTableToListName() As String
        Get
            Return m_AddTableToListName
        End Get
        Set(ByVal Value As String)
            m_AddTableToListName = Value
        End Set
    End Property
    Public Property DeepSeeEngaged() As Boolean
        Get
            Return m_DeepSeeEngaged
        End Get
        Set(ByVal Value As Boolean)
            m_DeepSeeEngaged = Value
        End Set
    End Property
    Public Property LoadSelected() As List(Of String)
        Get
            Return m_LoadSelected
        End Get
        Set(ByVal Value As List(Of String))
            m_LoadSelected = Value
        End Set
    End Property
    Public Property LoadSelection() As Boolean
        Get
            Return m_LoadSelection
        End Get
        Set(ByVal Value As Boolean)
            m_LoadSelection = Value
        End Set
    End Property
    ''' <summary>
    ''' Every busy list is created here, so the Contains calls in ConnectionInUse never run against
    ''' Nothing. The three log tables are built with their full column sets, including the scheduler
    ''' columns.
    ''' </summary>
    Public Sub New()

        m_Connections = New List(Of ConnectionSchema)

        m_Connection = New ConnectionSchema

        m_LogonConnection = New DatabaseConnection

        m_SelectedConnection = ""

        m_BindingTable = New DataTable

        m_BindingTableFiltered = New DataTable

        m_Connecting = False

        m_MDSDatabaseConnection = New DatabaseConnection

        InitiateSessionLogsTable()

        InitiateWRTable()

        InitiateServiceTable()

        MainLoading = False

        m_ConnectionsInHeartbeat = New List(Of ConnectionSchema)

        m_ConnectionsInSearch = New List(Of ConnectionSchema)

        m_LoadingTableFields = New List(Of ConnectionSchema)

        m_LoadingConnectionTables = New List(Of ConnectionSchema)

        m_LoadingSchemas = New List(Of ConnectionSchema)

        m_ConnectionsTryingToReopen = New List(Of ConnectionSchema)

        m_ConnectionsTryingToOpen = New List(Of ConnectionSchema)

        m_ConnectionsInLinking = New List(Of ConnectionSchema)

        m_AddTableToListName = ""

        m_DeepSeeEngaged = False

    End Sub
    ''' <summary>
    ''' Checks the eight busy lists in a fixed order. The first list that holds Con decides the
    ''' result, and only that list's reason is logged. If no list holds Con, the function ends
    ''' without a Return and gives False, the Boolean default, meaning the connection is free.
    ''' </summary>
    Public Function ConnectionInUse(ByVal Con As ConnectionSchema) As Boolean
        Try
            'Don't reopen while in the heartbeat
            If m_ConnectionsInHeartbeat.Contains(Con) Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from heartbeat.", False, "", "Info", EventNumber.ConnectionInUseHeartbeat, Con, Nothing)
                Return True
            End If
            'Don't reopen while trying to search for tables
            If m_ConnectionsInSearch.Contains(Con) Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from view search.", False, "", "Info", EventNumber.ConnectionInUseSearch, Con, Nothing)
                Return True
            End If

            'Don't reopen while trying to load fields 
            If m_LoadingTableFields.Contains(Con) Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from loading table fields.", False, "", "Info", EventNumber.ConnectionInUseLoadingTableFields, Con, Nothing)
                Return True
            End If

            'Don't reopen while trying to search for tables
            If m_LoadingConnectionTables.Contains(Con) Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from loading tables.", False, "", "Info", EventNumber.ConnectionInUseLoadingTables, Con, Nothing)
                Return True
            End If

            'Don't reopen while trying to load schemas
            If m_LoadingSchemas.Contains(Con) Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from loading schemas.", False, "", "Info", EventNumber.ConnectionInUseLoadingSchemas, Con, Nothing)
                Return True
            End If

            'Don't reopen while trying to already in the process of reopening
            If m_ConnectionsTryingToReopen.Contains(Con) Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from re-opening connection.", False, "", "Info", EventNumber.ConnectionInUseReopening, Con, Nothing)
                Return True
            End If

            'Don't reopen while trying to open
            If m_ConnectionsTryingToOpen.Contains(Con) Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from opening the connection.", False, "", "Info", EventNumber.ConnectionInUseOpening, Con, Nothing)
                Return True
            End If

            'Don't reopen while trying to link
            If m_ConnectionsInLinking.Contains(Con) Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from linking.", False, "", "Info", EventNumber.ConnectionInUseLinking, Con, Nothing)
                Return True
            End If

        Catch ex As Exception
            ' After the exception is logged the function also returns the default False, so a
            ' failed check reports the connection as free.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error checking Connections in use.", False, "", "Info", EventNumber.Development, Con, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Checks every connection named in Connections against the same eight lists and returns True
    ''' at the first busy one. An empty name list returns False. Each log entry is tagged with Con,
    ''' not with the named connection that was actually found busy.
    ''' </summary>
    Public Function ConnectionInUse(ByVal Con As ConnectionSchema, ByVal Connections As List(Of String)) As Boolean
        Try
            For Each ConnectionName In Connections

                ' Each name is resolved through the global AppConnections instance, but the lists
                ' checked are those of this instance.
                Dim ConCheck As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(ConnectionName)

                'Don't reopen while in the heartbeat
                If m_ConnectionsInHeartbeat.Contains(ConCheck) Then
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from heartbeat.", False, "", "Info", EventNumber.ConnectionInUseHeartbeat, Con, Nothing)
                    Return True
                End If
                'Don't reopen while trying to search for tables
                If m_ConnectionsInSearch.Contains(ConCheck) Then
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from view search.", False, "", "Info", EventNumber.ConnectionInUseSearch, Con, Nothing)
                    Return True
                End If

                'Don't reopen while trying to load fields 
                If m_LoadingTableFields.Contains(ConCheck) Then
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from loading table fields.", False, "", "Info", EventNumber.ConnectionInUseLoadingTableFields, Con, Nothing)
                    Return True
                End If

                'Don't reopen while trying to search for tables
                If m_LoadingConnectionTables.Contains(ConCheck) Then
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from loading tables.", False, "", "Info", EventNumber.ConnectionInUseLoadingTables, Con, Nothing)
                    Return True
                End If

                'Don't reopen while trying to load schemas
                If m_LoadingSchemas.Contains(ConCheck) Then
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from loading schemas.", False, "", "Info", EventNumber.ConnectionInUseLoadingSchemas, Con, Nothing)
                    Return True
                End If

                'Don't reopen while trying to already in the process of reopening
                If m_ConnectionsTryingToReopen.Contains(ConCheck) Then
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from re-opening connection.", False, "", "Info", EventNumber.ConnectionInUseReopening, Con, Nothing)
                    Return True
                End If

                'Don't reopen while trying to open
                If m_ConnectionsTryingToOpen.Contains(ConCheck) Then
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from opening the connection.", False, "", "Info", EventNumber.ConnectionInUseOpening, Con, Nothing)
                    Return True
                End If

                'Don't reopen while trying to link
                If m_ConnectionsInLinking.Contains(ConCheck) Then
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from linking.", False, "", "Info", EventNumber.ConnectionInUseLinking, Con, Nothing)
                    Return True
                End If
            Next

        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error checking Connections in use.", False, "", "Info", EventNumber.Development, Con, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Only table-field loading and heartbeat are checked, in that order. Any exception is
    ''' swallowed and the result is True, so the connection counts as busy.
    ''' </summary>
    Public Function ConnectionInUse(ByVal Con As ConnectionSchema, ByVal Tables As Boolean) As Boolean
        Try
            'Don't reopen while trying to load fields 
            If m_LoadingTableFields.Contains(Con) Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from loading table fields.", False, "", "Info", EventNumber.ConnectionInUseLoadingTableFields, Con, Nothing)
                Return True
            End If


            'Don't reopen while in the heartbeat
            If m_ConnectionsInHeartbeat.Contains(Con) Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use from heartbeat.", False, "", "Info", EventNumber.ConnectionInUseHeartbeat, Con, Nothing)
                Return True
            End If

        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Waits for Con to become free and returns False once it is free. It returns True if Con is
    ''' still busy after Attempts waits, or if an exception occurs. Tables chooses the narrow check,
    ''' which looks only at table-field loading and heartbeat, or the full eight-list check.
    ''' </summary>
    Public Function CheckConnectionInUse(ByVal Con As ConnectionSchema, ByVal Attempts As Integer, ByVal Message As String, ByVal Tables As Boolean) As Boolean

        Dim i As Integer

        Try
            If Tables = True Then
                i = 0
                ' The lists checked belong to GlobalVars.AppConnections, which need not be this
                ' instance.
                Do While GlobalVars.AppConnections.ConnectionInUse(Con, Tables)
                    ' For example, with Attempts = 3 and a connection that stays busy: checks at i
                    ' = 0, 1 and 2 each log and sleep, then the fourth check sees i = 3 and
                    ' returns True, after about 6 seconds. Attempts = 0 returns True on the first
                    ' busy check with no wait. A negative value never equals i, so the loop waits
                    ' until the connection frees.
                    If i = Attempts Then
                        Return True
                    Else
                        ' Message is appended directly after "available" with no separator, so
                        ' callers supply their own leading space or punctuation.
                        WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use, waiting for the connection to be available" & Message & ".", False, "", "Info", EventNumber.ConnectinInUseWaiting, Con, Nothing)
                        i += 1
                        ' Sleeps two seconds per retry and blocks the calling thread for the whole
                        ' wait.
                        Thread.Sleep(2000)
                    End If
                Loop
            Else
                i = 0
                Do While GlobalVars.AppConnections.ConnectionInUse(Con)
                    If i = Attempts Then
                        Return True
                    Else
                        WriteLog(ProcessID, RunInfo.View.ViewName, "Connection in use, waiting for the connection to be available" & Message & ".", False, "", "Info", EventNumber.ConnectinInUseWaiting, Con, Nothing)
                        i += 1
                        Thread.Sleep(2000)
                    End If
                Loop
            End If

        Catch ex As Exception
            'failed
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Builds an empty session log table. Every column except "Log Time" keeps the String type that
    ''' Columns.Add gives by default.
    ''' </summary>
    Public Sub InitiateSessionLogsTable()

        m_SessionLogs = New DataTable

        m_SessionLogs.Columns.Add("Log Time")
        ' The type is set right after the column is added, while the table still has no rows,
        ' which DataColumn requires for a type change.
        m_SessionLogs.Columns("Log Time").DataType = GetType(DateTime)
        m_SessionLogs.Columns.Add("Log Type")
        m_SessionLogs.Columns.Add("Version")

        m_SessionLogs.Columns.Add("Process")
        m_SessionLogs.Columns.Add("Sessions")
        m_SessionLogs.Columns.Add("Mem Usage")
        m_SessionLogs.Columns.Add("Available Memory")
        m_SessionLogs.Columns.Add("Total Memory")
        m_SessionLogs.Columns.Add("User")
        m_SessionLogs.Columns.Add("Workstation")
        m_SessionLogs.Columns.Add("ID")
        m_SessionLogs.Columns.Add("Type")
        m_SessionLogs.Columns.Add("Connection")
        m_SessionLogs.Columns.Add("Job")
        m_SessionLogs.Columns.Add("Message")
        AddSchedulerLogColumns(m_SessionLogs)

    End Sub

    ''' <summary>
    ''' Has the same layout as the session and service tables but without the three memory columns,
    ''' so "Connection" sits at ordinal 9 here.
    ''' </summary>
    Public Sub InitiateWRTable()

        m_WRLogs = New DataTable

        m_WRLogs.Columns.Add("Log Time")
        m_WRLogs.Columns("Log Time").DataType = GetType(DateTime)
        m_WRLogs.Columns.Add("Log Type")
        m_WRLogs.Columns.Add("Version")
        m_WRLogs.Columns.Add("Process")
        m_WRLogs.Columns.Add("Sessions")

        m_WRLogs.Columns.Add("User")
        m_WRLogs.Columns.Add("Workstation")
        m_WRLogs.Columns.Add("ID")
        m_WRLogs.Columns.Add("Type")
        m_WRLogs.Columns.Add("Connection")
        m_WRLogs.Columns.Add("Job")
        m_WRLogs.Columns.Add("Message")
        AddSchedulerLogColumns(m_WRLogs)


    End Sub

    ''' <summary>
    ''' Uses exactly the same columns as the session log table, so rows from either table line up
    ''' column by column.
    ''' </summary>
    Public Sub InitiateServiceTable()

        m_ServiceLogs = New DataTable

        m_ServiceLogs.Columns.Add("Log Time")
        m_ServiceLogs.Columns("Log Time").DataType = GetType(DateTime)
        m_ServiceLogs.Columns.Add("Log Type")
        m_ServiceLogs.Columns.Add("Version")

        m_ServiceLogs.Columns.Add("Process")
        m_ServiceLogs.Columns.Add("Sessions")
        m_ServiceLogs.Columns.Add("Mem Usage")
        m_ServiceLogs.Columns.Add("Available Memory")
        m_ServiceLogs.Columns.Add("Total Memory")
        m_ServiceLogs.Columns.Add("User")
        m_ServiceLogs.Columns.Add("Workstation")
        m_ServiceLogs.Columns.Add("ID")
        m_ServiceLogs.Columns.Add("Type")
        m_ServiceLogs.Columns.Add("Connection")
        m_ServiceLogs.Columns.Add("Job")
        m_ServiceLogs.Columns.Add("Message")
        AddSchedulerLogColumns(m_ServiceLogs)

    End Sub

    ''' <summary>
    ''' Adds the four scheduler columns only when they are missing, so calling it twice on the same
    ''' table is harmless. "Job" is not added here because every table built in this file already
    ''' has it.
    ''' </summary>
    Private Sub AddSchedulerLogColumns(ByVal table As DataTable)
        If Not table.Columns.Contains("Appointment/Master Job") Then table.Columns.Add("Appointment/Master Job")
        If Not table.Columns.Contains("Appointment Window") Then table.Columns.Add("Appointment Window")
        If Not table.Columns.Contains("View") Then table.Columns.Add("View")
        If Not table.Columns.Contains("Execution") Then table.Columns.Add("Execution")
    End Sub

    ''' <summary>
    ''' Strips prefix once from the start of value and returns the rest, or returns value unchanged
    ''' when it does not start with prefix. Nothing becomes "". For example, "Job: Nightly" with
    ''' prefix "Job: " gives "Nightly". The match is case-sensitive, because Option Compare Text
    ''' does not affect String.StartsWith.
    ''' </summary>
    Private Function RemoveLogFieldPrefix(ByVal value As String, ByVal prefix As String) As String
        If value Is Nothing Then Return ""
        If value.StartsWith(prefix) Then
            Return value.Substring(prefix.Length)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Treats a string as a view reference when it ends in ".vdm", or when it contains a Views
    ''' folder with either slash style. All three tests ignore case. Blank or Nothing input gives
    ''' False.
    ''' </summary>
    Private Function IsLogViewValue(ByVal value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False

        Return value.EndsWith(".vdm", StringComparison.OrdinalIgnoreCase) OrElse
               value.Contains("\Views\", StringComparison.OrdinalIgnoreCase) OrElse
               value.Contains("/Views/", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Parses the older "job: view" form. Both ByRef outputs are reset to "" first, so on failure
    ''' the caller always gets empty strings back.
    ''' </summary>
    Private Function TrySplitLegacyJobView(ByVal rawJob As String, ByRef jobName As String, ByRef viewName As String) As Boolean
        jobName = ""
        viewName = ""

        If String.IsNullOrWhiteSpace(rawJob) Then Return False

        ' Splits at the first ": " only. A drive colon such as "C:\" is followed by a backslash,
        ' not a space, so "Nightly: C:\Data\Views\Sales.vdm" gives job "Nightly" and view
        ' "C:\Data\Views\Sales.vdm". An index of 0 (no job text) or -1 (no separator) is rejected.
        Dim separatorIndex = rawJob.IndexOf(": ")
        If separatorIndex <= 0 Then Return False

        Dim possibleJob = rawJob.Substring(0, separatorIndex).Trim()
        Dim possibleView = rawJob.Substring(separatorIndex + 2).Trim()
        If String.IsNullOrWhiteSpace(possibleJob) OrElse Not IsLogViewValue(possibleView) Then Return False

        jobName = possibleJob
        viewName = possibleView
        Return True
    End Function

    ''' <summary>
    ''' Fills the Job and scheduler columns of row from one raw job string. The row's table must
    ''' already have "Job", "View" and the other scheduler columns, as AddSchedulerLogColumns
    ''' ensures, because the DataRow indexer throws for an unknown column name.
    ''' </summary>
    Private Sub SetSchedulerLogJobColumns(ByVal row As DataRow, ByVal rawJob As String)
        If row Is Nothing OrElse row.Table Is Nothing Then Return

        ' The raw string is stored first, so any format that is not recognised below still leaves
        ' the full text in "Job".
        row("Job") = rawJob

        If String.IsNullOrWhiteSpace(rawJob) Then Return
        ' Without " > " the string is tried first as legacy "job: view", then as a bare view path,
        ' in which case Job is cleared. Anything else keeps the raw text.
        If Not rawJob.Contains(" > ") Then
            Dim jobName As String = ""
            Dim viewName As String = ""
            If TrySplitLegacyJobView(rawJob, jobName, viewName) Then
                row("Job") = jobName
                row("View") = viewName
                Return
            End If

            If IsLogViewValue(rawJob) Then
                row("Job") = ""
                row("View") = rawJob
                Return
            End If
        Else

            ' For example, "Appointment: Weekly > Window: 08:00-09:00 > Job: Load > View:
            ' Sales.vdm" fills Appointment/Master Job "Weekly", Appointment Window "08:00-09:00",
            ' Job "Load" and View "Sales.vdm". If no Job or Schedule Job segment appears, "Job"
            ' keeps the whole raw string.
            Dim parts = rawJob.Split({" > "}, StringSplitOptions.None)

            For Each part In parts
                ' Splits each segment at its first colon only, so colons inside the value, such as
                ' times, are kept. Segments with no colon, or with a colon at position 0, are
                ' skipped.
                Dim separatorIndex = part.IndexOf(":")
                If separatorIndex > 0 Then
                    Dim label = part.Substring(0, separatorIndex).Trim()
                    Dim value = part.Substring(separatorIndex + 1).Trim()
                    ' Labels are compared case-insensitively under Option Compare Text. Unknown
                    ' labels are ignored, and a repeated label overwrites the earlier value.
                    Select Case label
                        Case "Appointment", "Master Job"
                            row("Appointment/Master Job") = value
                        Case "Window"
                            row("Appointment Window") = value
                        Case "Job", "Schedule Job"
                            row("Job") = value
                        Case "View"
                            row("View") = value
                        Case "Execution"
                            row("Execution") = value
                    End Select
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Moves the scheduler columns, plus "Job", into a block right after "Connection" in a fixed
    ''' order, skipping any that are missing. A table without "Connection" is left unchanged.
    ''' </summary>
    Private Sub ArrangeSchedulerLogColumns(ByVal table As DataTable)
        If table Is Nothing OrElse Not table.Columns.Contains("Connection") Then Return

        ' In the WR table "Connection" is at 9, so the block gets ordinals 10 to 14:
        ' Appointment/Master Job, Appointment Window, Job, View, Execution. "Message" is pushed to
        ' 15, the last position.
        Dim index As Integer = table.Columns("Connection").Ordinal + 1
        For Each columnName In {"Appointment/Master Job", "Appointment Window", "Job", "View", "Execution"}
            If table.Columns.Contains(columnName) Then
                table.Columns(columnName).SetOrdinal(index)
                index += 1
            End If
        Next
    End Sub

End Class
