Partial Public Class FinishedReportingViewer

    ' Script builders for the Inject* helpers. Each script runs once per page under its key, the
    ' window flag the caller draws from RunInfo.IncrementHtmlTextID.

    Private Shared Function RunOnce(key As String, body As String) As String
        Return "(() => {" & vbLf & "  const key = " & System.Text.Json.JsonSerializer.Serialize(key) & ";" & vbLf &
               "  if (window[key]) return;" & vbLf & "  window[key] = true;" & vbLf & body & vbLf & "})();"
    End Function

    Private Shared Function StyleScript(key As String, css As String) As String
        Return RunOnce(key, "  const style = document.createElement('style');" & vbLf & "  style.id = key;" & vbLf &
                       "  style.textContent = " & System.Text.Json.JsonSerializer.Serialize(css) & ";" & vbLf &
                       "  document.head.appendChild(style);")
    End Function

    ''' <summary>A click inside a message clears the selection and hides the Copied toast.</summary>
    Private Shared Function BuildHideToastFn(key As String) As String
        Return RunOnce(key, "  document.addEventListener('click', (e) => {
    if (!e.target.closest || !e.target.closest('.dxbl-chatui-message')) return;
    const sel = window.getSelection && window.getSelection();
    if (sel && !sel.isCollapsed) sel.removeAllRanges();
    const toast = document.getElementById('bw-copied-toast');
    if (toast) toast.style.opacity = '0';
  }, true);")
    End Function

    ''' <summary>Right-clicking a message offers Copy, which posts the message's HTML and text to the host as 'copyHtml'.</summary>
    Private Shared Function BuildRightClickMenuFn(key As String) As String
        Return RunOnce(key, "  const menu = document.createElement('div');
  menu.style.cssText = 'position:fixed;display:none;z-index:999999;background:#fff;border:1px solid #ccc;padding:4px 12px;font:12px Segoe UI,Arial;cursor:pointer;box-shadow:0 2px 8px rgba(0,0,0,.2)';
  menu.textContent = 'Copy';
  document.body.appendChild(menu);
  let target = null;
  document.addEventListener('contextmenu', (e) => {
    const msg = e.target.closest && e.target.closest('.dxbl-chatui-message');
    if (!msg) return;
    e.preventDefault();
    target = msg.querySelector(':scope > div') || msg;
    menu.style.left = e.clientX + 'px';
    menu.style.top = e.clientY + 'px';
    menu.style.display = 'block';
  }, true);
  document.addEventListener('click', () => { menu.style.display = 'none'; }, true);
  menu.addEventListener('mousedown', (e) => {
    e.preventDefault();
    if (!target) return;
    window.chrome?.webview?.postMessage({ type: 'copyHtml', html: target.innerHTML || '', text: (target.innerText || target.textContent || '').trim() });
    window.bwShowCopiedToast && window.bwShowCopiedToast();
    menu.style.display = 'none';
  });")
    End Function

    ''' <summary>Lets the text of the chat messages be selected.</summary>
    Private Shared Function BuildHideSelectionFn(key As String) As String
        Return StyleScript(key, ".dxbl-chatui-message, .dxbl-chatui-message * { user-select: text !important; -webkit-user-select: text !important; }")
    End Function

    ''' <summary>Borders and padding for the tables Markdown answers render.</summary>
    Private Shared Function BuildMarkdownTableCss(key As String) As String
        Return StyleScript(key, ".dxbl-chatui-message table { border-collapse: collapse; margin: 8px 0; }
.dxbl-chatui-message th, .dxbl-chatui-message td { border: 1px solid #cfcfcf; padding: 4px 8px; vertical-align: top; }
.dxbl-chatui-message th { font-weight: 600; background: #f3f3f3; }")
    End Function

    ''' <summary>Defines window.bwShowCopiedToast, a short 'Copied' note in the corner.</summary>
    Private Shared Function BuildCopiedToastFunction(key As String) As String
        Return RunOnce(key, "  window.bwShowCopiedToast = () => {
    let el = document.getElementById('bw-copied-toast');
    if (!el) {
      el = document.createElement('div');
      el.id = 'bw-copied-toast';
      el.style.cssText = 'position:fixed;right:16px;bottom:16px;z-index:999999;padding:8px 12px;border-radius:8px;font:12px Segoe UI,Arial;background:rgba(0,0,0,.75);color:#fff;transition:opacity 150ms ease';
      el.textContent = 'Copied';
      document.body.appendChild(el);
    }
    el.style.opacity = '1';
    clearTimeout(el.__t);
    el.__t = setTimeout(() => { el.style.opacity = '0'; }, 900);
  };")
    End Function

    ''' <summary>Hides the attachments shown under the chat messages.</summary>
    Private Shared Function BuildHideAttachmentCss(key As String) As String
        Return StyleScript(key, ".dxbl-chatui-messages .dxbl-chatui-message-attachments, .dxbl-chatui-messages [class*=""attachment""] { display: none !important; }")
    End Function

    ''' <summary>
    ''' Watches the page for new Copy buttons and makes each post the message's HTML and text to the
    ''' host as 'copyHtml' instead of the plain-text copy.
    ''' </summary>
    Private Shared Function BuildHideCopyButtonMutationObserver(key As String) As String
        Return RunOnce(key, "  const hook = (root) => {
    root.querySelectorAll && root.querySelectorAll('button.dxbl-chat-message-button[title=""Copy""]').forEach((btn) => {
      if (btn.__bwCopy) return;
      btn.__bwCopy = true;
      btn.addEventListener('click', (ev) => {
        const msg = btn.closest('.dxbl-chatui-message-container')?.querySelector('.dxbl-chatui-message');
        const content = msg && (msg.querySelector(':scope > div') || msg);
        if (!content) return;
        ev.preventDefault();
        ev.stopImmediatePropagation();
        window.chrome?.webview?.postMessage({ type: 'copyHtml', html: content.innerHTML || '', text: (content.innerText || content.textContent || '').trim() });
        window.bwShowCopiedToast && window.bwShowCopiedToast();
      }, true);
    });
  };
  hook(document);
  new MutationObserver((records) => records.forEach((r) => r.addedNodes.forEach((n) => hook(n)))).observe(document.body, { childList: true, subtree: true });")
    End Function

End Class
