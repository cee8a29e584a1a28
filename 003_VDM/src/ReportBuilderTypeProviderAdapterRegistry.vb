' Chooses a type-provider adapter for a database connection and lets that adapter map raw column
' type names to ReportBuilderLogicalTypeKind values. The connection-based Resolve builds an
' upper-cased text fingerprint from whatever details can be read: driver names, connection
' strings, runtime type names and schema data source information. The string-based overloads join
' the caller's strings instead. Both paths feed ResolveNormalizedFingerprint, which searches the
' fingerprint for product keywords. Option Compare Text makes VB's = comparisons case-insensitive,
' but String.Contains still compares ordinally, which is why fingerprints and type names are
' upper-cased first.
Option Compare Text

Imports System.Data.Common

Friend Module ReportBuilderTypeProviderAdapterRegistry

    ''' <summary>
    ''' Each adapter is created once with the module, and every Resolve call returns one of these
    ''' shared instances. The adapter classes below keep only constant properties, so they hold no
    ''' per-connection state.
    ''' </summary>
    Private ReadOnly SqlServerAdapter As IReportBuilderTypeProviderAdapter = New SqlServerTypeProviderAdapter()
    Private ReadOnly OracleAdapter As IReportBuilderTypeProviderAdapter = New OracleTypeProviderAdapter()
    Private ReadOnly PostgreSqlAdapter As IReportBuilderTypeProviderAdapter = New PostgreSqlTypeProviderAdapter()
    Private ReadOnly InterSystemsAdapter As IReportBuilderTypeProviderAdapter = New InterSystemsTypeProviderAdapter()
    Private ReadOnly RocketU2Adapter As IReportBuilderTypeProviderAdapter = New RocketU2TypeProviderAdapter()
    Private ReadOnly GenericAdapter As IReportBuilderTypeProviderAdapter = New GenericSqlTypeProviderAdapter()

    ''' <summary>
    ''' A missing connection or DConnection gives the generic adapter without reading anything.
    ''' Otherwise the DConnection.PostgreSQL flag forces the PostgreSQL adapter whatever the
    ''' fingerprint says.
    ''' </summary>
    Friend Function Resolve(ByVal connection As ConnectionSchema) As IReportBuilderTypeProviderAdapter
        If connection Is Nothing OrElse connection.DConnection Is Nothing Then Return GenericAdapter
        Return Resolve(BuildConnectionProviderFingerprint(connection), connection.DConnection.PostgreSQL)
    End Function

    Friend Function Resolve(ByVal connectionType As String,
                            ByVal isPostgreSql As Boolean) As IReportBuilderTypeProviderAdapter
        ' The empty identity and version are dropped by BuildProviderFingerprint, so only
        ' connectionType and the flag decide. For example, ("Npgsql", False) gives the fingerprint
        ' NPGSQL and the PostgreSQL adapter.
        Return Resolve(connectionType, "", "", isPostgreSql)
    End Function

    Friend Function Resolve(ByVal connectionType As String,
                            ByVal databaseIdentity As String,
                            ByVal databaseVersion As String,
                            ByVal isPostgreSql As Boolean) As IReportBuilderTypeProviderAdapter
        Return ResolveNormalizedFingerprint(BuildProviderFingerprint(connectionType, databaseIdentity, databaseVersion), isPostgreSql)
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first keyword found wins, so a fingerprint holding both
    ''' ORACLE and SQLCLIENT resolves to Oracle. Keywords are upper-case because callers upper-case
    ''' the fingerprint.
    ''' </summary>
    Private Function ResolveNormalizedFingerprint(ByVal normalized As String,
                                                  ByVal isPostgreSql As Boolean) As IReportBuilderTypeProviderAdapter
        If isPostgreSql OrElse normalized.Contains("POSTGRE") Then Return PostgreSqlAdapter
        ' Driver names are caught here for fingerprints that never spell out POSTGRE.
        If normalized.Contains("NPGSQL") OrElse
           normalized.Contains("PSQLODBC") OrElse
           normalized.Contains("PGODBC") Then Return PostgreSqlAdapter
        If normalized.Contains("ORACLE") Then Return OracleAdapter
        If normalized.Contains("CACHE") OrElse
           normalized.Contains("IRIS") OrElse
           normalized.Contains("DEEPSEE") OrElse
           normalized.Contains("INTERSYSTEM") Then Return InterSystemsAdapter
        If normalized.Contains("UNIVERSE") OrElse
           normalized.Contains("UNIDATA") OrElse
           normalized.Contains("ROCKET U2") OrElse
           normalized.Contains("ROCKET") Then Return RocketU2Adapter
        ' MySQL's client (MySql.Data.MySqlClient) holds "SQLCLIENT" too; it is no SQL Server.
        If normalized.Contains("MYSQL") Then Return GenericAdapter
        ' SQLCLIENT counts as SQL Server only after every other product keyword, MySQL included,
        ' has been ruled out.
        If normalized.Contains("SQL SERVER") OrElse
           normalized.Contains("MICROSOFT SQL") OrElse
           normalized.Contains("SQL CLIENT") OrElse
           normalized.Contains("SQLCLIENT") OrElse
           normalized.Contains("SQL NATIVE CLIENT") OrElse
           normalized.Contains("MSSQL") OrElse
           normalized.Contains("AZURE SQL") Then Return SqlServerAdapter
        ' Anything unrecognised falls back to the generic adapter, including an empty fingerprint
        ' when the PostgreSQL flag is False.
        Return GenericAdapter
    End Function

    ''' <summary>
    ''' Concatenates every non-empty detail it can read, so a keyword anywhere is enough for a
    ''' match, for example in an assembly name or a server-reported product name.
    ''' </summary>
    Private Function BuildConnectionProviderFingerprint(ByVal connection As ConnectionSchema) As String
        Dim fingerprintParts As New List(Of String)
        Dim connectionSource = connection.DConnection
        ' Each read is wrapped, so a getter or conversion that throws contributes nothing instead
        ' of aborting resolution.
        AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() CStr(connectionSource.ReturnType())))
        AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() connectionSource.Type))
        AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() connectionSource.SelectedProduct))
        AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() connectionSource.DSN))
        AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() connectionSource.ConnectionString))
        ' With no connection object attached, the null-conditional chain yields Nothing, which
        ' becomes an empty part and is skipped.
        AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() connectionSource.Connection?.GetType()?.FullName))
        AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() connectionSource.Connection?.GetType()?.Assembly?.FullName))
        ' Identity and version each call GetSchema on their own, so the data source information is
        ' fetched twice.
        AddFingerprintPart(fingerprintParts, ReadDatabaseIdentity(connection))
        AddFingerprintPart(fingerprintParts, ReadDatabaseVersion(connection))
        ' These ADO.NET properties are read only when the connection object is a DbConnection.
        ' Other objects contribute just the type and assembly names above.
        Dim activeConnection = TryCast(connectionSource.Connection, DbConnection)
        If activeConnection IsNot Nothing Then
            AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() activeConnection.ConnectionString))
            AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() activeConnection.DataSource))
            AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() activeConnection.Database))
            AddFingerprintPart(fingerprintParts, SafeInvokeString(Function() activeConnection.ServerVersion))
        End If
        ' Duplicate text is harmless here, such as a connection string read both from DConnection
        ' and from the DbConnection, because matching only asks whether a keyword occurs.
        Return String.Join(" ", fingerprintParts).Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Trims the value and skips Nothing or blank strings, so absent details leave no empty
    ''' entries. For example, "  Oracle " is added as "Oracle" and "   " is dropped.
    ''' </summary>
    Private Sub AddFingerprintPart(ByVal parts As List(Of String),
                                   ByVal value As String)
        If parts Is Nothing Then Return
        Dim normalizedValue = If(value, "").Trim()
        If normalizedValue.Length = 0 Then Return
        parts.Add(normalizedValue)
    End Sub

    ''' <summary>
    ''' Turns both a Nothing result and any exception from the reader into an empty string, which
    ''' AddFingerprintPart then skips.
    ''' </summary>
    Private Function SafeInvokeString(ByVal reader As Func(Of String)) As String
        If reader Is Nothing Then Return ""
        Try
            Return If(reader.Invoke(), "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the fingerprint from caller strings in the same shape as the connection path. For
    ''' example, (" Microsoft SQL Server ", "", "15.0") becomes "MICROSOFT SQL SERVER 15.0".
    ''' </summary>
    Private Function BuildProviderFingerprint(ByVal connectionType As String,
                                              ByVal databaseIdentity As String,
                                              ByVal databaseVersion As String) As String
        Dim fingerprintParts As New List(Of String)
        If Not String.IsNullOrWhiteSpace(connectionType) Then fingerprintParts.Add(connectionType.Trim())
        If Not String.IsNullOrWhiteSpace(databaseIdentity) Then fingerprintParts.Add(databaseIdentity.Trim())
        If Not String.IsNullOrWhiteSpace(databaseVersion) Then fingerprintParts.Add(databaseVersion.Trim())
        Return String.Join(" ", fingerprintParts).Trim().ToUpperInvariant()
    End Function

    Private Function ReadDatabaseIdentity(ByVal connection As ConnectionSchema) As String
        Dim dataSourceInformation = ReadDataSourceInformation(connection)
        ' In the standard ADO.NET DataSourceInformation collection, column 1 of the first row is
        ' DataSourceProductName. No rows, or fewer than two columns, gives an empty identity.
        If dataSourceInformation Is Nothing OrElse dataSourceInformation.Rows.Count = 0 OrElse dataSourceInformation.Columns.Count < 2 Then Return ""
        Return Convert.ToString(dataSourceInformation.Rows(0)(1)).Trim()
    End Function

    Private Function ReadDatabaseVersion(ByVal connection As ConnectionSchema) As String
        Dim dataSourceInformation = ReadDataSourceInformation(connection)
        ' Column 2 is DataSourceProductVersion in that same layout, so at least three columns are
        ' required.
        If dataSourceInformation Is Nothing OrElse dataSourceInformation.Rows.Count = 0 OrElse dataSourceInformation.Columns.Count < 3 Then Return ""
        Return Convert.ToString(dataSourceInformation.Rows(0)(2)).Trim()
    End Function

    Private Function ReadDataSourceInformation(ByVal connection As ConnectionSchema) As DataTable
        If connection Is Nothing OrElse connection.DConnection Is Nothing OrElse connection.DConnection.Connection Is Nothing Then Return Nothing
        ' Any failure, such as a provider without this collection, returns Nothing, and both
        ' readers then return an empty string.
        Try
            Return CType(connection.DConnection.Connection.GetSchema("DataSourceInformation"), DataTable)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every adapter in this module inherits this type mapping and the True answer for boolean
    ''' numeric literals unchanged. The subclasses differ only in ProviderKind and
    ''' ProviderDisplayName.
    ''' </summary>
    Private MustInherit Class BaseTypeProviderAdapter
        Implements IReportBuilderTypeProviderAdapter

        Public MustOverride ReadOnly Property ProviderKind As String Implements IReportBuilderTypeProviderAdapter.ProviderKind
        Public MustOverride ReadOnly Property ProviderDisplayName As String Implements IReportBuilderTypeProviderAdapter.ProviderDisplayName

        Public Overridable Function AllowsBooleanNumericLiteral() As Boolean Implements IReportBuilderTypeProviderAdapter.AllowsBooleanNumericLiteral
            Return True
        End Function

        Public Overridable Function NormalizeLogicalType(ByVal rawType As String) As ReportBuilderLogicalTypeKind _
            Implements IReportBuilderTypeProviderAdapter.NormalizeLogicalType
            ' Nothing and blank input map to Unknown, and everything else is upper-cased so the
            ' ordinal Contains checks all see one case.
            Dim normalizedType = If(rawType, "").Trim().ToUpperInvariant()
            If String.IsNullOrWhiteSpace(normalizedType) Then Return ReportBuilderLogicalTypeKind.Unknown
            ' The SQL_ prefix is stripped first; for example, SQL_VARCHAR becomes VARCHAR and then
            ' maps to String.
            If normalizedType.StartsWith("SQL_", StringComparison.OrdinalIgnoreCase) Then normalizedType = normalizedType.Substring(4)
            ' Guid and Binary run before the text and number checks, so VARBINARY is Binary even
            ' though later checks would also scan it.
            If normalizedType.Contains("UNIQUEIDENTIFIER") OrElse normalizedType.Contains("UUID") Then Return ReportBuilderLogicalTypeKind.Guid
            If normalizedType.Contains("BINARY") OrElse normalizedType.Contains("BLOB") OrElse normalizedType.Contains("IMAGE") OrElse normalizedType.Contains("BYTEA") Then Return ReportBuilderLogicalTypeKind.Binary
            ' BIT matches only exactly, while any name containing BOOL, such as BOOLEAN, is
            ' Boolean.
            If normalizedType.Contains("BOOL") OrElse normalizedType = "BIT" Then Return ReportBuilderLogicalTypeKind.Boolean
            If normalizedType = "DATE" Then Return ReportBuilderLogicalTypeKind.Date
            ' TIME must be exact or start with TIME(, so TIMESTAMP is left for the DateTime check.
            ' Since DATE is exact too, DATETIME2 also reaches it.
            If normalizedType = "TIME" OrElse normalizedType.StartsWith("TIME(", StringComparison.Ordinal) Then Return ReportBuilderLogicalTypeKind.Time
            If normalizedType.Contains("TIMESTAMP") OrElse normalizedType.Contains("DATETIME") OrElse normalizedType.Contains("SMALLDATETIME") Then Return ReportBuilderLogicalTypeKind.DateTime
            If normalizedType.Contains("CHAR") OrElse normalizedType.Contains("TEXT") OrElse normalizedType.Contains("CLOB") OrElse normalizedType.Contains("STRING") Then Return ReportBuilderLogicalTypeKind.String
            ' Decimal runs before Integer, so NUMBER(10) maps to Decimal. Floating types such as
            ' DOUBLE and REAL are grouped here too.
            If normalizedType.Contains("DECIMAL") OrElse normalizedType.Contains("NUMERIC") OrElse normalizedType.Contains("NUMBER") OrElse normalizedType.Contains("MONEY") OrElse normalizedType.Contains("FLOAT") OrElse normalizedType.Contains("DOUBLE") OrElse normalizedType.Contains("REAL") OrElse normalizedType.Contains("CURRENCY") Then Return ReportBuilderLogicalTypeKind.Decimal
            ' INT matches only exactly, while the other integer names match as substrings, e.g.
            ' UNSIGNED BIGINT or BIGSERIAL.
            If normalizedType.Contains("BIGINT") OrElse normalizedType.Contains("SMALLINT") OrElse normalizedType.Contains("TINYINT") OrElse normalizedType = "INT" OrElse normalizedType.Contains("INTEGER") OrElse normalizedType.Contains("SERIAL") Then Return ReportBuilderLogicalTypeKind.Integer
            Return ReportBuilderLogicalTypeKind.Unknown
        End Function

    End Class

    Private NotInheritable Class SqlServerTypeProviderAdapter
        Inherits BaseTypeProviderAdapter

        Public Overrides ReadOnly Property ProviderKind As String = "sqlserver"
        Public Overrides ReadOnly Property ProviderDisplayName As String = "SQL Server"
    End Class

    Private NotInheritable Class OracleTypeProviderAdapter
        Inherits BaseTypeProviderAdapter

        Public Overrides ReadOnly Property ProviderKind As String = "oracle"
        Public Overrides ReadOnly Property ProviderDisplayName As String = "Oracle"
    End Class

    Private NotInheritable Class PostgreSqlTypeProviderAdapter
        Inherits BaseTypeProviderAdapter

        Public Overrides ReadOnly Property ProviderKind As String = "postgresql"
        Public Overrides ReadOnly Property ProviderDisplayName As String = "PostgreSQL"
    End Class

    Private NotInheritable Class InterSystemsTypeProviderAdapter
        Inherits BaseTypeProviderAdapter

        Public Overrides ReadOnly Property ProviderKind As String = "intersystems"
        Public Overrides ReadOnly Property ProviderDisplayName As String = "InterSystems SQL"
    End Class

    Private NotInheritable Class RocketU2TypeProviderAdapter
        Inherits BaseTypeProviderAdapter

        Public Overrides ReadOnly Property ProviderKind As String = "rocket-u2"
        Public Overrides ReadOnly Property ProviderDisplayName As String = "Rocket U2 SQL"
    End Class

    ''' <summary>
    ''' Returned for a missing connection, for MySQL, and for any fingerprint without a known
    ''' keyword.
    ''' </summary>
    Private NotInheritable Class GenericSqlTypeProviderAdapter
        Inherits BaseTypeProviderAdapter

        Public Overrides ReadOnly Property ProviderKind As String = "generic-sql"
        Public Overrides ReadOnly Property ProviderDisplayName As String = "Generic SQL"
    End Class

End Module
