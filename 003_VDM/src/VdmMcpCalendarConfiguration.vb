' Turns a named Scheduler connection profile into a factory for SQL Server connections. The
' profile is found under the Scheduler_Connections folder and parsed into unique key/value pairs.
' Its encrypted values are then decrypted into a SqlConnectionStringBuilder. The connection string
' is built once and captured, so each call of the returned function gives a new SqlConnection, and
' any failure along the way gives Nothing instead.
Imports System.Data.Common
Imports System.IO
Imports Microsoft.Data.SqlClient

''' <summary>
''' Reads a Scheduler connection profile and captures a connection factory for it.
''' </summary>
Friend NotInheritable Class VdmMcpCalendarConfiguration

    Friend Shared Function CaptureSql(profilesRoot As String, name As String) As Func(Of DbConnection)
        If String.IsNullOrWhiteSpace(profilesRoot) OrElse String.IsNullOrWhiteSpace(name) Then Return Nothing
        Try
            Dim filePath = VdmMcpSchedulerFiles.Resolve(
                Path.Combine(profilesRoot, "Scheduler_Connections"),
                name & ".vdmsp", ".vdmsp")
            ' Profiles larger than 262,144 bytes (256 KiB) are refused before they are read.
            If New FileInfo(filePath).Length > 262144 Then Return Nothing
            Dim values As New Dictionary(Of String, String)(StringComparer.Ordinal)
            For Each line In File.ReadAllLines(filePath)
                Dim parts = line.Split({"!!"}, StringSplitOptions.None)
                ' A line such as a!!Server!!xyz splits into three parts and is keyed by the middle
                ' one. A line with any other part count, or a repeated key, rejects the whole
                ' profile.
                If parts.Length <> 3 OrElse Not values.TryAdd(parts(1), parts(2)) Then Return Nothing
            Next
            Dim crypto As New Simple3Des(Environment.MachineName & "-PLACEHOLDER_KEY")
            ' Missing keys decode to an empty string. An absent TrustedConnection therefore makes
            ' Boolean.Parse throw, and the Catch rejects the profile.
            Dim decode = Function(key As String) If(values.ContainsKey(key), crypto.DecryptData(values(key)), "")
            Dim builder As New SqlConnectionStringBuilder With {
                .DataSource = decode("Server"),
                .InitialCatalog = decode("Database"),
                .ConnectTimeout = 10}
            builder.IntegratedSecurity = Boolean.Parse(decode("TrustedConnection"))
            If Not builder.IntegratedSecurity Then
                builder.UserID = decode("DatabaseLoginUserName")
                builder.Password = decode("DatabaseLoginPassword")
            End If
            Dim fileVersion As Version = Nothing
            Version.TryParse(If(values.ContainsKey("Version"), values("Version"), "0.0.0.0"), fileVersion)
            ' A missing or unparsable Version, or one below the threshold, gets fixed Encrypt and
            ' TrustServerCertificate settings. Newer profiles supply both values themselves.
            If fileVersion Is Nothing OrElse fileVersion < New Version("2026.1.16.0") Then
                builder.Encrypt = True
                builder.TrustServerCertificate = True
            Else
                If Boolean.Parse(decode("Encrypted")) Then builder.Encrypt = True
                builder.TrustServerCertificate = Boolean.Parse(decode("TrustServerCertificate"))
            End If
            Dim cs = builder.ConnectionString
            Return Function() New SqlConnection(cs)
        Catch
            Return Nothing
        End Try
    End Function

End Class
