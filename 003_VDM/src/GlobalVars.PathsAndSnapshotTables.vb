' Creates the application's working folders on disk and builds and runs SQL Server table DDL from
' DataTable schemas. The DDL covers session temp tables (#name), permanent tables, tables in a
' snapshot database, and nonclustered indexes on temp tables for each table link. Every table
' creator turns dots in the table name into underscores and maps each DataColumn to a bracketed
' column through SQLGetType. The snapshot and database-file creators first call the matching
' existence check, so a table that already exists is left untouched. The Application.ProductName
' switch picks one of three database names for those checks. Temp tables exist only in the session
' that made them, so the index builders must get the same open SqlConnection the temp tables were
' created on.
Option Compare Text

Imports System.IO
Imports Microsoft.Data.SqlClient
Imports System.Runtime.InteropServices

Partial Friend Module GlobalVars

    ''' <summary>
    ''' Each folder has its own Try block, so a failure on one folder is logged and the rest are
    ''' still attempted, and the sub never throws. Directory.CreateDirectory also creates any
    ''' missing parent folders along the path.
    ''' </summary>
    Public Sub CreateSettingsPaths()
		Try
			If Not Directory.Exists(VDMSettings.AppData) Then Directory.CreateDirectory(VDMSettings.AppData)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating AppData directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.DefaultViewDirectory) Then Directory.CreateDirectory(VDMSettings.DefaultViewDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Views directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.DefaultFormulasDirectory) Then Directory.CreateDirectory(VDMSettings.DefaultFormulasDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Formulas directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.DefaultParametersDirectory) Then Directory.CreateDirectory(VDMSettings.DefaultParametersDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Parameters directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.DefaultVariableFiltersDirectory) Then Directory.CreateDirectory(VDMSettings.DefaultVariableFiltersDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Variable Filters directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.DefaultFormatDirectory) Then Directory.CreateDirectory(VDMSettings.DefaultFormatDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Formats directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.AutoSchedulerDirectory) Then Directory.CreateDirectory(VDMSettings.AutoSchedulerDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Scheduler directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.LinkingDirectory) Then Directory.CreateDirectory(VDMSettings.LinkingDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Linking directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.ListsDirectory) Then Directory.CreateDirectory(VDMSettings.ListsDirectory)
		Catch ex As Exception
			' Failures for the Lists, Favorites, Templates, Insights, Insights Layout and
			' chat-history folders are logged at "Warning" level; the other folders log at
			' "Error".
			WriteLog(ProcessID, "", "Error creating Lists directory: " & ex.Message, False, "", "Warning", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		' The profiles root and its four subfolders share one Try block, so if one creation
		' throws, the subfolders after it are skipped. Creating a subfolder would also create
		' ProfilesDirectory itself.
		Try
			If Not Directory.Exists(VDMSettings.ProfilesDirectory) Then Directory.CreateDirectory(VDMSettings.ProfilesDirectory)
			If Not Directory.Exists(VDMSettings.ProfilesDirectory & "\Connections") Then Directory.CreateDirectory(VDMSettings.ProfilesDirectory & "\Connections")
			If Not Directory.Exists(VDMSettings.ProfilesDirectory & "\Command Tables") Then Directory.CreateDirectory(VDMSettings.ProfilesDirectory & "\Command Tables")
			If Not Directory.Exists(VDMSettings.ProfilesDirectory & "\Database Files") Then Directory.CreateDirectory(VDMSettings.ProfilesDirectory & "\Database Files")
			If Not Directory.Exists(VDMSettings.ProfilesDirectory & "\Email") Then Directory.CreateDirectory(VDMSettings.ProfilesDirectory & "\Email")
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Profiles, Command tables, Database Files, Email directories: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try

		Try
			If Not Directory.Exists(VDMSettings.KnowledgeDirectory) Then Directory.CreateDirectory(VDMSettings.KnowledgeDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Knowledge directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.LogsDirectory) Then Directory.CreateDirectory(VDMSettings.LogsDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Logs directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.FavoriteTablesDirectory) Then Directory.CreateDirectory(VDMSettings.FavoriteTablesDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Favorites directory: " & ex.Message, False, "", "Warning", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.TemplatesDirectory) Then Directory.CreateDirectory(VDMSettings.TemplatesDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Templates directory: " & ex.Message, False, "", "Warning", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try

		Try
			If Not Directory.Exists(VDMSettings.CommandTablesDirectory) Then Directory.CreateDirectory(VDMSettings.CommandTablesDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Command Tables directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.InsightsDirectory) Then Directory.CreateDirectory(VDMSettings.InsightsDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Insights directory: " & ex.Message, False, "", "Warning", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.InsightsLayoutDirectory) Then Directory.CreateDirectory(VDMSettings.InsightsLayoutDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Insights Layout directory: " & ex.Message, False, "", "Warning", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.BridgitChatHistoryDirectory) Then Directory.CreateDirectory(VDMSettings.BridgitChatHistoryDirectory)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Bridgit Chat History directory: " & ex.Message, False, "", "Warning", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
		Try
			If Not Directory.Exists(VDMSettings.CalendarLocation) Then Directory.CreateDirectory(VDMSettings.CalendarLocation)
		Catch ex As Exception
			WriteLog(ProcessID, "", "Error creating Calendar directory: " & ex.Message, False, "", "Error", 6020, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
	End Sub

	''' <summary>
	''' Creates a session temp table whose column names are prefixed with the table name. There is
	''' no declared return type, so the Object returned is ExecuteNonQuery's count, which is -1 for
	''' a CREATE TABLE. Exceptions from SQL Server reach the caller.
	''' </summary>
	Public Function CreateSQLTable(ByVal schema As DataTable,
	   ByVal Connection As SqlConnection,
	   ByVal TableName As String)

		Dim sql As String = CreateFromDataTable(TableName.Replace(".", "_"), schema)
		' A CommandTimeout of 0 lets the command run with no time limit. The same setting is used
		' on every command in this module.
		Return New SqlCommand(sql, Connection) _
		 With {.CommandTimeout = 0} _
		 .ExecuteNonQuery

	End Function

	Private Function CreateFromDataTable(ByVal tableName As String,
   ByVal table As DataTable) As String
		' For example, tableName "dbo_Orders" with a column "@VDMEX.Total" gives the table
		' "[#dbo_Orders]" and the column "[dbo_Orders_Total]". A column without the "@VDMEX."
		' marker keeps its full name after the prefix.
		Dim sql As String = "CREATE TABLE [#" & EscapeBracketedName(tableName) & "] (" & vbNewLine

		For Each column As DataColumn In table.Columns
			sql &= "[" & EscapeBracketedName(tableName & "_" & column.ColumnName.Replace("@VDMEX.", "")) & "] " &
			 SQLGetType(column) & "," & vbNewLine
		Next
		' TrimEnd strips the last comma and the newline characters after it before the list is
		' closed. A schema with no columns yields "()", which SQL Server rejects when the command
		' runs.
		sql = sql.TrimEnd(",", vbLf, vbCr) & ")"
		Return sql

	End Function

	''' <summary>
	''' Inside T-SQL square brackets a closing bracket is written twice, so "a]b" becomes "a]]b".
	''' Nothing is treated as an empty name.
	''' </summary>
	Private Function EscapeBracketedName(ByVal name As String) As String
		Return If(name, "").Replace("]", "]]")
	End Function
	''' <summary>
	''' Builds the same kind of temp table as CreateSQLTable, but column names are kept exactly as
	''' they are in the DataTable, with no prefix and no marker removal.
	''' </summary>
	Public Function CreateMDBSQLTable(ByVal schema As DataTable,
	   ByVal Connection As SqlConnection,
	   ByVal TableName As String)

		Dim sql As String = CreateMDBFromDataTable(TableName.Replace(".", "_"), schema)
		Return New SqlCommand(sql, Connection) _
		 With {.CommandTimeout = 0} _
		 .ExecuteNonQuery

	End Function

	''' <summary>
	''' TableName goes into the statement as given, with no bracketing and no dot replacement. The
	''' caller must therefore pass the exact name the table was created with, including any "#" and
	''' brackets.
	''' </summary>
	Public Function ClearSQLTable(ByVal Connection As SqlConnection, ByVal TableName As String)
		Dim sql As String = "DROP TABLE " & TableName
		Return New SqlCommand(sql, Connection) _
		 With {.CommandTimeout = 0} _
		 .ExecuteNonQuery
	End Function

	''' <summary>
	''' With no "#", the table is permanent and is created in the connection's current database.
	''' </summary>
	Public Function CreateMDBSQLTableNonTemp(ByVal schema As DataTable,
	   ByVal Connection As SqlConnection,
	   ByVal TableName As String)

		Dim sql As String = CreateMDBFromDataTableNonTemp(TableName.Replace(".", "_"), schema)
		Return New SqlCommand(sql, Connection) _
		 With {.CommandTimeout = 0} _
		 .ExecuteNonQuery

	End Function
	''' <summary>
	''' For every link on every table, indexes the link's SourceField on the temp table named by
	''' tbl.Connection (not TableName). For example, Connection "Orders" and SourceField "CustID"
	''' give "CREATE NONCLUSTERED INDEX [INDX_Orders_CustID] ON [#Orders] ([CustID])". The first
	''' exception, such as a second link on the same field reusing an index name, ends all remaining
	''' index creation without any report. The function always returns Nothing.
	''' </summary>
	Public Function CreateMDBSQLTableIndexes(ByVal Tables As List(Of VDMTable), ByVal Connection As SqlConnection)
		Try
			For Each tbl As VDMTable In Tables
				For Each item In tbl.Links
					' "TName" and "FName" are placeholder tokens that the Replace calls below fill
					' in. USE [tempdb] is there because temp tables live in tempdb.
					Dim sql As String = "USE [tempdb] " & vbNewLine & "CREATE NONCLUSTERED INDEX [INDX_TName_FName]  " & vbNewLine & "ON [#TName] ([FName]) "
					sql = sql.Replace("TName", EscapeBracketedName(tbl.Connection))
					sql = sql.Replace("FName", EscapeBracketedName(item.SourceField))
					Call New SqlCommand(sql, Connection) _
						 With {.CommandTimeout = 0} _
						 .ExecuteNonQuery()
				Next
			Next

		Catch ex As Exception

		End Try

		Return Nothing

	End Function

	''' <summary>
	''' Does the same as CreateMDBSQLTableIndexes for the destination side of each link. It indexes
	''' item.DestinationField on the temp table of the table the link points to. Failures end the
	''' loop silently, and the function returns Nothing.
	''' </summary>
	Public Function CreateMDBSQLTableIndexesDestinationTables(ByVal Tables As List(Of VDMTable), ByVal Connection As SqlConnection)
		Try
			For Each tbl As VDMTable In Tables
				For Each item In tbl.Links
					Dim sql As String = "USE [tempdb] " & vbNewLine & "CREATE NONCLUSTERED INDEX [INDX_TName_FName]  " & vbNewLine & "ON [#TName] ([FName]) "
					Dim tbldest As New VDMTable
					' The linear search takes the first table whose TableName or TableAlias equals
					' the link's DestinationTable. If none match, tbldest stays the newly
					' constructed VDMTable.
					For i = 0 To Tables.Count - 1
						' Under Option Compare Text these "=" comparisons ignore case. "Or"
						' evaluates both sides, so neither name may be Nothing-sensitive in a way
						' that throws.
						If Tables(i).TableName = item.DestinationTable Or Tables(i).TableAlias = item.DestinationTable Then
							tbldest = Tables(i)
							Exit For
						End If
					Next
					sql = sql.Replace("TName", EscapeBracketedName(tbldest.Connection))
					sql = sql.Replace("FName", EscapeBracketedName(item.DestinationField))
					Call New SqlCommand(sql, Connection) _
						 With {.CommandTimeout = 0} _
						 .ExecuteNonQuery()
				Next
			Next

		Catch ex As Exception

		End Try

		Return Nothing

	End Function
	''' <summary>
	''' Builds the temp-table DDL used by CreateMDBSQLTable, with column names taken unchanged. The
	''' table name gets the "#" prefix.
	''' </summary>
	Private Function CreateMDBFromDataTable(ByVal tableName As String,
	  ByVal table As DataTable) As String
		Dim sql As String = "CREATE TABLE [#" & EscapeBracketedName(tableName) & "] (" & vbNewLine

		For Each column As DataColumn In table.Columns
			sql &= "[" & EscapeBracketedName(column.ColumnName) & "] " &
			 SQLGetType(column) & "," & vbNewLine
		Next

		sql = sql.TrimEnd(",", vbLf, vbCr) & ")"
		Return sql
	End Function

	''' <summary>
	''' Identical to CreateMDBFromDataTable except that the "#" is omitted, which gives a permanent
	''' table.
	''' </summary>
	Private Function CreateMDBFromDataTableNonTemp(ByVal tableName As String,
	 ByVal table As DataTable) As String
		Dim sql As String = "CREATE TABLE [" & EscapeBracketedName(tableName) & "] (" & vbNewLine

		For Each column As DataColumn In table.Columns
			sql &= "[" & EscapeBracketedName(column.ColumnName) & "] " &
			 SQLGetType(column) & "," & vbNewLine

		Next

		sql = sql.TrimEnd(",", vbLf, vbCr) & ")"
		Return sql
	End Function

	Public Function CheckIfMDSSnapshotDatabaseExists(ByVal Connection As SqlConnection) As Boolean

	End Function

	''' <summary>
	''' Looks up the product's database-files database in master.dbo.sysdatabases and returns True
	''' when a row comes back. On any exception the error is logged and the function ends without a
	''' Return, so the caller gets False, the Boolean default.
	''' </summary>
	Public Function CheckIfMDSDBFileExists(ByVal Connection As SqlConnection) As Boolean
		Try
			WriteLog(ProcessID, "", "Checking if MDS Database exists.", False, "", "Info", 11016, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
			Dim dbname As String = ""
			' Option Compare Text makes these Case matches case-insensitive. Any product name not
			' listed falls back to the VDM database name.
			Select Case Application.ProductName
				Case "Ontario Reports™"
					dbname = "ORDatabaseFiles"
				Case "Analytics"
					dbname = "AnalyticsDatabaseFiles"
				Case Else
					dbname = "VDMDatabaseFiles"
			End Select
			Dim sql As String
			sql = "SELECT * FROM master.dbo.sysdatabases WHERE name = '" & dbname & "'"
			Dim cmd As New SqlCommand(sql, Connection) With {.CommandTimeout = 0}
			Dim dt As New DataTable
			cmd.CommandText = sql
			Dim sda As New SqlDataAdapter
			sda.SelectCommand = cmd
			' SqlDataAdapter.Fill opens the connection if it is closed and closes it again
			' afterward, so this check works on a closed connection too.
			sda.Fill(dt)

			If dt.Rows.Count = 0 Then
				WriteLog(ProcessID, "", "MDS Database does not exist.", False, "", "Info", 11017, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
				Return False

			Else
				Return True
			End If

		Catch ex As Exception
			WriteLog(ProcessID, "", "Error checking if MDS database exists: " & ex.Message, False, "", "Error", 11018, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
		End Try
	End Function
	''' <summary>
	''' Returns True when a table of that name exists in the product's snapshot database, in any
	''' schema. The table name is sent as a parameter. Unlike CheckIfMDSDBFileExists, exceptions are
	''' rethrown to the caller. When the connection was already open, its current database is still
	''' the snapshot database after the call, because the batch's USE lasts for the session.
	''' </summary>
	Public Function CheckIFSnapShotExists(ByVal Connection As SqlConnection, ByVal SnapshotTable As String) As Boolean
		Try
			Dim DBName As String = ""
			Select Case Application.ProductName
				Case "Ontario Reports™"
					DBName = "ORSnapshots"
				Case "Analytics"
					DBName = "AnalyticsSnapshots"
				Case Else
					DBName = "VDMSnapshots"
			End Select
			Dim sql As String
			sql = "USE [" & DBName & "] SELECT * FROM INFORMATION_SCHEMA.Tables " &
			"WHERE TABLE_NAME = @TableName"

			Dim cmd As New SqlCommand(sql, Connection) With {.CommandTimeout = 0}
			cmd.Parameters.AddWithValue("@TableName", If(SnapshotTable, ""))
			Dim dt As New DataTable
			cmd.CommandText = sql
			Dim sda As New SqlDataAdapter
			sda.SelectCommand = cmd
			sda.Fill(dt)

			If dt.Rows.Count = 0 Then
				Return False
			Else
				Return True
			End If

		Catch ex As Exception
			Throw
		End Try
	End Function


	''' <summary>
	''' Does the same existence test as CheckIFSnapShotExists, but against the product's
	''' database-files database. Exceptions propagate to the caller.
	''' </summary>
	Public Function CheckIFDBFileExists(ByVal Connection As SqlConnection, ByVal SnapshotTable As String) As Boolean
		Try
			Dim DBName As String = ""
			Select Case Application.ProductName
				Case "Ontario Reports™"
					DBName = "ORDatabaseFiles"
				Case "Analytics"
					DBName = "AnalyticsDatabaseFiles"
				Case Else
					DBName = "VDMDatabaseFiles"
			End Select
			Dim sql As String
			sql = "USE [" & DBName & "] SELECT * FROM INFORMATION_SCHEMA.Tables " &
			"WHERE TABLE_NAME = @TableName"

			Dim cmd As New SqlCommand(sql, Connection) With {.CommandTimeout = 0}
			cmd.Parameters.AddWithValue("@TableName", If(SnapshotTable, ""))
			Dim dt As New DataTable
			cmd.CommandText = sql
			Dim sda As New SqlDataAdapter
			sda.SelectCommand = cmd
			sda.Fill(dt)

			If dt.Rows.Count = 0 Then
				Return False
			Else
				Return True
			End If

		Catch ex As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' DELETE removes every row and keeps the table's structure. TableName is used as given. The
	''' optional Transaction enlists the command in the caller's transaction, which must belong to
	''' the same connection. Errors are logged to the "Database Files" connection and are not
	''' rethrown.
	''' </summary>
	Public Sub ClearDBFileTable(ByVal Connection As SqlConnection, ByVal TableName As String, Optional ByVal Transaction As SqlTransaction = Nothing)
		Try
			Dim sql As String = "DELETE FROM " & TableName
			Dim cmd As New SqlCommand(sql, Connection, Transaction) With {.CommandTimeout = 0}
			WriteLog(ProcessID, "", "Deleting table records: " & TableName, False, "", "Info", 50014, AppConnections.ReturnConnection("Database Files"), Nothing)
			cmd.ExecuteNonQuery()

		Catch ex As Exception
			WriteLog(ProcessID, "", "Error deleting table records from: " & TableName & ". " & ex.Message, False, "", "Error", 50015, AppConnections.ReturnConnection("Database Files"), Nothing)
		End Try

	End Sub
	''' <summary>
	''' Drops the table by its literal name. Both the action and any error are logged under
	''' "Database Files", and errors are not rethrown.
	''' </summary>
	Public Sub DeleteDBFileTable(ByVal Connection As SqlConnection, ByVal TableName As String)
		Try
			Dim sql As String = "DROP TABLE " & TableName
			Dim cmd As New SqlCommand(sql, Connection) With {.CommandTimeout = 0}
			WriteLog(ProcessID, "", "Dropping table: " & TableName, False, "", "Info", 50012, AppConnections.ReturnConnection("Database Files"), Nothing)
			cmd.ExecuteNonQuery()

		Catch ex As Exception
			WriteLog(ProcessID, "", "Error dropping table: " & TableName & ". " & ex.Message, False, "", "Error", 50013, AppConnections.ReturnConnection("Database Files"), Nothing)
		End Try
	End Sub

	''' <summary>
	''' Issues CREATE DATABASE with server defaults for the product's snapshot database. Any
	''' exception, including the database already existing, is swallowed without a log entry.
	''' </summary>
	Public Sub CreateSnapshotDB(ByVal Connection As SqlConnection)
		Try
			Dim dbname As String = ""
			Select Case Application.ProductName
				Case "Ontario Reports™"
					dbname = "ORSnapshots"
				Case "Analytics"
					dbname = "AnalyticsSnapshots"
				Case Else
					dbname = "VDMSnapshots"
			End Select
			Dim sql As String
			sql = "CREATE DATABASE " & dbname
			Dim cmd As New SqlCommand(sql, Connection) With {.CommandTimeout = 0}
			cmd.ExecuteNonQuery()

		Catch ex As Exception

		End Try

	End Sub
    ''' <summary>
    ''' Does the same as CreateSnapshotDB for the database-files database, but this method logs the
    ''' attempt and logs any error instead of swallowing it silently.
    ''' </summary>
    Public Sub CreateDBFilesDB(ByVal Connection As SqlConnection)
        Try
            Dim dbname As String = ""
            Select Case Application.ProductName
                Case "Ontario Reports™"
                    dbname = "ORDatabaseFiles"
                Case "Analytics"
                    dbname = "AnalyticsDatabaseFiles"
                Case Else
                    dbname = "VDMDatabaseFiles"
            End Select
            Dim sql As String
            sql = "CREATE DATABASE " & dbname
            Dim cmd As New SqlCommand(sql, Connection) With {.CommandTimeout = 0}
            WriteLog(ProcessID, "", "Creating database for Database Files.", False, "", "Info", 50011, AppConnections.ReturnConnection("Database Files"), Nothing)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error creating MDS Database: " & ex.Message, False, "", "Error", 11019, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try
	End Sub
	''' <summary>
	''' Both the check and the create turn dots into underscores, so "dbo.Sales" is checked and
	''' created as "dbo_Sales". When the table already exists, nothing runs and Nothing is returned.
	''' Exceptions from CheckIFSnapShotExists reach the caller.
	''' </summary>
	Public Function CreateMDBSQLTableSnapshot(ByVal schema As DataTable,
		   ByVal Connection As SqlConnection,
		   ByVal TableName As String)

        If Not CheckIFSnapShotExists(Connection, TableName.Replace(".", "_")) Then
            Dim sql As String = CreateMDBFromDataTableSnapShot(TableName.Replace(".", "_"), schema)
            Return New SqlCommand(sql, Connection) _
		 With {.CommandTimeout = 0} _
		 .ExecuteNonQuery
        End If

	End Function
	''' <summary>
	''' Follows the same check-then-create pattern for the database-files database. The DDL comes
	''' from CreateMDBFromDataTableDBFiles, and the table is created only when CheckIFDBFileExists
	''' finds no table of the converted name.
	''' </summary>
	Public Function CreateMDBSQLTableDBFiles(ByVal schema As DataTable,
	ByVal Connection As SqlConnection,
	ByVal TableName As String)
        If Not CheckIFDBFileExists(Connection, TableName.Replace(".", "_")) Then
			Dim sql As String = CreateMDBFromDataTableDBFiles(TableName.Replace(".", "_"), schema)
			Dim cmd As New SqlCommand(sql, Connection) With {.CommandTimeout = 0}
			WriteLog(ProcessID, "", "Creating table for file.", False, "", "Info", 50012, AppConnections.ReturnConnection("Database Files"), Nothing)
			Return cmd.ExecuteNonQuery()
		End If

	End Function
	''' <summary>
	''' Uses a three-part name so the table lands in the snapshot database whatever the connection's
	''' current database is. For example, the default product with "dbo_Sales" gives
	''' "VDMSnapshots.dbo.[dbo_Sales]", and column names are kept unchanged.
	''' </summary>
	Private Function CreateMDBFromDataTableSnapShot(ByVal tableName As String,
	ByVal table As DataTable) As String

		Dim DBName As String = ""
		Select Case Application.ProductName
			Case "Ontario Reports™"
				DBName = "ORSnapshots"
			Case "Analytics"
				DBName = "AnalyticsSnapshots"
			Case Else
				DBName = "VDMSnapshots"
		End Select
		Dim sql As String = "CREATE TABLE " & DBName & ".dbo.[" & EscapeBracketedName(tableName) & "] (" & vbNewLine

		For Each column As DataColumn In table.Columns
			sql &= "[" & EscapeBracketedName(column.ColumnName) & "] " &
			 SQLGetType(column) & "," & vbNewLine

		Next

		sql = sql.TrimEnd(",", vbLf, vbCr) & ")"
		Return sql


	End Function

End Module
