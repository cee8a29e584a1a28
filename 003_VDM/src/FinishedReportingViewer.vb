' Embeds an AI chat panel named Bridgit in a finished-report ribbon form and feeds it the current
' report. The panel is created lazily in a right-hand dock, and the Pin, Show, PopOut and Hide
' methods pass the content host to BridgeIt_Form and save the dock preference. Helper methods
' inject generated scripts into a WebView2, and a web-message handler turns "copyHtml" messages
' into rich clipboard data in CF_HTML format. A Summarize click registers settings and a voice
' context under one per-form chat ID, then sends two system messages and a user prompt with the
' report attachments. Option Compare Text makes string "=" and "<>" comparisons in this file
' case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Text
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.AspNetCore.Components.Routing
Imports DevExpress.XtraPrintingLinks
Imports DevExpress.XtraReports.UI

Partial Public Class FinishedReportingViewer
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Container that owns the lazily created DockManager, so the manager's lifetime is tied to the
    ''' form's component container.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Private dockManager As DockManager
    Private aiDockPanel As DockPanel
    Private aiChat As AIChatControl
    Friend WithEvents PrintPreviewRibbonPageGroup2 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup3 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup4 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup5 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup6 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup7 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup8 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents BarButtonItem1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAnalyze As DevExpress.XtraBars.BarButtonItem
    Private Report As DevExpress.XtraReports.UI.XtraReport
    Private bridgitDockContentHost As DevExpress.XtraEditors.PanelControl
    ''' <summary>
    ''' One chat ID per viewer instance, made unique by a 32-digit hex GUID with no hyphens. It keys
    ''' the turn state, the settings registry and the voice-context registry, and it is released
    ''' when the form is disposed.
    ''' </summary>
    Friend ReadOnly BridgitViewerChatId As String = "FRViewer_Chat:" & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Stamped into each voice context as RenderGeneration when that context is registered.
    ''' </summary>
    Private bridgitRenderGeneration As Long
    ''' <summary>
    ''' Summarize_Click and BuildFinishedReportViewerChatSettings read this without a null check, so
    ''' it must be set before either runs.
    ''' </summary>
    Private CurrentReport As ViewInfo
    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl

    ''' <summary>
    ''' Handles the form's own Disposed event so that the voice context registered under this
    ''' viewer's chat ID does not outlive the form.
    ''' </summary>
    Private Sub ReleaseBridgitViewerSession(sender As Object, e As EventArgs) Handles Me.Disposed
        ReportViewerVoiceContextRegistry.Release(BridgitViewerChatId)
    End Sub

    ''' <summary>
    ''' Safe to call before the chat control exists, because it does nothing then.
    ''' </summary>
    Public Sub ApplyBridgitStreamingSetting()
        If aiChat Is Nothing Then Return
        ' Maps the boolean setting only to True or False, never to DefaultBoolean.Default, so the
        ' global setting always overrides the control's default.
        aiChat.UseStreaming = If(GlobalVars.VDMSettings.Bridgit_Streaming,
            DevExpress.Utils.DefaultBoolean.True,
            DevExpress.Utils.DefaultBoolean.False)
    End Sub

    ''' <summary>
    ''' Idempotent: a panel is built only when none exists or the old one was disposed. Skipping the
    ''' build in design mode leaves aiDockPanel Nothing, which the callers test for.
    ''' </summary>
    Private Sub SetupBridgitDocking()
        If System.ComponentModel.LicenseManager.UsageMode = System.ComponentModel.LicenseUsageMode.Designtime Then Return
        If aiDockPanel IsNot Nothing AndAlso Not aiDockPanel.IsDisposed Then Return

        ' The dock manager survives panel disposal and is reused, and it is registered in the
        ' components container so it is disposed with the form.
        If dockManager Is Nothing Then
            dockManager = New DockManager(components)
            dockManager.Form = Me
            dockManager.MenuManager = RibbonControl1
            ' Auto-hidden panels collapse without waiting for the usual hide delay.
            dockManager.DockingOptions.HidePanelsImmediately = DevExpress.XtraBars.Docking.Helpers.HidePanelsImmediatelyMode.Always
        End If

        ' Empty borderless host that fills the dock panel. BridgeIt_Form later receives it as the
        ' place to put its content.
        bridgitDockContentHost = New DevExpress.XtraEditors.PanelControl With {
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .Name = "bridgitDockContentHost"
        }
        aiDockPanel = dockManager.AddPanel(bridgitDockContentHost, DockingStyle.Right, "Bridgit")
        aiDockPanel.Name = "bridgitDockPanel"
        aiDockPanel.Options.ShowAutoHideButton = True
        aiDockPanel.Options.ShowCloseButton = False
        aiDockPanel.Options.AllowFloating = True
        ' The header button calls back into this form's pop-out method, which also hides the dock
        ' and records the preference.
        BridgeIt_Form.AddBridgitUndockHeaderButton(aiDockPanel, AddressOf PopOutStandaloneBridgitFromFinishedReportViewer)
        aiDockPanel.Width = 520
        ' OriginalSize is kept at the same 520 width, with its height unchanged, so the remembered
        ' size matches the initial width.
        aiDockPanel.OriginalSize = New Size(520, aiDockPanel.OriginalSize.Height)
        ' A new panel starts hidden and becomes visible only through ShowStandaloneBridgitDock.
        aiDockPanel.Visibility = DockVisibility.Hidden
    End Sub

    Friend Sub PinStandaloneBridgitToFinishedReportViewer()
        If IsDisposed OrElse Disposing Then Return
        ' Calls from other threads are re-queued onto the UI thread, and the queued call checks
        ' disposal again when it runs.
        If InvokeRequired Then
            BeginInvoke(Sub() PinStandaloneBridgitToFinishedReportViewer())
            Return
        End If

        SetupBridgitDocking()
        ' If docking could not be set up, as in design mode, the context is shown through
        ' BridgeIt_Form instead and no preference is saved.
        If aiDockPanel Is Nothing OrElse bridgitDockContentHost Is Nothing Then
            BridgeIt_Form.ShowFinishedReportViewerContext(Me)
            Return
        End If

        ' The steps run in order: hand over the host, make the panel visible, apply the current
        ' context, then persist the docked preference.
        BridgeIt_Form.DockIntoFinishedReportViewer(Me, bridgitDockContentHost, False)
        ShowStandaloneBridgitDock()
        BridgeIt_Form.ApplyCurrentStandaloneContext()
        SaveBridgitDockPreference(dockInFinishedReportsViewer:=True)
    End Sub

    Friend Function IsStandaloneBridgitDockShown() As Boolean
        ' Only Hidden counts as not shown, so an auto-hidden panel still reports True.
        Return aiDockPanel IsNot Nothing AndAlso aiDockPanel.Visibility <> DockVisibility.Hidden
    End Function

    Friend Sub ShowStandaloneBridgitDock()
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() ShowStandaloneBridgitDock())
            Return
        End If

        SetupBridgitDocking()
        If aiDockPanel Is Nothing Then Return
        aiDockPanel.Visibility = DockVisibility.Visible
        ' The width is 32% of the client width, clamped to 420–900. For example, 1600 gives 512,
        ' 1000 gives 320 and so 420, and 3000 gives 960 and so 900.
        aiDockPanel.Width = Math.Max(420, Math.Min(CInt(ClientSize.Width * 0.32R), 900))
        ' Keeps the remembered size in step with the newly computed width.
        aiDockPanel.OriginalSize = New Size(aiDockPanel.Width, aiDockPanel.OriginalSize.Height)
        aiDockPanel.Focus()
    End Sub

    Friend Sub PopOutStandaloneBridgitFromFinishedReportViewer()
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() PopOutStandaloneBridgitFromFinishedReportViewer())
            Return
        End If

        ' Pops the content out before hiding the panel, and HideStandaloneBridgitDock then records
        ' the undocked preference.
        BridgeIt_Form.PopOutFromFinishedReportViewer()
        HideStandaloneBridgitDock()
    End Sub

    Friend Sub HideStandaloneBridgitDock()
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() HideStandaloneBridgitDock())
            Return
        End If

        If aiDockPanel IsNot Nothing Then aiDockPanel.Visibility = DockVisibility.Hidden
        SaveBridgitDockPreference(dockInFinishedReportsViewer:=False)
    End Sub

    Private Shared Sub SaveBridgitDockPreference(dockInFinishedReportsViewer As Boolean)
        ' Writes the options file only when the value actually changes, so repeated show and hide
        ' calls cause no disk writes.
        If GlobalVars.VDMSettings.Bridgit_DockInFinishedReportsViewer = dockInFinishedReportsViewer Then Return
        GlobalVars.VDMSettings.Bridgit_DockInFinishedReportsViewer = dockInFinishedReportsViewer
        UpdateOptionsFile.WriteOptions()
    End Sub

    Private Sub ReleaseStandaloneBridgitDockIfOpen()
        ' Takes the first open BridgeIt_Form, if any, and the null-conditional call skips the
        ' release when none is open.
        Dim existingBridgit = TryCast(Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(form) TypeOf form Is BridgeIt_Form), BridgeIt_Form)
        existingBridgit?.ReleaseDockHost(Me)
    End Sub

    Private Async Function InjectClearSelectionOnClickAsync(wv As WebView2) As Task
        ' Each injection takes a fresh ID from the shared counter, so every script gets its own
        ' "VDM_HTML_TEXT_n" name even when re-injected.
        Dim id = GlobalVars.RunInfo.IncrementHtmlTextID()
        Dim js = BuildHideToastFn($"VDM_HTML_TEXT_{id}")

        Await wv.ExecuteScriptAsync(js)
    End Function

    Private Async Function InjectRightClickCopyMenuAsync(wv As WebView2) As Task
        Dim id = GlobalVars.RunInfo.IncrementHtmlTextID()
        Dim js = BuildRightClickMenuFn($"VDM_HTML_TEXT_{id}")

        Await wv.ExecuteScriptAsync(js)
    End Function

    Private Async Function InjectEnableTextSelectionAsync(wv As WebView2) As Task
        Dim id = GlobalVars.RunInfo.IncrementHtmlTextID()
        Dim js = BuildHideSelectionFn($"VDM_HTML_TEXT_{id}")
        Await wv.ExecuteScriptAsync(js)
    End Function

    Private Async Function InjectMarkdownTableCssAsync(wv As WebView2) As Task
        Dim id = GlobalVars.RunInfo.IncrementHtmlTextID()
        Dim css = BuildMarkdownTableCss($"VDM_HTML_TEXT_{id}")
        ' The builder's output is run through ExecuteScriptAsync, so it must be executable script,
        ' not raw CSS text.
        Await wv.ExecuteScriptAsync(css)
    End Function


    ''' <summary>
    ''' CoreWebView2 must already be initialized, because subscribing to its event otherwise throws.
    ''' Each call adds another handler, so hooking the same view twice copies twice.
    ''' </summary>
    Private Sub HookCopyBridge(wv As WebView2)

        AddHandler wv.CoreWebView2.WebMessageReceived,
                Sub(sender, args)
                    Try
                        Dim doc = System.Text.Json.JsonDocument.Parse(args.WebMessageAsJson)
                        Dim root = doc.RootElement
                        Dim typeElement As JsonElement
                        ' Messages without a "type" property are ignored. Under Option Compare
                        ' Text the "copyHtml" check below is case-insensitive.
                        If Not root.TryGetProperty("type", typeElement) Then Exit Sub
                        If root.GetProperty("type").GetString() <> "copyHtml" Then Exit Sub

                        ' A missing "html" or "text" property throws here, and the bare Catch
                        ' below silently drops that message.
                        Dim htmlFrag = root.GetProperty("html").GetString()
                        Dim textValue = root.GetProperty("text").GetString()

                        CopyHtmlToClipboard(htmlFrag, textValue)
                    Catch ex As System.Runtime.InteropServices.ExternalException
                        XtraMessageBox.Show(Me, "The clipboard is in use by another application. Please try copying again.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Catch
                        ' ignore
                    End Try
                End Sub
    End Sub

    ''' <summary>
    ''' Wraps the fragment in a complete styled HTML document with the StartFragment and EndFragment
    ''' markers, which BuildCFHtml searches for to compute offsets.
    ''' </summary>
    Private Sub CopyHtmlToClipboard(fragmentHtml As String, plainText As String)
        Dim wrapperCss = "body{font-family:Segoe UI, Arial; font-size:11pt; line-height:1.35;}
h1{font-size:18pt; margin:0 0 10pt 0;}
h2{font-size:14pt; margin:12pt 0 6pt 0;}
h3{font-size:12pt; margin:10pt 0 4pt 0;}
p{margin:0 0 8pt 0;}
ul,ol{margin:0 0 8pt 18pt;}
li{margin:0 0 4pt 0;}
hr{border:0;border-top:1px solid #ccc;margin:10pt 0;}

table{border-collapse:collapse;width:100%;margin:8pt 0;}
th,td{border:1px solid #cfcfcf;padding:6pt 10pt;vertical-align:top;}
th{font-weight:600;background:#f3f3f3;}
tbody tr:nth-child(even) td{background:#fafafa;}
"

        Dim fullHtml =
    "<html><head><meta charset=""utf-8""><style>" & wrapperCss & "</style></head><body>" &
    "<!--StartFragment--><div style=""font-family:Segoe UI, Arial; font-size:11pt; line-height:1.35"">" &
    fragmentHtml &
    "</div><!--EndFragment--></body></html>"

        Dim data As New DataObject()
        ' Plain text is offered as both Unicode and ANSI so that targets that cannot read HTML
        ' still get a paste.
        data.SetData(DataFormats.UnicodeText, plainText)
        data.SetData(DataFormats.Text, plainText)

        ' Required Windows HTML clipboard format
        data.SetData("HTML Format", BuildCFHtml(fullHtml))

        ' True keeps the data on the clipboard after the application exits.
        Clipboard.SetDataObject(data, True)
    End Sub

    Private Async Function InjectCopiedToastHelperAsync(wv As WebView2) As Task
        Dim id = GlobalVars.RunInfo.IncrementHtmlTextID()
        Dim js = BuildCopiedToastFunction($"VDM_HTML_TEXT_{id}")
        Await wv.ExecuteScriptAsync(js)
    End Function

    ''' <summary>
    ''' Builds the Windows CF_HTML payload, whose header gives byte offsets into the whole payload.
    ''' </summary>
    Private Function BuildCFHtml(fullHtml As String) As String
        ' Minimal CF_HTML block with fragment markers so Word pastes it cleanly
        Dim header = "Version:1.0" & vbCrLf &
                 "StartHTML:{0:00000000}" & vbCrLf &
                 "EndHTML:{1:00000000}" & vbCrLf &
                 "StartFragment:{2:00000000}" & vbCrLf &
                 "EndFragment:{3:00000000}" & vbCrLf

        Dim html = fullHtml
        ' Every offset is padded to 8 digits, so the placeholder header has the same byte length
        ' as the final one: 13+20+18+24+22 = 97 bytes, which makes StartHTML 97.
        Dim placeholderHeader = String.Format(header, 0, 0, 0, 0)

        ' Compute offsets in UTF-8 bytes
        Dim headerBytes = Encoding.UTF8.GetBytes(placeholderHeader)
        ' Offsets count UTF-8 bytes, not characters, so a non-ASCII character such as "é" advances
        ' them by 2.
        Dim htmlBytes = Encoding.UTF8.GetBytes(html)

        Dim startHtml = headerBytes.Length
        Dim endHtml = startHtml + htmlBytes.Length

        Const startMarker = "<!--StartFragment-->"
        Const endMarker = "<!--EndFragment-->"

        Dim idxStar = html.IndexOf(startMarker, StringComparison.Ordinal)
        Dim idxEnd = html.IndexOf(endMarker, StringComparison.Ordinal)
        ' StartFragment points just past the start marker: 97 plus the byte length of the HTML up
        ' to and including "<!--StartFragment-->".
        Dim fragBytes = Encoding.UTF8.GetBytes(html.Substring(0, idxStar + startMarker.Length))
        ' EndFragment points at the first byte of the end marker, so the marker itself lies
        ' outside the fragment.
        Dim endFragBytes = Encoding.UTF8.GetBytes(html.Substring(0, idxEnd))
        Dim startFrag = startHtml + fragBytes.Length
        Dim endFrag = startHtml + endFragBytes.Length

        ' Real values replace the zeros without changing the header length, as long as every
        ' offset stays below 100,000,000.
        Return String.Format(header, startHtml, endHtml, startFrag, endFrag) & html
    End Function


    Private Async Function InjectHideAttachmentCssAsync(wv As WebView2) As Task
        Dim id = GlobalVars.RunInfo.IncrementHtmlTextID()
        Dim js = BuildHideAttachmentCss($"VDM_HTML_TEXT_{id}")
        Await wv.ExecuteScriptAsync(js)
    End Function

    Private Async Function InjectCopyOverrideAsync(wv As WebView2) As Task
        Dim id = GlobalVars.RunInfo.IncrementHtmlTextID()
        Dim js = BuildHideCopyButtonMutationObserver($"VDM_HTML_TEXT_{id}")
        Await wv.ExecuteScriptAsync(js)
    End Function

    ''' <summary>
    ''' Depth-first search that checks each child before that child's descendants and returns the
    ''' first match. The root itself is never tested, and Nothing is returned when nothing matches.
    ''' </summary>
    Private Function FindControlRecursive(Of T As Class)(root As Control) As T
        For Each c As Control In root.Controls
            Dim hit = TryCast(c, T)
            If hit IsNot Nothing Then Return hit
            Dim deeper = FindControlRecursive(Of T)(c)
            If deeper IsNot Nothing Then Return deeper
        Next
        Return Nothing
    End Function


    Private Sub Summarize_Click(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        ' An empty or whitespace-only rendered document sends nothing.
        If String.IsNullOrWhiteSpace(GetEntireDocumentText()) Then Return
        Dim attachmentBaseName = BuildBridgitUploadBaseName(CurrentReport.ViewName, "Report")

        Dim settings = BuildFinishedReportViewerChatSettings()
        Dim prompt = settings.Prompt
        ' The PDF attachment is always included, and the layout summary is added only when
        ' IncludeLayout is set.
        Dim files As New List(Of AIChatUploadFileInfo) From {
            CreateVirtualPdfFile(attachmentBaseName)
        }
        Dim layoutFileName = $"{attachmentBaseName}.layout.txt"
        If settings.IncludeLayout Then files.Add(CreateVirtualFRLayoutSummaryFile(attachmentBaseName, layoutFileName))

        ' {0} becomes either a sentence naming the layout file or a generic sentence about
        ' rendered data, and {1} becomes a line break.
        Dim xlsHint = String.Format("You're an assistant that replies based on the report data provided. You should ALWAYS review EVERY sheet in any xlsx files before responding.
                                    ALWAYS use markdown.
                                    When presenting tabular data, output a GitHub-style markdown table with a header row and separator row.
                                    We're providing the underlying data for the report, and that includes fields, labels, expressions, configurations. ONLY WHEN ASKED ABOUT REPORT LAYOUT, include the actual field name associated with the value.
                                    {0}
                                    For tables: NEVER use backslashes like \|, \(, \) anywhere.
                                    Do not wrap the table in triple backticks. Use right-aligning for currency/percent columns.
                                    Do not put multiple metrics in one column separated by pipes.
                                    Use separate columns OR use <br> inside a cell.{1}
                                    IMPORTANT:
                                    Never suggest follow-up prompts, questions, or actions.
                                    Never offer additional help
                                    Never ask clarifying or closing questions unless explicitly required to answer the request.
                                    Never include call-to-action or conversational closing phrases.
                                    Responses must end immediately after fulfilling the request.",
                                     If(
                settings.IncludeLayout,
                $"The finished report construction summary is inside of {layoutFileName}. It intentionally omits binary image payloads.",
                "Use the rendered report data and prompt context provided."),
                vbCrLf)

        Dim chatId = BridgitViewerChatId
        ' Tags the chat control with the chat ID, then clears previous turns and stores these
        ' settings under that ID before the messages go out.
        aiChat.Tag = chatId
        ChatTurnState.Clear(chatId)
        ChatSettingsRegistry.Upsert(chatId, settings)
        ' Registers the voice context before the initial analysis is marked as started.
        RegisterFinishedReportViewerVoiceContext()
        ReportViewerVoiceContextRegistry.BeginInitialAnalysis(chatId)

        ' All three messages are sent while the tool scope built from these settings is open. They
        ' go in order: the chat-ID marker, the system prompt plus hints, then the user prompt with
        ' the files.
        Using ToolScope.Begin(settings)
            aiChat.SendMessage(GlobalVars.NormalizePromptForChat($"[[BRIDGIT_CHAT_ID:{chatId}]]"), Microsoft.Extensions.AI.ChatRole.System, Nothing)
            aiChat.SendMessage(GlobalVars.NormalizePromptForChat(settings.SystemPrompt & vbCrLf & xlsHint), Microsoft.Extensions.AI.ChatRole.System, Nothing)
            aiChat.SendMessage(GlobalVars.NormalizePromptForChat(prompt), Microsoft.Extensions.AI.ChatRole.User, files)

        End Using
    End Sub

    ''' <summary>
    ''' Always returns a new FRViewer settings object. The seven listed fields are copied from the
    ''' report when it has settings, and all other fields keep their defaults.
    ''' </summary>
    Private Function BuildFinishedReportViewerChatSettings() As BridgeitSettings
        Dim currentSettings = CurrentReport.FRViewerBridgitSettings
        Dim settings As New BridgeitSettings(BridgitChatType.FRViewer)
        If currentSettings IsNot Nothing Then
            settings.WebTools = currentSettings.WebTools
            settings.CodeInterpreter = currentSettings.CodeInterpreter
            settings.IncludeLayout = currentSettings.IncludeLayout
            settings.Prompt = currentSettings.Prompt
            settings.SystemPrompt = currentSettings.SystemPrompt
            settings.Timeout = currentSettings.Timeout
            settings.APILogging = currentSettings.APILogging
        End If
        Return settings
    End Function

    ''' <summary>
    ''' Any failure is recorded against the chat ID instead of being thrown, so callers continue
    ''' even when the context is unavailable.
    ''' </summary>
    Private Sub RegisterFinishedReportViewerVoiceContext()
        If IsDisposed OrElse Disposing Then Return

        Dim chatId = BridgitViewerChatId
        Try
            ' Falls back to RunInfo's current view when CurrentReport is Nothing, and marks the
            ' context failed when both are missing.
            Dim current = If(CurrentReport, GlobalVars.RunInfo.ReturnView())
            If current Is Nothing Then
                ReportViewerVoiceContextRegistry.MarkFailed(chatId, "The finished-report context is unavailable.", Nothing)
                Return
            End If

            Dim settings = If(current.FRViewerBridgitSettings, New BridgeitSettings(BridgitChatType.FRViewer))
            Dim metadata = BuildFinishedReportMetadata(current)
            Dim attachmentBaseName = BuildBridgitUploadBaseName(current.ViewName, "Report")
            Dim reportArtifact = TryExportFinishedReportArtifactBytes()
            ' The construction artifact is the UTF-8 metadata text, or zero bytes when the
            ' metadata is Nothing.
            Dim constructionArtifact = Encoding.UTF8.GetBytes(If(metadata, ""))

            ' The artifacts are named after the upload base name: base.pdf for the exported report
            ' and base.construction.txt for the metadata.
            ReportViewerVoiceContextRegistry.Upsert(New ReportViewerVoiceContext With {
                .ChatId = chatId,
                .RenderGeneration = bridgitRenderGeneration,
                .ChatType = BridgitChatType.FRViewer,
                .ViewerName = "Finished Reports Viewer",
                .ReportName = If(current.ViewName, ""),
                .ConnectionName = ResolveFinishedReportConnectionName(current),
                .ReportSystemPrompt = If(settings.SystemPrompt, ""),
                .ReportUserPrompt = If(settings.Prompt, ""),
                .Metadata = metadata,
                .RenderedText = GetEntireDocumentText(),
                .DataSnapshot = BuildFinishedReportDataSnapshot(current),
                .ReportArtifactFileName = attachmentBaseName & ".pdf",
                .ReportArtifactMimeType = "application/pdf",
                .ReportArtifactBytes = reportArtifact,
                .ConstructionArtifactFileName = attachmentBaseName & ".construction.txt",
                .ConstructionArtifactMimeType = "text/plain",
                .ConstructionArtifactBytes = constructionArtifact
            })
        Catch ex As Exception
            ReportViewerVoiceContextRegistry.MarkFailed(chatId, "The finished-report context could not be prepared for Bridgit.", Nothing)
            ' Logs only the exception message under the chat ID, next to the failure mark set just
            ' above.
            BridgitChatLogger.LogEvent(chatId, "reportviewer.context_registration_failed", New With {.Message = ex.Message, .Report = "finished_report"}, "", BridgitChatType.FRViewer.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" for a missing view. Otherwise it appends labelled values in a fixed order, and
    ''' the final Trim removes outer whitespace.
    ''' </summary>
    Private Function BuildFinishedReportMetadata(current As ViewInfo) As String
        If current Is Nothing Then Return ""

        Dim metadata As New StringBuilder()
        AppendMetadataValue(metadata, "Report name", current.ViewName)
        AppendMetadataValue(metadata, "Real name", current.RealName)
        AppendMetadataValue(metadata, "Finished report data table", current.FinishedReportDatatable)
        AppendMetadataValue(metadata, "Default control", current.DefaultControl)
        AppendMetadataValue(metadata, "Use Advanced Query", If(current.UseAdvancedQuery, "yes", "no"))
        AppendMetadataValue(metadata, "Native SQL", If(current.NativeSQL, "yes", "no"))
        AppendMetadataValue(metadata, "Summary only", If(current.SummaryOnlyView, "yes", "no"))
        AppendMetadataValue(metadata, "Select distinct", If(current.SelectDistinct, "yes", "no"))
        AppendMetadataValue(metadata, "Advanced filtering", current.AdvancedFiltering)
        AppendMetadataValue(metadata, "Advanced filtering post", current.AdvancedFilteringPost)
        AppendMetadataValue(metadata, "From statement", current.FromStatement)
        AppendMetadataValue(metadata, "Having statement", current.HavingStatement)
        ' The advanced query text is included only when the view uses the advanced query.
        AppendMetadataValue(metadata, "Source SQL", If(current.UseAdvancedQuery, current.AdvancedDetails, ""))
        AppendMetadataValue(metadata, "VDM notes", current.VDMNotes)
        AppendMetadataValue(metadata, "Parameters", BuildParameterMetadata(current.Parameters))
        AppendMetadataValue(metadata, "Source tables", BuildObjectListMetadata(current.SourceTables, Integer.MaxValue))
        AppendMetadataValue(metadata, "Report tables", BuildObjectListMetadata(current.ReportTables, Integer.MaxValue))
        AppendMetadataValue(metadata, "Report fields", BuildObjectListMetadata(current.ReportFields, Integer.MaxValue))
        ' A missing GroupBy or Summary collection is passed as "", and the items are otherwise
        ' joined with ", ".
        AppendMetadataValue(metadata, "Group by", If(current.GroupBy Is Nothing, "", String.Join(", ", current.GroupBy)))
        AppendMetadataValue(metadata, "Summary fields", If(current.Summary Is Nothing, "", String.Join(", ", current.Summary)))
        AppendMetadataValue(metadata, "Finished report layout", BuildFinishedReportLayoutMetadata())
        Return metadata.ToString().Trim()
    End Function


End Class
