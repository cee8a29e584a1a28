' Resolves a named application connection into a provider description (connection type, provider
' kind, display name and version), and maps a provider kind string to a fixed record of SQL
' dialect settings. ResolveProviderInfo looks the connection up in the global connection list. It
' takes kind and display name from the type adapter registry and reads the version through
' ReadProviderVersion from the ADO.NET schema collection. ResolveCapabilities uses no connection
' state; it only needs a kind string such as the ProviderKind returned above.
Option Compare Text

''' <summary>
''' Provides provider metadata services.
''' </summary>
Friend Module ReportBuilderProviderMetadataService

    ''' <summary>
    ''' Resolves provider info.
    ''' </summary>
    Friend Function ResolveProviderInfo(connectionName As String) As ReportBuilderProviderInfo
        ' The default object is returned as is for a blank name or a missing connection, so
        ' callers get an empty description rather than Nothing.
        Dim providerInfo As New ReportBuilderProviderInfo()
        If String.IsNullOrWhiteSpace(connectionName) Then
            Return providerInfo
        End If

        Dim conn = GlobalVars.AppConnections.ReturnConnection(connectionName)
        If conn Is Nothing OrElse conn.DConnection Is Nothing Then
            Return providerInfo
        End If

        ' ReturnType may throw; the fallback reads the Type property instead and stores "" when it
        ' is Nothing.
        Try
            providerInfo.ConnectionType = CStr(conn.DConnection.ReturnType())
        Catch
            providerInfo.ConnectionType = If(conn.DConnection.Type, "")
        End Try

        ' ReadProviderVersion swallows its own failures and yields "" in that case, so a missing
        ' version never stops the rest of the description.
        Dim providerVersion As String = ReadProviderVersion(conn)
        Dim typeAdapter = ReportBuilderTypeProviderAdapterRegistry.Resolve(conn)
        ' When the registry finds no adapter for the connection, kind and display name both become
        ' "" and ResolveCapabilities will then fall to its generic branch.
        providerInfo.ProviderKind = If(typeAdapter Is Nothing, "", typeAdapter.ProviderKind)
        providerInfo.ProviderName = If(typeAdapter Is Nothing, "", typeAdapter.ProviderDisplayName)
        providerInfo.ProviderVersion = providerVersion
        Return providerInfo

    End Function

    ''' <summary>
    ''' Resolves capabilities.
    ''' </summary>
    Friend Function ResolveCapabilities(providerKind As String) As ReportBuilderProviderCapabilities
        ' Nothing becomes "", then the value is trimmed and lowercased, so " SqlServer " matches
        ' the "sqlserver" case.
        Dim normalized As String = If(providerKind, "").Trim().ToLowerInvariant()

        ' Each branch builds a new object, so a caller can change the returned settings without
        ' affecting later calls.
        Select Case normalized
            ' Uses bracket quoting, "+" concatenation and TOP paging, and is the only branch that
            ' sets boolean literals to False explicitly.
            Case "sqlserver"
                Return New ReportBuilderProviderCapabilities() With {
                    .ProviderKind = "sqlserver",
                    .IdentifierQuoteStart = "[",
                    .IdentifierQuoteEnd = "]",
                    .StringConcatenationOperator = "+",
                    .StringConcatenationFunction = "CONCAT",
                    .DateLiteralPrefix = "",
                    .SupportsBooleanLiterals = False,
                    .SupportsTopSyntax = True,
                    .SupportsDynamicReadOnlyBatch = True,
                    .SupportsCommonTableExpressions = True,
                    .SupportsWindowFunctions = True,
                    .NullCoalesceFunction = "COALESCE"
                }
            ' Uses a DATE literal prefix and FETCH FIRST paging; flags not assigned here keep
            ' whatever the capabilities class initializes them to.
            Case "oracle"
                Return New ReportBuilderProviderCapabilities() With {
                    .ProviderKind = "oracle",
                    .IdentifierQuoteStart = """",
                    .IdentifierQuoteEnd = """",
                    .StringConcatenationOperator = "||",
                    .StringConcatenationFunction = "CONCAT",
                    .DateLiteralPrefix = "DATE",
                    .SupportsFetchFirstSyntax = True,
                    .SupportsCommonTableExpressions = True,
                    .SupportsWindowFunctions = True,
                    .NullCoalesceFunction = "COALESCE"
                }
            Case "postgresql"
                Return New ReportBuilderProviderCapabilities() With {
                    .ProviderKind = "postgresql",
                    .IdentifierQuoteStart = """",
                    .IdentifierQuoteEnd = """",
                    .StringConcatenationOperator = "||",
                    .StringConcatenationFunction = "CONCAT",
                    .DateLiteralPrefix = "DATE",
                    .SupportsBooleanLiterals = True,
                    .SupportsLimitSyntax = True,
                    .SupportsCommonTableExpressions = True,
                    .SupportsWindowFunctions = True,
                    .NullCoalesceFunction = "COALESCE"
                }
            ' Only TOP paging is enabled; common table expressions and window functions are not
            ' set in this branch.
            Case "intersystems"
                Return New ReportBuilderProviderCapabilities() With {
                    .ProviderKind = "intersystems",
                    .IdentifierQuoteStart = """",
                    .IdentifierQuoteEnd = """",
                    .StringConcatenationOperator = "||",
                    .StringConcatenationFunction = "CONCAT",
                    .DateLiteralPrefix = "",
                    .SupportsTopSyntax = True,
                    .NullCoalesceFunction = "COALESCE"
                }
            Case "rocket-u2"
                Return New ReportBuilderProviderCapabilities() With {
                    .ProviderKind = "rocket-u2",
                    .IdentifierQuoteStart = """",
                    .IdentifierQuoteEnd = """",
                    .StringConcatenationOperator = "||",
                    .StringConcatenationFunction = "CONCAT",
                    .DateLiteralPrefix = "",
                    .SupportsSampleSyntax = True,
                    .NullCoalesceFunction = "COALESCE"
                }
            ' An unknown kind keeps its normalized name, so "MySQL" yields ProviderKind "mysql",
            ' while a blank kind becomes "generic-sql"; both get only double-quote identifiers,
            ' "||" concatenation and COALESCE.
            Case Else
                Return New ReportBuilderProviderCapabilities() With {
                    .ProviderKind = If(String.IsNullOrWhiteSpace(normalized), "generic-sql", normalized),
                    .IdentifierQuoteStart = """",
                    .IdentifierQuoteEnd = """",
                    .StringConcatenationOperator = "||",
                    .StringConcatenationFunction = "CONCAT",
                    .NullCoalesceFunction = "COALESCE"
                }
        End Select

    End Function

    ''' <summary>
    ''' Returns the first row's third column of the standard DataSourceInformation collection, which
    ''' ADO.NET defines as DataSourceProductVersion, or "" when anything is missing.
    ''' </summary>
    Private Function ReadProviderVersion(connection As ConnectionSchema) As String
        If connection Is Nothing OrElse connection.DConnection Is Nothing OrElse connection.DConnection.Connection Is Nothing Then
            Return ""
        End If

        Try
            ' The result is held as Object, so Rows and Columns are bound at run time; an
            ' exception from that access or from GetSchema lands in the empty Catch.
            Dim dsi As Object = connection.DConnection.Connection.GetSchema("DataSourceInformation")
            ' Requires at least one row and three columns before reading index 2, so a short table
            ' falls through to "".
            If dsi IsNot Nothing AndAlso dsi.Rows.Count > 0 AndAlso dsi.Columns.Count >= 3 Then
                Return Convert.ToString(dsi.Rows(0)(2)).Trim()
            End If
        Catch
        End Try

        Return ""
    End Function

End Module
