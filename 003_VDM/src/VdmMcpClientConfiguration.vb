' Builds the text a user pastes into an AI assistant so it can register the local VDM MCP server:
' a Markdown setup message with ready-made Codex TOML and Claude Code JSON snippets embedded in
' it. Each entry point first runs Validate (ClaudeCode does so through HttpJson), and Validate
' accepts only the exact address the settings store produces for that port, throwing
' ArgumentException otherwise. SetupMessage builds its fenced blocks by calling Codex and
' ClaudeCode, so all snippets carry the same address. No key value is read or written here; the
' snippets only name the VDM_MCP_API_KEY environment variable.
Imports System.Text.Json

Friend NotInheritable Class VdmMcpClientConfiguration
    ''' <summary>
    ''' Returns one multi-line Markdown string. serverRunning and environmentReady only change the
    ''' wording of the status line, and the build version is read from VdmMcpReleaseNotes at call
    ''' time, so the text describes the moment it was produced.
    ''' </summary>
    Friend Shared Function SetupMessage(address As String, serverRunning As Boolean, environmentReady As Boolean) As String
        ' Validation runs before any text is assembled, so a wrong address throws to the caller
        ' rather than producing a message that points the assistant at another server.
        Validate(address)
        ' Lines are joined with CRLF. The Codex snippet is trimmed because Codex ends with a CRLF
        ' that would otherwise leave a blank line before the closing fence, while the indented
        ' JSON from ClaudeCode has no trailing newline and goes in as it is.
        Return String.Join(vbCrLf, {
            "# Connect this assistant to VDM MCP",
            "",
            "Please connect this assistant to my local VDM MCP server, then finish VDM setup. Handle client configuration yourself using your available settings tools or local file access. Do not ask me to edit TOML, JSON, Markdown or PowerShell.",
            "",
            "## How this works",
            "1. You add the vdm server to this client's configuration (below).",
            "2. If this client can load the new server without restarting, connect now and go straight to Finish setup. Otherwise tell me exactly how to restart this client fully (and its parent terminal if one was used). End your reply with this block, copied exactly:",
            "",
            "**After you restart, start a new chat and type this to finish setup:**",
            "",
            "> finish VDM setup",
            "",
            "Never end with the phrase alone. Without the line above it, I won't know it is the message to send after restarting.",
            "3. Finish setup is driven by the server: call get_vdm_setup_status and follow its workflow. It refreshes each enabled profile, completes MCP embeddings and asks me about example reports.",
            "",
            "## Connection",
            "- Server name: vdm",
            "- Transport: Streamable HTTP",
            "- URL: " & address,
            "- Authentication: Authorization: Bearer using the VDM_MCP_API_KEY environment variable. The API key is sent with the HTTP Bearer scheme; bearer_token_env_var is the client setting name. This message contains no actual key or key hash.",
            "- VDM also stores the URL in the Windows user variable VDM_MCP_URL. Use the explicit URL above in client configuration.",
            "- Status when copied: MCP " & If(serverRunning, "running", "stopped") & "; Windows user environment " & If(environmentReady, "ready", "not confirmed ready") & ". Recheck readiness when connecting.",
            "- VDM build when copied: " & VdmMcpReleaseNotes.RunningVersion.ToString() & ". Use MCP help for the version and changes from the running server.",
            "",
            "## Set up this client",
            "- Do not use computer-use tools to inspect or control the desktop or a browser unless the user explicitly requests computer use. Use MCP tools for VDM tasks and supported configuration tools for client setup. If a step requires UI interaction and the user has not requested computer use, tell them which action to take.",
            "- For every new request to list, open, pull or publish QuaneVo views, ask which saved VDM QuaneVo profile to use unless the user named it for this request. List eligible names with list_quanevo_profiles. Never default to the current, previous, or only available profile. Confirm the selected profile in the result.",
            "- Configure only the assistant/client I am currently using. Prefer its native MCP management tools; otherwise update its supported configuration yourself. Preserve unrelated entries and replace an existing vdm entry instead of duplicating it.",
            "- Keep the API key in the environment. Never copy its value or hash into chat, configuration files, commands, logs or this message. Preserve the variable reference literally.",
            "- On Windows, verify that this client's process can access VDM_MCP_API_KEY, not just that it exists in the persisted user environment. Existing client processes and parent terminals may need a full restart after values are set or reset.",
            "- If the Windows values are missing or mismatched, tell me to click Set Environment in VDM's Settings > MCP. This sets both values and creates a replacement API key if the previous key is unavailable, including while MCP is running. Reset API Key is for deliberately replacing an existing key. Do not give me manual environment-variable commands or silently rotate the key.",
            "- If MCP is stopped, tell me to click Start MCP in VDM. Automatic startup is an optional VDM setting. Keep VDM open while connected.",
            "- If client policy prevents configuration or a reload/restart needs my interaction, explain the specific blocker and the smallest client UI action required. Do not claim setup is complete until a real connection succeeds.",
            "",
            "## Codex configuration (if this is Codex)",
            "Use the client's supported MCP settings or update the vdm entry in its effective config.toml (CODEX_HOME/config.toml, otherwise the user's .codex/config.toml). Replace any previous VDM_MCP_TOKEN reference and remove a previous literal Authorization header from that entry so it uses VDM_MCP_API_KEY:",
            "```toml",
            Codex(address).TrimEnd(),
            "```",
            "",
            "## Claude Code configuration (if this is Claude Code)",
            "Use native MCP configuration if it preserves environment references, or merge this entry into the project's .mcp.json yourself. Check for user/local entries that override it and avoid changing unrelated servers. Replace any previous VDM_MCP_TOKEN reference. Keep the ${VDM_MCP_API_KEY} placeholder literal; do not expand it through a shell. Project trust/approval may require my interaction:",
            "```json",
            ClaudeCode(address),
            "```",
            "",
            "## Other assistants",
            "Use this client's documented Streamable HTTP settings and environment-backed bearer authentication. The JSON above is a template only for clients supporting mcpServers and ${NAME} expansion in HTTP headers. Verify the actual client format rather than assuming interpolation works. If no environment-backed authentication is supported, explain that limitation without requesting or embedding the key.",
            "",
            "## Finish setup (after the vdm server is connected)",
            "- Call get_vdm_setup_status. Its workflow field is the source of truth: perform each profile's next_action with the existing tools, call get_vdm_setup_status again, and repeat until every profile is ready or usable. In clients that list MCP prompts, the server's setup_vdm prompt starts the same workflow.",
            "- Only a captured schema is required. Embeddings and example reports are optional improvements: offer them once, and if I decline or they are unavailable, finish setup anyway. Never hold up my other VDM requests because of an optional setup step.",
            "- This message is a user-requested full MCP setup for every enabled profile. Ask me once, for all profiles together, before installing an embedding model or importing example reports.",
            "- Submit read-only SQL only. Do not change VDM profile selections, grants, the billed embedding-API opt-in, environment values or the API key during setup.",
            "- Finish with verified connection status, a per-profile summary, any blockers with the VDM action that fixes them, a summary of get_vdm_mcp_help section=changelog, and a few example requests built from get_vdm_mcp_help. Never print the API key."})
    End Function

    ''' <summary>
    ''' Accepts an address only if it parses as an absolute URI and is ordinally equal to the
    ''' store's address for that URI's own port, so any textual difference from that string, even
    ''' letter case, throws ArgumentException.
    ''' </summary>
    Private Shared Sub Validate(address As String)
        Dim parsed As Uri = Nothing
        ' OrElse short-circuits, so parsed.Port is read only after TryCreate has succeeded and
        ' parsed is set.
        If Not Uri.TryCreate(address, UriKind.Absolute, parsed) OrElse
           Not String.Equals(address, VdmMcpSettingsStore.Address(parsed.Port), StringComparison.Ordinal) Then Throw New ArgumentException("Use the saved VDM loopback MCP address.")
    End Sub

    ''' <summary>
    ''' Produces the [mcp_servers.vdm] TOML table as three CRLF-terminated lines, with doubled
    ''' quotes emitting TOML string quotes. The address goes between those quotes as it is, so it
    ''' must already be in the store's format that Validate enforces. bearer_token_env_var names the
    ''' variable from which Codex takes the key.
    ''' </summary>
    Friend Shared Function Codex(address As String) As String
        Validate(address)
        Return $"[mcp_servers.vdm]{vbCrLf}url = ""{address}""{vbCrLf}bearer_token_env_var = ""VDM_MCP_API_KEY""{vbCrLf}"
    End Function

    ''' <summary>
    ''' Claude Code takes the generic HTTP mcpServers JSON shape, so this reuses HttpJson, including
    ''' its validation.
    ''' </summary>
    Friend Shared Function ClaudeCode(address As String) As String
        Return HttpJson(address)
    End Function

    ''' <summary>
    ''' Serializes an mcpServers object holding one vdm entry with type http, the URL and an
    ''' Authorization header. Anonymous-type property names are written exactly as declared, so the
    ''' lowercase JSON keys come from the Key names here, and renaming one changes the key that
    ''' clients see.
    ''' </summary>
    Friend Shared Function HttpJson(address As String) As String
        Validate(address)
        ' The header value is an ordinary string literal, not an interpolated one, so
        ' ${VDM_MCP_API_KEY} reaches the JSON unchanged for the client to expand. The Dictionary
        ' key becomes the header name in the output.
        Dim payload As New With {Key .mcpServers = New With {Key .vdm = New With {Key .type = "http", Key .url = address, Key .headers = New Dictionary(Of String, String) From {{"Authorization", "Bearer ${VDM_MCP_API_KEY}"}}}}}
        ' Indentation keeps the block readable once it is pasted into the chat.
        Return JsonSerializer.Serialize(payload, New JsonSerializerOptions With {.WriteIndented = True})
    End Function
End Class
