' Holds the MCP settings that VdmMcpSettingsStore serializes to JSON, along with the key helpers
' that both classes use. Only ApiKeyHash is persisted. The plain key lives in the Friend Token
' property, which System.Text.Json skips because it is not public. Validate must run after
' deserializing and before saving: it derives KnowledgeAccess, range-checks the enums, port and
' profiles, and clamps window sizes.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json.Serialization

Friend NotInheritable Class VdmMcpSettings
    Friend Const CurrentActivityLayoutVersion As Integer = 1
    Friend Const DefaultActivityPanelHeight As Integer = 172

    Public Property Version As Integer = 1
    Public Property Port As Integer = 18765
    Public Property StartWithVdm As Boolean
    Public Property Profiles As New Dictionary(Of String, VdmMcpAccessLevel)(StringComparer.OrdinalIgnoreCase)
    Public Property LibraryAccess As VdmMcpLibraryAccess
    Public Property SchedulerAccess As VdmMcpSchedulerAccess
    Public Property CalendarAccess As VdmMcpCalendarAccess
    Public Property KnowledgeAccess As VdmMcpKnowledgeAccess?
    Public Property KnowledgeEmbeddingCalls As Boolean
    ''' <summary>
    ''' This field is not serialized. It captures a ShareKnowledge value read from JSON so that
    ''' Validate can derive KnowledgeAccess when that property was absent.
    ''' </summary>
    Private legacyShareKnowledge As Boolean

    Public Property ShareKnowledge As Boolean
        Get
            ' When KnowledgeAccess is set, it decides alone. Otherwise the legacy flag is cast to
            ' enum value 1 or 0 and compared with Off. The setter only records the flag and never
            ' touches KnowledgeAccess.
            Return If(KnowledgeAccess, CType(If(legacyShareKnowledge, 1, 0), VdmMcpKnowledgeAccess)) <> VdmMcpKnowledgeAccess.Off
        End Get
        Set
            legacyShareKnowledge = Value
        End Set
    End Property

    Public Property WindowWidth As Integer = 1480
    Public Property WindowHeight As Integer = 900
    Public Property ActivityPanelHeight As Integer = DefaultActivityPanelHeight
    Public Property ActivityLayoutVersion As Integer

    <JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingNull)>
    Public Property ProtectedToken As String

    Public Property ApiKeyHash As String

    Friend Property Token As String

    ''' <summary>
    ''' Encodes 32 bytes from Net48.GetBytes as hex, the 64-character form that ValidateToken
    ''' demands.
    ''' </summary>
    Friend Shared Function NewToken() As String
        Return Net48.ToHexString(Net48.GetBytes(32))
    End Function

    Friend Shared Function HashToken(value As String) As String
        VdmMcpSettingsStore.ValidateToken(value)
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(value)))
    End Function

    Friend Shared Function MatchesToken(value As String, hash As String) As Boolean
        ' A candidate that is null or not 64 hex characters returns False without looking at hash,
        ' whereas a malformed hash throws through ValidateToken. FixedTimeEquals takes the same
        ' time wherever the arrays differ.
        If value IsNot Nothing AndAlso value.Length = 64 AndAlso value.All(Function(c) Uri.IsHexDigit(c)) Then
            VdmMcpSettingsStore.ValidateToken(hash)
            Return CryptographicOperations.FixedTimeEquals(Net48.HashData(Encoding.UTF8.GetBytes(value)), Net48.FromHexString(hash))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Example: {a: Off, b: any other level} becomes {a: Off, b: ReadWriteSql}, and all four tool
    ''' areas become Manage. An empty dictionary leaves every area Off.
    ''' </summary>
    Friend Sub UseEnabledProfiles()
        ' The keys are copied to an array so the loop walks a fixed list while the indexer
        ' rewrites values.
        For Each profileName As String In Profiles.Keys.ToArray()
            Profiles(profileName) = If(Profiles(profileName) = VdmMcpAccessLevel.Off, VdmMcpAccessLevel.Off, VdmMcpAccessLevel.ReadWriteSql)
        Next
        Dim enabled As Boolean = Profiles.Values.Any(Function(level) level <> VdmMcpAccessLevel.Off)
        LibraryAccess = If(enabled, VdmMcpLibraryAccess.Manage, VdmMcpLibraryAccess.Off)
        SchedulerAccess = If(enabled, VdmMcpSchedulerAccess.Manage, VdmMcpSchedulerAccess.Off)
        CalendarAccess = If(enabled, VdmMcpCalendarAccess.Manage, VdmMcpCalendarAccess.Off)
        KnowledgeAccess = If(enabled, VdmMcpKnowledgeAccess.Manage, VdmMcpKnowledgeAccess.Off)
    End Sub

    Friend Sub Validate()
        ' Without a stored KnowledgeAccess, the legacy flag picks Browse or Off, so .Value below
        ' cannot fail.
        If Not KnowledgeAccess.HasValue Then KnowledgeAccess = If(legacyShareKnowledge, VdmMcpKnowledgeAccess.Browse, VdmMcpKnowledgeAccess.Off)
        If KnowledgeAccess.Value < VdmMcpKnowledgeAccess.Off OrElse KnowledgeAccess.Value > VdmMcpKnowledgeAccess.Manage Then
            Throw New InvalidDataException("Invalid knowledge access.")
        End If
        If Version <> 1 OrElse Port < 1024 OrElse Port > 65535 Then
            Throw New InvalidDataException("Unsupported MCP settings version or port.")
        End If
        If LibraryAccess < VdmMcpLibraryAccess.Off OrElse LibraryAccess > VdmMcpLibraryAccess.Manage OrElse
            SchedulerAccess < VdmMcpSchedulerAccess.Off OrElse SchedulerAccess > VdmMcpSchedulerAccess.Manage OrElse
            CalendarAccess < VdmMcpCalendarAccess.Off OrElse CalendarAccess > VdmMcpCalendarAccess.Manage Then
            Throw New InvalidDataException("Invalid MCP tool access.")
        End If
        If Profiles Is Nothing OrElse Profiles.Count > 10000 Then
            Throw New InvalidDataException("Invalid MCP profiles.")
        End If
        ' Rebuilding the dictionary restores the case-insensitive comparer, which deserialization
        ' does not apply. Names differing only in case make this constructor throw
        ' ArgumentException.
        Profiles = New Dictionary(Of String, VdmMcpAccessLevel)(Profiles, StringComparer.OrdinalIgnoreCase)
        For Each item As KeyValuePair(Of String, VdmMcpAccessLevel) In Profiles
            If String.IsNullOrWhiteSpace(item.Key) OrElse item.Value < VdmMcpAccessLevel.Off OrElse item.Value > VdmMcpAccessLevel.ReadWriteSql Then
                Throw New InvalidDataException("Invalid MCP profile access.")
            End If
        Next
        ' Out-of-range sizes are passed through Net48.Clamp rather than rejected: width uses 1100
        ' to 1900, height 720 to 1100, and the activity panel 120 to 700.
        WindowWidth = Net48.Clamp(WindowWidth, 1100, 1900)
        WindowHeight = Net48.Clamp(WindowHeight, 720, 1100)
        ActivityPanelHeight = Net48.Clamp(ActivityPanelHeight, 120, 700)
    End Sub
End Class
