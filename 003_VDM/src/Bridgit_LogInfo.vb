' Holds one log record and ReturnQuestion turns it into a first-person sentence. When
' ConnectionName is set, it opens that connection profile and prefixes the connection's Type.
' "Database Files" instead uses the configured SQL database, skipping the prefix when that setting
' is empty.
Option Compare Text

Public Class Bridgit_LogInfo
    Public LogTime As DateTime
    Public LogType As String
    Public Version As Version
    Public ProcessID As Int32
    Public Sessions As Int32
    Public MemUsage As Int32
    Public AvailableMemory As Int32
    Public User As String
    Public Workstation As String
    Public ErrorID As Int32
    Public Type As String
    Public ConnectionName As String
    Public connectionInfo As DatabaseConnection
    Public JobName As String
    Public Message As String

    Public Function ReturnQuestion() As String
        Dim rtnMsg As String = ""

        ' Option Compare Text makes these comparisons case-insensitive, and a Nothing name counts
        ' as "".
        If ConnectionName <> "" Then
            If ConnectionName = "Database Files" Then
                If GlobalVars.VDMSettings.SQLDatabase <> "" Then
                    ' This overwrites the public connectionInfo field as a side effect of building
                    ' the text.
                    connectionInfo = GlobalVars.AppConnections.OpenProfileCon(GlobalVars.VDMSettings.SQLDatabase)
                    rtnMsg += $"At the time I was connected to {connectionInfo.Type}, "
                End If
            Else
                connectionInfo = GlobalVars.AppConnections.OpenProfileCon(ConnectionName)
                rtnMsg += $"At the time I was connected to {connectionInfo.Type}, "
            End If
        End If

        rtnMsg += $"I received this message ""{Message}"" at {LogTime}."
        Return rtnMsg.Trim()

    End Function

End Class
