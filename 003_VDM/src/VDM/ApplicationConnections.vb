' Keeps the application's connection state in one partial class: the known connection schemas,
' binding tables, metadata-source SQL connections, status flags and error counters, each exposed
' through a plain get/set property. Eight queue lists record which connections are busy with
' heartbeat, search, field, table or schema loading, opening, reopening or linking. The
' ConnectionInUse overloads test a connection against those lists and log a status code for the
' first list that holds it. CheckConnectionInUse repeats that test every two seconds until the
' connection is free or the attempt limit runs out. The constructor builds the log, WR and service
' tables and clears MainLoading.
Imports VDM
Imports System.Data.SqlClient
Imports InterSystems.Data.CacheClient
Imports InterSystems.Data.IRISClient
Imports Newtonsoft.Json
Imports U2.Data.Client
Imports Oracle.ManagedDataAccess.Client
Imports System.Data.OleDb

Namespace VDM
Partial Public Class ApplicationConnections
    ''' <summary>
    ''' Backing fields for the properties below; fields created with New start empty but usable,
    ''' while the rest start as Nothing (or False, zero or an empty string for value types and
    ''' initialised strings).
    ''' </summary>
    Private _LoadSelected As New List(Of String)
    Private _ConnectionList As New List(Of ConnectionSchema)
    Private _SelConnection As New ConnectionSchema
    Private _CurrentConnection As New DatabaseConnection
    Private _CurrentConnectionString As String = ""

    ''' <summary>
    ''' BindingTable and BindingTableFiltered start as empty tables, but the two transposed tables
    ''' stay Nothing until something assigns them, so readers must allow for Nothing there.
    ''' </summary>
    Private _BindingTableFiltered As New DataTable
    Private _BindingTableFilteredTransposed As DataTable
    Private _BindingTableSummaryTransposed As DataTable
    Private _BindingTable As New DataTable
    Private _Connecting As Boolean = False
    Private _SQLMDSconnString As String
    ''' <summary>
    ''' _MetadataSource is a new SqlConnection with no connection string, so it is not open and
    ''' needs a string before Open can succeed; _MetadataServer starts as Nothing.
    ''' </summary>
    Private _MetadataSource As SqlConnection = New SqlConnection
    Private _MetadataServer As SqlConnection
    Private _MDSDatabaseConnection As New DatabaseConnection
    Private _DsDataTable As DataTable
    Private _FieldDataTable As DataTable
    Private _SearchInProgress As Boolean
    Private _MainLoading As Boolean
    Private _MDSLoadedByView As Boolean
    Private _RepositoryName As String

    ''' <summary>
    ''' Both error counters start at zero and change here only through the MinorErrors and
    ''' MajorErrors properties.
    ''' </summary>
    Private _MinorErrors As Integer
    Private _MajorErrors As Integer

#Region "QueueCollections"
    ''' <summary>
    ''' Each queue list holds the connections currently busy with one kind of work; a connection
    ''' left in any list keeps ConnectionInUse returning True, so CheckConnectionInUse will time out
    ''' on it.
    ''' </summary>
    Private _ConnectionsInHeartbeat As New List(Of ConnectionSchema)
    Private _ConnectionsInSearch As New List(Of ConnectionSchema)
    Private _LoadingTableFields As New List(Of ConnectionSchema)
    Private _LoadingConnectionTables As New List(Of ConnectionSchema)
    Private _LoadingSchemas As New List(Of ConnectionSchema)
    Private _ConnectionsTryingToReopen As New List(Of ConnectionSchema)
    Private _ConnectionsTryingToOpen As New List(Of ConnectionSchema)
    Private _ConnectionsInLinking As New List(Of ConnectionSchema)
