Imports System.Data.Common
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Microsoft.Data.SqlClient

''' <summary>
''' Holds one externally supplied embedding for a document. The JsonPropertyName attributes fix the
''' wire names to document_id, text_revision and vector whatever naming policy the serializer uses,
''' so renaming a property leaves payloads unchanged, but editing an attribute breaks existing
''' senders. Nothing here checks the vector: it may be Nothing, empty, or of any length.
''' </summary>
Public NotInheritable Class VdmMcpExternalVector
	''' <summary>Gets or sets the document id value.</summary>
	''' <value>The document id value.</value>
	<JsonPropertyName("document_id")>
	Public Property DocumentId As String
	''' <summary>Gets or sets the text revision value.</summary>
	''' <value>The text revision value.</value>
	<JsonPropertyName("text_revision")>
	Public Property TextRevision As String
	''' <summary>Gets or sets the vector value.</summary>
	''' <value>The vector value.</value>
	<JsonPropertyName("vector")>
	Public Property Vector As Double()
End Class

''' <summary>
''' Carries every option for one knowledge call. Any field the caller leaves unset keeps its
''' default: Limit 25, MaxCharacters 24000, UseEmbeddings True and Source "external". Other integers
''' start at 0, Booleans at False, strings at Nothing, and Vectors and QueryVector at Nothing.
''' Changes defaults to a JsonElement whose ValueKind is Undefined, so check that kind before
''' reading it. Unlike the vector type, these properties carry no JsonPropertyName attributes, so
''' their JSON names depend on the serializer options. With System.Text.Json's default settings,
''' only the Public properties are bound. The Friend members, such as ViewName, ReviewAction,
''' AuthorizeValidation and ExternalSchema, stay at their defaults unless code in this assembly sets
''' them.
''' </summary>
Friend NotInheritable Class VdmMcpKnowledgeRequest
	''' <summary>Gets or sets the connection id value.</summary>
	''' <value>The connection id value.</value>
	Public Property ConnectionId As String
	''' <summary>Gets or sets the category value.</summary>
	''' <value>The category value.</value>
	Public Property Category As String
	''' <summary>Gets or sets the entry id value.</summary>
	''' <value>The entry id value.</value>
	Public Property EntryId As String
	''' <summary>Gets or sets the snapshot revision value.</summary>
	''' <value>The snapshot revision value.</value>
	Public Property SnapshotRevision As String
	''' <summary>Gets or sets the search value.</summary>
	''' <value>The search value.</value>
	Public Property Search As String
	''' <summary>Gets or sets a value indicating whether inactive is included.</summary>
	''' <value>true when inactive is included; otherwise, false.</value>
	Public Property IncludeInactive As Boolean
	''' <summary>Gets or sets the offset value.</summary>
	''' <value>The offset value.</value>
	Public Property Offset As Integer
	''' <summary>Gets or sets the limit value.</summary>
	''' <value>The limit value.</value>
	Public Property Limit As Integer = 25
	''' <summary>Gets or sets the json offset value.</summary>
	''' <value>The json offset value.</value>
	Public Property JsonOffset As Integer
	''' <summary>Gets or sets the max characters value.</summary>
	''' <value>The max characters value.</value>
	Public Property MaxCharacters As Integer = 24000
	''' <summary>Gets or sets the expected revision value.</summary>
	''' <value>The expected revision value.</value>
	Public Property ExpectedRevision As String
	''' <summary>Gets or sets the expected bridgit revision value.</summary>
	''' <value>The expected bridgit revision value.</value>
	Public Property ExpectedBridgitRevision As String
	''' <summary>Gets or sets the changes value.</summary>
	''' <value>The changes value.</value>
	Public Property Changes As JsonElement
	''' <summary>Gets or sets a value indicating whether enabled is enabled.</summary>
	''' <value>true when enabled is enabled; otherwise, false.</value>
	Public Property Enabled As Boolean
	''' <summary>Gets or sets the user request value.</summary>
	''' <value>The user request value.</value>
	Public Property UserRequest As String
	''' <summary>Gets or sets the report context value.</summary>
	''' <value>The report context value.</value>
	Public Property ReportContext As String
	''' <summary>Gets or sets the prior user message value.</summary>
	''' <value>The prior user message value.</value>
	Public Property PriorUserMessage As String
	''' <summary>Gets or sets a value indicating whether embeddings is used.</summary>
	''' <value>true when embeddings is used; otherwise, false.</value>
	Public Property UseEmbeddings As Boolean = True
	''' <summary>Gets or sets the provider type value.</summary>
	''' <value>The provider type value.</value>
	Public Property ProviderType As String
	''' <summary>Gets or sets the expected index revision value.</summary>
	''' <value>The expected index revision value.</value>
	Public Property ExpectedIndexRevision As String
	''' <summary>Gets or sets the target store value.</summary>
	''' <value>The target store value.</value>
	Public Property TargetStore As String
	''' <summary>Gets or sets the view name value.</summary>
	''' <value>The view name value.</value>
	Friend Property ViewName As String
	''' <summary>Gets or sets the expected view revision value.</summary>
	''' <value>The expected view revision value.</value>
	Friend Property ExpectedViewRevision As String
	''' <summary>Gets or sets the review action value.</summary>
	''' <value>The review action value.</value>
	Friend Property ReviewAction As String
	''' <summary>Gets or sets the expected schema fingerprint value.</summary>
	''' <value>The expected schema fingerprint value.</value>
	Friend Property ExpectedSchemaFingerprint As String
	''' <summary>Gets or sets the authorize validation value.</summary>
	''' <value>The authorize validation value.</value>
	Friend Property AuthorizeValidation As Action
	''' <summary>Gets or sets the embedding space id value.</summary>
	''' <value>The embedding space id value.</value>
	Public Property EmbeddingSpaceId As String
	''' <summary>Gets or sets the dimensions value.</summary>
	''' <value>The dimensions value.</value>
	Public Property Dimensions As Integer
	''' <summary>Gets or sets the vectors value.</summary>
	''' <value>The vectors value.</value>
	Public Property Vectors As List(Of VdmMcpExternalVector)
	''' <summary>Gets or sets the query vector value.</summary>
	''' <value>The query vector value.</value>
	Public Property QueryVector As Double()
	''' <summary>Gets or sets the source value.</summary>
	''' <value>The source value.</value>
	Public Property Source As String = "external"
	''' <summary>Gets or sets the document id value.</summary>
	''' <value>The document id value.</value>
	Public Property DocumentId As String
	''' <summary>Gets or sets a value indicating whether replace existing is used.</summary>
	''' <value>true when replace existing is used; otherwise, false.</value>
	Public Property ReplaceExisting As Boolean
	''' <summary>Gets or sets a value indicating whether refresh existing external index is used.</summary>
	''' <value>true when refresh existing external index is used; otherwise, false.</value>
	Public Property RefreshExistingExternalIndex As Boolean
	''' <summary>Gets or sets the external schema value.</summary>
	''' <value>The external schema value.</value>
	Friend Property ExternalSchema As VdmMcpConnectionSnapshot
	''' <summary>Gets or sets the schema refresh progress value.</summary>
	''' <value>The schema refresh progress value.</value>
	Friend Property SchemaRefreshProgress As VdmMcpSchemaRefreshProgress
End Class
