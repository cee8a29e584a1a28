' Holds the fields of one log entry and turns them into one line of text. ReturnQuestion resolves
' ConnectionName to a profile connection through GlobalVars, stores it in connectionInfo, and puts
' that connection's Type ahead of the message and time.
Option Compare Text
Namespace PELLANIA
Public Class Beltalor_LogInfo
    Public LogTime As DateTime
    Public LogType As String
    Public Version As Version
    Public ProcessID As Integer
    Public Sessions As Integer
    Public MemUsage As Integer
    Public AvailableMemory As Integer
    Public User As String
    Public Workstation As String
    Public ErrorID As Integer
    Public Type As String
    Public ConnectionName As String
    Public connectionInfo As DatabaseConnection
    Public JobName As String
    Public Message As String
    Public Function ReturnQuestion() As String
        Dim S As String = ""
        If ConnectionName <> "" Then
            ' Option Compare Text makes this match ignore case, so "beltalor" also takes the
            ' settings-database route. With no SQLDatabase set, no connection text is added.
            If ConnectionName = "Beltalor" Then
                If GlobalVars.VDMSettings.SQLDatabase <> "" Then
                    connectionInfo = GlobalVars.AppConnections.OpenProfileCon(GlobalVars.VDMSettings.SQLDatabase)
                    S += String.Format(" Connection info {0} ", connectionInfo.Type)
                End If
            Else
                connectionInfo = GlobalVars.AppConnections.OpenProfileCon(ConnectionName)
                S += String.Format(" Connection info {0} ", connectionInfo.Type)
            End If
        End If

        S += String.Format(" Message: {0} Time: {1}  ", Message, LogTime)
        ' Trim removes the leading space of " Connection info" and the trailing spaces. With an
        ' empty ConnectionName and Message "x", the result starts with "Message: x Time:".
        Return S.Trim()
    End Function
End Class
End Namespace