#End Region
    Private _InThread As Boolean = False
    Private _DBFileConnection As ConnectionSchema
    Private _AddTableToList As Boolean
    Private _AddTableToListName As String = ""
    Private _DeepSeeEngaged As Boolean = False
    Private _OpenedByOpenConnection As Boolean = False
    Private _IsAccess As Boolean
    Private _ServiceLogs As DataTable
    Private _LoadSelection As Boolean


    ''' <summary>
    ''' Builds the session-log, WR and service tables through their initialisers first, so they
    ''' exist as soon as the instance does, then sets MainLoading to False.
    ''' </summary>
    Public Sub New()
        InitiateSessionLogsTable()
        InitiateWRTable()
        InitiateServiceTable()
        MainLoading = False
    End Sub
#Region "Properties"
    Public Property ServiceLogs() As DataTable
        Get
            Return _ServiceLogs
        End Get
        Set(ByVal Value As DataTable)
            _ServiceLogs = Value
        End Set
    End Property
    Public Property IsAccess() As Boolean
        Get
            Return _IsAccess
        End Get
        Set(ByVal Value As Boolean)
            _IsAccess = Value
        End Set
    End Property
    Public Property OpenedByOpenConnection() As Boolean
        Get
            Return _OpenedByOpenConnection
        End Get
        Set(ByVal Value As Boolean)
            _OpenedByOpenConnection = Value
        End Set
    End Property
    Public Property DBFileConnection() As ConnectionSchema
        Get
            Return _DBFileConnection
        End Get
        Set(ByVal Value As ConnectionSchema)
            _DBFileConnection = Value
        End Set
    End Property
    Public Property InThread() As Boolean
        Get
            Return _InThread
        End Get
        Set(ByVal Value As Boolean)
            _InThread = Value
        End Set
    End Property
    Public Property BindingTableFiltered() As DataTable
        Get
            Return _BindingTableFiltered
        End Get
        Set(ByVal Value As DataTable)
            _BindingTableFiltered = Value
        End Set
    End Property
    Public Property BindingTableFilteredTransposed() As DataTable
        Get
            Return _BindingTableFilteredTransposed
        End Get
        Set(ByVal Value As DataTable)
            _BindingTableFilteredTransposed = Value
        End Set
    End Property
    Public Property BindingTableSummaryTransposed() As DataTable
        Get
            Return _BindingTableSummaryTransposed
        End Get
        Set(ByVal Value As DataTable)
            _BindingTableSummaryTransposed = Value
        End Set
    End Property
    Public Property BindingTable() As DataTable
        Get
            Return _BindingTable
        End Get
        Set(ByVal Value As DataTable)
            _BindingTable = Value
        End Set
    End Property
    Public Property Connecting() As Boolean
        Get
            Return _Connecting
        End Get
        Set(ByVal Value As Boolean)
            _Connecting = Value
        End Set
    End Property
    Public Property MDSDatabaseConnection() As DatabaseConnection
        Get
            Return _MDSDatabaseConnection
        End Get
        Set(ByVal Value As DatabaseConnection)
            _MDSDatabaseConnection = Value
        End Set
    End Property
    Public Property SearchInProgress() As Boolean
        Get
            Return _SearchInProgress
        End Get
        Set(ByVal Value As Boolean)
            _SearchInProgress = Value
        End Set
    End Property
    Public Property MDSLoadedByView() As Boolean
        Get
            Return _MDSLoadedByView
        End Get
        Set(ByVal Value As Boolean)
            _MDSLoadedByView = Value
        End Set
    End Property
    Public Property MinorErrors() As Integer
        Get
            Return _MinorErrors
        End Get
        Set(ByVal Value As Integer)
            _MinorErrors = Value
        End Set
    End Property
    Public Property MajorErrors() As Integer
        Get
            Return _MajorErrors
        End Get
        Set(ByVal Value As Integer)
            _MajorErrors = Value
        End Set
    End Property
    ''' <summary>
    ''' The list properties return the field itself, so adding or removing through them changes the
    ''' shared queue state that ConnectionInUse reads; a setter replaces the whole list, and later
    ''' checks see only the new one.
    ''' </summary>
    Public Property ConnectionsInHeartbeat() As List(Of ConnectionSchema)
        Get
            Return _ConnectionsInHeartbeat
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            _ConnectionsInHeartbeat = Value
        End Set
    End Property
    Public Property LoadingConnectionTables() As List(Of ConnectionSchema)
        Get
            Return _LoadingConnectionTables
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            _LoadingConnectionTables = Value
        End Set
    End Property
    Public Property LoadingTableFields() As List(Of ConnectionSchema)
        Get
            Return _LoadingTableFields
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            _LoadingTableFields = Value
        End Set
    End Property
    Public Property ConnectionsInSearch() As List(Of ConnectionSchema)
        Get
            Return _ConnectionsInSearch
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            _ConnectionsInSearch = Value
        End Set
    End Property
    Public Property LoadingSchemas() As List(Of ConnectionSchema)
        Get
            Return _LoadingSchemas
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            _LoadingSchemas = Value
        End Set
    End Property
    Public Property ConnectionsTryingToReopen() As List(Of ConnectionSchema)
        Get
            Return _ConnectionsTryingToReopen
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            _ConnectionsTryingToReopen = Value
        End Set
    End Property
    Public Property ConnectionsTryingToOpen() As List(Of ConnectionSchema)
        Get
            Return _ConnectionsTryingToOpen
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            _ConnectionsTryingToOpen = Value
        End Set
    End Property
    Public Property ConnectionsInLinking() As List(Of ConnectionSchema)
        Get
            Return _ConnectionsInLinking
        End Get
        Set(ByVal Value As List(Of ConnectionSchema))
            _ConnectionsInLinking = Value
        End Set
    End Property
    Public Property MainLoading() As Boolean
        Get
            Return _MainLoading
        End Get
        Set(ByVal Value As Boolean)
            _MainLoading = Value
        End Set
    End Property
    Public Property AddTableToList() As Boolean
        Get
            Return _AddTableToList
        End Get
        Set(ByVal Value As Boolean)
            _AddTableToList = Value
        End Set
    End Property
    Public Property AddTableToListName() As String
        Get
            Return _AddTableToListName
        End Get
        Set(ByVal Value As String)
            _AddTableToListName = Value
        End Set
    End Property
    Public Property DeepSeeEngaged() As Boolean
        Get
            Return _DeepSeeEngaged
        End Get
        Set(ByVal Value As Boolean)
            _DeepSeeEngaged = Value
        End Set
    End Property
    Public Property LoadSelected() As List(Of String)
        Get
            Return _LoadSelected
        End Get
        Set(ByVal Value As List(Of String))
            _LoadSelected = Value
        End Set
    End Property
    Public Property LoadSelection() As Boolean
        Get
            Return _LoadSelection
        End Get
        Set(ByVal Value As Boolean)
            _LoadSelection = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when Con is in any of the eight queue lists, testing them in a fixed order and
    ''' logging only the status code of the first match. If none match, the function reaches its end
    ''' without a Return and yields False, the Boolean default. Membership uses List.Contains, so
    ''' the result depends on how ConnectionSchema defines equality.
    ''' </summary>
    Public Function ConnectionInUse(Con As ConnectionSchema) As Boolean
        Try
            If ConnectionsInHeartbeat.Contains(Con) Then
                Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18412, Con)
                Return True
            ElseIf ConnectionsInSearch.Contains(Con) Then
                Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18415, Con)
                Return True
            ElseIf LoadingTableFields.Contains(Con) Then
                Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18413, Con)
                Return True
            ElseIf LoadingConnectionTables.Contains(Con) Then
                Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18414, Con)
                Return True
            ElseIf LoadingSchemas.Contains(Con) Then
                Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18417, Con)
                Return True
            ElseIf ConnectionsTryingToReopen.Contains(Con) Then
                Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18416, Con)
                Return True
            ElseIf ConnectionsTryingToOpen.Contains(Con) Then
                Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18418, Con)
                Return True
            ElseIf ConnectionsInLinking.Contains(Con) Then
                Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18419, Con)
                Return True
            End If
        Catch ex As Exception
            ' An exception is logged under its own code and the function then returns False, so a
            ' failed check reads as not in use.
            Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18782, Con)
        End Try
    End Function
    ''' <summary>
    ''' Checks the connections named in Connections instead of Con itself: each name is resolved
    ''' through Globals.AppConnections.ReturnConnection and the result is tested against the same
    ''' eight lists in the same order. Con is passed only to the log, so the entry names Con even
    ''' when another connection matched. An empty name list returns False without checking anything.
    ''' </summary>
    Public Function ConnectionInUse(Con As ConnectionSchema, Connections As List(Of String)) As Boolean
        Try
            For Each s In Connections
                Dim CN = Globals.AppConnections.ReturnConnection(s)
                If ConnectionsInHeartbeat.Contains(CN) Then
                    Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18412, Con)
                    Return True
                ElseIf ConnectionsInSearch.Contains(CN) Then
                    Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18415, Con)
                    Return True
                ElseIf LoadingTableFields.Contains(CN) Then
                    Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18413, Con)
                    Return True
                ElseIf LoadingConnectionTables.Contains(CN) Then
                    Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18414, Con)
                    Return True
                ElseIf LoadingSchemas.Contains(CN) Then
                    Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18417, Con)
                    Return True
                ElseIf ConnectionsTryingToReopen.Contains(CN) Then
                    Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18416, Con)
                    Return True
                ElseIf ConnectionsTryingToOpen.Contains(CN) Then
                    Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18418, Con)
                    Return True
                ElseIf ConnectionsInLinking.Contains(CN) Then
                    Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18419, Con)
                    Return True
                End If
            Next
        Catch ex As Exception
            ' As in the single-argument overload, an exception is logged and the result falls back
            ' to False.
            Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18782, Con)
        End Try
    End Function
    ''' <summary>
    ''' Narrower check that looks only at LoadingTableFields and then ConnectionsInHeartbeat; the
    ''' Tables argument is never read and only selects this overload.
    ''' </summary>
    Public Function ConnectionInUse(Con As ConnectionSchema, Tables As Boolean) As Boolean
        Try
            If LoadingTableFields.Contains(Con) Then
                Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18413, Con)
                Return True
            ElseIf ConnectionsInHeartbeat.Contains(Con) Then
                Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "", False, "", "", 18412, Con)
                Return True
            End If
        Catch ex As Exception
            ' Unlike the other overloads, an exception here returns True, so callers treat the
            ' connection as busy when the check itself fails.
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Polls until Con is free, returning False once it is and True if it is still busy after
    ''' Attempts waits. Tables picks the two-list check (True) or the eight-list check (False). Each
    ''' busy pass logs Message with code 15741 and blocks the calling thread for two seconds.
    ''' Example: with Attempts = 3 and the connection busy throughout, checks at 0, 2, 4 and 6
    ''' seconds all match, three messages are logged, and the fourth check returns True after six
    ''' seconds of sleeping.
    ''' </summary>
    Public Function CheckConnectionInUse(Con As ConnectionSchema, Attempts As Integer, Message As String, Tables As Boolean) As Boolean
        Try
            Select Case Tables
                Case True
                    Dim s = 0
                    ' The loop calls Globals.AppConnections rather than Me, so it reads the global
                    ' instance's lists even when invoked on another instance.
                    While (Globals.AppConnections.ConnectionInUse(Con, Tables))
                        ' The limit is tested before logging and sleeping, so Attempts = 0 returns
                        ' True on the first busy check without waiting; a negative value never
                        ' equals the counter, so the loop runs until the connection is free.
                        If s = Attempts Then
                            Return True
                        End If
                        Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "" & Message & "", False, "", "", 15741, Con)
                        s = s + 1
                        Threading.Thread.Sleep(2000)
                    End While
                Case False
                    Dim Count = 0
                    While (Globals.AppConnections.ConnectionInUse(Con))
                        If Count = Attempts Then
                            Return True
                        End If
                        Globals.WriteLog(Globals.LogSession, Globals.MainForm.View.ViewName, "" & Message & "", False, "", "", 15741, Con)
                        Count = Count + 1
                        Threading.Thread.Sleep(2000)
                    End While
            End Select
        Catch ex As Exception
            ' A failure anywhere in the polling is reported as still in use.
            Return True
        End Try
    End Function
#End Region

End Class
End Namespace
