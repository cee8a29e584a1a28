' Sets which file extensions each kind of Bridgit chat control accepts, and maps file names to
' MIME types for attachments handled outside the control. Every Apply* entry point turns the
' control's built-in upload off and replaces, rather than extends, its allowed-extension list. The
' viewer variant leaves that list empty. Option Compare Text makes the Select Case in
' ResolveMimeType case-insensitive. BridgitChatBoundaries bundles replaceable async delegates for
' artifact inspection and file upload.
Option Compare Text

Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports System.Threading.Tasks
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils

''' <summary>
''' Centralizes file attachment settings for Bridgit chats. Add new clients or MIME mappings
''' here rather than scattering the logic across individual chat implementations.
''' </summary>
Public Module BridgitChatFileUploadSettings
    ''' <summary>
    ''' Returned when there is neither a MIME type nor a known extension.
    ''' </summary>
    Private Const DefaultBinaryMimeType As String = "application/octet-stream"

    ''' <summary>
    ''' Lowercase extensions with a leading dot, copied into the control by Apply. The Form list is
    ''' the Bridgit list plus .txt and .sql.
    ''' </summary>
    Private ReadOnly BridgitAllowedAttachmentExtensions As String() = {
        ".doc", ".docx", ".xls", ".xlsx", ".ppt", ".pptx", ".pdf", ".xml", ".png", ".jpg", ".jpeg", ".gif", ".csv"}
    Private ReadOnly BridgitFormAllowedAttachmentExtensions As String() = {
        ".doc", ".docx", ".xls", ".xlsx", ".ppt", ".pptx", ".pdf", ".xml", ".png", ".jpg", ".jpeg", ".gif", ".csv", ".txt", ".sql"}
    Private ReadOnly BuilderAllowedAttachmentExtensions As String() = {
        ".txt", ".md", ".sql", ".json", ".xml", ".xlsx", ".pdf", ".png", ".jpg", ".jpeg", ".gif"}

    ''' <summary>
    ''' A MIME type supplied by the caller wins and is only trimmed.
    ''' </summary>
    Public Function ResolveMimeType(fileNameOrExtension As String, Optional mimeType As String = Nothing) As String
        If Not String.IsNullOrWhiteSpace(mimeType) Then Return mimeType.Trim()

        Dim extension = (If(fileNameOrExtension, String.Empty)).Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(extension) Then Return DefaultBinaryMimeType

        ' Input without a leading dot is treated as a file name. For example, "Q1 Report.XLSX"
        ' lowercases to "q1 report.xlsx", yields ".xlsx" and returns the spreadsheet type. A bare
        ' "xlsx" has no extension for Path.GetExtension to find, so it falls through to
        ' application/octet-stream.
        If Not extension.StartsWith(".", StringComparison.Ordinal) Then
            extension = IO.Path.GetExtension(extension).ToLowerInvariant()
        End If

        Select Case extension
            Case ".doc" : Return "application/msword"
            Case ".docx" : Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case ".xls" : Return "application/vnd.ms-excel"
            Case ".xlsx" : Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".ppt" : Return "application/vnd.ms-powerpoint"
            Case ".pptx" : Return "application/vnd.openxmlformats-officedocument.presentationml.presentation"
            Case ".pdf" : Return "application/pdf"
            Case ".xml" : Return "application/xml"
            Case ".png" : Return "image/png"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".gif" : Return "image/gif"
            Case ".csv" : Return "text/csv"
            Case ".txt" : Return "text/plain"
            Case ".md" : Return "text/markdown"
            Case ".sql" : Return "text/plain"
            Case ".json" : Return "application/json"
            Case Else : Return DefaultBinaryMimeType
        End Select
    End Function

    ''' <summary>
    ''' Applies Bridgit's allowed file types and turns off the built-in upload control so we can handle pickers,
    ''' drag and drop, and storage in business logic instead of the control itself.
    ''' </summary>
    ''' <param name="chat">Chat control to configure</param>
    Public Sub ApplyToBridgitChat(chat As AIChatControl)
        Apply(chat, BridgitAllowedAttachmentExtensions)
    End Sub

    Public Sub ApplyToBridgitFormChat(chat As AIChatControl)
        Apply(chat, BridgitFormAllowedAttachmentExtensions)
    End Sub

    ''' <summary>
    ''' Applies the Pro Report Builder's restricted upload policy.
    ''' </summary>
    ''' <param name="chat">Chat control to configure</param>
    Public Sub ApplyToBuilderChat(chat As AIChatControl)
        Apply(chat, BuilderAllowedAttachmentExtensions)
    End Sub

    ''' <summary>
    ''' Leaves upload off with no permitted extensions, and ignores a Nothing control.
    ''' </summary>
    Public Sub ApplyToViewerChat(chat As AIChatControl)
        If chat Is Nothing Then Return

        chat.FileUploadEnabled = DefaultBoolean.False
        chat.OptionsFileUpload.AllowedFileExtensions.Clear()
        chat.OptionsFileUpload.FileTypeFilter.Clear()
    End Sub

    Public Sub ApplyToFinishedReportDesignerChat(chat As AIChatControl)
        ' The list is inline, so a new array is built on each call.
        Apply(chat, {".xlsx", ".pdf", ".png", ".jpg", ".jpeg", ".gif", ".txt", ".csv"})
    End Sub

    Private Sub Apply(chat As AIChatControl, allowedExtensions As IEnumerable(Of String))
        If chat Is Nothing Then Return

        ' Upload stays disabled in the control itself. Both lists are cleared first so that
        ' repeated calls replace earlier settings, and FileTypeFilter is left empty.
        chat.FileUploadEnabled = DefaultBoolean.False
        chat.OptionsFileUpload.AllowedFileExtensions.Clear()
        chat.OptionsFileUpload.FileTypeFilter.Clear()

        For Each extension In allowedExtensions
            chat.OptionsFileUpload.AllowedFileExtensions.Add(extension)
        Next
    End Sub

End Module

''' <summary>
''' Holds async delegates with Friend setters, so callers in the assembly can swap the
''' implementations.
''' </summary>
Friend NotInheritable Class BridgitChatBoundaries
    Friend Property InspectArtifactAsync As Func(Of ReportViewerRequestSnapshot, String, CancellationToken, Task(Of ReportViewerArtifactInspectionResult))
    Friend Property UploadFileAsync As Func(Of String, Byte(), CancellationToken, Task(Of String))

    Public Sub New()
        ' Inspection defaults to the registry's method, while UploadFileAsync stays Nothing until
        ' it is assigned.
        InspectArtifactAsync = AddressOf ReportViewerVoiceContextRegistry.InspectReportArtifactAsync
    End Sub

End Class
