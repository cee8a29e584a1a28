' Plain data shapes for a capability manifest: the manifest carries a product version, generation
' time, classification fingerprint, a baseline flag, documentation sources, capability descriptors
' and per-member entries. Every string starts as an empty string and every list as a new empty
' list, so readers see Nothing only if a caller assigns it.
Option Strict On
Option Explicit On

Public NotInheritable Class VisualizeDesignerCapabilityDescriptor
    Public Property Id As String = ""
    Public Property DisplayName As String = ""
    Public Property Description As String = ""
    Public Property OperationNames As New List(Of String)()
End Class

Public NotInheritable Class VisualizeDesignerCapabilityMember
    Public Property CapabilityId As String = ""
    Public Property TypeName As String = ""
    Public Property MemberKind As String = ""
    Public Property MemberName As String = ""
    Public Property ValueType As String = ""
    Public Property Classification As String = ""
    Public Property Reason As String = ""
    Public Property Documentation As String = ""
    Public Property OperationNames As New List(Of String)()
End Class

Public NotInheritable Class VisualizeDesignerCapabilityManifest
    Public Property ProductVersion As String = ""
    ''' <summary>
    ''' There is no initializer, so this stays at the Date default (midnight, 1 January of year 1)
    ''' until a caller sets it.
    ''' </summary>
    Public Property GeneratedAtUtc As Date
    Public Property ClassificationFingerprint As String = ""
    Public Property BaselineCompatible As Boolean
    Public Property DocumentationSources As New List(Of String)()
    Public Property Capabilities As New List(Of VisualizeDesignerCapabilityDescriptor)()
    Public Property Members As New List(Of VisualizeDesignerCapabilityMember)()
End Class
