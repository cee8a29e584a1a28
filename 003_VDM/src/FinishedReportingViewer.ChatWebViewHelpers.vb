' Loads a finished report layout into the document viewer, sends the Analyze ribbon button to the
' chat panel, and injects scripts and CSS into a WebView2-hosted chat UI. LoadDocument builds the
' report from the current run view, refreshes its data, binds it to the viewer and subscribes to
' page building, and the Shown handler then starts asynchronous document creation. Each chat
' helper runs one script through ExecuteScriptAsync. Most guard with a window flag or a fixed
' element id, so calling them again does not stack listeners or duplicate style elements. Option
' Compare Text makes the string comparisons here case-insensitive.
Option Compare Text

Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.XtraPrinting.Drawing
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports FinishedReporting.Classes.FinishedReporting
Imports DevExpress.XtraReports.UI
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Text.Json
Imports System.Threading.Tasks
Imports FinishedReporting.BridgIt

Partial Public Class FinishedReportingViewer

    Inherits RibbonForm

#Region "New Data"

    ''' <summary>
    ''' Scans Components in order and returns the Member of the first entry whose Name matches,
    ''' ignoring case because of Option Compare Text. If nothing matches, it returns an empty String
    ''' rather than Nothing, so callers always receive a non-null object.
    ''' </summary>
    Private Function GetDataMember(ByVal Components As List(Of FinishedReporting.ComponentInfo), ByVal Type As String, ByVal Name As String) As Object
        Dim ReturnValue As Object
        Dim NullString As String = ""
        ' An empty list skips the loop and falls through to the empty-string result, while a
        ' Nothing list throws when Count is read.
        For i = 0 To Components.Count - 1
            If Components(i).Name = Name Then
                ReturnValue = Components(i).Member
                Return ReturnValue
            End If
        Next
        Return NullString
    End Function

#End Region

    Private Sub LoadDocument()
        Dim runInfo = GlobalVars.RunInfo.ReturnView()

        ' Nothing is loaded when the run view holds no finished report entries, so Report keeps
        ' its previous value, possibly Nothing.
        If runInfo.FinishedReport.Count > 0 Then

            Report = ReportLayoutLoader.LoadReportXtraReport(runInfo.FinishedReport)

            ' Data is refreshed before the report becomes the viewer's source, so the viewer never
            ' binds to stale data.
            RefreshData(Report)
            DocumentViewer1.DocumentSource = Report
            ' Any failure while removing old view parameters is swallowed, so the viewer still
            ' shows the report.
            Try
                RemoveOldViewParameters(Report)

            Catch ex As Exception

            End Try

            ' The handler is attached on every successful load, after the document source has been
            ' set.
            AddHandler Me.DocumentViewer1.PrintingSystem.AfterBuildPages, AddressOf PS_AfterBuildPages
        Else

        End If
    End Sub

    Private Sub FinishedReportingViewer_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Document creation starts only after the form is visible, and is skipped when
        ' LoadDocument produced no report.
        If Report IsNot Nothing Then Report.CreateDocumentAsync()


    End Sub

    Private Sub BtnAnalyze_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAnalyze.ItemClick
        ' The standalone chat is pinned into this viewer when docking is configured, when it is
        ' already docked in some host, or when no chat UI is open anywhere. Only a chat that is
        ' open and undocked elsewhere is switched to this viewer's context instead. OrElse stops
        ' evaluating at the first true condition.
        If GlobalVars.VDMSettings.Bridgit_DockInFinishedReportsViewer OrElse
   BridgeIt_Form.IsDockedInAnyHost() OrElse
   Not BridgeIt_Form.IsChatUiOpenInAnyHost() Then

            PinStandaloneBridgitToFinishedReportViewer()
            Exit Sub
        End If
        BridgeIt_Form.ShowFinishedReportViewerContext(Me)
    End Sub

#Region "Chat"
    ''' <summary>
    ''' Installs a capture-phase pointerdown listener that clears a non-empty selection when the
    ''' user left-clicks inside a chat message, but not on buttons, links, inputs or message action
    ''' buttons. Right and middle clicks are ignored, so a selection survives long enough for the
    ''' custom context menu to read it. A window flag prevents a second install.
    ''' </summary>
    Private Async Function InstallChatSelectionFixesAsync(webView As WebView2) As Task
        Dim script As String = "(() => {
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
        ' CoreWebView2 must already be initialized, because this call goes through it directly.
        Await webView.CoreWebView2.ExecuteScriptAsync(script)
    End Function

    Private Async Function InstallChatContextMenuAsync(webView As WebView2) As Task
        ' Builds a custom right-click menu for chat messages with two items. Copy selection uses
        ' the text selected when the menu opened. Copy message first clicks the chat's own Copy
        ' button in the same container, and falls back to writing the message's trimmed innerText
        ' to the clipboard. The menu is pulled back inside the viewport: with x=900, a 1000px
        ' window and a menu right edge at 1090, nx = max(4, 900-90-4) = 806. Any click, scroll or
        ' Escape removes the menu.
        Dim scriptJson As String = JsonSerializer.Serialize("(() => {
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
})();")
        ' JSON serialization turns the whole script into one quoted JS string literal, escaping
        ' its quotes and newlines. The indirect (0,eval) form then evaluates it in global scope.
        Dim script As String = String.Format("(0,eval)({0});", scriptJson)
        Await webView.CoreWebView2.ExecuteScriptAsync(script)
    End Function

    ''' <summary>
    ''' Always makes sure the style element forcing text selection in the chat exists, because that
    ''' check runs before the flag test and restores the style even after the listeners are
    ''' installed. The pointer listeners, gated by the flag, build the selection by hand. On left
    ''' pointerdown in a user or assistant message, the caret range under the pointer becomes the
    ''' anchor, and default handling is blocked so the chat's drag-scroll does not take the gesture.
    ''' On each pointermove, a range is ordered from whichever boundary comes first. Pointerup or
    ''' pointercancel ends selecting.
    ''' </summary>
    Private Async Function InstallChatSelectionHelperAsync(webView As WebView2) As Task
        Dim script As String = "(() => {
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
})();"
        Await webView.CoreWebView2.ExecuteScriptAsync(script)
    End Function

    ''' <summary>
    ''' The CSS is serialized to a JSON string and spliced into the script as a string literal. The
    ''' style element is found by id and its text is replaced on every call, so repeated calls
    ''' update the rules instead of adding copies. Tables become scrollable blocks, the first column
    ''' wraps with a 170px minimum width, and the other cells align right with tabular digits.
    ''' </summary>
    Private Async Function InstallChatMarkdownTableCssAsync(webView As WebView2) As Task
        Dim cssJson As String = JsonSerializer.Serialize("/* ===== Chat markdown table improvements ===== */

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
")
        ' The concatenation below is valid JS only because cssJson is already a quoted, escaped
        ' string literal.
        Dim script As String = "(() => {
  const id = 'bw-markdown-table-css';
  let style = document.getElementById(id);
  if (!style) {
    style = document.createElement('style');
    style.id = id;
    document.head.appendChild(style);
  }
  style.textContent = " & cssJson & ";
})();"
        Await webView.CoreWebView2.ExecuteScriptAsync(script)
    End Function

    ''' <summary>
    ''' Defines a global window.bwShowCopiedToast function that page scripts can call. It creates
    ''' the toast element once, fades it in, and hides it after 900 ms. Clearing the stored timer
    ''' first means rapid repeated calls keep the toast visible until 900 ms after the last one.
    ''' </summary>
    Private Async Function InstallCopiedToastHelperAsync(webView As WebView2) As Task
        Dim script As String = "(() => {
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
})();"
        Await webView.CoreWebView2.ExecuteScriptAsync(script)
    End Function

    ''' <summary>
    ''' Hides attachment elements inside chat messages, including any element whose class name
    ''' contains "attachment". It reuses a style element by id and replaces its text on each call.
    ''' </summary>
    Private Async Function HideChatAttachmentsAsync(webView As WebView2) As Task
        Dim cssJson As String = JsonSerializer.Serialize(".dxbl-chatui-messages .dxbl-chatui-message-attachments,
.dxbl-chatui-messages .dxbl-chatui-message-attachment,
.dxbl-chatui-messages [class*=""attachment""] {
  display: none !important;
}")
        Dim script As String = "(() => {
  const id = 'bw-hide-chat-attachments';
  let style = document.getElementById(id);
  if (!style) {
    style = document.createElement('style');
    style.id = id;
    document.head.appendChild(style);
  }
  style.textContent = " & cssJson & ";
})();"
        Await webView.CoreWebView2.ExecuteScriptAsync(script)
    End Function

#End Region

End Class
