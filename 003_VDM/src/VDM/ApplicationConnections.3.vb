' Parses pipe-delimited log files from the configured logs directory into three in-memory
' DataTables: work-task entries, work-record entries, and everything else as session entries. It
' also holds the application's connection state and a Clear routine that closes and resets it.
' ReadLogs must run before WRLogs or SessionLogs are read, because it builds the tables and then
' replaces the session and work-record tables with date-filtered copies. Text comparison is set to
' Text, so every = and Select Case string test in the file ignores letter case, while
' String.Contains stays case-sensitive.
Option Compare Text

Imports System.Data.OleDb
Imports System.Data.SqlClient

Namespace VDM
Partial Public Class ApplicationConnections
    ''' <summary>
    ''' Clear walks this list to close open connections and then replaces it with an empty list.
    ''' </summary>
    Private Connections As List(Of ConnectionSchema)
    Private DBConnection As DatabaseConnection
    Private ConnectionName As String

    Private _MDSConnection As SqlConnection
    Private _MDSDBFilesConnection As SqlConnection
    ''' <summary>
    ''' These tables are filled by ReadLogs and their rows are written by column index, so each
    ''' index map in ReadLogs must match the layout the Initiate calls create.
    ''' </summary>
    Private T_VDM_LOGUsersSessions As DataTable
    Private T_VDM_LOGWRTasks As DataTable
    Private T_VDM_LOGWorkRecords As DataTable
    ''' <summary>
    ''' Reads every file in the logs directory whose creation date falls in the picker range and
    ''' turns each line with at least four pipe-separated columns into a row of one of the three
    ''' tables. It then narrows the session and work-record tables by their created value. An error
    ''' on a single line drops only that line, while any other error ends the method silently and
    ''' leaves the tables as far as they were filled.
    ''' </summary>
    Public Sub ReadLogs()
        Try
            Dim LogsDirectory As New IO.DirectoryInfo(My.Settings.LogsDirectory)

            Dim LogFiles As IO.FileInfo() = LogsDirectory.GetFiles()
            ' These calls must run before the loop, because every parsed line calls NewRow on
            ' these tables.
            InitiateSessionLogsTable()
            InitiateWRTable()
            InitiateServiceTable()
            Dim LogsDays As Integer = 1
            Try
                ' Non-numeric text makes the implicit String-to-Integer conversion throw, so the
                ' value falls back to 1.
                LogsDays = My.Forms.VDMMain.TxtLogDays.Text
            Catch ex As Exception
                LogsDays = 1
            End Try


            For Each LogFile In LogFiles
                ' File selection uses the file's creation date, not the timestamps written inside
                ' it, and the start bound compares dates only.
                If LogFile.CreationTime.Date >= My.Forms.VDMMain.DTPLogStartDate.EditValue.Date AndAlso LogFile.CreationTime.Date <= My.Forms.VDMMain.DTPLogEndDate.EditValue Then
                    Dim Lines() As String
                    Lines = IO.File.ReadAllLines(LogFile.FullName)
                    Dim Columns() As String
                    Dim Name As String
                    Dim drow As DataRow

                    For Each line In Lines
                        Try
                            Columns = Split(line, "|")
                            ' Lines with three or fewer columns are skipped.
                            If Columns.Count > 3 Then
                                ' Classification looks only at columns 2 and 3, and Contains is
                                ' case-sensitive, so a line with 'worktask' in lower case falls
                                ' through to the session table.
                                If Columns(3).Contains("WORKTASKLOG") Or Columns(2).Contains("WorkTask") Or Columns(2).Contains("WORKTASKLOG") Or Columns(3).Contains("WorkTask") Then
                                    drow = T_VDM_LOGWRTasks.NewRow
                                    drow(0) = Columns(0).Trim
                                    For Each item As String In Columns
                                        ' Each column is read as name:value, but only the piece
                                        ' between the first and second colon is kept as the value,
                                        ' so 'SessionStartTime: 10:30:00' stores '10'. A matched
                                        ' name with no colon throws on Item1(1), and the catch
                                        ' drops the whole line.
                                        Dim Item1() As String = item.Split(":")
                                        Name = Item1(0).Trim

                                        If Name = "sessionid" Then
                                            drow(1) = Item1(1).Trim
                                        ElseIf Name = "User" Then
                                            drow(2) = Item1(1).Trim
                                        ElseIf Name = "ComputerName" Then
                                            drow(3) = Item1(1).Trim
                                        ElseIf Name = "SessionStartTime" Then
                                            drow(4) = Item1(1).Trim
                                        ElseIf Name = "SessionEndTime" Then
                                            drow(5) = Item1(1).Trim
                                        ElseIf Name = "ClientVersion" Then
                                            drow(6) = Item1(1).Trim
                                        ElseIf Name = "VDMVersion" Then
                                            drow(7) = Item1(1).Trim
                                        ElseIf Name = "ClientDBVersion" Then
                                            drow(8) = Item1(1).Trim
                                        ElseIf Name = "ServerDBVersion" Then
                                            Continue For
                                        ElseIf Name = "name" Then
                                            drow(9) = Item1(1).Trim.Replace("WorkTaskCommand", "")
                                        ElseIf Name = "Log Type" Then
                                            Continue For
                                        ElseIf Name = "Message" Then
                                            ' Message keeps the whole column minus the 'Message: '
                                            ' prefix, so colons inside the text survive.
                                            ' Surrounding spaces are not trimmed, and without a
                                            ' space after the colon nothing is removed.
                                            drow(11) = item.Replace("Message: ", "")
                                        ElseIf Name = "Message:" Then
                                            drow(11) = item.Replace("Message: ", "")
                                        ElseIf Name = "MessageDetails" Then
                                            drow(10) = item.Replace("MessageDetails: ", "")
                                        End If
                                    Next
                                    ' For WorkTask lines the message is rebuilt from the
                                    ' positional columns 4 onward and overrides any Message field
                                    ' parsed above. With six or more columns they are joined with
                                    ' no separator and empty ones become VDMNull, so columns 'a',
                                    ' '', 'c' give 'a' & VDMNull & 'c'. With exactly five columns,
                                    ' column 4 is used as is.
                                    If Columns(2).Contains("WorkTask") Then
                                        If Columns.Count > 5 Then
                                            drow(11) = ""
                                            For i = 4 To Columns.Count - 1
                                                Dim ColumnValue As String = Columns(i)
                                                If ColumnValue = "" Then
                                                    ColumnValue = VDMNull
                                                End If
                                                drow(11) = drow(11) & ColumnValue
                                            Next
                                        ElseIf Columns.Count > 4 Then
                                            drow(11) = Columns(4)
                                        End If
                                    End If
                                    ' Rows that carried no ClientDBVersion field get the fixed
                                    ' default string instead of DBNull.
                                    If IsDBNull(drow(8)) Then
                                        drow(8) = "6.7"
                                    End If
                                    T_VDM_LOGWRTasks.Rows.Add(drow)
                                ElseIf Columns(3).Contains("WORKRECORDLOG") OrElse Columns(2).Contains("WORKRECORDLOG") OrElse Columns(2).Contains("WORKRECORDLOG") OrElse (Columns.Count > 11 AndAlso Columns(11).Contains("PROCESSWORKRECORD")) Then
                                    ' Work-record rows use a different layout from task rows:
                                    ' Started, Ended and Duration go to 5 to 7, and the session
                                    ' end and version fields move to 8 to 11.
                                    drow = T_VDM_LOGWorkRecords.NewRow
                                    drow(0) = Columns(0).Trim
                                    For Each item As String In Columns

                                        Dim Item1() As String = item.Split(":")
                                        Name = Item1(0).Trim
                                        If Name = "sessionid" Then
                                            drow(1) = Item1(1).Trim
                                        ElseIf Name = "User" Then
                                            drow(2) = Item1(1).Trim
                                        ElseIf Name = "ComputerName" Then
                                            drow(3) = Item1(1).Trim
                                        ElseIf Name = "SessionStartTime" Then
                                            drow(4) = Item1(1).Trim
                                        ElseIf Name = "SessionEndTime" Then
                                            drow(8) = Item1(1).Trim
                                        ElseIf Name = "ClientVersion" Then
                                            drow(9) = Item1(1).Trim
                                        ElseIf Name = "VDMVersion" Then
                                            drow(10) = Item1(1).Trim
                                        ElseIf Name = "ClientDBVersion" Then
                                            drow(11) = Item1(1).Trim
                                        ElseIf Name = "ServerDBVersion" Then
                                            Continue For
                                        ElseIf Name = "name" Then
                                            drow(12) = Item1(1).Trim.Replace("WorkTaskCommand", "")
                                        ElseIf Name = "Log Type" Then
                                            Continue For
                                        ElseIf Name = "Message" Then
                                            drow(14) = item.Replace("Message: ", "")
                                        ElseIf Name = "Message:" Then
                                            drow(14) = item.Replace("Message: ", "")
                                        ElseIf Name = "MessageDetails" Then
                                            drow(13) = item.Replace("MessageDetails: ", "")
                                        ElseIf Name = "Started" Then
                                            ' Timed fields strip their prefix instead of taking
                                            ' the split piece, so clock values containing colons
                                            ' are kept whole.
                                            drow(5) = item.Replace("Started: ", "")
                                        ElseIf Name = "Ended" Then
                                            drow(6) = item.Replace("Ended: ", "")
                                        ElseIf Name = "Duration" Then
                                            drow(7) = item.Replace("Duration: ", "")
                                        End If
                                    Next
                                    T_VDM_LOGWorkRecords.Rows.Add(drow)
                                Else
                                    ' Any other line becomes a session row, filled with the same
                                    ' name-to-index map as a work record.
                                    drow = T_VDM_LOGUsersSessions.NewRow
                                    drow(0) = Columns(0).Trim
                                    For Each item As String In Columns


                                        Dim Item1() As String = item.Split(":")
                                        Name = Item1(0).Trim
                                        If Name = "sessionid" Then
                                            drow(1) = Item1(1).Trim
                                        ElseIf Name = "User" Then
                                            drow(2) = Item1(1).Trim
                                        ElseIf Name = "ComputerName" Then
                                            drow(3) = Item1(1).Trim
                                        ElseIf Name = "SessionStartTime" Then
                                            drow(4) = Item1(1).Trim
                                        ElseIf Name = "SessionEndTime" Then
                                            drow(8) = Item1(1).Trim
                                        ElseIf Name = "ClientVersion" Then
                                            drow(9) = Item1(1).Trim
                                        ElseIf Name = "VDMVersion" Then
                                            drow(10) = Item1(1).Trim
                                        ElseIf Name = "ClientDBVersion" Then
                                            drow(11) = Item1(1).Trim
                                        ElseIf Name = "ServerDBVersion" Then
                                            Continue For
                                        ElseIf Name = "name" Then
                                            drow(12) = Item1(1).Trim.Replace("WorkTaskCommand", "")
                                        ElseIf Name = "Log Type" Then
                                            Continue For
                                        ElseIf Name = "Message" Then
                                            drow(14) = item.Replace("Message: ", "")
                                        ElseIf Name = "Message:" Then
                                            drow(14) = item.Replace("Message: ", "")
                                        ElseIf Name = "MessageDetails" Then
                                            drow(13) = item.Replace("MessageDetails: ", "")
                                        ElseIf Name = "Started" Then
                                            drow(5) = item.Replace("Started: ", "")
                                        ElseIf Name = "Ended" Then
                                            drow(6) = item.Replace("Ended: ", "")
                                        ElseIf Name = "Duration" Then
                                            drow(7) = item.Replace("Duration: ", "")
                                        End If
                                    Next
                                    T_VDM_LOGUsersSessions.Rows.Add(drow)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next


                End If
            Next

            ' Only the session and work-record tables are narrowed here; the task table keeps
            ' every row from the selected files. The created text is converted to DateTime and
            ' kept from start-date midnight up to, but not including, midnight after the end date,
            ' so a start of 1 March and end of 3 March keeps rows through 3 March 23:59:59. A
            ' created value that cannot convert throws and ends ReadLogs through the outer catch.
            Dim view As DataView = New DataView(T_VDM_LOGUsersSessions)
            view.RowFilter = "Convert(created, 'System.DateTime') >= #" & My.Forms.VDMMain.DTPLogStartDate.EditValue.Date & "# and Convert(created, 'System.DateTime') < #" & My.Forms.VDMMain.DTPLogEndDate.EditValue.Date.AddDays(1) & "#"
            ' ToTable returns a new table, so the field now refers to a different object from any
            ' table reference taken before this call.
            T_VDM_LOGUsersSessions = view.ToTable()
            view = New DataView(T_VDM_LOGWorkRecords)
            view.RowFilter = "Convert(created, 'System.DateTime') >= #" & My.Forms.VDMMain.DTPLogStartDate.EditValue.Date & "# and Convert(created, 'System.DateTime') < #" & My.Forms.VDMMain.DTPLogEndDate.EditValue.Date.AddDays(1) & "#"
            T_VDM_LOGWorkRecords = view.ToTable()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the task table built by ReadLogs, which holds every parsed task row without the date
    ''' filter.
    ''' </summary>
    Public Property WRLogs() As DataTable
        Get
            Return T_VDM_LOGWRTasks
        End Get
        Set(value As DataTable)
            T_VDM_LOGWRTasks = value
        End Set
    End Property


    ''' <summary>
    ''' Once ReadLogs finishes, this returns the filtered copy rather than the table the rows were
    ''' first added to.
    ''' </summary>
    Public Property SessionLogs() As DataTable
        Get
            Return T_VDM_LOGUsersSessions
        End Get
        Set(value As DataTable)
            T_VDM_LOGUsersSessions = value
        End Set
    End Property

    ''' <summary>
    ''' This is a plain holder: nothing here opens, closes or disposes the connection, and Clear
    ''' leaves it untouched.
    ''' </summary>
    Public Property MDSConnection() As SqlConnection
        Get
            Return _MDSConnection
        End Get
        Set(value As SqlConnection)
            _MDSConnection = value
        End Set
    End Property

    Public Property MDSDBFilesConnection() As SqlConnection
        Get
            Return _MDSDBFilesConnection
        End Get
        Set(value As SqlConnection)
            _MDSDBFilesConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Closes each open connection whose type is not GEMBoxDatabaseType, WithOleDb, WithActiveX or
    ''' WithODBC. It then replaces the connection list, DBConnection and ConnectionName with empty
    ''' values. Connections of the skipped types and closed ones keep their reference and go with
    ''' the old list. If Connections is Nothing, the loop throws into the outer catch and the reset
    ''' lines are not reached.
    ''' </summary>
    Public Sub Clear()
        Try
            For Each _Connection As ConnectionSchema In Connections
                If _Connection.DConnection.Connection IsNot Nothing Then

                    Select Case _Connection.DConnection.Type
                        Case GEMBoxDatabaseType
                        Case Else
                            Select Case _Connection.DConnection.Type
                                Case "WithOleDb"
                                Case "WithActiveX"
                                Case "WithODBC"
                                Case Else
                                    Try
                                        ' If Close throws, the catch still sets the reference to
                                        ' Nothing, so the entry does not keep the failed
                                        ' connection.
                                        If _Connection.DConnection.Connection.State = ConnectionState.Open Then
                                            _Connection.DConnection.Connection.Close()
                                            _Connection.DConnection.Connection = Nothing
                                        End If
                                    Catch ex As Exception
                                        _Connection.DConnection.Connection = Nothing
                                    End Try

                            End Select
                    End Select
                End If
            Next
            Connections = New List(Of ConnectionSchema)
            DBConnection = New DatabaseConnection()
            ConnectionName = ""
        Catch ex As Exception

        End Try
    End Sub
    Private _OriginalConnection As String
    ''' <summary>
    ''' This is a plain string holder, and Clear does not reset it, so its value survives a Clear
    ''' call.
    ''' </summary>
    Public Property OriginalConnection() As String
        Get
            Return _OriginalConnection
        End Get
        Set(ByVal value As String)
            _OriginalConnection = value
        End Set
    End Property
End Class
End Namespace
