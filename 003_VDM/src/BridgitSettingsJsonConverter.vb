' Serializes a BridgeitSettings object to JSON by hand, writing a fixed set of properties in a
' fixed order. Only writing is supported: CanRead is False, so Newtonsoft does not route
' deserialization through this converter, and ReadJson throws if called directly.
Imports System.Net.Mail
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class BridgitSettingsJsonConverter
    Inherits JsonConverter

    ' Can't read, in this particular case
    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        ' Matches the exact type only, so subclasses are not handled by this converter.
        Return objectType Is GetType(BridgeitSettings)
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        ' A direct cast, so value must be a BridgeitSettings; each property is written under its
        ' own name with WriteValue.
        Dim Settings = CType(value, BridgeitSettings)
        writer.WriteStartObject()
        writer.WritePropertyName("WebTools")
        writer.WriteValue(Settings.WebTools)
        writer.WritePropertyName("CodeInterpreter")
        writer.WriteValue(Settings.CodeInterpreter)
        writer.WritePropertyName("IncludeLayout")
        writer.WriteValue(Settings.IncludeLayout)
        writer.WritePropertyName("Prompt")
        writer.WriteValue(Settings.Prompt)
        writer.WritePropertyName("SystemPrompt")
        writer.WriteValue(Settings.SystemPrompt)
        ' Timeout is not useful for the Finished Reports Designer
        If Settings.ChatType <> BridgitChatType.FRDesigner Then
            writer.WritePropertyName("Timeout")
            writer.WriteValue(Settings.Timeout)
        End If
        writer.WritePropertyName("APILogging")
        writer.WriteValue(Settings.APILogging)
        writer.WritePropertyName("UseLocalOrchestration")
        writer.WriteValue(Settings.UseLocalOrchestration)
        writer.WritePropertyName("UseCanonicalVisualizeConversationRebase")
        writer.WriteValue(Settings.UseCanonicalVisualizeConversationRebase)
        writer.WritePropertyName("FinishedReportDesignBrief")
        writer.WriteValue(Settings.FinishedReportDesignBrief)
        writer.WriteEndObject()
    End Sub

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        ' Not used.
        Throw New NotSupportedException()
    End Function
End Class
