' Injects JavaScript and CSS into a WebView2-hosted chat UI to change how chat messages are
' selected, copied, styled and shown. Each Ensure method runs one self-invoking script through
' ExecuteScriptAsync. Scripts that add listeners set a window flag, so repeated calls install them
' once per page; style scripts reuse one element per id. The scripts cooperate through the page:
' the copy override calls the toast function if the toast helper defined it, and the context
' menu's "Copy message" clicks the built-in Copy button, which the copy override then intercepts.
' Each method needs CoreWebView2 initialized, and a new page load loses the window flags, so the
' methods must run again.
Imports System.Text.Json
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "AI Chat Bot"

    ' When clearing selection on chat UI click
    Private Shared Async Function EnsureClearSelectionOnClick(wv2 As WebView2) As Task
        ' The listener runs in the capture phase on document and clears only a non-collapsed
        ' selection on a plain left press inside a message, skipping buttons and links so their
        ' clicks still work. The drag-select script also listens for pointerdown on document; its
        ' stopPropagation does not stop this listener, because both sit on the same node.
        Await wv2.CoreWebView2.ExecuteScriptAsync(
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
})();")
    End Function

    ''' <summary>
    ''' Replaces the browser context menu inside chat messages with a two-row menu; a row is
    ''' disabled when its text is empty. The menu is clamped into the viewport after layout. For
    ''' example, with x=900, a window width of 1000 and a 190px menu, r.right is 1090, so nx =
    ''' max(4, 900-90-4) = 806. Any click, scroll or Escape removes it.
    ''' </summary>
    Private Async Function EnsureChatCustomContextMenu(wv2 As WebView2) As Task
        ' Serializing the script text produces a quoted JavaScript string literal with its quotes
        ' and line breaks escaped. The doubled quotes in the VB literal reach the script as plain
        ' double quotes inside the [title="Copy"] selectors.
        Dim encoded As String = JsonSerializer.Serialize(
    "(function() {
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
        ' (0,eval) is an indirect eval, so the decoded script text is evaluated in global scope
        ' rather than in a local scope.
        Dim js As String = String.Format("(0,eval)({0});", encoded)
        Await wv2.CoreWebView2.ExecuteScriptAsync(js)
    End Function

    ' Prevent drag-select from being stolen by chat UI drag-scroll handler
    Private Async Function EnsureMessageDragSelectIsEnabled(wv2 As WebView2) As Task
        ' CSS is re-added whenever its style element is missing, even when the flag says the
        ' listeners already exist. The listeners run in the capture phase at document level and
        ' stop propagation, so the chat UI's own drag handlers never receive the gesture. A range
        ' that fails to build is swallowed and the previous selection stays. Dragging backwards
        ' past the start orders the two points first, so the range still spans the dragged text.
        Await wv2.CoreWebView2.ExecuteScriptAsync(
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

    ''' <summary>
    ''' Each call replaces the text of one style element identified by its id. Changes to the CSS
    ''' therefore apply when the method runs again, and no duplicate elements pile up.
    ''' </summary>
    Private Async Function EnsureMarkdownTableCss(wv2 As WebView2) As Task
        ' Every rule is scoped under .dxbl-chatui-message, so only tables rendered inside chat
        ' messages get borders, header shading and shading on even body rows.
        Dim css As String = "/* Markdown table styling */
.dxbl-chatui-message table {
  border-collapse: collapse;
  width: 100%;
  margin: 8px 0;
  font-size: 0.95em;
}

.dxbl-chatui-message th,
.dxbl-chatui-message td {
  border: 1px solid #cfcfcf;
  padding: 6px 10px;
  vertical-align: top;
}

.dxbl-chatui-message th {
  font-weight: 600;
  background: #f3f3f3;
}

.dxbl-chatui-message tbody tr:nth-child(even) td {
  background: #fafafa;
}"
        ' Concatenating the serialized CSS yields a valid JavaScript string literal even though
        ' the CSS contains quotes, slashes and newlines.
        Dim js As String = "(() => {
  const id = 'bw-markdown-table-css';
  let style = document.getElementById(id);
  if (!style) {
    style = document.createElement('style');
    style.id = id;
    document.head.appendChild(style);
  }
  style.textContent = " & JsonSerializer.Serialize(css) & ";
})();"
        Await wv2.CoreWebView2.ExecuteScriptAsync(js)
    End Function

    ''' <summary>
    ''' Defines window.bwShowCopiedToast, which the copy override calls after posting a copy to the
    ''' host. The toast element is created lazily on the first call and reused after that.
    ''' </summary>
    Private Async Function EnsureCopiedToastHelper(wv2 As WebView2) As Task
        ' Each call stores its timer on the element and clears the previous one. Rapid repeated
        ' copies keep the toast visible until 900 ms after the last copy, followed by the 150 ms
        ' fade.
        Dim js As String =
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
})();"
        Await wv2.CoreWebView2.ExecuteScriptAsync(js)
    End Function

    ''' <summary>
    ''' Intercepts clicks on a message's built-in Copy button and sends the message's rendered HTML
    ''' and plain text to the WinForms host instead. The context menu's "Copy message" reaches this
    ''' path as well, because btn.click() dispatches a click through the document capture listener.
    ''' </summary>
    Private Async Function EnsureHtmlCopyEnabled(wv2 As WebView2) As Task
        ' stopImmediatePropagation in the capture phase on document keeps the button's own click
        ' handlers from running. The assistant message is preferred over any message in the
        ' container. Optional chaining means that outside a WebView2 host nothing is posted, but
        ' the toast still shows if its helper was installed.
        Await wv2.CoreWebView2.ExecuteScriptAsync(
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

    ''' <summary>
    ''' Hides attachment elements inside the message list with display:none !important. Attachment
    ''' elements outside .dxbl-chatui-messages are not matched.
    ''' </summary>
    Private Async Function EnsureAttachmentsHiddenInChat(wv2 As WebView2) As Task
        Dim css As String =
".dxbl-chatui-messages .dxbl-chatui-message-attachments,
.dxbl-chatui-messages .dxbl-chatui-message-attachment {
  display: none !important;
}"
        ' Uses the same create-once, overwrite-text pattern as the table CSS, under its own id, so
        ' the two style elements never replace each other.
        Dim js As String =
"(() => {
  const id = 'bw-hide-chat-attachments';
  let style = document.getElementById(id);
  if (!style) {
    style = document.createElement('style');
    style.id = id;
    document.head.appendChild(style);
  }
  style.textContent = " & JsonSerializer.Serialize(css) & ";
})();"
        Await wv2.CoreWebView2.ExecuteScriptAsync(js)
    End Function

#End Region

End Class
