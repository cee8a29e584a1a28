Imports System.Text.Json

''' <summary>
''' Arguments of one email-profile operation; each tool fills only the fields its operation reads.
''' </summary>
Friend NotInheritable Class VdmMcpEmailProfileRequest
    Friend Property ProfileName As String
    Friend Property ProfileId As String
    Friend Property Transport As String
    Friend Property ExpectedRevision As String
    Friend Property Settings As Dictionary(Of String, JsonElement)
    Friend Property OverwriteExisting As Boolean
End Class

''' <summary>
''' The non-secret email-profile settings MCP may read and write, keyed by their MCP names, with
''' the native .vdmem record each is stored in. Passwords and client secrets are not listed.
''' </summary>
Friend NotInheritable Class VdmMcpEmailProfileFields
    Friend Shared ReadOnly NativeNames As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
        {"transport", "EmailTransport"},
        {"sender", "MailFrom"},
        {"default_recipients", "MailRecipient"},
        {"smtp_server", "MailServer"},
        {"smtp_port", "MailServerPort"},
        {"smtp_enable_ssl", "MailSSL"},
        {"smtp_user_name", "MailServerUserName"},
        {"graph_tenant_id", "GraphTenantId"},
        {"graph_client_id", "GraphClientId"}
    }

    Friend Shared ReadOnly Tools As String() = {
        "get_email_profile_instructions",
        "create_email_profile",
        "open_email_profile",
        "get_email_profile",
        "update_email_profile",
        "validate_email_profile",
        "save_email_profile",
        "refresh_scheduler_email_profiles"
    }
End Class
