Partial Class LogonWizard

    ' The ODBC driver manager's calls that list the data sources (DSNs): odbc32 on Windows; mono maps
    ' it to unixODBC's libodbc.
    Private Const SQL_SUCCESS As Short = 0
    Private Const SQL_SUCCESS_WITH_INFO As Short = 1
    Private Const SQL_FETCH_NEXT As Short = 1
    Private Const SQL_HANDLE_ENV As Short = 1

    Private Declare Function SQLAllocEnv Lib "odbc32.dll" (ByRef henv As IntPtr) As Short
    Private Declare Ansi Function SQLDataSources Lib "odbc32.dll" (henv As IntPtr, direction As Short, serverName As String, serverNameMax As Short, ByRef serverNameLength As Short, description As String, descriptionMax As Short, ByRef descriptionLength As Short) As Short
    Private Declare Function SQLFreeHandle Lib "odbc32.dll" (handleType As Short, handle As IntPtr) As Short

End Class
