' Holds per-chat Bridgit options that are edited in a property grid and stored as one line of a
' view file. The constructor fills in defaults by BridgitChatType. FromJsonPart rebuilds an
' instance from those defaults and overlays keys from the saved JSON, while WriteLine serializes
' through BridgitSettingsJsonConverter and flattens line breaks into a token. The four Design*
' properties are views over the JSON text in FinishedReportDesignBrief, with one string array per
' section. BridgeitSettingsProvider and BridgeitSettingsDescriptor decide which properties the
' grid shows from ChatType, so ChatType changes go through the constructor or SetChatType, and
' both refresh the cached descriptors.
Option Compare Text

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

<JsonConverter(GetType(BridgitSettingsJsonConverter))>
<TypeConverter(GetType(ExpandableObjectConverter))>
<TypeDescriptionProvider(GetType(BridgeitSettingsProvider))>
Public Class BridgeitSettings
    Private Const NL_TOKEN As String = "<br/>"
    Private Shared ReadOnly JsonSettings As New JsonSerializerSettings() With {
        .Converters = {New BridgitSettingsJsonConverter()},
        .NullValueHandling = NullValueHandling.Include,
        .DefaultValueHandling = DefaultValueHandling.Include,
        .StringEscapeHandling = StringEscapeHandling.EscapeHtml
    }

    ''' <summary>
    ''' Hidden from the grid, but BridgeitSettingsDescriptor reads it to decide which other
    ''' properties are visible.
    ''' </summary>
    <Browsable(False)>
    Public Property ChatType As BridgitChatType
    <DisplayName("Web Tools")>
    <Description("Whether or not Web Tools is enabled in chat. This is required for chat to access the web.")>
    Public Property WebTools As Boolean
    <DisplayName("Code Interpreter")>
    <Description("Whether or not Code Interpreter tool is enabled in chat. This is required to read XLSX type files.")>
    Public Property CodeInterpreter As Boolean

    <DisplayName("Include Layout")>
    <Description("Whether or not the layout information is sent in the call.")>
    Public Property IncludeLayout As Boolean

    <DisplayName("User Prompt")>
    <Description("The initial prompt used.")>
    <Editor(GetType(AIPromptPropertyEditor), GetType(UITypeEditor))>
    Public Property Prompt As String

    <DisplayName("System Prompt")>
    <Description("The backend system prompt used.")>
    <Editor(GetType(AIPromptPropertyEditor), GetType(UITypeEditor))>
    Public Property SystemPrompt As String
    ''' <summary>
    ''' Shown only for Analysis chats. FromJsonPart does not read it for FRDesigner, so that type
    ''' always keeps the constructor's 3.
    ''' </summary>
    <DisplayName("Timeout (Minutes)")>
    Public Property Timeout As Integer

    <DisplayName("API Logging")>
    <Description("Whether or not logging is enabled on the API side.")>
    Public Property APILogging As Boolean

    <Browsable(False)>
    Public Property UseLocalOrchestration As Boolean

    <Browsable(False)>
    Public Property UseCanonicalVisualizeConversationRebase As Boolean

    ''' <summary>
    ''' JSON object text that maps section names to string arrays, for example
    ''' {"requirements":["a","b"]}. The Design* properties carry JsonIgnore, so this string is what
    ''' persists them, and FromJsonPart restores it by key.
    ''' </summary>
    <Browsable(False)>
    Public Property FinishedReportDesignBrief As String = ""

    ''' <summary>
    ''' Shown only for FRDesigner chats. Reading returns the "requirements" array joined with CRLF,
    ''' and writing replaces that array.
    ''' </summary>
    <JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <DisplayName("Design Requirements")>
    <DefaultValue("")>
    <Description("Report requirements maintained by Bridgit. Enter one instruction per line. " &
                 "Changes guide future requests; save the View to retain them.")>
    <Editor(GetType(AIPromptPropertyEditor), GetType(UITypeEditor))>
    Public Property DesignRequirements As String
        Get
            Return GetDesignBriefText("requirements")
        End Get
        Set(value As String)
            SetDesignBriefText("requirements", value)
        End Set
    End Property

    <JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <DisplayName("Layout and Formatting")>
    <DefaultValue("")>
    <Description("Layout, typography, colors, spacing, and formatting maintained by Bridgit. " &
                 "Enter one instruction per line.")>
    <Editor(GetType(AIPromptPropertyEditor), GetType(UITypeEditor))>
    Public Property DesignPresentation As String
        Get
            Return GetDesignBriefText("presentation")
        End Get
        Set(value As String)
            SetDesignBriefText("presentation", value)
        End Set
    End Property

    <JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <DisplayName("Calculations")>
    <DefaultValue("")>
    <Description("Calculation definitions and scope maintained by Bridgit. Enter one instruction per line.")>
    <Editor(GetType(AIPromptPropertyEditor), GetType(UITypeEditor))>
    Public Property DesignCalculations As String
        Get
            Return GetDesignBriefText("calculations")
        End Get
        Set(value As String)
            SetDesignBriefText("calculations", value)
        End Set
    End Property

    <JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <DisplayName("Reference Files")>
    <DefaultValue("")>
    <Description("Reference filenames retained by Bridgit. Enter one filename per line. " &
                 "Original files may need to be attached again when requested.")>
    <Editor(GetType(AIPromptPropertyEditor), GetType(UITypeEditor))>
    Public Property DesignReferenceFiles As String
        Get
            Return GetDesignBriefText("referenceFiles")
        End Get
        Set(value As String)
            SetDesignBriefText("referenceFiles", value)
        End Set
    End Property

    ''' <summary>
    ''' Parses on every call, so a direct change to FinishedReportDesignBrief is seen at once. Blank
    ''' text gives an empty object, while text that is not a JSON object makes JObject.Parse throw
    ''' through the Design* accessors.
    ''' </summary>
    Private Function ReadDesignBrief() As JObject
        If String.IsNullOrWhiteSpace(FinishedReportDesignBrief) Then Return New JObject()
        Return JObject.Parse(FinishedReportDesignBrief)
    End Function

    Private Function GetDesignBriefText(section As String) As String
        ' A missing section gives Nothing through ?. and the If then falls back to an empty
        ' sequence, so the result is "" rather than Nothing.
        Dim items = ReadDesignBrief()(section)?.Values(Of String)()
        Return String.Join(vbCrLf, If(items, Enumerable.Empty(Of String)()))
    End Function

    Private Sub SetDesignBriefText(section As String, value As String)
        ' Writing back the text the getter would return does nothing and leaves
        ' FinishedReportDesignBrief unchanged, with a null value compared as "". The comparison is
        ' ordinal on the raw text, so "a " differs from "a" and causes a rewrite.
        If String.Equals(GetDesignBriefText(section), If(value, ""), StringComparison.Ordinal) Then Return

        Dim brief = ReadDesignBrief()
        ' Turns CRLF and lone CR into LF, then splits, trims each line and drops empty ones. For
        ' example, "  a\r\n\r\n b " becomes ["a","b"], and the getter then returns "a\r\nb". Other
        ' sections already in the brief are kept.
        brief(section) = New JArray(
            (If(value, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).
             Split(vbLf).
             Select(Function(line) line.Trim()).
             Where(Function(line) line.Length > 0)))
        ' Formatting.None keeps the brief compact, with no indentation or line breaks.
        FinishedReportDesignBrief = brief.ToString(Formatting.None)
    End Sub

    ''' <summary>
    ''' ExpandableObjectConverter shows the ToString result as the collapsed row's value, so the row
    ''' displays no text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ""
    End Function

    ''' <summary>
    ''' Every listed type gets Timeout 3 and APILogging on. IncludeLayout and UseLocalOrchestration
    ''' are set true only for VizDesigner and otherwise stay False. A chat type not listed leaves
    ''' every property at its type default.
    ''' </summary>
    Public Sub New(initialChatType As BridgitChatType)
        ChatType = initialChatType

        Select Case initialChatType
            Case BridgitChatType.Bridgit
                WebTools = True
                CodeInterpreter = True
                Prompt = ""
                SystemPrompt = ""
                Timeout = 3
                APILogging = True
            Case BridgitChatType.ReportBuilder
                WebTools = True
                CodeInterpreter = True
                Prompt = ""
                SystemPrompt = ""
                Timeout = 3
                APILogging = True
            Case BridgitChatType.FRDesigner
                WebTools = True
                CodeInterpreter = False
                Prompt = ""
                SystemPrompt = ""
                Timeout = 3
                APILogging = True
            Case BridgitChatType.FRViewer
                WebTools = True
                CodeInterpreter = False
                Prompt = "Summarize the report in clear business language."
                SystemPrompt = ""
                Timeout = 3
                APILogging = True
            Case BridgitChatType.VizDesigner
                WebTools = True
                CodeInterpreter = True
                IncludeLayout = True
                UseLocalOrchestration = True
                UseCanonicalVisualizeConversationRebase = False
                Prompt = ""
                SystemPrompt = ""
                Timeout = 3
                APILogging = True
            Case BridgitChatType.VizViewer
                WebTools = True
                CodeInterpreter = True
                Prompt = "Summarize the dashboard in clear business language."
                SystemPrompt = ""
                Timeout = 3
                APILogging = True
            Case BridgitChatType.Analysis
                WebTools = False
                CodeInterpreter = False
                Prompt = "Summarize the reports in clear business language."
                SystemPrompt = ""
                Timeout = 3
                APILogging = True
        End Select

        ' Drops cached property descriptors so the grid queries BridgeitSettingsProvider again and
        ' applies the filter for this ChatType.
        TypeDescriptor.Refresh(Me)
    End Sub

    ''' <summary>
    ''' Changes only ChatType and property visibility. The defaults the constructor chose for the
    ''' earlier type are kept.
    ''' </summary>
    Public Sub SetChatType(newType As BridgitChatType)
        If ChatType = newType Then Return

        ChatType = newType
        TypeDescriptor.Refresh(Me)
    End Sub

    ''' <summary>
    ''' Converts CRLF, then lone CR, to LF before substituting, so every form of line break becomes
    ''' a single &lt;br/&gt;. Null or empty input is returned unchanged.
    ''' </summary>
    Private Shared Function EncodeForViewFile(s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        Return s _
            .Replace(vbCrLf, vbLf) _
            .Replace(vbCr, vbLf) _
            .Replace(vbLf, NL_TOKEN)
    End Function

    Private Shared Function DecodeFromViewFile(s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        ' Each token comes back as CRLF, whatever break form was originally encoded.
        Return s.Replace(NL_TOKEN, vbCrLf)
    End Function

    Public Sub WriteLine(writer As IO.StreamWriter, propertyName As String)
        If writer Is Nothing Then Throw New ArgumentNullException(NameOf(writer))
        If String.IsNullOrWhiteSpace(propertyName) Then Throw New ArgumentException("propertyName is required.", NameOf(propertyName))

        Dim s = JsonConvert.SerializeObject(Me, Formatting.None, JsonSettings)
        s = EncodeForViewFile(s)
        ' For propertyName "Chat" this writes !!Chat!!{...} followed by CRLF.
        writer.Write("!!" & propertyName & "!!" & s & vbCrLf)
    End Sub

    Public Shared Function FromJsonPart(jsonPart As String, targetChatType As BridgitChatType) As BridgeitSettings
        Dim cleaned As String = DecodeFromViewFile(jsonPart)

        ' Starts from the target type's defaults. Each key below overrides a default only when it
        ' is present and non-null, so a file missing a key keeps that default.
        Dim f As New BridgeitSettings(targetChatType)
        ' ChatType comes from targetChatType, not from the JSON.
        Dim j = JObject.Parse(cleaned)

        f.WebTools = j.Value(Of Boolean?)("WebTools").GetValueOrDefault(f.WebTools)
        f.CodeInterpreter = j.Value(Of Boolean?)("CodeInterpreter").GetValueOrDefault(f.CodeInterpreter)
        f.IncludeLayout = j.Value(Of Boolean?)("IncludeLayout").GetValueOrDefault(f.IncludeLayout)
        f.Prompt = If(j.Value(Of String)("Prompt"), f.Prompt)
        f.SystemPrompt = If(j.Value(Of String)("SystemPrompt"), f.SystemPrompt)
        f.FinishedReportDesignBrief = If(j.Value(Of String)("FinishedReportDesignBrief"), f.FinishedReportDesignBrief)
        ' FRDesigner always keeps the constructor's Timeout of 3, whatever value is stored.
        If targetChatType <> BridgitChatType.FRDesigner Then
            f.Timeout = j.Value(Of Integer?)("Timeout").GetValueOrDefault(f.Timeout)
        End If
        f.APILogging = j.Value(Of Boolean?)("APILogging").GetValueOrDefault(f.APILogging)
        f.UseLocalOrchestration = j.Value(Of Boolean?)("UseLocalOrchestration").GetValueOrDefault(f.UseLocalOrchestration)
        f.UseCanonicalVisualizeConversationRebase = j.Value(Of Boolean?)("UseCanonicalVisualizeConversationRebase").GetValueOrDefault(f.UseCanonicalVisualizeConversationRebase)

        Return f
    End Function

End Class

Public Class BridgeitSettingsProvider
    Inherits TypeDescriptionProvider

    ''' <summary>
    ''' The type's default provider, passed to the base constructor so queries this class does not
    ''' override fall through to it.
    ''' </summary>
    Private Shared ReadOnly baseProv As TypeDescriptionProvider =
        TypeDescriptor.GetProvider(GetType(BridgeitSettings))

    Public Sub New()
        MyBase.New(baseProv)
    End Sub

    ''' <summary>
    ''' Wraps the standard descriptor together with the instance so filtering can read its ChatType.
    ''' A type-only query passes Nothing and gets every property.
    ''' </summary>
    Public Overrides Function GetTypeDescriptor(objectType As Type, instance As Object) As ICustomTypeDescriptor
        Return New BridgeitSettingsDescriptor(
            MyBase.GetTypeDescriptor(objectType, instance),
            TryCast(instance, BridgeitSettings))
    End Function
End Class

Friend Class BridgeitSettingsDescriptor
    Inherits CustomTypeDescriptor

    Private ReadOnly _instance As BridgeitSettings

    Public Sub New(parent As ICustomTypeDescriptor, instance As BridgeitSettings)
        MyBase.New(parent)
        _instance = instance
    End Sub

    Public Overrides Function GetProperties() As PropertyDescriptorCollection
        ' Delegates with an empty attribute filter so both overloads go through ShouldShow.
        Return GetProperties(New Attribute(-1) {})
    End Function

    Public Overrides Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection
        Dim pdc = MyBase.GetProperties(attributes)
        Dim list As New List(Of PropertyDescriptor)()

        For Each p As PropertyDescriptor In pdc
            If ShouldShow(p) Then list.Add(p)
        Next

        ' True marks the returned collection read-only.
        Return New PropertyDescriptorCollection(list.ToArray(), True)
    End Function

    Private Function ShouldShow(p As PropertyDescriptor) As Boolean
        If _instance Is Nothing Then Return True

        ' FRDesigner grids show only the four Design* properties.
        If _instance.ChatType = BridgitChatType.FRDesigner Then
            Return New String() {
                "DesignRequirements",
                "DesignPresentation",
                "DesignCalculations",
                "DesignReferenceFiles"
            }.Contains(p.Name, StringComparer.Ordinal)
        End If

        ' For other types the Design* properties are hidden, Timeout appears only for Analysis,
        ' and IncludeLayout appears for everything except Analysis. Every other property passes
        ' here.
        Select Case p.Name
            Case "DesignRequirements", "DesignPresentation", "DesignCalculations", "DesignReferenceFiles"
                Return False
            Case "Timeout"
                Return _instance.ChatType = BridgitChatType.Analysis
            Case "IncludeLayout"
                Return _instance.ChatType <> BridgitChatType.Analysis
        End Select

        Return True
    End Function
End Class
