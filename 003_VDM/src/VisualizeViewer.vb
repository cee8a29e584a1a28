Option Compare Text

Imports System.ComponentModel
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions
Imports Markdig
Imports DevExpress.AIIntegration
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.Blazor.Chat.WebView
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardCommon.Native
Imports DevExpress.DashboardWin
Imports Microsoft.Extensions.AI
Imports Microsoft.Web.WebView2.WinForms

Public Class VisualizeViewer

    ''' <summary>
    ''' Built once per process and shared by all viewer instances. UseAdvancedExtensions turns on
    ''' Markdig's extras such as pipe tables, which the chat prompts ask the model to use;
    ''' AiChatControl1_MarkdownConvert is the only user shown here.
    ''' </summary>
    Private Shared ReadOnly MdPipeline As MarkdownPipeline =
        New MarkdownPipelineBuilder().UseAdvancedExtensions().Build()
    ''' <summary>
    ''' Unique per form instance: the "N" format gives 32 hex digits with no hyphens. The same
    ''' string keys ChatTurnState, ChatSettingsRegistry and ReportViewerVoiceContextRegistry. It is
    ''' stored in aiChat.Tag and sent as the [[BRIDGIT_CHAT_ID:...]] system marker. It is released
    ''' when the form is disposed.
    ''' </summary>
    Friend ReadOnly BridgitViewerChatId As String = "VisualizeViewer_Chat:" & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Counts dashboard changes, loads, state changes and data loads. The value current at
    ''' registration is stored as RenderGeneration on the registered context, so that context can be
    ''' matched against the dashboard render it describes.
    ''' </summary>
    Private bridgitRenderGeneration As Long
    ''' <summary>
    ''' Snapshot of the view taken in Load and StartUpdateData. Most readers fall back to
    ''' GlobalVars.RunInfo.ReturnView() when this is Nothing. RegisterVisualizeViewerVoiceContext
    ''' does not fall back; it marks the context failed instead.
    ''' </summary>
    Private currentViewerReport As ViewInfo
    ''' <summary>
    ''' Cached connection name. When it is non-blank, ResolveVisualizeViewerConnectionName returns
    ''' it before trying anything else. For that reason StartUpdateData clears it before resolving
    ''' the name again.
    ''' </summary>
    Private bridgitReportConnectionName As String = ""
    ''' <summary>
    ''' True while a deferred context rebuild is queued. This collapses a burst of dashboard events
    ''' into a single BeginInvoke.
    ''' </summary>
    Private bridgitContextRefreshPending As Boolean
    ''' <summary>
    ''' Re-entry guard set for the whole of RegisterVisualizeViewerVoiceContext. Any dashboard
    ''' events raised while registration runs are dropped by QueueBridgitViewerContextRefresh
    ''' instead of queuing a further rebuild.
    ''' </summary>
    Private bridgitContextRegistering As Boolean
    ''' <summary>
    ''' Becomes True once stored dashboard XML has been loaded and never goes back to False. In the
    ''' VoV and plain paths, RefreshData then swaps data into same-named sources instead of adding
    ''' new ones.
    ''' </summary>
    Private VisualizeOpened As Boolean = False
    ''' <summary>
    ''' Slideshow position: the index of the next dashboard item to maximize.
    ''' </summary>
    Private CurrentSlide As Integer = 0
    ''' <summary>
    ''' Slideshow phase flag. True means the next tick maximizes an item; False means the next tick
    ''' restores the layout.
    ''' </summary>
    Private Restored As Boolean = True

    ' fields
    Private barManager As DevExpress.XtraBars.BarManager
    Private popupMenu As DevExpress.XtraBars.PopupMenu

    Private _reportAttachedThisSession As Boolean = False
    Private _internalResendGuard As Boolean = False
    ''' <summary>
    ''' Set once a conversation has been seeded or restored. Later attaches keep the existing
    ''' messages unless resetConversation is passed.
    ''' </summary>
    Private _aiFirstShown As Boolean = False
    ''' <summary>
    ''' Fill panel inside the right-hand dock panel. BridgeIt_Form.DockIntoVisualizeViewer places
    ''' the chat UI inside this control.
    ''' </summary>
    Private bridgitDockContentHost As DevExpress.XtraEditors.PanelControl

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Replaces the viewer's initial state only when the dashboard carries a non-blank
    ''' "Bridgit_InitialDashboardState_v1" custom property. Otherwise the viewer keeps its default
    ''' initial state.
    ''' </summary>
    Private Sub RestoreBridgitInitialDashboardState(sender As Object, e As SetInitialDashboardStateEventArgs) Handles DashboardViewer1.SetInitialDashboardState
        If Not String.IsNullOrWhiteSpace(e.Dashboard.CustomProperties.GetValue("Bridgit_InitialDashboardState_v1")) Then
            e.InitialState = Visualize.ReadVisualizeInitialState(e.Dashboard)
        End If
    End Sub

    ''' <summary>
    ''' Drops this instance's registry entry when the form is disposed, so the registry holds no
    ''' context for a viewer that no longer exists.
    ''' </summary>
    Private Sub ReleaseBridgitViewerSession(sender As Object, e As EventArgs) Handles Me.Disposed
        ReportViewerVoiceContextRegistry.Release(BridgitViewerChatId)
    End Sub

    ''' <summary>
    ''' Every call bumps the generation and invalidates the registered context at once, so stale
    ''' context stops being served. The rebuild itself is deferred with BeginInvoke and coalesced:
    ''' only the first event in a burst schedules it. The flag is cleared at the start of the
    ''' callback, so events raised after that can schedule another rebuild. Before the window handle
    ''' exists, only the invalidation happens.
    ''' </summary>
    Private Sub QueueBridgitViewerContextRefresh(sender As Object, e As EventArgs) Handles DashboardViewer1.DashboardChanged, DashboardViewer1.DashboardLoaded, DashboardViewer1.DashboardStateChanged
        If IsDisposed OrElse Disposing OrElse bridgitContextRegistering Then Exit Sub

        bridgitRenderGeneration += 1
        ReportViewerVoiceContextRegistry.Invalidate(BridgitViewerChatId)

        If Not bridgitContextRefreshPending AndAlso IsHandleCreated Then
            bridgitContextRefreshPending = True
            ' The callback checks disposal again because the form can close between queuing and
            ' execution. The notify call's task is started and not awaited.
            BeginInvoke(New Action(Sub()
                                       bridgitContextRefreshPending = False
                                       If Not IsDisposed AndAlso Not Disposing Then
                                           RegisterVisualizeViewerVoiceContext()
                                           AiChatWebViewEnhancements.NotifyReportViewerVoiceRuntimeContextAsync(BridgitViewerChatId)
                                       End If
                                   End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Maps the boolean Bridgit_Streaming setting onto DefaultBoolean for the attached chat. It
    ''' does nothing while no chat is attached.
    ''' </summary>
    Public Sub ApplyBridgitStreamingSetting()
        If aiChat IsNot Nothing Then
            aiChat.UseStreaming = If(GlobalVars.VDMSettings.Bridgit_Streaming, DevExpress.Utils.DefaultBoolean.True, DevExpress.Utils.DefaultBoolean.False)
        End If
    End Sub

    ''' <summary>
    ''' Creates the docking pieces lazily and is safe to call repeatedly. The dock manager is
    ''' created only when missing, and the panel only when missing or disposed. It returns at design
    ''' time, leaving aiDockPanel and bridgitDockContentHost unset;
    ''' PinStandaloneBridgitToVisualizeViewer checks for that and falls back to the floating window.
    ''' </summary>
    Private Sub SetupBridgitDocking()
        If System.ComponentModel.LicenseManager.UsageMode = System.ComponentModel.LicenseUsageMode.Designtime Then Exit Sub

        If aiDockPanel Is Nothing OrElse aiDockPanel.IsDisposed Then
            If dockManager Is Nothing Then
                dockManager = New DevExpress.XtraBars.Docking.DockManager(components)
                dockManager.Form = Me
                dockManager.MenuManager = RibbonControl1
                dockManager.DockingOptions.HidePanelsImmediately = CType(3, DevExpress.XtraBars.Docking.Helpers.HidePanelsImmediatelyMode)
            End If

            bridgitDockContentHost = New DevExpress.XtraEditors.PanelControl() With {
                .Dock = DockStyle.Fill,
                .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
                .Name = "bridgitDockContentHost"
            }

            ' The panel docks on the right, titled "Bridgit". Its close button is hidden, so the
            ' panel is removed only by auto-hide or by the undock header button, which calls
            ' PopOutStandaloneBridgitFromVisualizeViewer. Floating is allowed.
            aiDockPanel = dockManager.AddPanel(bridgitDockContentHost, DevExpress.XtraBars.Docking.DockingStyle.Right, "Bridgit")
            aiDockPanel.Name = "bridgitDockPanel"
            aiDockPanel.Options.ShowAutoHideButton = True
            aiDockPanel.Options.ShowCloseButton = False
            aiDockPanel.Options.AllowFloating = True
            BridgeIt_Form.AddBridgitUndockHeaderButton(aiDockPanel, New Action(AddressOf PopOutStandaloneBridgitFromVisualizeViewer))
            ' Sets the width and OriginalSize to 520 together, so restoring from auto-hide or
            ' floating returns to the same width. The panel starts hidden until
            ' ShowStandaloneBridgitDock runs.
            aiDockPanel.Width = 520
            aiDockPanel.OriginalSize = New Drawing.Size(520, aiDockPanel.OriginalSize.Height)
            aiDockPanel.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Receives the {type:'copyHtml', html, text} messages posted by the script from
    ''' InjectCopyOverrideAsync and writes them to the clipboard. It needs CoreWebView2 to be
    ''' initialized before it is called. Each call adds another handler, so calling it twice would
    ''' copy twice per click.
    ''' </summary>
    Private Sub HookCopyBridge(wv As WebView2)
        AddHandler wv.CoreWebView2.WebMessageReceived,
            Sub(sender, args)
                Try
                    Dim msg = JsonDocument.Parse(args.WebMessageAsJson).RootElement
                    Dim typeElement As JsonElement
                    ' If "type" is not a string, or "html" or "text" is missing, GetString or
                    ' GetProperty throws. The bare Catch below swallows that silently. The type
                    ' comparison is case-insensitive under Option Compare Text.
                    If msg.TryGetProperty("type", typeElement) AndAlso msg.GetProperty("type").GetString() = "copyHtml" Then
                        Dim html = msg.GetProperty("html").GetString()
                        Dim text = msg.GetProperty("text").GetString()
                        CopyHtmlToClipboard(html, text)
                    End If
                Catch ex As System.Runtime.InteropServices.ExternalException
                    ' A locked clipboard raises ExternalException. This is the only failure
                    ' reported to the user.
                    MessageBox.Show(Me, "The clipboard is in use by another application. Please try copying again.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Catch
                    ' ignore parse errors
                End Try
            End Sub
    End Sub

    ' Package HTML for Windows clipboard (CF_HTML + Unicode text)
    Private Sub CopyHtmlToClipboard(fragmentHtml As String, plainText As String)
        ' Table styling baked into the document so pasted content mimics the preview
        Dim stylesTable As String = "body{font-family:Segoe UI, Arial; font-size:11pt; line-height:1.35;}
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

        ' Build a minimal full HTML doc (some apps prefer this)
        Dim fullHtml As String =
        "<html><head><meta charset=""utf-8""><style>" & stylesTable & "</style></head><body>" &
        "<!--StartFragment--><div style=""font-family:Segoe UI, Arial; font-size:11pt; line-height:1.35"">" &
        fragmentHtml &
        "</div><!--EndFragment-->" &
        "</body></html>"

        ' Offers plain text in two formats plus CF_HTML under the "HTML Format" name, so a paste
        ' target can pick rich or plain content.
        Dim dataObj As New DataObject()
        dataObj.SetData(DataFormats.UnicodeText, plainText)
        dataObj.SetData(DataFormats.Text, plainText)
        dataObj.SetData("HTML Format", BuildCFHtml(fullHtml))
        ' Passing True keeps the data on the clipboard after this process exits.
        Clipboard.SetDataObject(dataObj, True)
    End Sub

    ' Build CF_HTML header (offsets)
    Private Function BuildCFHtml(fullHtml As String) As String
        ' CF_HTML needs byte offsets in its own header. Each offset is formatted as an 8-digit
        ' zero-padded number, so the header is the same length before and after the real values go
        ' in. Here the header is 13+20+18+24+22 = 97 bytes, so StartHTML is always 97.
        Dim header As String = "Version:1.0" & vbCrLf &
                           "StartHTML:{0:00000000}" & vbCrLf &
                           "EndHTML:{1:00000000}" & vbCrLf &
                           "StartFragment:{2:00000000}" & vbCrLf &
                           "EndFragment:{3:00000000}" & vbCrLf
        Dim html As String = fullHtml
        ' Formats the header with zeros only to measure its length. Because of the fixed width,
        ' real offsets below 100000000 produce the same byte count.
        Dim temp = String.Format(header, 0, 0, 0, 0)
        Dim enc = Encoding.UTF8
        Dim headerBytes = enc.GetBytes(temp)
        ' Offsets count UTF-8 bytes, not characters. For example, each "é" in the fragment shifts
        ' every later offset by 2.
        Dim htmlBytes = enc.GetBytes(html)
        Dim startHTML = headerBytes.Length
        Dim endHTML = startHTML + htmlBytes.Length

        ' Relies on both marker comments being present. CopyHtmlToClipboard always wraps the
        ' fragment in them. The ordinal search finds the first occurrence of each marker.
        Dim startFragment = html.IndexOf("<!--StartFragment-->", StringComparison.Ordinal)
        Dim endFragment = html.IndexOf("<!--EndFragment-->", StringComparison.Ordinal)

        ' StartFragment points just past the start marker and EndFragment points at the first byte
        ' of the end marker, so the markers themselves lie outside the fragment.
        Dim prefixToFragmentStart = enc.GetBytes(html.Substring(0, startFragment + "<!--StartFragment-->".Length))
        Dim prefixToFragmentEnd = enc.GetBytes(html.Substring(0, endFragment))

        ' For example, if the bytes up to and including the start marker number 150, then
        ' StartFragment = 97 + 150 = 247.
        Dim startFrag = startHTML + prefixToFragmentStart.Length
        Dim endFrag = startHTML + prefixToFragmentEnd.Length
        Return String.Format(header, startHTML, endHTML, startFrag, endFrag) & html
    End Function


    ' inject css
    Private Async Function InjectHideAttachmentCssAsync(wv As WebView2) As Task
        ' Hides attachment elements inside chat messages. Besides the two named classes, this
        ' covers any element whose class contains "attachment".
        Dim css As String =
        ".dxbl-chatui-messages .dxbl-chatui-message-attachments," & vbCrLf &
        ".dxbl-chatui-messages .dxbl-chatui-message-attachment," & vbCrLf &
        ".dxbl-chatui-messages [class*=""attachment""] {" & vbCrLf &
        "  display: none !important;" & vbCrLf &
        "}"

        ' Serializing the CSS as a JSON string literal escapes its quotes and newlines, so it can
        ' be pasted directly into the script text.
        Dim jsCss = JsonSerializer.Serialize(css)
        ' The script is idempotent. It reuses the style element with this id and overwrites its
        ' text, so repeated injections replace the rules instead of stacking them.
        Dim script As String =
        "(() => {" & vbCrLf &
        "  const id = 'bw-hide-chat-attachments';" & vbCrLf &
        "  let style = document.getElementById(id);" & vbCrLf &
        "  if (!style) {" & vbCrLf &
        "    style = document.createElement('style');" & vbCrLf &
        "    style.id = id;" & vbCrLf &
        "    document.head.appendChild(style);" & vbCrLf &
        "  }" & vbCrLf &
        "  style.textContent = " & jsCss & ";" & vbCrLf &
        "})();"

        ' ExecuteScriptAsync affects only the document loaded at call time; a navigation or reload
        ' loses everything these helpers install.
        Await wv.CoreWebView2.ExecuteScriptAsync(script)
    End Function

    ' inject the helper function for the toast notification
    Private Async Function InjectCopiedToastHelperAsync(wv As WebView2) As Task
        ' Installs window.bwShowCopiedToast once per page, guarded by a window flag. The toast
        ' element is created on first use. Each call fades it in and restarts a 900 ms hide timer,
        ' so repeated copies keep it visible. The copy override calls this helper only if it
        ' exists.
        Await wv.CoreWebView2.ExecuteScriptAsync(
"(() => {
  const key='__bw_toast_helper__';
  if(window[key]) return;
  window[key]=true;

  window.bwShowCopiedToast = () => {
    const id='bw-copied-toast';
    let el=document.getElementById(id);
    if(!el){
      el=document.createElement('div');
      el.id=id;
      el.style.position='fixed';
      el.style.right='16px';
      el.style.bottom='16px';
      el.style.zIndex='999999';
      el.style.padding='8px 12px';
      el.style.borderRadius='8px';
      el.style.fontFamily='Segoe UI, Arial';
      el.style.fontSize='12px';
      el.style.boxShadow='0 4px 16px rgba(0,0,0,.2)';
      el.style.background='rgba(0,0,0,.75)';
      el.style.color='white';
      el.style.opacity='0';
      el.style.transition='opacity 150ms ease';
      el.textContent='Copied';
      document.body.appendChild(el);
    }
    el.style.opacity='1';
    clearTimeout(el.__t);
    el.__t=setTimeout(()=>{ el.style.opacity='0'; }, 900);
  };
})();")
    End Function


    'inject copy override
    Private Async Function InjectCopyOverrideAsync(wv As WebView2) As Task
        ' Registers a capture-phase click listener on the document, so it runs before the chat's
        ' own Copy button handler. stopImmediatePropagation then blocks the built-in copy
        ' entirely. The listener takes the innerHTML and trimmed innerText of the first div inside
        ' the message and posts them to the host; postMessage is a no-op outside WebView2. The
        ' context menu's "Copy message" clicks that same button, so it is routed through this HTML
        ' copy too.
        Await wv.CoreWebView2.ExecuteScriptAsync(
"(() => {
  const key = '__bw_copy_override_installed__';
  if (window[key]) return;
  window[key] = true;

  document.addEventListener('click', (ev) => {
    const btn = ev.target?.closest?.('button.dxbl-chat-message-button[title=""Copy""]');
    if (!btn) return;

    const container = btn.closest('.dxbl-chatui-message-container');
    if (!container) return;

    const msg = container.querySelector('.dxbl-chatui-message.dxbl-chatui-message-assistant')
            || container.querySelector('.dxbl-chatui-message');

    if (!msg) return;

    // The content is the first inner DIV that contains your rendered HTML
    const contentDiv = msg.querySelector(':scope > div') || msg.querySelector('div');
    if (!contentDiv) return;

    ev.preventDefault();
    ev.stopImmediatePropagation();

    const html = contentDiv.innerHTML || '';
    const text = (contentDiv.innerText || contentDiv.textContent || '').trim();

    // Send to host (WinForms)
    window.chrome?.webview?.postMessage({ type: 'copyHtml', html, text });
    window.bwShowCopiedToast && window.bwShowCopiedToast();
  }, true);
})();")
    End Function

    ' InjectEnableTextSelectionAsync
    Private Async Function InjectEnableTextSelectionAsync(wv As WebView2) As Task
        ' Works in two stages. First, a style element that forces text selection inside the chat
        ' is added whenever it is missing, even on repeat calls. Second, flag-guarded pointer
        ' handlers build the selection by hand. A left press on a user or assistant message (not
        ' on a button, link or input) records a caret range. Each move then selects from that
        ' point to the pointer. Comparing boundary points lets a backward drag select correctly.
        ' Range errors across nodes are ignored, and pointerup or pointercancel ends the drag.
        Await wv.CoreWebView2.ExecuteScriptAsync(
"(() => {
  const STYLE_ID = 'bw-enable-selection-style';
  const FLAG = '__bwSelectionInstalled';

  // 1) CSS: make sure selection is allowed
  let style = document.getElementById(STYLE_ID);
  if (!style) {
    style = document.createElement('style');
    style.id = STYLE_ID;
    style.textContent = `
      .dxbl-chatui, .dxbl-chatui * { -webkit-user-select: text !important; user-select: text !important; }
      .dxbl-chatui-message-buttons-container, .dxbl-chat-message-button, button, input, textarea { -webkit-user-select: none !important; user-select: none !important; }
    `;
    document.head.appendChild(style);
  }

  // 2) JS: if DX steals drag events for scrolling, create selection manually on drag
  if (window[FLAG]) return;
  window[FLAG] = true;

  function isInteractive(el) {
    return !!el.closest('button, a, input, textarea, select, .dxbl-chatui-message-buttons-container, .dxbl-chat-message-button');
  }

  function caretRangeFromPoint(x, y) {
    // Chromium supports caretRangeFromPoint (works in WebView2)
    if (document.caretRangeFromPoint) return document.caretRangeFromPoint(x, y);
    // Fallback
    if (document.caretPositionFromPoint) {
      const pos = document.caretPositionFromPoint(x, y);
      if (!pos) return null;
      const r = document.createRange();
      r.setStart(pos.offsetNode, pos.offset);
      r.collapse(true);
      return r;
    }
    return null;
  }

  let selecting = false;
  let start = null;

  // Use document-level handlers so it still works if DX swaps DOM nodes
  document.addEventListener('pointerdown', (e) => {
    if (e.button !== 0) return;
    if (!e.target.closest('.dxbl-chatui-message-assistant, .dxbl-chatui-message-user')) return;
    if (isInteractive(e.target)) return;

    start = caretRangeFromPoint(e.clientX, e.clientY);
    if (!start) return;

    selecting = true;

    // Prevent DX drag-scroll from winning the gesture
    e.preventDefault();
    e.stopPropagation();
  }, true);

  document.addEventListener('pointermove', (e) => {
    if (!selecting || !start) return;

    const end = caretRangeFromPoint(e.clientX, e.clientY);
    if (!end) return;

    const sel = window.getSelection();
    if (!sel) return;

    const r = document.createRange();
    try {
      if (start.compareBoundaryPoints(Range.START_TO_START, end) <= 0) {
        r.setStart(start.startContainer, start.startOffset);
        r.setEnd(end.endContainer, end.endOffset);
      } else {
        r.setStart(end.startContainer, end.startOffset);
        r.setEnd(start.startContainer, start.startOffset);
      }
      sel.removeAllRanges();
      sel.addRange(r);
    } catch {
      // ignore
    }

    e.preventDefault();
    e.stopPropagation();
  }, true);

  function stop(e) {
    if (!selecting) return;
    selecting = false;
    start = null;
    if (e) {
      e.preventDefault();
      e.stopPropagation();
    }
  }

  document.addEventListener('pointerup', stop, true);
  document.addEventListener('pointercancel', stop, true);
})();")
    End Function


    ' custom CSS for markdown tables
    Private Async Function InjectMarkdownTableCssAsync(wv As WebView2) As Task
        ' Table rules for rendered chat messages. Tables become horizontally scrollable blocks
        ' with sticky headers. Cells do not wrap and show an ellipsis when cut off, except the
        ' first column, which wraps with a 170px minimum width. Every other column is
        ' right-aligned with tabular digits.
        Dim css As String =
        "/* ===== Chat markdown table improvements ===== */

/* Wrap tables in horizontal scroll (works even if table is wider than panel) */
.dxbl-chatui-message table {
  display: block;
  overflow-x: auto;
  max-width: 100%;
  border-collapse: collapse;
  margin: 10px 0;
  font-size: 0.92em;
  table-layout: fixed;
}

/* Make header sticky while scrolling */
.dxbl-chatui-message thead th {
  position: sticky;
  top: 0;
  z-index: 2;
}

/* Cells */
.dxbl-chatui-message th,
.dxbl-chatui-message td {
  border: 1px solid rgba(0,0,0,.18);
  padding: 6px 10px;
  vertical-align: top;
  background-clip: padding-box;
  white-space: nowrap;          /* prevents ugly wrapping in headers */
  text-overflow: ellipsis;
  overflow: hidden;
}

/* Header styling */
.dxbl-chatui-message th {
  font-weight: 600;
  background: rgba(0,0,0,.04);
}

/* Zebra rows */
.dxbl-chatui-message tbody tr:nth-child(even) td {
  background: rgba(0,0,0,.02);
}

/* First column (Pool) allow wrapping but keep it readable */
.dxbl-chatui-message td:first-child,
.dxbl-chatui-message th:first-child {
  white-space: normal;
  min-width: 170px;
}

/* Make numeric columns align right (adjust selectors if needed) */
.dxbl-chatui-message td:not(:first-child) {
  text-align: right;
  font-variant-numeric: tabular-nums;
}

/* Improve table scroll bar appearance a bit */
.dxbl-chatui-message table::-webkit-scrollbar {
  height: 10px;
}
.dxbl-chatui-message table::-webkit-scrollbar-thumb {
  background: rgba(0,0,0,.25);
  border-radius: 8px;
}
"

        ' Put CSS into <style> id="bw-markdown-table-css"
        Dim jsCss = System.Text.Json.JsonSerializer.Serialize(css)
        ' Uses the same reuse-by-id pattern as InjectHideAttachmentCssAsync, so calling it again
        ' simply replaces the table rules.
        Dim script As String =
        "(() => {" & vbCrLf &
        "  const id = 'bw-markdown-table-css';" & vbCrLf &
        "  let style = document.getElementById(id);" & vbCrLf &
        "  if (!style) {" & vbCrLf &
        "    style = document.createElement('style');" & vbCrLf &
        "    style.id = id;" & vbCrLf &
        "    document.head.appendChild(style);" & vbCrLf &
        "  }" & vbCrLf &
        "  style.textContent = " & jsCss & ";" & vbCrLf &
        "})();"

        Await wv.CoreWebView2.ExecuteScriptAsync(script)
    End Function

    ' ===== helper methods =====
    'clear selection on a left click inside a message
    Private Async Function InjectClearSelectionOnClickAsync(wv As WebView2) As Task
        ' Installed once per page. A left press inside a message, but not on a button or other
        ' control, clears any non-collapsed selection, so an ordinary click dismisses the
        ' highlight. Right and middle presses are skipped so the context menu can still read the
        ' selection. This listener and the text-selection listener share the document as their
        ' target. stopPropagation in either one does not stop the other, because it only stops
        ' propagation to other targets.
        Dim script As String =
    "(() => {
  const FLAG = '__bwClearSelectionOnClickInstalled__';
  if (window[FLAG]) return;
  window[FLAG] = true;

  function shouldIgnore(target) {
    return !!target.closest('button, a, input, textarea, select, .dxbl-chatui-message-buttons-container, .dxbl-chat-message-button');
  }

  document.addEventListener('pointerdown', (e) => {
    const chat = e.target.closest('.dxbl-chatui');
    if (!chat) return;

    // ✅ Do NOT clear on right-click / middle-click (preserves selection for context menu)
    // pointer events: 0=left, 1=middle, 2=right
    if (e.button !== 0) return;

    // Only clear when clicking inside a message
    const inMessage = !!e.target.closest('.dxbl-chatui-message');
    if (!inMessage) return;

    if (shouldIgnore(e.target)) return;

    const sel = window.getSelection && window.getSelection();
    if (!sel) return;

    if (!sel.isCollapsed) {
      sel.removeAllRanges();
    }
  }, true);
})();"

        Await wv.CoreWebView2.ExecuteScriptAsync(script)

    End Function


    ''''''''''''''''''''''''''
    'Custom Context Menu
    ''''''''''''''''''''''''''
    ' Inject custom context menu
    Private Async Function InjectRightClickCopyMenuAsync(wv As WebView2) As Task
        ' JS: single, stable document-level handler + menu element + copy actions
        Dim jsCompact =
"(() => {
  const FLAG = '__bwCtxMenuInstalled_v2';
  if (window[FLAG]) return;
  window[FLAG] = true;

  const MENU_ID = 'bw-ctx-menu';

  function removeMenu() {
    const m = document.getElementById(MENU_ID);
    if (m) m.remove();
  }

  function getSelectedText() {
    return (window.getSelection && window.getSelection().toString()) || '';
  }

  function getMessageText(target) {
    const msg = target.closest('.dxbl-chatui-message');
    if (!msg) return '';
    return (msg.innerText || '').trim();
  }

  async function copyTextPlain(text) {
    if (!text) return;
    await navigator.clipboard.writeText(text);
  }

  function clickBuiltInCopyButton(target) {
    const container = target.closest('.dxbl-chatui-message-container');
    if (!container) return false;

    const btn =
      container.querySelector('button.dxbl-chat-message-button[title=""Copy""]') ||
      container.querySelector('button[title=""Copy""]');

    if (!btn) return false;
    btn.click();
    return true;
  }

  function makeMenu(x, y, items) {
    removeMenu();

    const m = document.createElement('div');
    m.id = MENU_ID;
    m.style.cssText =
      `position: fixed; left:${x}px; top:${y}px; z-index:999999;
       background: white; border:1px solid rgba(0,0,0,.2);
       border-radius:8px; padding:6px; box-shadow:0 8px 24px rgba(0,0,0,.18);
       font-family: system-ui, Segoe UI, Arial; font-size:13px; color:#111;
       min-width: 190px;`;

    items.forEach(it => {
      const row = document.createElement('div');
      row.textContent = it.label;
      row.style.cssText =
        'padding:8px 10px; border-radius:6px; cursor:pointer; user-select:none;';
      row.addEventListener('mouseenter', () => row.style.background = 'rgba(0,0,0,.06)');
      row.addEventListener('mouseleave', () => row.style.background = 'transparent');
      row.addEventListener('click', async () => {
        try { await it.onClick(); } finally { removeMenu(); }
      });
      if (it.disabled) {
        row.style.opacity = '0.45';
        row.style.pointerEvents = 'none';
      }
      m.appendChild(row);
    });

    document.body.appendChild(m);

    const r = m.getBoundingClientRect();
    let nx = x, ny = y;
    if (r.right > window.innerWidth) nx = Math.max(4, x - (r.right - window.innerWidth) - 4);
    if (r.bottom > window.innerHeight) ny = Math.max(4, y - (r.bottom - window.innerHeight) - 4);
    m.style.left = nx + 'px';
    m.style.top  = ny + 'px';
  }

  document.addEventListener('contextmenu', (e) => {
    if (!e.target.closest('.dxbl-chatui')) return;
    if (!e.target.closest('.dxbl-chatui-message')) return;

    e.preventDefault();
    e.stopPropagation();

    const sel = getSelectedText();
    const msgText = getMessageText(e.target);

    makeMenu(e.clientX, e.clientY, [
      { label: 'Copy selection', disabled: !sel, onClick: () => copyTextPlain(sel) },
      {
        label: 'Copy message',
        disabled: !msgText,
        onClick: async () => {
          const ok = clickBuiltInCopyButton(e.target);
          if (!ok) await copyTextPlain(msgText);
        }
      }
    ]);
  }, true);

  document.addEventListener('click', removeMenu, true);
  document.addEventListener('scroll', removeMenu, true);
  document.addEventListener('keydown', (e) => { if (e.key === 'Escape') removeMenu(); }, true);
})();"

        ' The menu replaces the browser context menu, but only inside chat messages. The selected
        ' text and the message text are captured when the menu opens. Rows with no text are shown
        ' dimmed and ignore clicks. Any click, scroll or Escape closes the menu. "Copy message"
        ' first clicks the built-in Copy button, which the copy override intercepts to send HTML
        ' to the host. It falls back to writing plain text with navigator.clipboard only when no
        ' such button exists.
        Dim jsLiteral = JsonSerializer.Serialize(jsCompact)
        ' Passes the script as a JSON string literal to an indirect eval, "(0,eval)", which runs
        ' the code in the global scope.
        Dim jsSafe = $"(0,eval)({jsLiteral});"
        ' After opening, the menu is moved to stay inside the viewport. For example, opening at
        ' x=900 in a 1000px-wide view with the menu's right edge at 1110 gives a new left of
        ' max(4, 900-110-4) = 786.
        Await wv.CoreWebView2.ExecuteScriptAsync(jsSafe)
    End Function

    ''' <summary>
    ''' Depth-first search in pre-order. Each child is tested and then searched fully before its
    ''' next sibling. The root itself is never tested, and the first match found wins; Nothing means
    ''' no descendant is of type T.
    ''' </summary>
    Private Function FindControlRecursive(Of T As Class)(root As Control) As T
        For Each ctrl As Control In root.Controls
            Dim typed = TryCast(ctrl, T)
            If typed IsNot Nothing Then Return typed
            Dim found = FindControlRecursive(Of T)(ctrl)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a render delegate that draws a single text bubble, with no attachments. The bubble
    ''' styles read theme CSS variables and fall back to fixed colors. Role 0 is aligned to the
    ''' right with flex-end; every other role is aligned left. While Typing is set, "Loading…" is
    ''' shown in place of the content.
    ''' </summary>
    Private Function RenderMessageThemeAwareNoFiles(m As BlazorChatMessage) As Microsoft.AspNetCore.Components.RenderFragment
        Return Sub(b)
                   ' ✅ Text bubble
                   Dim isUser As Boolean = (m.Role = 0)
                   Dim rowStyle = "display:flex; margin:6px 0; " &
                                  If(isUser, "justify-content:flex-end;", "justify-content:flex-start;")

                   Dim userBubbleStyle =
                "max-width:80%; padding:10px 12px; border-radius:10px; white-space:pre-wrap;" &
                "background: var(--dxds-color-surface-neutral-default-rest, var(--dxbl-base-bg, #fff));" &
                "color: var(--dxds-color-content-neutral-default-rest, var(--dxbl-text-color, #111));" &
                "border: 1px solid var(--dxds-color-border-neutral-default-rest, rgba(0,0,0,.15));"

                   Dim asstBubbleStyle =
                "max-width:80%; padding:10px 12px; border-radius:10px; white-space:pre-wrap;" &
                "background: var(--dxds-color-surface-primary-subdued-rest, var(--dxbl-btn-bg, #eef));" &
                "color: var(--dxds-color-content-neutral-default-rest, var(--dxbl-text-color, #111));" &
                "border: 1px solid var(--dxds-color-border-neutral-default-rest, rgba(0,0,0,.15));"

                   b.OpenElement(0, "div") : b.AddAttribute(1, "style", rowStyle)
                   b.OpenElement(2, "div") : b.AddAttribute(3, "style", If(isUser, asstBubbleStyle, userBubbleStyle))
                   If m.Typing Then b.AddContent(4, "Loading…") Else b.AddContent(5, m.Content)
                   b.CloseElement()
                   b.CloseElement()
               End Sub
    End Function

    ' RESET ON sending
    Private Sub ResetChatReportContext()
        _reportAttachedThisSession = False
    End Sub

    ''' <summary>
    ''' Starts a fresh analysis conversation. It clears turn state, stores settings and registers
    ''' context before sending anything. Inside the tool scope it sends three messages in order: the
    ''' chat-id marker, the combined system prompt, and the user prompt carrying the attachments. It
    ''' requires aiChat to be set, which AttachStandaloneVisualizeViewerChatAsync does before
    ''' calling it.
    ''' </summary>
    Private Sub Summarize()

        Dim current As ViewInfo = If(currentViewerReport, GlobalVars.RunInfo.ReturnView())
        Dim viewerSettings As BridgeitSettings = BuildVisualizeViewerChatSettings(current)

        Dim prompt As String = viewerSettings.Prompt
        Dim uploadBaseName As String = BuildBridgitUploadBaseName(current.ViewName, "Dashboard")
        ' The Excel export of the dashboard is always attached; the layout XML is added only when
        ' IncludeLayout is set. Both files share the timestamped base name, so a view "Sales Q1"
        ' produces "Sales_Q1_<timestamp>.xlsx".
        Dim attachmentCollection As New List(Of AIChatUploadFileInfo) From {CreateVirtualDashboardXlsxFile(uploadBaseName)}
        If viewerSettings.IncludeLayout Then attachmentCollection.Add(CreateVirtualDashboardLayoutXmlFile(uploadBaseName))

        ' The layout sentence names {uploadBaseName}.xml only when IncludeLayout is set. That is
        ' exactly when CreateVirtualDashboardLayoutXmlFile attaches a file by that name, so the
        ' prompt and the attachment stay in step.
        Dim systemPrompt As String = $"You're an assistant that replies based on the visualization data provided. You should ALWAYS review EVERY sheet in any xlsx files before responding.
                                    ALWAYS use markdown.
                                    When presenting tabular data, output a GitHub-style markdown table with a header row and separator row.
                                    We're providing the underlying data for the dashboard, and that includes fields, labels, expressions, configurations. ONLY WHEN ASKED ABOUT DASHBOARD LAYOUT, include the actual field name associated with the value.
                                    {If(viewerSettings.IncludeLayout, $"The dashboard construction summary is inside of {uploadBaseName}.xml. It intentionally omits binary image payloads.", "Use the rendered visualization data and prompt context provided.")}
                                    Do not wrap the table in triple backticks. Use right-aligning for currency/percent columns.{ControlChars.NewLine}
                                    IMPORTANT:
                                    Never suggest follow-up prompts, questions, or actions.
                                    Never offer additional help.
                                    Never ask clarifying or closing questions unless explicitly required to answer the request.
                                    Never include call-to-action or conversational closing phrases.
                                    Responses must end immediately after fulfilling the request."

        'RESET the chat
        Dim ChatID As String = BridgitViewerChatId
        aiChat.Tag = ChatID
        ChatTurnState.Clear(ChatID)
        ChatSettingsRegistry.Upsert(ChatID, viewerSettings)
        RegisterVisualizeViewerVoiceContext()
        ' BeginInitialAnalysis runs after RegisterVisualizeViewerVoiceContext, so the registry
        ' entry for this id already exists when the analysis is marked as started.
        ReportViewerVoiceContextRegistry.BeginInitialAnalysis(ChatID)

        ' The three SendMessage calls are not awaited here. The tool scope is disposed as soon as
        ' the last call has been issued.
        Using ToolScope.Begin(viewerSettings)
            aiChat.SendMessage(NormalizePromptForChat($"[[BRIDGIT_CHAT_ID:{ChatID}]]"), ChatRole.System, Nothing)
            aiChat.SendMessage(NormalizePromptForChat(viewerSettings.SystemPrompt & ControlChars.CrLf & systemPrompt), ChatRole.System, Nothing)
            aiChat.SendMessage(NormalizePromptForChat(prompt), ChatRole.User, attachmentCollection)
        End Using

    End Sub

    ''' <summary>
    ''' Starts from new VizViewer settings and copies seven fields from the view's stored settings
    ''' when the view has any; with a Nothing view, the defaults stand. WebTools is then forced to
    ''' False whatever the stored value was.
    ''' </summary>
    Private Function BuildVisualizeViewerChatSettings(current As ViewInfo) As BridgeitSettings
        Dim storedBridgitSettings As BridgeitSettings = If(current Is Nothing, Nothing, current.VizViewerBridgitSettings)
        Dim viewerSettings As New BridgeitSettings(BridgitChatType.VizViewer)

        If storedBridgitSettings IsNot Nothing Then
            viewerSettings.WebTools = storedBridgitSettings.WebTools
            viewerSettings.CodeInterpreter = storedBridgitSettings.CodeInterpreter
            viewerSettings.IncludeLayout = storedBridgitSettings.IncludeLayout
            viewerSettings.Prompt = storedBridgitSettings.Prompt
            viewerSettings.SystemPrompt = storedBridgitSettings.SystemPrompt
            viewerSettings.Timeout = storedBridgitSettings.Timeout
            viewerSettings.APILogging = storedBridgitSettings.APILogging
        End If

        viewerSettings.WebTools = False
        Return viewerSettings
    End Function

    ''' <summary>
    ''' Registers everything a voice or chat consumer needs for this viewer. A missing view is
    ''' recorded as a failure rather than falling back to the global view. The guard flag is set
    ''' inside Try and cleared in Finally, so the early Exit Sub and thrown exceptions both release
    ''' it.
    ''' </summary>
    Private Sub RegisterVisualizeViewerVoiceContext()
        If bridgitContextRegistering OrElse IsDisposed OrElse Disposing Then Exit Sub

        bridgitContextRegistering = True
        Dim ChatID As String = BridgitViewerChatId
        Try
            Dim current As ViewInfo = currentViewerReport
            If current Is Nothing Then
                ReportViewerVoiceContextRegistry.MarkFailed(ChatID, "The visualization context is unavailable.", Nothing)
                Exit Sub
            End If

            Dim visualizeSettings As BridgeitSettings = BuildVisualizeViewerChatSettings(current)
            Dim uploadBaseName As String = BuildBridgitUploadBaseName(current.ViewName, "Dashboard")
            ' The layout summary is built once and handed to BuildVisualizeViewerMetadata, so the
            ' dashboard XML is not exported twice. It always holds at least its opening notice
            ' line, so the construction artifact below is never empty.
            Dim layoutMetadata As String = BuildDashboardLayoutMetadata()
            Dim visualizeMetadata As String = BuildVisualizeViewerMetadata(current, layoutMetadata)
            ' Nothing when there is no dashboard or when the Excel export throws; in that case the
            ' context is registered without a report artifact.
            Dim dashboardArtifact As Byte() = TryExportDashboardArtifactBytes()
            Dim constructionArtifact As Byte() = Nothing
            If Not String.IsNullOrWhiteSpace(layoutMetadata) Then constructionArtifact = Encoding.UTF8.GetBytes(layoutMetadata)
            Dim hasConstructionArtifact As Boolean = constructionArtifact IsNot Nothing AndAlso constructionArtifact.Length > 0

            ' Records bridgitRenderGeneration as it stands during registration. A later
            ' QueueBridgitViewerContextRefresh both increments the counter and invalidates this
            ' entry.
            ReportViewerVoiceContextRegistry.Upsert(New ReportViewerVoiceContext() With {
                .ChatId = ChatID,
                .RenderGeneration = bridgitRenderGeneration,
                .ChatType = BridgitChatType.VizViewer,
                .ViewerName = "Visualize Viewer",
                .ReportName = If(current.ViewName, ""),
                .ConnectionName = ResolveVisualizeViewerConnectionName(current),
                .ReportSystemPrompt = If(visualizeSettings.SystemPrompt, ""),
                .ReportUserPrompt = If(visualizeSettings.Prompt, ""),
                .Metadata = visualizeMetadata,
                .RenderedText = "",
                .DataSnapshot = BuildVisualizeViewerDataSnapshot(current),
                .ReportArtifactFileName = uploadBaseName & ".xlsx",
                .ReportArtifactMimeType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
                .ReportArtifactBytes = dashboardArtifact,
                .ConstructionArtifactFileName = If(hasConstructionArtifact, uploadBaseName & ".dashboard-construction.txt", ""),
                .ConstructionArtifactMimeType = If(hasConstructionArtifact, "text/plain", ""),
                .ConstructionArtifactBytes = constructionArtifact
            })
        Catch ex As Exception
            ' Any exception leaves the entry marked failed with a generic message. The exception
            ' message is logged separately under the VizViewer chat type.
            ReportViewerVoiceContextRegistry.MarkFailed(ChatID, "The visualization context could not be prepared for Bridgit.", Nothing)
            BridgitChatLogger.LogEvent(ChatID, "reportviewer.context_registration_failed", New With {.Message = ex.Message, .Source = "visualization"}, "", BridgitChatType.VizViewer.ToString())
        Finally
            bridgitContextRegistering = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds "Label: value" lines, and AppendMetadataValue drops blank values. Source SQL is
    ''' included only when UseAdvancedQuery is set. Integer.MaxValue means the lists are not capped.
    ''' Only a Nothing argument triggers a fresh layout export; an empty string is used as is.
    ''' </summary>
    Private Function BuildVisualizeViewerMetadata(current As ViewInfo, Optional dashboardLayoutMetadata As String = Nothing) As String
        If current Is Nothing Then Return ""

        Dim sb As New StringBuilder()
        If dashboardLayoutMetadata Is Nothing Then dashboardLayoutMetadata = BuildDashboardLayoutMetadata()
        AppendMetadataValue(sb, "Visualization name", current.ViewName)
        AppendMetadataValue(sb, "Real name", current.RealName)
        AppendMetadataValue(sb, "Default control", current.DefaultControl)
        AppendMetadataValue(sb, "Use Advanced Query", If(current.UseAdvancedQuery, "yes", "no"))
        AppendMetadataValue(sb, "Native SQL", If(current.NativeSQL, "yes", "no"))
        AppendMetadataValue(sb, "Summary only", If(current.SummaryOnlyView, "yes", "no"))
        AppendMetadataValue(sb, "Select distinct", If(current.SelectDistinct, "yes", "no"))
        AppendMetadataValue(sb, "Advanced filtering", current.AdvancedFiltering)
        AppendMetadataValue(sb, "Advanced filtering post", current.AdvancedFilteringPost)
        AppendMetadataValue(sb, "From statement", current.FromStatement)
        AppendMetadataValue(sb, "Having statement", current.HavingStatement)
        AppendMetadataValue(sb, "Source SQL", If(current.UseAdvancedQuery, current.AdvancedDetails, ""))
        AppendMetadataValue(sb, "VDM notes", current.VDMNotes)
        AppendMetadataValue(sb, "Parameters", BuildParameterMetadata(current.Parameters))
        AppendMetadataValue(sb, "Source tables", BuildObjectListMetadata(current.SourceTables, Integer.MaxValue))
        AppendMetadataValue(sb, "Report tables", BuildObjectListMetadata(current.ReportTables, Integer.MaxValue))
        AppendMetadataValue(sb, "Report fields", BuildObjectListMetadata(current.ReportFields, Integer.MaxValue))
        AppendMetadataValue(sb, "Group by", If(current.GroupBy Is Nothing, "", String.Join(", ", current.GroupBy)))
        AppendMetadataValue(sb, "Summary fields", If(current.Summary Is Nothing, "", String.Join(", ", current.Summary)))
        AppendMetadataValue(sb, "Dashboard metadata", BuildDashboardObjectMetadata())
        AppendMetadataValue(sb, "Dashboard XML definition", dashboardLayoutMetadata)

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Reads dashboard properties by reflection, so a property that is missing or fails to read
    ''' yields a blank value and its line is skipped.
    ''' </summary>
    Private Function BuildDashboardObjectMetadata() As String
        Dim dashboard As DevExpress.DashboardCommon.Dashboard = If(DashboardViewer1 Is Nothing, Nothing, DashboardViewer1.Dashboard)
        If dashboard Is Nothing Then Return ""

        Dim sb As New StringBuilder()
        AppendMetadataValue(sb, "Dashboard title", TryGetObjectPropertyString(dashboard, "Title"))
        AppendMetadataValue(sb, "Currency culture", TryGetObjectPropertyString(dashboard, "CurrencyCultureName"))
        AppendMetadataValue(sb, "Parameters", BuildObjectListMetadata(TryCast(TryGetObjectPropertyValue(dashboard, "Parameters"), System.Collections.IEnumerable), Integer.MaxValue))
        AppendMetadataValue(sb, "Data sources", BuildObjectListMetadata(TryCast(TryGetObjectPropertyValue(dashboard, "DataSources"), System.Collections.IEnumerable), Integer.MaxValue))
        AppendMetadataValue(sb, "Items", BuildDashboardItemsMetadata(TryCast(TryGetObjectPropertyValue(dashboard, "Items"), System.Collections.IEnumerable)))

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Writes one "- " line per dashboard item, then one indented line for each listed collection
    ''' property that has any non-null entries. For example, a chart item yields its description
    ''' line followed by lines such as "  Arguments: ..." and "  Values: ...".
    ''' </summary>
    Private Function BuildDashboardItemsMetadata(items As System.Collections.IEnumerable) As String
        If items Is Nothing Then Return ""

        Dim lines As New List(Of String)
        For Each item In items
            If item Is Nothing Then Continue For
            lines.Add("- " & DescribeDashboardMetadataObject(item))
            AppendDashboardItemCollection(lines, item, "DataItems")
            AppendDashboardItemCollection(lines, item, "Columns")
            AppendDashboardItemCollection(lines, item, "Rows")
            AppendDashboardItemCollection(lines, item, "Values")
            AppendDashboardItemCollection(lines, item, "Arguments")
            AppendDashboardItemCollection(lines, item, "SeriesDimensions")
            AppendDashboardItemCollection(lines, item, "Pies")
            AppendDashboardItemCollection(lines, item, "Measures")
            AppendDashboardItemCollection(lines, item, "Dimensions")
            AppendDashboardItemCollection(lines, item, "HiddenDimensions")
            AppendDashboardItemCollection(lines, item, "HiddenMeasures")
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Reads the named property by reflection. A missing property, or one that is not enumerable,
    ''' adds nothing. Null entries are skipped, the rest are joined with " | ", and a collection
    ''' whose entries are all null adds no line.
    ''' </summary>
    Private Sub AppendDashboardItemCollection(lines As List(Of String), item As Object, propertyName As String)
        If lines Is Nothing OrElse item Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then Return

        Dim values As System.Collections.IEnumerable = TryCast(TryGetObjectPropertyValue(item, propertyName), System.Collections.IEnumerable)
        If values Is Nothing Then Return

        Dim descriptions As New List(Of String)
        For Each value In values
            If value Is Nothing Then Continue For
            descriptions.Add(DescribeDashboardMetadataObject(value))
        Next

        If descriptions.Count > 0 Then lines.Add("  " & propertyName & ": " & String.Join(" | ", descriptions))
    End Sub

    ''' <summary>
    ''' The result always starts with the notice line. Any failure is swallowed, keeping whatever
    ''' lines were added before it. Calculated fields are extracted from the raw XML before
    ''' sanitizing, because sanitizing removes image-like elements and truncates long lines.
    ''' </summary>
    Private Function BuildDashboardLayoutMetadata() As String
        Dim lines As New List(Of String) From {"Binary image payloads are intentionally omitted from this construction summary."}

        Try
            Dim xmlBytes As Byte() = ExportDashboardLayoutXmlBytes()
            If xmlBytes Is Nothing OrElse xmlBytes.Length = 0 Then Return String.Join(vbCrLf, lines)

            Dim layoutXml As String = DecodeDashboardLayoutXmlBytes(xmlBytes)
            If String.IsNullOrWhiteSpace(layoutXml) Then Return String.Join(vbCrLf, lines)

            Dim calculatedFieldSummary As String = BuildDashboardCalculatedFieldsMetadata(layoutXml)
            If Not String.IsNullOrWhiteSpace(calculatedFieldSummary) Then
                lines.Add("Calculated fields from dashboard XML:")
                lines.Add(calculatedFieldSummary)
            End If

            ' Sanitizing happens after the calculated-field scan, so that scan still sees
            ' expressions inside elements the sanitizer would replace or shorten.
            layoutXml = SanitizeDashboardLayoutXml(layoutXml)
            If Not String.IsNullOrWhiteSpace(layoutXml) Then
                lines.Add("Dashboard XML definition:")
                lines.Add(layoutXml)
            End If
        Catch
        End Try

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Scans every XML element for an Expression or ExpressionDataMember, given either as an
    ''' attribute or as a child element. It keeps only elements whose local name contains
    ''' CalculatedField, Measure, Dimension or Field. For example, &lt;CalculatedField Name="Margin"
    ''' Expression="[Profit] / [Sales]" DataType="Decimal"/&gt; becomes "- name=Margin;
    ''' expression=[Profit] / [Sales]; type=Decimal; xmlNode=CalculatedField". The zero case still
    ''' returns a count line, so the caller adds its heading even then.
    ''' </summary>
    Private Function BuildDashboardCalculatedFieldsMetadata(xml As String) As String
        If String.IsNullOrWhiteSpace(xml) Then Return ""

        ' DevExpress dashboard XML usually stores fields as XML nodes with attributes/children.
        ' We intentionally scan the returned XML stream because it is the most complete safe source of fields,
        ' measures, dimensions, and calculated-field expressions across dashboard areas and hidden/help fields.
        If Not LooksLikeXmlText(xml) Then Return ""

        Dim summaries As New List(Of String)
        Dim seenKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' The first alternative is a zero-width lookahead. It matches at the start of every paired
        ' element without consuming text, so nested elements each get their own match. Its body
        ' runs lazily to the first closing tag with the same name. (?<!/)> rejects self-closing
        ' tags, which the second alternative matches and consumes.
        For Each match As Match In Regex.Matches(xml, "(?is)(?=<(?<name>[\w:.-]+)(?<attrs>[^>]*)(?<!/)>(?<body>.*?)</\k<name>>)|<(?<selfName>[\w:.-]+)(?<selfAttrs>[^>]*)/>")
            Dim nodeName As String = FirstNonEmpty(match.Groups("name").Value, match.Groups("selfName").Value)
            If String.IsNullOrWhiteSpace(nodeName) Then Continue For

            Dim localName As String = GetXmlLocalName(nodeName)
            Dim attrs As String = FirstNonEmpty(match.Groups("attrs").Value, match.Groups("selfAttrs").Value)
            Dim body As String = If(match.Groups("body").Success, match.Groups("body").Value, "")

            Dim expression As String = FirstNonEmpty(
                GetXmlAttributeTextValue(attrs, "Expression"),
                GetXmlAttributeTextValue(attrs, "ExpressionDataMember"),
                GetXmlChildTextValue(body, "Expression"),
                GetXmlChildTextValue(body, "ExpressionDataMember")
            )
            If String.IsNullOrWhiteSpace(expression) Then Continue For

            ' Any name containing "CalculatedField" also contains "Field", so such nodes pass both
            ' tests. Only nodes that pass neither are skipped.
            Dim isCalculated As Boolean = localName.IndexOf("CalculatedField", StringComparison.OrdinalIgnoreCase) >= 0
            Dim isMember As Boolean = localName.IndexOf("Measure", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                      localName.IndexOf("Dimension", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                      localName.IndexOf("Field", StringComparison.OrdinalIgnoreCase) >= 0
            If Not isCalculated AndAlso Not isMember Then Continue For

            ' The name falls back through six attributes to the element's own local name, so every
            ' kept line has some name.
            Dim fieldName As String = FirstNonEmpty(
                GetXmlAttributeTextValue(attrs, "Name"),
                GetXmlAttributeTextValue(attrs, "DataMember"),
                GetXmlAttributeTextValue(attrs, "UniqueName"),
                GetXmlAttributeTextValue(attrs, "FieldName"),
                GetXmlAttributeTextValue(attrs, "DisplayName"),
                GetXmlAttributeTextValue(attrs, "Caption"),
                localName
            )

            Dim dataType As String = FirstNonEmpty(
                GetXmlAttributeTextValue(attrs, "DataType"),
                GetXmlAttributeTextValue(attrs, "FieldType"),
                GetXmlAttributeTextValue(attrs, "SummaryType"),
                GetXmlChildTextValue(body, "DataType"),
                GetXmlChildTextValue(body, "FieldType")
            )

            Dim cleanName As String = CleanDashboardMetadataValue(fieldName, 400)
            Dim cleanExpression As String = CleanDashboardMetadataValue(expression, 1600)
            If String.IsNullOrWhiteSpace(cleanExpression) Then Continue For

            ' The set compares case-insensitively. For example, "Margin|[Profit] / [Sales]" and
            ' "margin|[profit] / [sales]" count as the same definition and are listed once.
            Dim dedupeKey As String = cleanName & "|" & cleanExpression
            If seenKeys.Contains(dedupeKey) Then Continue For
            seenKeys.Add(dedupeKey)

            Dim line As New List(Of String) From {
                "name=" & If(Not String.IsNullOrWhiteSpace(cleanName), cleanName, localName),
                "expression=" & cleanExpression
            }

            Dim cleanType As String = CleanDashboardMetadataValue(dataType, 200)
            If Not String.IsNullOrWhiteSpace(cleanType) Then line.Add("type=" & cleanType)
            line.Add("xmlNode=" & localName)

            summaries.Add("- " & String.Join("; ", line))
        Next

        If summaries.Count = 0 Then Return "Calculated field definitions found: 0"

        summaries.Insert(0, "Calculated field definitions found: " & summaries.Count)

        Return String.Join(vbCrLf, summaries)
    End Function

    ''' <summary>
    ''' Normalizes line breaks to LF, redacts image-like content, then cleans each line separately.
    ''' Blank lines are dropped, each line is capped at 1600 characters, and the result is joined
    ''' with CRLF.
    ''' </summary>
    Private Function SanitizeDashboardLayoutXml(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Dim xml As String = value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)

        ' Strip or redact large binary/image payloads before sending layout context to context builder.
        xml = Regex.Replace(xml, "(?is)<[^>]*(?:image|picture|svg|background|logo)[^>]*>.*?</[^>]+>", "[omitted binary image payload]")
        ' Catches data:image URIs up to the next double quote, and base64 runs including embedded
        ' line breaks, that the element pass left behind.
        xml = Regex.Replace(xml, "(?is)(data:image/[^""]+|base64,[A-Za-z0-9+/=\r\n]+)", "[omitted embedded image payload]")

        ' Normalize for readability while preserving dashboard layout constructs.
        xml = FormatDashboardXmlForMetadata(xml)

        Dim lines As New List(Of String)
        For Each line In xml.Split(ControlChars.Lf)
            Dim cleaned As String = CleanDashboardMetadataValue(line, 1600)
            If Not String.IsNullOrWhiteSpace(cleaned) Then lines.Add(cleaned)
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Returns its input unchanged, except that blank input becomes an empty string.
    ''' </summary>
    Private Function FormatDashboardXmlForMetadata(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Dim xml As String = value
        Return xml
    End Function

    ''' <summary>
    ''' Returns the first occurrence of the named attribute, quoted with either double or single
    ''' quotes, with entities decoded. \b requires a non-word character before the name, so "Name"
    ''' does not match inside "UniqueName". For example, ` Name="Net &amp;amp; Gross"` yields "Net
    ''' &amp; Gross".
    ''' </summary>
    Private Function GetXmlAttributeTextValue(attributesText As String, attributeName As String) As String
        If String.IsNullOrWhiteSpace(attributesText) OrElse String.IsNullOrWhiteSpace(attributeName) Then Return ""

        Dim match As Match = Regex.Match(
            attributesText,
            "\b" & Regex.Escape(attributeName) & "\s*=\s*(?:""(?<value>[^""]*)""|'(?<value>[^']*)')",
            RegexOptions.IgnoreCase Or RegexOptions.Singleline
        )

        If Not match.Success Then Return ""
        Return DecodeXmlText(match.Groups("value").Value)
    End Function

    ''' <summary>
    ''' Finds the first child element with this name, allowing a namespace prefix. \b keeps
    ''' "Expression" from matching "ExpressionDataMember". The lazy match ends at the first matching
    ''' closing tag. Inner tags become spaces before decoding, so "&lt;Expression&gt;[A] &amp;gt;
    ''' 0&lt;/Expression&gt;" yields "[A] &gt; 0".
    ''' </summary>
    Private Function GetXmlChildTextValue(bodyText As String, elementName As String) As String
        If String.IsNullOrWhiteSpace(bodyText) OrElse String.IsNullOrWhiteSpace(elementName) Then Return ""

        Dim escapedName As String = Regex.Escape(elementName)
        Dim match As Match = Regex.Match(
            bodyText,
            "(?is)<(?:[\w.-]+:)?" & escapedName & "\b[^>]*>(?<value>.*?)</(?:[\w.-]+:)?" & escapedName & ">",
            RegexOptions.IgnoreCase Or RegexOptions.Singleline
        )

        If Not match.Success Then Return ""
        Return DecodeXmlText(Regex.Replace(match.Groups("value").Value, "(?is)<[^>]+>", " "))
    End Function

    Private Function DecodeXmlText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        ' HtmlDecode also resolves XML entities such as &amp;, &lt; and numeric references. Line
        ' breaks become spaces, and whitespace-only input returns an empty string.
        Return System.Net.WebUtility.HtmlDecode(value).Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

    ''' <summary>
    ''' Keeps the text after the last colon, so "dx:CalculatedField" becomes "CalculatedField". A
    ''' trailing colon, as in "a:", leaves the name unchanged.
    ''' </summary>
    Private Function GetXmlLocalName(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return ""

        Dim value As String = name.Trim()
        Dim colonIndex As Integer = value.LastIndexOf(":"c)
        If colonIndex >= 0 AndAlso colonIndex < value.Length - 1 Then value = value.Substring(colonIndex + 1)
        Return value
    End Function


    ''' <summary>
    ''' Chooses the decoding from a byte-order mark first: FF FE is UTF-16 little-endian, FE FF is
    ''' big-endian, EF BB BF is UTF-8. With no mark, a '&lt;' (0x3C) followed by a zero byte means
    ''' UTF-16 little-endian, a zero byte followed by '&lt;' means big-endian, and anything else is
    ''' read as UTF-8.
    ''' </summary>
    Private Function DecodeDashboardLayoutXmlBytes(bytes As Byte()) As String
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return ""

        Dim text As String = ""
        If bytes.Length >= 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE Then
            text = Encoding.Unicode.GetString(bytes)
        ElseIf bytes.Length >= 2 AndAlso bytes(0) = &HFE AndAlso bytes(1) = &HFF Then
            text = Encoding.BigEndianUnicode.GetString(bytes)
        ElseIf bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then
            text = Encoding.UTF8.GetString(bytes)
        ElseIf bytes.Length >= 4 AndAlso bytes(0) = &H3C AndAlso bytes(1) = &H0 Then
            text = Encoding.Unicode.GetString(bytes)
        ElseIf bytes.Length >= 4 AndAlso bytes(0) = &H0 AndAlso bytes(1) = &H3C Then
            text = Encoding.BigEndianUnicode.GetString(bytes)
        Else
            text = Encoding.UTF8.GetString(bytes)
        End If

        ' GetString keeps a mark as the character U+FEFF, so it is trimmed here. Text that does
        ' not begin with '<' is rejected.
        text = If(text, "").TrimStart(ChrW(&HFEFF))
        If Not LooksLikeXmlText(text) Then Return ""

        Return text
    End Function

    Private Function LooksLikeXmlText(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False

        For Each ch In value
            If Not Char.IsWhiteSpace(ch) AndAlso ch <> ChrW(&HFEFF) Then Return ch = "<"c
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the first non-blank value, trimmed, or an empty string. All arguments are evaluated
    ''' by the caller before this runs, so every lookup in a call happens even when an earlier one
    ''' succeeds.
    ''' </summary>
    Private Function FirstNonEmpty(ParamArray values() As String) As String
        If values Is Nothing Then Return ""
        For Each value In values
            If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Uses the first source that has data: the view's loaded dataset, then the multi-query
    ''' dataset, then the view's saved detail table, then the global filtered binding table, whose
    ''' read is guarded. If none has data, it returns an empty string. The numeric limits are passed
    ''' to the registry builders unchanged.
    ''' </summary>
    Private Function BuildVisualizeViewerDataSnapshot(current As ViewInfo) As String
        If current IsNot Nothing AndAlso current.LoadedDataSet IsNot Nothing AndAlso current.LoadedDataSet.Tables.Count > 0 Then
            Return ReportViewerVoiceContextRegistry.BuildDataSnapshot(current.LoadedDataSet, 4, 35, 45000)
        End If

        If GlobalVars.RunInfo.MultiQuery AndAlso GlobalVars.RunInfo.MultiQueryDS IsNot Nothing AndAlso GlobalVars.RunInfo.MultiQueryDS.Tables.Count > 0 Then
            Return ReportViewerVoiceContextRegistry.BuildDataSnapshot(GlobalVars.RunInfo.MultiQueryDS, 4, 35, 45000)
        End If

        If current IsNot Nothing AndAlso current.SavedDetailData IsNot Nothing Then
            Return ReportViewerVoiceContextRegistry.BuildTableSnapshot(current.SavedDetailData, 35, 45000)
        End If

        Try
            If GlobalVars.AppConnections.BindingTableFiltered IsNot Nothing Then
                Return ReportViewerVoiceContextRegistry.BuildTableSnapshot(GlobalVars.AppConnections.BindingTableFiltered, 35, 45000)
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns Nothing, never throws, when no dashboard is loaded or the Excel export fails.
    ''' </summary>
    Private Function TryExportDashboardArtifactBytes() As Byte()
        Try
            If DashboardViewer1 Is Nothing OrElse DashboardViewer1.Dashboard Is Nothing Then Return Nothing
            Return ExportDashboardXlsxBytes()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every parameter line carries name, value, type, dataType and enabled. The other fields
    ''' appear only when they are set. For example: "- name=?Region; value='West'; type=;
    ''' dataType=String; enabled=yes". A blank name is shown as "(unnamed)".
    ''' </summary>
    Private Function BuildParameterMetadata(parameters As IEnumerable(Of ViewParameter)) As String
        If parameters Is Nothing Then Return ""

        Dim lines As New List(Of String)
        For Each p In parameters
            If p Is Nothing Then Continue For

            Dim name As String = If(p.Name, "").Trim()
            If String.IsNullOrWhiteSpace(name) Then name = "(unnamed)"

            Dim values As New List(Of String) From {
                "name=" & name,
                "value=" & If(p.Value, "").Trim(),
                "type=" & If(p.Type, "").Trim(),
                "dataType=" & If(p.DataType, "").Trim(),
                "enabled=" & If(p.Enabled, "yes", "no")
            }

            If Not String.IsNullOrWhiteSpace(p.DefaultValue) Then values.Add("default=" & p.DefaultValue.Trim())
            If Not String.IsNullOrWhiteSpace(p.Description) Then values.Add("description=" & p.Description.Trim())
            If p.Dynamic Then values.Add("dynamic=yes")
            If Not String.IsNullOrWhiteSpace(p.SQLStatement) Then values.Add("sql=" & p.SQLStatement.Trim())
            If p.QueryOverride_Enabled Then values.Add("queryOverride=" & If(p.QueryOverride_Value, "").Trim())

            lines.Add("- " & String.Join("; ", values))
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Null entries are skipped and not counted. When the count exceeds maxItems, one "omitted"
    ''' line is added and the loop stops. For example, maxItems 2 over five items gives two item
    ''' lines plus "- additional items omitted after 2".
    ''' </summary>
    Private Function BuildObjectListMetadata(items As System.Collections.IEnumerable, maxItems As Integer) As String
        If items Is Nothing Then Return ""

        Dim lines As New List(Of String)
        Dim itemCount As Integer = 0
        For Each item In items
            If item Is Nothing Then Continue For
            itemCount += 1
            If itemCount > maxItems Then
                lines.Add($"- additional items omitted after {maxItems}")
                Exit For
            End If
            lines.Add("- " & DescribeDashboardMetadataObject(item))
        Next

        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Tries 23 property names by reflection. Each value passes through Convert.ToString, so an
    ''' object-valued property contributes its ToString text, capped at 800 characters. If no
    ''' property yields text, the item's own ToString text is used instead.
    ''' </summary>
    Private Function DescribeDashboardMetadataObject(item As Object) As String
        If item Is Nothing Then Return ""

        Dim parts As New List(Of String)
        For Each propertyName In {"Name", "FullName", "AlternateName", "TableName", "TableAlias", "FieldName", "ReturnedName", "ColumnName", "Description", "Value", "CommandText", "Connection", "ComponentName", "Caption", "DataSource", "DataMember", "Field", "Expression", "DisplayName", "DataSourceName", "UniqueName", "Measure", "Dimension"}
            Dim propertyValue As String = CleanDashboardMetadataValue(TryGetObjectPropertyString(item, propertyName), 800)
            If Not String.IsNullOrWhiteSpace(propertyValue) Then parts.Add(propertyName & "=" & propertyValue)
        Next

        If parts.Count > 0 Then Return String.Join("; ", parts)
        Return CleanDashboardMetadataValue(Convert.ToString(item), 800)
    End Function

    ''' <summary>
    ''' Any failure returns an empty string. Line breaks are flattened to spaces so the value fits
    ''' on one metadata line.
    ''' </summary>
    Private Function TryGetObjectPropertyString(item As Object, propertyName As String) As String
        Try
            Return If(Convert.ToString(TryGetObjectPropertyValue(item, propertyName)), "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reflection errors return Nothing instead of throwing. These include ambiguous property names
    ''' and indexed properties read without arguments.
    ''' </summary>
    Private Function TryGetObjectPropertyValue(item As Object, propertyName As String) As Object
        Try
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then Return Nothing

            Dim propertyInfo = item.GetType().GetProperty(propertyName)
            If propertyInfo Is Nothing OrElse Not propertyInfo.CanRead Then Return Nothing
            Return propertyInfo.GetValue(item)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Flattens line breaks and tabs, then collapses runs of spaces. Binary-looking text is
    ''' replaced before any length check. A positive maxCharacters cuts longer text: 2000 characters
    ''' with a cap of 1600 keeps the first 1600 and appends the omission note. A cap of zero or less
    ''' means no limit.
    ''' </summary>
    Private Function CleanDashboardMetadataValue(value As String, maxCharacters As Integer) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Dim cleaned As String = value.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ").Trim()
        ' Halving runs repeatedly reaches a single space. For example, five spaces become three,
        ' then two, then one.
        Do While cleaned.Contains("  ")
            cleaned = cleaned.Replace("  ", " ")
        Loop

        If LooksLikeSerializedBinary(cleaned) Then Return "[omitted serialized/binary content]"
        If maxCharacters > 0 AndAlso cleaned.Length > maxCharacters Then Return cleaned.Substring(0, maxCharacters).TrimEnd() & " [additional construction text omitted]"
        Return cleaned
    End Function

    ''' <summary>
    ''' Text shorter than 800 characters is never flagged. Longer text is sampled over its first
    ''' 1200 characters. It is flagged if the sample mentions base64 or data:image, or if more than
    ''' 92% of the sample is letters, digits, '+', '/' or '='. A 1000-character sample needs over
    ''' 920 such characters, so prose with normal spacing stays below the line.
    ''' </summary>
    Private Function LooksLikeSerializedBinary(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) OrElse value.Length < 800 Then Return False

        Dim sample As String = value.Substring(0, Math.Min(value.Length, 1200))
        If ContainsIgnoreCase(sample, "base64") OrElse ContainsIgnoreCase(sample, "data:image") Then Return True

        Dim base64CharacterCount As Integer = sample.Count(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "+"c OrElse ch = "/"c OrElse ch = "="c)
        Return base64CharacterCount > sample.Length * 0.92
    End Function

    ''' <summary>
    ''' Blank text or a blank fragment returns False.
    ''' </summary>
    Private Function ContainsIgnoreCase(value As String, fragment As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) AndAlso Not String.IsNullOrWhiteSpace(fragment) AndAlso value.IndexOf(fragment, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Resolution order: the cached name first. Next, the first view connection's ConnectionName,
    ''' Name, ProfileName or Connection, read by reflection. Then the selected connection schema's
    ''' Name or ConnectionName. Last, the raw SelectedConnection string, or empty. Failures at each
    ''' step are swallowed and the next step is tried.
    ''' </summary>
    Private Function ResolveVisualizeViewerConnectionName(current As ViewInfo) As String
        If Not String.IsNullOrWhiteSpace(bridgitReportConnectionName) Then Return bridgitReportConnectionName

        If current IsNot Nothing AndAlso current.ViewConnections IsNot Nothing AndAlso current.ViewConnections.Count > 0 Then
            Dim viewConnectionName As String = TryGetObjectPropertyString(current.ViewConnections(0), "ConnectionName")
            If String.IsNullOrWhiteSpace(viewConnectionName) Then viewConnectionName = TryGetObjectPropertyString(current.ViewConnections(0), "Name")
            If String.IsNullOrWhiteSpace(viewConnectionName) Then viewConnectionName = TryGetObjectPropertyString(current.ViewConnections(0), "ProfileName")
            If String.IsNullOrWhiteSpace(viewConnectionName) Then viewConnectionName = TryGetObjectPropertyString(current.ViewConnections(0), "Connection")
            If Not String.IsNullOrWhiteSpace(viewConnectionName) Then Return viewConnectionName
        End If

        Try
            Dim schema As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
            Dim schemaName As String = TryGetObjectPropertyString(schema, "Name")
            If String.IsNullOrWhiteSpace(schemaName) Then schemaName = TryGetObjectPropertyString(schema, "ConnectionName")
            If Not String.IsNullOrWhiteSpace(schemaName) Then Return schemaName
        Catch
        End Try

        Try
            Dim selectedConnection As String = If(GlobalVars.AppConnections.SelectedConnection, "").Trim()
            If Not String.IsNullOrWhiteSpace(selectedConnection) Then Return selectedConnection
        Catch
            Return ""
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Blank values add nothing. AppendLine ends each entry with a line break. A multi-line value
    ''' keeps its extra lines, which then follow the label line.
    ''' </summary>
    Private Sub AppendMetadataValue(sb As StringBuilder, label As String, value As String)
        If String.IsNullOrWhiteSpace(value) Then Exit Sub
        sb.Append(label)
        sb.Append(": ")
        sb.AppendLine(value.Trim())
    End Sub

    ''' <summary>
    ''' Returns an empty array rather than Nothing when no dashboard is loaded, so callers can read
    ''' Length safely.
    ''' </summary>
    Private Function ExportDashboardLayoutXmlBytes() As Byte()
        If DashboardViewer1 Is Nothing OrElse DashboardViewer1.Dashboard Is Nothing Then Return Array.Empty(Of Byte)()

        Using ms = New IO.MemoryStream()
            DashboardViewer1.Dashboard.SaveToXml(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Builds an in-memory upload with no file on disk. The MIME type carries the escaped file name
    ''' as a name= parameter.
    ''' </summary>
    Private Function CreateVirtualDashboardLayoutXmlFile(name As String) As AIChatUploadFileInfo
        Dim artifactBytes As Byte() = ExportDashboardLayoutXmlBytes()
        Dim fileName As String = $"{name}.xml"
        Return New AIChatUploadFileInfo(fileName, BuildOpenAiNamedMimeType("application/xml", fileName), artifactBytes.Length, artifactBytes)
    End Function

    Private Function ExportDashboardPdfBytes() As Byte()
        Using ms = New IO.MemoryStream()
            DashboardViewer1.ExportToPdf(ms)
            Return ms.ToArray()
        End Using
    End Function

    Private Function CreateVirtualDashboardPdfFile(name As String) As AIChatUploadFileInfo
        Dim artifactBytes As Byte() = ExportDashboardPdfBytes()
        Dim fileName As String = $"{name}.pdf"
        Return New AIChatUploadFileInfo(fileName, BuildOpenAiNamedMimeType("application/pdf", fileName), artifactBytes.Length, artifactBytes)
    End Function

    Private Function ExportDashboardXlsxBytes() As Byte()
        Using ms = New IO.MemoryStream()
            DashboardViewer1.ExportToExcel(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Each call runs a fresh Excel export of the current dashboard state, so two calls can produce
    ''' different bytes.
    ''' </summary>
    Private Function CreateVirtualDashboardXlsxFile(name As String) As AIChatUploadFileInfo
        Dim artifactBytes As Byte() = ExportDashboardXlsxBytes()
        Dim fileName As String = $"{name}.xlsx"
        Return New AIChatUploadFileInfo(fileName, BuildOpenAiNamedMimeType("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", fileName), artifactBytes.Length, artifactBytes)
    End Function

    ''' <summary>
    ''' Trims the view name and keeps only its file-name part. A blank name uses the fallback
    ''' instead. Spaces and invalid file-name characters become underscores, and a millisecond
    ''' timestamp is appended. For example, "Reports\Sales Q1" becomes "Sales_Q1_" followed by the
    ''' timestamp. If GetFileName throws, the trimmed name is kept.
    ''' </summary>
    Private Shared Function BuildBridgitUploadBaseName(viewName As String, fallbackBaseName As String) As String
        Dim baseName As String = (If(viewName, String.Empty)).Trim()
        If Not String.IsNullOrWhiteSpace(baseName) Then
            Try
                baseName = IO.Path.GetFileName(baseName)
            Catch
            End Try
        End If

        If String.IsNullOrWhiteSpace(baseName) Then baseName = fallbackBaseName
        baseName = baseName.Replace(" "c, "_"c)
        For Each invalidChar In IO.Path.GetInvalidFileNameChars()
            baseName = baseName.Replace(invalidChar, "_"c)
        Next

        Return baseName & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff")
    End Function

    ''' <summary>
    ''' EscapeDataString percent-encodes reserved characters. For example, "a&amp;b.xml" gives
    ''' "application/xml;name=a%26b.xml".
    ''' </summary>
    Private Shared Function BuildOpenAiNamedMimeType(mimeType As String, fileName As String) As String
        Return $"{mimeType};name={Uri.EscapeDataString(fileName)}"
    End Function

    ''' <summary>
    ''' In API runs, closing the viewer sets CloseVDM and closes the main window; otherwise the main
    ''' window's navigation returns to the view item. VisualizeViewer_FormClosed also handles
    ''' FormClosed and ends with the same branch.
    ''' </summary>
    Private Sub FinishedReportingViewer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        If RunningAPI Then
            CloseVDM = True
            VDMMain.Close()
        Else
            VDMMain.NavBarMain.SelectedItem = VDMMain.NavBarItemView
        End If
    End Sub

    ''' <summary>
    ''' Fire-and-forget wrapper for callers that cannot await.
    ''' </summary>
    Friend Async Sub AttachStandaloneVisualizeViewerChat(chat As AIChatControl, Optional resetConversation As Boolean = False)
        Await AttachStandaloneVisualizeViewerChatAsync(chat, resetConversation)
    End Sub

    ''' <summary>
    ''' Binds a chat control to this viewer. Context is checked after every await because the user
    ''' may switch the chat to another viewer meanwhile; each check exits quietly. The final branch
    ''' decides the conversation: messages restored means keep them; no reset on an already-shown
    ''' chat means keep them; otherwise clear the chat and send either only the id marker or, via
    ''' Summarize, the full analysis request.
    ''' </summary>
    Friend Async Function AttachStandaloneVisualizeViewerChatAsync(chat As AIChatControl, Optional resetConversation As Boolean = False, Optional deferInitialRequest As Boolean = False) As Threading.Tasks.Task
        If chat Is Nothing OrElse IsDisposed OrElse Disposing Then Exit Function

        If InvokeRequired Then
            ' Re-runs itself on the UI thread. The task returned to the original caller completes
            ' without waiting for that re-run.
            BeginInvoke(New Action(Async Sub() Await AttachStandaloneVisualizeViewerChatAsync(chat, resetConversation, deferInitialRequest)))
            Exit Function
        End If
        If Not BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.VizViewer, Me) Then Exit Function

        aiChat = chat
        ApplyBridgitStreamingSetting()
        BridgitChatFileUploadSettings.ApplyToViewerChat(aiChat)

        Dim current = currentViewerReport
        Dim ChatID As String = BridgitViewerChatId
        aiChat.Tag = ChatID
        ChatSettingsRegistry.Upsert(ChatID, BuildVisualizeViewerChatSettings(current))
        RegisterVisualizeViewerVoiceContext()
        ' Registration comes before SetActive, so the entry for this id exists when it is marked
        ' active.
        ReportViewerVoiceContextRegistry.SetActive(ChatID, True)

        Dim restoredDock = BridgeIt_Form.TryRestoreStandaloneContextMessages(chat, BridgitChatType.VizViewer, Me, Nothing)

        Try
            Await AiChatWebViewEnhancements.AttachAsync(aiChat)
            If Not BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.VizViewer, Me) Then Exit Function
            Await AiChatWebViewEnhancements.SetViewerVoiceComposerOptionsAsync(aiChat, True, False)
            If Not BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.VizViewer, Me) Then Exit Function
            Await AiChatWebViewEnhancements.SetStandaloneContextChipAsync(aiChat, "Visualize")
            If Not BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.VizViewer, Me) Then Exit Function
            Await AiChatWebViewEnhancements.FocusComposerAsync(aiChat)
        Catch
        End Try

        If Not BridgeIt_Form.IsStandaloneContextActive(chat, BridgitChatType.VizViewer, Me) Then Exit Function

        ' Restored messages also count as a first showing, so a later attach without reset keeps
        ' them instead of summarizing again.
        If restoredDock Then
            _aiFirstShown = True
        ElseIf Not resetConversation AndAlso _aiFirstShown Then
        Else
            aiChat.LoadMessages(Array.Empty(Of BlazorChatMessage)())
            _aiFirstShown = True

            ' With deferInitialRequest set, only the chat-id marker is sent and no analysis
            ' request is issued yet.
            If deferInitialRequest Then
                Await aiChat.SendMessage(NormalizePromptForChat($"[[BRIDGIT_CHAT_ID:{ChatID}]]"), ChatRole.System, Nothing)
            Else
                Summarize()
            End If
        End If
    End Function

    ''' <summary>
    ''' Clears aiChat when given that same control, or unconditionally when given Nothing; a
    ''' different control leaves it untouched. The registry entries stay until the form is disposed.
    ''' </summary>
    Friend Sub DetachStandaloneVisualizeViewerChat(chat As AIChatControl)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() DetachStandaloneVisualizeViewerChat(chat)))
            Exit Sub
        End If
        If chat IsNot Nothing AndAlso Not ReferenceEquals(aiChat, chat) Then Exit Sub

        aiChat = Nothing

    End Sub

    Private Sub AiChatControl1_MarkdownConvert(sender As Object, e As AIChatControlMarkdownConvertEventArgs)
        Dim text = e.MarkdownText
        If String.IsNullOrEmpty(text) Then Exit Sub

        ' un-escape any \| or \( etc.
        text = Regex.Replace(text, "\\([|()\[\]])", "$1")
        text = text.Replace("\\|", "|")
        ' The cast to MarkupString means the generated HTML is inserted as markup, not escaped as
        ' text.
        e.HtmlText = CType(Markdown.ToHtml(text, MdPipeline), Microsoft.AspNetCore.Components.MarkupString)
    End Sub

    Private Sub VisualizeViewer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

        Try
            ' Stops auto refresh and disposes the viewer before the navigation step. Errors during
            ' teardown are ignored so that step still runs.
            TmrVisualizeRefresh.Stop()
            DashboardViewer1.Dashboard = Nothing
            DashboardViewer1.Dispose()
            DashboardViewer1 = Nothing
        Catch ex As Exception
        End Try

        If RunningAPI Then
            CloseVDM = True
            VDMMain.Close()
        Else
            VDMMain.NavBarMain.SelectedItem = VDMMain.NavBarItemView
        End If

    End Sub

    Private Sub VisualizeViewer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        ' Releases the dock host while the form still exists, so the Bridgit window stops using
        ' this form's panel.
        ReleaseStandaloneBridgitDockIfOpen()

    End Sub

    Private Sub VisualizeViewer_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The view and its connection name are captured before anything else, so later Bridgit
        ' context registration sees the same view the dashboard was built from.
        currentViewerReport = GlobalVars.RunInfo.ReturnView()
        bridgitReportConnectionName = ResolveVisualizeViewerConnectionName(currentViewerReport)

        Try
            Usage.VisualizeViewer += 1

            Select Case System.Windows.Forms.Application.ProductName
                Case "Ontario Reports™"
                    Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
                Case "Analytics"
                    Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
                Case Else
                    Me.Icon = AppResources.VDMv7
            End Select

            Dim current As ViewInfo = If(currentViewerReport, GlobalVars.RunInfo.ReturnView())

            Dim VDashboard As New Dashboard()

            DashboardViewer1.AllowPrintDashboardItems = True
            DashboardViewer1.AllowInspectAggregatedData = True
            DashboardViewer1.AllowInspectRawData = True

            ' Enables asynchronous data processing.
            DashboardViewer1.AsyncMode = True

            ' The stored dashboard XML lines are written to a temp file named with the process id
            ' and loaded from that path. Finally deletes the file whether or not the load
            ' succeeds. The second Close is harmless on a writer already closed.
            If current.Visualize.Count > 0 Then
                Dim Tmp As IO.StreamWriter = New IO.StreamWriter(GlobalVars.VDMSettings.AppData & "\TMP" & GlobalVars.ProcessID & ".TXT")
                Try
                    For x = 0 To current.Visualize.Count - 1
                        Tmp.WriteLine(current.Visualize(x))
                    Next
                    Tmp.Close()

                    ' Set before LoadFromXml so it applies to the object data sources declared in
                    ' the loaded XML.
                    DashboardViewer1.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadSafely

                    VDashboard.LoadFromXml(GlobalVars.VDMSettings.AppData & "\TMP" & GlobalVars.ProcessID & ".TXT")
                Finally
                    Tmp.Close()
                    Kill(GlobalVars.VDMSettings.AppData & "\TMP" & GlobalVars.ProcessID & ".TXT")
                End Try
                VisualizeOpened = True
            End If
            ' .VDM and .VDME files use the plain path. .VDMV and .VDMVE use the VoV path, in
            ' dataset mode when VoVOption is "BuildDataSet", compared case-insensitively. Any
            ' other extension leaves data sources exactly as loaded.
            If IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Or IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDME" Then
                VDashboard = RefreshData(False, False, VDashboard)
            ElseIf IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Or IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMVE" Then
                If current.VoVOption = "BuildDataSet" Then
                    VDashboard = RefreshData(True, True, VDashboard)
                Else
                    VDashboard = RefreshData(True, False, VDashboard)
                End If
            End If

            ' Walks backwards so RemoveAt does not shift indexes still to be visited. Removes each
            ' dashboard parameter whose name matches a normalized view parameter; the loop below
            ' adds them back with current values.
            For x = VDashboard.Parameters.Count - 1 To 0 Step -1
                For y = 0 To current.Parameters.Count - 1
                    ' Normalization removes "?" and parentheses and turns spaces into underscores.
                    ' For example, "?Start Date" becomes "Start_Date" and "(Region)" becomes
                    ' "Region".
                    Dim PName As String = current.Parameters.Item(y).Name.Replace("?", "")
                    PName = PName.Replace(" ", "_")
                    PName = PName.Replace("(", "")
                    PName = PName.Replace(")", "")
                    If VDashboard.Parameters.Item(x).Name = PName Then
                        VDashboard.Parameters.RemoveAt(x)
                        Exit For
                    End If
                Next
            Next

            For x = 0 To current.Parameters.Count - 1
                Dim ModParam As ViewParameter = current.Parameters.Item(x)
                Dim RParam As New DashboardParameter()
                Dim PName As String = ModParam.Name.Replace("?", "")
                PName = PName.Replace(" ", "_")
                PName = PName.Replace("(", "")
                PName = PName.Replace(")", "")
                RParam.Name = PName
                ' Single quotes are stripped for every type, and % is also stripped for None and
                ' String. For example, "'%West%'" becomes "West". A DataType not listed here adds
                ' the parameter without setting a type or value.
                Select Case ModParam.DataType
                    Case "None"
                        RParam.Type = GetType(System.String)
                        RParam.Value = ModParam.Value.Replace("'", "")
                        RParam.Value = RParam.Value.Replace("%", "")
                    Case "String"
                        RParam.Type = GetType(System.String)
                        RParam.Value = ModParam.Value.Replace("'", "")
                        RParam.Value = RParam.Value.Replace("%", "")
                    Case "DateTime"
                        RParam.Type = GetType(System.DateTime)
                        Try
                            ' A value CDate cannot parse is logged under code 3317; the parameter
                            ' is still added without a value.
                            Dim PDate As DateTime = CDate(ModParam.Value.Replace("'", ""))
                            RParam.Value = PDate
                        Catch ex As Exception
                            WriteLog(ProcessID, RunInfo.View.ViewName, "Error setting parameter value. " & ex.Message, False, "", "Error", 3317, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                        End Try
                    Case "Decimal"
                        RParam.Type = GetType(System.Decimal)
                        RParam.Value = ModParam.Value.Replace("'", "")
                    Case "Integer"
                        RParam.Type = GetType(System.Int32)
                        RParam.Value = ModParam.Value.Replace("'", "")
                End Select
                VDashboard.Parameters.Add(RParam)
            Next

            ' Assigning the dashboard raises the viewer's load events, which queue the Bridgit
            ' context rebuild.
            DashboardViewer1.Dashboard = VDashboard

            If current.VisualizeAutoRefresh Then
                If current.VisualizeInterval > 0 Then
                    ' The interval is stored in minutes and converted to milliseconds. For
                    ' example, 5 gives 300000. A zero or negative interval leaves auto refresh
                    ' off.
                    TmrVisualizeRefresh.Interval = current.VisualizeInterval * 60 * 1000
                    TmrVisualizeRefresh.Start()
                End If
            End If

            If current.VisualizeSlideShow Then
                If current.VisualizeSlideShowInterval > 0 Then
                    ' The interval is in seconds, so 10 gives 10000 ms. A zero or negative
                    ' interval leaves the slideshow off.
                    TmrVisualizeSlideshow.Interval = current.VisualizeSlideShowInterval * 1000
                    TmrVisualizeSlideshow.Start()
                End If
            End If
        Catch ex As Exception
            ' Any failure in setup is logged under code 3318. Whatever was done before the failure
            ' stays in place.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error opening Visualize. " & ex.Message, False, "", "Error", 3318, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the dashboard the same way Load does, minus icon, options and timers. The context
    ''' is invalidated first and the view snapshot replaced. VisualizeOpened stays True from earlier
    ''' loads, so RefreshData keeps swapping data into existing sources.
    ''' </summary>
    Public Sub StartUpdateData()

        ReportViewerVoiceContextRegistry.Invalidate(BridgitViewerChatId)
        currentViewerReport = GlobalVars.RunInfo.ReturnView()
        ' Must be cleared before re-resolving, because ResolveVisualizeViewerConnectionName
        ' returns any non-blank cached name before checking the refreshed view.
        bridgitReportConnectionName = ""
        bridgitReportConnectionName = ResolveVisualizeViewerConnectionName(currentViewerReport)

        Dim current As ViewInfo = If(currentViewerReport, GlobalVars.RunInfo.ReturnView())

        Dim VDashboard As New Dashboard()
        DashboardViewer1.AllowPrintDashboardItems = True

        If current.Visualize.Count > 0 Then
            Dim Tmp As IO.StreamWriter = New IO.StreamWriter(GlobalVars.VDMSettings.AppData & "\TMP" & GlobalVars.ProcessID & ".TXT")
            Try
                For x = 0 To current.Visualize.Count - 1
                    Tmp.WriteLine(current.Visualize(x))
                Next
                Tmp.Close()

                DashboardViewer1.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadSafely

                VDashboard.LoadFromXml(GlobalVars.VDMSettings.AppData & "\TMP" & GlobalVars.ProcessID & ".TXT")
            Finally
                Tmp.Close()
                Kill(GlobalVars.VDMSettings.AppData & "\TMP" & GlobalVars.ProcessID & ".TXT")
            End Try
            VisualizeOpened = True
        End If

        If IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDM" Or IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDME" Then
            VDashboard = RefreshData(False, False, VDashboard)
        ElseIf IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMV" Or IO.Path.GetExtension(GlobalVars.CQVFileName).ToUpper = ".VDMVE" Then
            If current.VoVOption = "BuildDataSet" Then
                VDashboard = RefreshData(True, True, VDashboard)
            Else
                VDashboard = RefreshData(True, False, VDashboard)
            End If
        End If

        For x = VDashboard.Parameters.Count - 1 To 0 Step -1
            For y = 0 To current.Parameters.Count - 1
                ' Names are normalized as in Load, so "?Start Date" is matched as "Start_Date".
                If VDashboard.Parameters(x).Name = current.Parameters(y).Name.Replace("?", "").Replace(" ", "_").Replace("(", "").Replace(")", "") Then
                    VDashboard.Parameters.RemoveAt(x)
                    Exit For
                End If
            Next
        Next

        For x = 0 To current.Parameters.Count - 1
            Dim ModParam As ViewParameter = current.Parameters.Item(x)
            Dim RParam As New DashboardParameter()
            RParam.Name = ModParam.Name.Replace("?", "").Replace(" ", "_").Replace("(", "").Replace(")", "")
            Select Case ModParam.DataType
                Case "None"
                    RParam.Type = GetType(System.String)
                    RParam.Value = ModParam.Value.Replace("'", "")
                    RParam.Value = RParam.Value.Replace("%", "")
                Case "String"
                    RParam.Type = GetType(System.String)
                    RParam.Value = ModParam.Value.Replace("'", "")
                    RParam.Value = RParam.Value.Replace("%", "")
                Case "DateTime"
                    RParam.Type = GetType(System.DateTime)
                    Try
                        Dim PDate As DateTime = CDate(ModParam.Value.Replace("'", ""))
                        RParam.Value = PDate
                    Catch ex As Exception
                        WriteLog(ProcessID, RunInfo.View.ViewName, "Error setting parameter value. " & ex.Message, False, "", "Error", 3317, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                Case "Decimal"
                    RParam.Type = GetType(System.Decimal)
                    RParam.Value = ModParam.Value.Replace("'", "")
                Case "Integer"
                    RParam.Type = GetType(System.Int32)
                    RParam.Value = ModParam.Value.Replace("'", "")
            End Select
            VDashboard.Parameters.Add(RParam)
        Next

        ' As in Load, the assignment triggers the viewer's load events and hence a Bridgit context
        ' refresh.
        DashboardViewer1.Dashboard = VDashboard

    End Sub

    ''' <summary>
    ''' Each added or replaced source receives a copy of its table, so the dashboard is not bound to
    ''' the live global tables. Multi-query mode makes one source per table, named after that table,
    ''' replacing same-named sources and adding the rest. VoV dataset mode only replaces sources
    ''' whose names match dsVoV tables and adds none. CType requires every existing data source to
    ''' be a DashboardObjectDataSource.
    ''' </summary>
    Private Function RefreshData(IsVoV As Boolean, IsVoVDataset As Boolean, VDashboard As Dashboard) As Dashboard
        If GlobalVars.RunInfo.MultiQuery Then
            Dim MultiDS As New List(Of DashboardObjectDataSource)
            For x = 0 To GlobalVars.RunInfo.MultiQueryDS.Tables.Count - 1
                Dim ds = New DashboardObjectDataSource() With {.DataSource = GlobalVars.RunInfo.MultiQueryDS.Tables(x).Copy(), .Name = GlobalVars.RunInfo.MultiQueryDS.Tables(x).TableName}
                MultiDS.Add(ds)
            Next
            If VDashboard.DataSources.Count > 0 Then
                For y = 0 To MultiDS.Count - 1
                    Dim stillfound As Boolean = False
                    For x = 0 To VDashboard.DataSources.Count - 1
                        Dim datasource As DashboardObjectDataSource = CType(VDashboard.DataSources(x), DashboardObjectDataSource)
                        If datasource.Name = MultiDS(y).Name Then
                            datasource.DataSource = MultiDS(y).DataSource
                            stillfound = True
                            Exit For
                        End If
                    Next
                    If stillfound = False Then
                        VDashboard.DataSources.Add(MultiDS(y))
                    End If
                Next
            Else
                For y = 0 To MultiDS.Count - 1
                    VDashboard.DataSources.Add(MultiDS(y))
                Next
            End If
        Else
            If IsVoV Then
                If IsVoVDataset = False Then
                    Dim CurrentView As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Copy()
                    ' The tables are named "Details" and "Summary", while the sources are named
                    ' "Detail" and "Summary". DashboardViewer1_DataLoading accepts both "Details"
                    ' and "Detail".
                    CurrentView.TableName = "Details"
                    Dim CurrentSummary As DataTable = GlobalVars.dtSummaryFiltered.Copy()
                    CurrentSummary.TableName = "Summary"

                    Dim detail As New DashboardObjectDataSource() With {.DataSource = CurrentView, .Name = "Detail"}
                    Dim summary As New DashboardObjectDataSource() With {.DataSource = CurrentSummary, .Name = "Summary"}
                    If VisualizeOpened Then
                        For y = 0 To VDashboard.DataSources.Count - 1
                            Dim datasource As DashboardObjectDataSource = CType(VDashboard.DataSources(y), DashboardObjectDataSource)
                            If VDashboard.DataSources(y).Name = detail.Name Then
                                datasource.DataSource = detail.DataSource
                            End If
                            If VDashboard.DataSources(y).Name = summary.Name Then
                                datasource.DataSource = summary.DataSource
                            End If
                        Next
                    Else
                        VDashboard.DataSources.Add(detail)
                        VDashboard.DataSources.Add(summary)
                    End If
                Else
                    Dim ODS As New List(Of DashboardObjectDataSource)
                    For x = 0 To GlobalVars.dsVoV.Tables.Count - 1
                        Dim ds = New DashboardObjectDataSource() With {.DataSource = GlobalVars.dsVoV.Tables(x).Copy(), .Name = GlobalVars.dsVoV.Tables(x).TableName}
                        ODS.Add(ds)
                    Next
                    For x = 0 To VDashboard.DataSources.Count - 1
                        For y = 0 To ODS.Count - 1
                            Dim datasource As DashboardObjectDataSource = CType(VDashboard.DataSources(x), DashboardObjectDataSource)
                            If datasource.Name = ODS(y).Name Then
                                datasource.DataSource = ODS(y).DataSource
                                Exit For
                            End If
                        Next
                    Next
                End If
            Else
                Dim CurrentView As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Copy()
                CurrentView.TableName = "Details"
                Dim CurrentSummary As DataTable = GlobalVars.dtSummaryFiltered.Copy()
                CurrentSummary.TableName = "Summary"

                ' Missing transposed tables are created empty in the global connection object.
                ' This ensures the two transposed sources always exist in the non-VoV path.
                If GlobalVars.AppConnections.BindingTableFilteredTransposed Is Nothing Then
                    GlobalVars.AppConnections.BindingTableFilteredTransposed = New DataTable()
                End If
                If GlobalVars.AppConnections.BindingTableSummaryTransposed Is Nothing Then
                    GlobalVars.AppConnections.BindingTableSummaryTransposed = New DataTable()
                End If

                Dim CurrentViewT As DataTable = GlobalVars.AppConnections.BindingTableFilteredTransposed.Copy()
                CurrentViewT.TableName = "Details_Transposed"
                Dim CurrentSummaryT As DataTable = GlobalVars.AppConnections.BindingTableSummaryTransposed.Copy()
                CurrentSummaryT.TableName = "Summary_Transposed"

                Dim detail As New DashboardObjectDataSource() With {.DataSource = CurrentView, .Name = "Detail"}
                Dim summary As New DashboardObjectDataSource() With {.DataSource = CurrentSummary, .Name = "Summary"}
                Dim detailT As New DashboardObjectDataSource() With {.DataSource = CurrentViewT, .Name = "Details_Transposed"}
                Dim summaryT As New DashboardObjectDataSource() With {.DataSource = CurrentSummaryT, .Name = "Summary_Transposed"}
                ' Once stored XML has been loaded, data is swapped only into sources with these
                ' four names; otherwise all four sources are added.
                If VisualizeOpened Then
                    For x = 0 To VDashboard.DataSources.Count - 1
                        Dim datasource As DashboardObjectDataSource = CType(VDashboard.DataSources(x), DashboardObjectDataSource)
                        If VDashboard.DataSources(x).Name = detail.Name Then
                            datasource.DataSource = detail.DataSource
                        End If
                        If VDashboard.DataSources(x).Name = summary.Name Then
                            datasource.DataSource = summary.DataSource
                        End If
                        If VDashboard.DataSources(x).Name = detailT.Name Then
                            datasource.DataSource = detailT.DataSource
                        End If
                        If VDashboard.DataSources(x).Name = summaryT.Name Then
                            datasource.DataSource = summaryT.DataSource
                        End If
                    Next
                Else
                    VDashboard.DataSources.Add(detail)
                    VDashboard.DataSources.Add(summary)
                    VDashboard.DataSources.Add(detailT)
                    VDashboard.DataSources.Add(summaryT)
                End If
            End If
        End If


        Return VDashboard

    End Function

    ''' <summary>
    ''' Skips the tick, logging code 12002, while a search or main load is running. Otherwise it
    ''' logs, counts the search and flags it as started by Visualize. It then starts the main search
    ''' and stamps the label with the full date-time pattern "f".
    ''' </summary>
    Private Sub TmrVisualizeRefresh_Tick(sender As Object, e As EventArgs) Handles TmrVisualizeRefresh.Tick
        Try
            If Not AppConnections.SearchInProgress AndAlso Not AppConnections.MainLoading Then
                WriteLog(ProcessID, RunInfo.View.ViewName, "Initiating Visualize Auto Refresh", False, "", "Info", 12001, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                Usage.ViewsSearched += 1
                VisualizeInitiatedSearch = True

                VDMMain.VDMInitiateSearch()

                LblPreviousRunTime.Caption = DateTime.Now.ToString("f")
            Else
                WriteLog(ProcessID, RunInfo.View.ViewName, "Search in progress.  Skipping Visualize Auto Refresh.", False, "", "Info", 12002, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End If
        Catch ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error initiating Auto Refresh. " & ex.Message, False, "", "Error", 12003, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub


    ''' <summary>
    ''' Odd ticks maximize the next item and even ticks restore it, or only flip the phase when
    ''' RestoreBetweenSlides is off, so each item stays maximized for two intervals. The index wraps
    ''' when it equals the item count. For three items, ticks 1, 3 and 5 maximize items 0, 1 and 2,
    ''' and tick 7 wraps back to item 0. A tab container is skipped and the next item shown in its
    ''' place. Errors are swallowed.
    ''' </summary>
    Private Sub TmrVisualizeSlideshow_Tick(sender As Object, e As EventArgs) Handles TmrVisualizeSlideshow.Tick
        Try
            Dim current As ViewInfo = If(currentViewerReport, GlobalVars.RunInfo.ReturnView())

            If Restored Then
                Restored = False
                If CurrentSlide = DashboardViewer1.Dashboard.Items.Count Then
                    CurrentSlide = 0
                End If
                ' When the current item is a tab container, the index moves past it, the following
                ' item is maximized, and the index advances again past that item.
                If TypeOf DashboardViewer1.Dashboard.Items(CurrentSlide) Is TabContainerDashboardItem Then
                    CurrentSlide += 1
                    DashboardViewer1.MaximizeDashboardItem(DashboardViewer1.Dashboard.Items(CurrentSlide).ComponentName)
                    CurrentSlide += 1
                Else
                    DashboardViewer1.MaximizeDashboardItem(DashboardViewer1.Dashboard.Items(CurrentSlide).ComponentName)
                    CurrentSlide += 1
                End If
            Else
                If current.RestoreBetweenSlides Then
                    DashboardViewer1.RestoreDashboardItem()
                End If
                Restored = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Queues a context refresh, then supplies a copy of the matching table. "Details" or "Detail"
    ''' get the filtered binding table, and "Summary" gets the summary table. Any other name is
    ''' looked up among dsVoV tables, where a later match overwrites an earlier one. With no match,
    ''' e.Data stays unset.
    ''' </summary>
    Private Sub DashboardViewer1_DataLoading(sender As Object, e As DevExpress.DashboardCommon.DataLoadingEventArgs) Handles DashboardViewer1.DataLoading
        QueueBridgitViewerContextRefresh(sender, EventArgs.Empty)
        If e.DataSourceName = "Details" Or e.DataSourceName = "Detail" Then
            ' Supply a data set to a data source. 
            e.Data = GlobalVars.AppConnections.BindingTableFiltered.Copy()
        ElseIf e.DataSourceName = "Summary" Then
            e.Data = GlobalVars.dtSummaryFiltered.Copy()
        Else
            For x = 0 To GlobalVars.dsVoV.Tables.Count - 1
                If GlobalVars.dsVoV.Tables(x).TableName = e.DataSourceName Then
                    e.Data = GlobalVars.dsVoV.Tables(x).Copy()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applied on both creation and every update, so the column widths are set again after each
    ''' data refresh.
    ''' </summary>
    Private Sub DashboardViewer1_DashboardItemControlCreated(sender As Object, e As DevExpress.DashboardWin.DashboardItemControlEventArgs) Handles DashboardViewer1.DashboardItemControlCreated
        ApplyPivotAutoWidthToDashboardItemControl(e)
    End Sub

    Private Sub DashboardViewer1_DashboardItemControlUpdated(sender As Object, e As DevExpress.DashboardWin.DashboardItemControlEventArgs) Handles DashboardViewer1.DashboardItemControlUpdated
        ApplyPivotAutoWidthToDashboardItemControl(e)
    End Sub

    ''' <summary>
    ''' Acts only on items backed by a pivot grid. It finds the dashboard item by name and lets the
    ''' service size the grid from that item's settings.
    ''' </summary>
    Private Sub ApplyPivotAutoWidthToDashboardItemControl(e As DevExpress.DashboardWin.DashboardItemControlEventArgs)
        If e Is Nothing OrElse e.PivotGridControl Is Nothing Then Return

        Dim dashboardItem = VisualizePivotAutoWidthService.FindDashboardItem(DashboardViewer1.Dashboard, e.DashboardItemName)
        VisualizePivotAutoWidthService.ApplyFromDashboardItem(e.PivotGridControl, dashboardItem)
    End Sub


    ''' <summary>
    ''' Docks the chat into this viewer when docking here is preferred, when Bridgit is already
    ''' docked anywhere, or when no chat UI is open. Only an open floating chat is switched to this
    ''' viewer's context instead.
    ''' </summary>
    Private Sub BtnAnalyze_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAnalyze.ItemClick
        If VDMSettings.Bridgit_DockInVisualizeViewer OrElse
           BridgeIt_Form.IsDockedInAnyHost() OrElse
           Not BridgeIt_Form.IsChatUiOpenInAnyHost() Then
            PinStandaloneBridgitToVisualizeViewer()
        Else
            BridgeIt_Form.ShowVisualizeViewerContext(Me)
        End If
    End Sub

    ''' <summary>
    ''' If the dock panel could not be created, as at design time, it falls back to the floating
    ''' window. Otherwise it docks the chat content into the host panel, shows the panel, applies
    ''' this viewer's context and records docking as the preference.
    ''' </summary>
    Friend Sub PinStandaloneBridgitToVisualizeViewer()
        If IsDisposed OrElse Disposing Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() PinStandaloneBridgitToVisualizeViewer()))
            Exit Sub
        End If

        SetupBridgitDocking()

        If aiDockPanel Is Nothing OrElse bridgitDockContentHost Is Nothing Then
            BridgeIt_Form.ShowVisualizeViewerContext(Me)
            Exit Sub
        End If

        BridgeIt_Form.DockIntoVisualizeViewer(Me, bridgitDockContentHost, False)
        ShowStandaloneBridgitDock()
        BridgeIt_Form.ApplyCurrentStandaloneContext()

        SaveBridgitDockPreference(True)
    End Sub

    ''' <summary>
    ''' Any visibility other than Hidden counts as shown, including auto-hide.
    ''' </summary>
    Friend Function IsStandaloneBridgitDockShown() As Boolean
        Return aiDockPanel IsNot Nothing AndAlso aiDockPanel.Visibility <> DevExpress.XtraBars.Docking.DockVisibility.Hidden
    End Function

    Friend Sub ShowStandaloneBridgitDock()
        If IsDisposed OrElse Disposing Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() ShowStandaloneBridgitDock()))
            Exit Sub
        End If

        SetupBridgitDocking()

        If aiDockPanel IsNot Nothing Then
            aiDockPanel.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Visible
            ' Width is 32% of the client width, clamped between 420 and 900. For example: 2000
            ' gives 640, 1000 gives 320 raised to 420, and 3200 gives 1024 lowered to 900.
            aiDockPanel.Width = Math.Max(420, Math.Min(CInt(Me.ClientSize.Width * 0.32), 900))
            aiDockPanel.OriginalSize = New Drawing.Size(aiDockPanel.Width, aiDockPanel.OriginalSize.Height)
            aiDockPanel.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Undocks the chat into its own window, then hides the panel; hiding also records undocked as
    ''' the preference.
    ''' </summary>
    Friend Sub PopOutStandaloneBridgitFromVisualizeViewer()
        If IsDisposed OrElse Disposing Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() PopOutStandaloneBridgitFromVisualizeViewer()))
            Exit Sub
        End If

        BridgeIt_Form.PopOutFromVisualizeViewer()
        HideStandaloneBridgitDock()
    End Sub

    Friend Sub HideStandaloneBridgitDock()
        If IsDisposed OrElse Disposing Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() HideStandaloneBridgitDock()))
            Exit Sub
        End If

        If aiDockPanel IsNot Nothing Then
            aiDockPanel.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Hidden
        End If

        SaveBridgitDockPreference(False)


    End Sub

    ''' <summary>
    ''' Writes the options file only when the stored preference actually changes.
    ''' </summary>
    Private Shared Sub SaveBridgitDockPreference(dockInVisualizeViewer As Boolean)
        If VDMSettings.Bridgit_DockInVisualizeViewer = dockInVisualizeViewer Then Exit Sub

        VDMSettings.Bridgit_DockInVisualizeViewer = dockInVisualizeViewer
        UpdateOptionsFile.WriteOptions()
    End Sub

    ''' <summary>
    ''' Uses the first open BridgeIt_Form found and asks it to release this form as its dock host.
    ''' With no such form open, nothing happens.
    ''' </summary>
    Private Sub ReleaseStandaloneBridgitDockIfOpen()
        Dim bridgitForm As BridgeIt_Form = Nothing
        For Each frm As Form In Application.OpenForms
            bridgitForm = TryCast(frm, BridgeIt_Form)
            If bridgitForm IsNot Nothing Then Exit For
        Next

        If bridgitForm IsNot Nothing Then bridgitForm.ReleaseDockHost(Me)
    End Sub

End Class
