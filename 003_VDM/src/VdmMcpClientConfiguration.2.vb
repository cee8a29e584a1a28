' Builds the setup text a VDM user copies into an AI assistant, along with the client
' configuration snippets embedded in that text. SetupMessage assembles a Markdown guide line by
' line and inserts the Codex TOML and the mcpServers JSON, all built from one address string.
' Every entry point first passes the address through Validate. An address that is not the exact
' string VdmMcpSettingsStore.Address builds for its port throws ArgumentException before any text
' is returned. The API key is never read here; every snippet names only the VDM_MCP_API_KEY
' variable.
Imports System.Text.Json

Friend NotInheritable Class VdmMcpClientConfiguration
    ''' <summary>
    ''' Throws ArgumentException for an address that fails Validate. The message names only the
    ''' VDM_MCP_API_KEY variable and never holds a key value or hash.
    ''' </summary>
    Friend Shared Function SetupMessage(address As String, serverRunning As Boolean, environmentReady As Boolean) As String
        ' Validating before the array is built makes a bad address fail as a whole rather than
        ' partway through. Codex and HttpJson repeat the same check on the same string, so they
        ' cannot reach a different outcome.
        Validate(address)
        ' The two Boolean flags only choose wording in the status line and describe the state the
        ' caller passes in at copy time, which is why the text asks the assistant to recheck
        ' readiness. Each empty string becomes a blank line after the join, separating a section
        ' from the next heading.
        Dim setupLines As String() = {
            "# Connect this assistant to VDM MCP",
            "", "Please set up this local VDM MCP connection for me, verify it, and explain what you can do with it. Handle client configuration yourself using your available settings tools or local file access. Do not ask me to edit TOML, JSON, Markdown or PowerShell.", "",
            "## Connection",
            "- Server name: vdm", "- Transport: Streamable HTTP", "- URL: " & address,
            "- Authentication: Authorization: Bearer using the VDM_MCP_API_KEY environment variable. The API key is sent with the HTTP Bearer scheme; bearer_token_env_var is the client setting name. This message contains no actual key or key hash.",
            "- VDM also stores the URL in the Windows user variable VDM_MCP_URL. Use the explicit URL above in client configuration.",
            "- Status when copied: MCP " & If(serverRunning, "running", "stopped") & "; Windows user environment " & If(environmentReady, "ready", "not confirmed ready") & ". Recheck readiness when connecting.", "",
            "## Set up this client",
            "- Configure only the assistant/client I am currently using. Prefer its native MCP management tools; otherwise update its supported configuration yourself. Preserve unrelated entries and replace an existing vdm entry instead of duplicating it.",
            "- Keep the API key in the environment. Never copy its value or hash into chat, configuration files, commands, logs or this message. Preserve the variable reference literally.",
            "- On Windows, verify that this client's process can access VDM_MCP_API_KEY, not just that it exists in the persisted user environment. Existing client processes and parent terminals may need a full restart after values are set or reset.",
            "- If the Windows values are missing or mismatched, tell me to click Set Environment in VDM's Settings > MCP. This sets both values and creates a replacement API key if the previous key is unavailable, including while MCP is running. Reset API Key is for deliberately replacing an existing key. Do not give me manual environment-variable commands or silently rotate the key.",
            "- If MCP is stopped, tell me to click Start MCP in VDM. Automatic startup is an optional VDM setting. Keep VDM open while connected.",
            "- If client policy prevents configuration or a reload/restart needs my interaction, explain the specific blocker and the smallest client UI action required. Do not claim setup is complete until a real connection succeeds.", "",
            "## Codex configuration (if this is Codex)",
            "Use the client's supported MCP settings or update the vdm entry in its effective config.toml (CODEX_HOME/config.toml, otherwise the user's .codex/config.toml). Replace any previous VDM_MCP_TOKEN reference and remove a previous literal Authorization header from that entry so it uses VDM_MCP_API_KEY:",
            "```toml", Codex(address).TrimEnd(), "```", "",
            "## Claude Code configuration (if this is Claude Code)",
            "Use native MCP configuration if it preserves environment references, or merge this entry into the project's .mcp.json yourself. Check for user/local entries that override it and avoid changing unrelated servers. Replace any previous VDM_MCP_TOKEN reference. Keep the ${VDM_MCP_API_KEY} placeholder literal; do not expand it through a shell. Project trust/approval may require my interaction:",
            "```json", ClaudeCode(address), "```", "",
            "## Other assistants",
            "Use this client's documented Streamable HTTP settings and environment-backed bearer authentication. The JSON above is a template only for clients supporting mcpServers and ${NAME} expansion in HTTP headers. Verify the actual client format rather than assuming interpolation works. If no environment-backed authentication is supported, explain that limitation without requesting or embedding the key.", "",
            "## Verify and learn the available tools",
            "- Connect and initialize this MCP server, discover its tools, then call get_vdm_mcp_help. Use the returned sections, tools, captured enabled profiles and readiness requirements as the source of truth.",
            "- Only profiles enabled in VDM are available. They support schema inspection/refresh, saved knowledge and retrieval, read-only query results, query and multi-query view authoring, Finished Reports and Visualize, parameter-library management, job authoring and calendar scheduling, subject to native readiness and tool validation.",
            "- Direct SQL writes remain blocked. Native SQL Server also supports DECLARE/SET followed by SELECT or stored-procedure EXEC under the connection's existing database permissions; MCP does not inspect procedure internals. Other providers retain SELECT/CTE rules. Use actual provider metadata; never infer a dialect from its name.",
            "- Native view/report/job/knowledge/calendar tools can save or change VDM artifacts. Respect the user's task scope, revisions, file locks, explicit scheduling intent and reviewed occurrence previews. Saving a job does not run or schedule it. Calendar activation is a separate explicit action.",
            "- Query execution needs supplied parameter values. Never invent values. Report/Visualize previews are bounded and must disclose their coverage. Use native save results as deliverables. Desktop display requires explicit user intent; ordinary tools operate independently of the active VDM editor.",
            "- Knowledge embedding/index API calls require VDM's separate billed-call opt-in. Do not enable paid API use or change VDM profile selections during client setup.",
            "- Finish with verified connection status, enabled profiles, a short capability guide and any concrete readiness or restart blocker. Never print the API key."
        }
        ' Lines are joined with CRLF, so the copied text uses Windows line endings throughout.
        Return String.Join(vbCrLf, setupLines)
    End Function

    ''' <summary>
    ''' Shared gate for every builder below. The check compares text rather than parsed parts, so an
    ''' address must match character for character.
    ''' </summary>
    Private Shared Sub Validate(address As String)
        ' parsed stays Nothing when TryCreate fails, and OrElse short-circuits, so parsed.Port is
        ' never read in that case. For example, "not a url" fails TryCreate and throws without
        ' calling Address. An absolute URI with no explicit port takes the scheme default as its
        ' Port, such as 80 for http, and is compared with the address built for that port. Any
        ' difference in the text, even only letter case or a trailing slash, also throws.
        Dim parsed As Uri = Nothing
        ' The address must equal, ordinally, the string VdmMcpSettingsStore.Address builds for the
        ' same port. Any other host, scheme, path or spelling is rejected before it reaches the
        ' generated configuration text.
        If Not Uri.TryCreate(address, UriKind.Absolute, parsed) OrElse Not String.Equals(address, VdmMcpSettingsStore.Address(parsed.Port), StringComparison.Ordinal) Then
            ' The message does not repeat the rejected address.
            Throw New ArgumentException("Use the saved VDM loopback MCP address.")
        End If
    End Sub

    ''' <summary>
    ''' The address is placed between TOML double quotes without escaping. Validate has already
    ''' limited it to the settings store's exact string. bearer_token_env_var holds the variable
    ''' name rather than a value, so the key stays out of the file.
    ''' </summary>
    Friend Shared Function Codex(address As String) As String
        Validate(address)
        ' Produces three lines, each ending in CRLF. SetupMessage trims the last CRLF so the
        ' closing code fence follows directly.
        Return "[mcp_servers.vdm]" & vbCrLf &
            "url = """ & address & """" & vbCrLf &
            "bearer_token_env_var = ""VDM_MCP_API_KEY""" & vbCrLf
    End Function

    Friend Shared Function ClaudeCode(address As String) As String
        ' Claude Code gets the same HTTP template that the message offers to other mcpServers
        ' clients.
        Return HttpJson(address)
    End Function

    Friend Shared Function HttpJson(address As String) As String
        Validate(address)
        ' Anonymous types serialize to nested JSON objects named after their properties. [type] is
        ' bracketed only because Type is a VB keyword, and it is written as "type". The headers
        ' dictionary becomes a JSON object with Authorization as its member. The
        ' ${VDM_MCP_API_KEY} text is a literal, and nothing here expands it.
        Dim document = New With {
            .mcpServers = New With {
                .vdm = New With {
                    .[type] = "http",
                    .url = address,
                    .headers = New Dictionary(Of String, String) From {{"Authorization", "Bearer ${VDM_MCP_API_KEY}"}}
                }
            }
        }
        ' The result is an indented object of the form mcpServers > vdm > type, url, headers >
        ' Authorization: "Bearer ${VDM_MCP_API_KEY}". Unlike Codex, it has no trailing newline, so
        ' SetupMessage inserts it without TrimEnd. A new options object is created on each call.
        Return JsonSerializer.Serialize(document, New JsonSerializerOptions With {.WriteIndented = True})
    End Function
End Class
