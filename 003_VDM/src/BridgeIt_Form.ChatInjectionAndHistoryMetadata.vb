' Customises the WebView2-hosted chat UI and keeps chat-history metadata for the form. The Inject
' methods register scripts with AddScriptToExecuteOnDocumentCreatedAsync, so they take effect in
' documents created after registration. The copy scripts post { type: 'copyHtml', html, text }
' messages; HookCopyBridge receives them, and CopyHtmlToClipboard writes them to the clipboard as
' plain text plus a CF_HTML payload built by BuildCFHtml. The DTO helpers convert chat messages
' and attachments to and from ChatMessageDto for storage. The history helpers derive, cache and
' repair ChatHistoryFileDto metadata in _chatHistoryMetadataByName, keyed by trimmed history name.
' Option Compare Text makes every = and <> string comparison in this file case-insensitive.
Option Compare Text

Imports DevExpress.AIIntegration.Blazor.Chat
Imports Microsoft.AspNetCore.Components
Imports Microsoft.AspNetCore.Components.Rendering
Imports Microsoft.Extensions.AI
Imports Microsoft.Web.WebView2.WinForms
Imports System.IO
Imports System.Text
Imports System.Text.Json

Partial Public Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private WithEvents aiSaveTimer As New System.Windows.Forms.Timer

    '
    '  CSS INSTALLER - waits for window.__chatCss to exist,
    '  then adds the style element and loads the chat CSS bundle.
    '
    Private Async Sub InstallChatCssWhenReady()
        ' Searches the chat control's tree for its embedded WebView2; if none is found, nothing is
        ' installed. CoreWebView2 is used directly below, so the browser must already be
        ' initialised when this runs.
        Dim wv = FindControlRecursive(Of WebView2)(aiChat) : If wv Is Nothing Then Return

        Dim monPath As String = Path.Combine(Application.StartupPath, "Resources\Monaco_Assets\min\vs\editor\editor.main.css")
        Dim monacoBaseUri As String = New Uri(monPath).AbsoluteUri

        '  2. Wait for window.__chatCss (or timeout)
        Dim waitedMs = 0
        ' ExecuteScriptAsync returns the JSON form of the result, so a true expression comes back
        ' as the string "true". The loop polls every 50 ms for up to 10000 ms of delay, which is
        ' 200 polls. Script time is not counted, so the real wait can be longer. On timeout the
        ' script below still runs, but its stylesheet block is skipped because window.__chatCss is
        ' unset, and only the thumbnail script is added.
        Do Until waitedMs >= 10000 OrElse Await wv.CoreWebView2.ExecuteScriptAsync("window.__chatCss !== undefined") = "true"
            Await Task.Delay(50)
            waitedMs += 50
        Loop

        '  3. Add the CSS files via JS
        Await wv.CoreWebView2.ExecuteScriptAsync($"
            (function() {{
                // 1. StyleSheets
                if (window.__chatCss) {{
                    const style = document.createElement('style');
                    style.textContent = window.__chatCss;
                    document.head.appendChild(style);

                    const link = document.createElement('link');
                    link.rel = 'stylesheet';
                    link.href = '_content/DevExpress.AIIntegration.Blazor.Chat.WebView/bridge-chat-css-bundle.css';
                    document.head.appendChild(link);

                    // Monaco base URI for blob worker
                    window.monacoBaseUri = '{monacoBaseUri}';
                }}

                // 2. message-thumbnails.js for image preview
                if (!document.querySelector('script[src*=""message-thumbnails.js""]')) {{
                    const script = document.createElement('script');
                    script.src = '_content/DevExpress.AIIntegration.Blazor.Chat.WebView/scripts/message-thumbnails.js';
                    document.body?.appendChild(script);
                }}
            }})();
        ")

    End Sub

    ' Inject a click listener on every .message that clears any text selection.
    ' Runs once via AddScriptToExecuteOnDocumentCreatedAsync (survives navigations).
    Private Async Function InjectClearSelectionOnClickAsync(wv As WebView2) As Task
        ' Registered scripts run in each new document before the page's own scripts, so the
        ' listener is in place before any chat markup exists. It listens in the bubble phase and
        ' returns early for clicks outside a .message or inside a <pre>, so a selection made in a
        ' code block survives the click.
        Const js As String = "
(function() {
  document.addEventListener('click', function(e) {
    // Look for nearest parent .message
    var messageEl = e.target.closest('.message');
    if (!messageEl) return;

    // If the click is inside a <pre>, don't clear selection
    if (e.target.tagName === 'PRE' || e.target.closest('pre')) return;

    var selection = window.getSelection();
    if (selection && selection.rangeCount > 0) {
      selection.removeAllRanges();
    }
  }, false);
})();
"
        ' AddScriptToExecuteOnDocumentCreatedAsync does not run the script in the document already
        ' loaded; it applies from the next navigation on.
        Await wv.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(js)

    End Function

    ' -- Inject a natural mouseover/hover menu with "Copy as HTML" ----------
    ' No clicking required — menu appears when you hover over a .message bubble.
    ' Menu stays while hovering the bubble or the menu itself (with grace delay).
    ' Selection is NEVER cleared by hovering — only by leaving both bubble and menu.
    Private Async Function InjectRightClickCopyMenuAsync(wv As WebView2) As Task
        ' The menu shows after the pointer has rested over a message, and hides 180 ms after
        ' leaving unless the pointer is over the menu or the same message. "Copy as Text" sends
        ' the escaped text, with line breaks as <br>, in the html field and the plain text in the text field.
        Const js As String = "
(function() {
 function install() {
  /* ---------------------------------------------
     1. Build the pretty menu (once)
     --------------------------------------------- */
  const menu = document.createElement('div');
  menu.id = 'bridgeit-copy-menu';
  menu.style.cssText = `
    position:fixed; z-index:9999; background:white; border-radius:8px;
    box-shadow:0 6px 20px rgba(0,0,0,0.18); padding:8px 0; font-family:Segoe UI,Arial;
    font-size:13px; min-width:200px; display:none; user-select:none; pointer-events:auto;
  `;
  menu.innerHTML = `
    <div class='copy-item-html' style='padding:9px 20px; cursor:pointer; display:flex; align-items:center; gap:12px;'>
      <span style='font-size:19px'>📋</span> <b>Copy as HTML</b>
    </div>
    <div class='copy-item-text' style='padding:9px 20px; cursor:pointer; display:flex; align-items:center; gap:12px;'>
      <span style='font-size:19px'>📝</span> Copy as Text
    </div>
  `;
  document.head.appendChild(document.createElement('style')).textContent = `
    #bridgeit-copy-menu .copy-item-html:hover, #bridgeit-copy-menu .copy-item-text:hover {
      background-color:#f0f8ff;
    }
    #bridgeit-copy-menu .copy-item-html:active, #bridgeit-copy-menu .copy-item-text:active {
      background-color:#e0f0ff;
    }
  `;
  document.body.appendChild(menu);

  /* ---------------------------------------------
     2. Show / hide logic (natural hover - no click required)
     --------------------------------------------- */
  const FADE_DELAY = 180;   // ms – grace period before fading out
  let currentMessageEl = null;

  function showMenu(msgEl) {
    if (!msgEl) return;
    currentMessageEl = msgEl;
	    menu.style.display = 'block';
  }

  function hideMenu() {
    menu.style.display = 'none';
    currentMessageEl = null;
  }

  // Only fade out when leaving BOTH the bubble and the menu itself.
  // Do NOT clear selection on hover..this would break the hover menu!
  document.addEventListener('mouseout', function(e) {
    const fromMsg  = e.target.closest('.message');
    const fromMenu = e.target.closest('#bridgeit-copy-menu');
    
    if (fromMsg || fromMenu) {
      setTimeout(() => {
        if (!menu.matches(':hover') && !(currentMessageEl && currentMessageEl.matches(':hover'))) {
          hideMenu();
        }
      }, FADE_DELAY);
    }
  }, true);

  // Show menu when hovering any over a .message bubble - no click needed
  document.addEventListener('mouseover', function(e) {
    const msg = e.target.closest('.message');
    if (msg && msg !== currentMessageEl) {
      showMenu(msg);
    }
  }, true);

  /* ---------------------------------------------
     3. ""Copy as HTML"" feature
     --------------------------------------------- */
  function copyHtmlFromMessage(btn) {
    if (!currentMessageEl) return;
    const fragment = currentMessageEl.innerHTML;

    window.chrome?.webview?.postMessage?.({
      type: 'copyHtml',
      html: fragment,
      text: currentMessageEl.innerText || ''
    });

    hideMenu();

    // visual feedback
    const item = btn || e.target.closest('.copy-item-html');
    const original = item.innerHTML;
    item.innerHTML = `<span style='font-size:19px'>✅</span> Copied!`;
    setTimeout(() => item.innerHTML = original, 1100);
  }

  // Wire the copy actions
  menu.querySelector('.copy-item-html')
      .addEventListener('click', e => copyHtmlFromMessage(e.currentTarget));

  // Wire the ""Copy as Text"" action
  menu.querySelector('.copy-item-text')
      .addEventListener('click', e => {
        if (!currentMessageEl) return;
        const plainText = currentMessageEl.innerText || '';
        const htmlText = plainText.replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/\r?\n/g, '<br>');
        window.chrome?.webview?.postMessage?.({
          type: 'copyHtml',
          html: htmlText,           // fallback if UI only handles HTML path
          text: plainText
        });
        hideMenu();
        const item = e.currentTarget;
        const original = item.innerHTML;
        item.innerHTML = `<span style='font-size:19px'>✅</span> Copied!`;
        setTimeout(() => item.innerHTML = original, 1100);
      });

  // Right-click / Escape
  document.addEventListener('keydown', e => {
    if (e.key === 'Escape') hideMenu();
  });
 }
 if (document.readyState === 'loading') document.addEventListener('DOMContentLoaded', install);
 else install();
})();
"
        ' The script defers install() to DOMContentLoaded while the document is still loading,
        ' because document.body does not exist yet at document creation for the menu to be
        ' appended to. Hover tracking uses capture-phase mouseover and mouseout. currentMessageEl
        ' decides which message is copied and also stops repeated showMenu calls while the pointer
        ' moves within the same bubble. Both copy items post a 'copyHtml' message, which
        ' HookCopyBridge turns into a clipboard write. Escape hides the menu.
        Await wv.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(js)
    End Function

    ' Makes the text of chat messages selectable.
    Private Async Function InjectEnableTextSelectionAsync(wv As WebView2) As Task
        ' The !important user-select rules override any user-select: none from the chat's own
        ' styles for .message and all its descendants. The window flag lives only as long as the
        ' document, so it only stops a second registration of this script from adding a duplicate
        ' style to the same page.
        Const js As String = "
(function() {
  if (window.bridgeitTextSelectInstalled) return;          // idempotent
  window.bridgeitTextSelectInstalled = true;

  const st = document.createElement('style');
  st.textContent = `
.message, .message * {
  user-select: text !important;
  -webkit-user-select: text !important;
}
`;
  // head may not be ready when the doc starts loading
  (document.head || document.documentElement || document.body)
    .appendChild(st);
})();
"
        Await wv.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(js)
    End Function

    ' Styles markdown tables inside chat messages.
    Private Async Function InjectMarkdownTableCssAsync(wv As WebView2) As Task
        ' Uses the same idempotent pattern as the text-selection script; tables rendered inside
        ' .message get collapsed 1px borders and a full-width layout.
        Const js As String = "
(function() {
  if (window.bridgeitTableCssInstalled) return;          // idempotent
  window.bridgeitTableCssInstalled = true;

  const st = document.createElement('style');
  st.textContent = `
.message table { border-collapse: collapse; width: 100%; margin: 8px 0; }
.message th, .message td { border: 1px solid #cfcfcf; padding: 6px 10px; vertical-align: top; }
.message th { font-weight: 600; }
`;
  // head may not be ready when the doc starts loading
  (document.head || document.documentElement || document.body)
    .appendChild(st);
})();
"
        Await wv.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(js)
    End Function

    ''' <summary>
    ''' Handles the 'copyHtml' web messages posted by the injected scripts. A message that is not a
    ''' JSON object, lacks html or text, or fails for any other reason is dropped silently by the
    ''' bare Catch. Only ExternalException, which clipboard access raises when another process holds
    ''' the clipboard, produces a warning.
    ''' </summary>
    Private Sub HookCopyBridge(wv As WebView2)
        ' receive the HTML payload and write it to the system clipboard.
        AddHandler wv.CoreWebView2.WebMessageReceived,
            Sub(sender, args)
                Try
                    Dim msg As JsonElement = JsonDocument.Parse(args.WebMessageAsJson).RootElement
                    Dim typeProperty As JsonElement
                    ' Because of Option Compare Text the type check is case-insensitive, so
                    ' 'CopyHtml' also matches. TryGetProperty throws for a non-object root, such
                    ' as a posted plain string, and that exception is swallowed below.
                    If msg.TryGetProperty("type", typeProperty) AndAlso msg.GetProperty("type").GetString() = "copyHtml" Then
                        ' GetProperty throws when a field is missing and GetString throws for
                        ' non-string values; both end in the silent Catch.
                        Dim fragmentHtml As String = msg.GetProperty("html").GetString()
                        Dim plainText As String = msg.GetProperty("text").GetString()
                        CopyHtmlToClipboard(fragmentHtml, plainText)
                    End If
                Catch ex As System.Runtime.InteropServices.ExternalException
                    ' Passing Me as owner keeps the warning modal over this form.
                    MessageBox.Show(Me, "The clipboard is in use by another application. Please try copying again.", "Copy", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Catch
                End Try
            End Sub
    End Sub

    ''' <summary>
    ''' Wraps the fragment in a full HTML document with an embedded theme stylesheet and an
    ''' inline-styled div, so an application that drops the &lt;style&gt; block on paste still keeps
    ''' the base font. The &lt;!--StartFragment--&gt; and &lt;!--EndFragment--&gt; comments must
    ''' stay around the fragment, because BuildCFHtml locates them to compute the fragment offsets.
    ''' </summary>
    Private Sub CopyHtmlToClipboard(fragmentHtml As String, plainText As String)
        ' Export theme CSS
        Dim cssTheme As String = "body{font-family:Segoe UI, Arial; font-size:11pt; line-height:1.35;}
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

        ' Minimal but complete HTML document for the clipboard
        Dim fullHtml As String =
        "<html><head><meta charset=""utf-8""><style>" & cssTheme & "</style></head><body>" &
        "<!--StartFragment--><div style=""font-family:Segoe UI, Arial; font-size:11pt; line-height:1.35"">" &
        fragmentHtml &
        "</div><!--EndFragment--></body></html>"

        ' Populate clipboard manually
        Dim dataObj As New DataObject()
        ' The same plain text is offered as both UnicodeText and ANSI Text, so a target that reads
        ' only one of them still gets content.
        dataObj.SetData(DataFormats.UnicodeText, plainText)
        dataObj.SetData(DataFormats.Text, plainText)
        ' 'HTML Format' is the Windows clipboard name for CF_HTML, which must carry the
        ' byte-offset header built by BuildCFHtml rather than bare markup.
        dataObj.SetData("HTML Format", BuildCFHtml(fullHtml))
        ' Passing True keeps the data on the clipboard after the application exits. This call
        ' raises ExternalException when the clipboard cannot be opened, which HookCopyBridge
        ' reports to the user.
        Clipboard.SetDataObject(dataObj, True)
    End Sub

    ' Guard flag to avoid double-injecting the toast script
    Private Async Function InjectCopiedToastHelperAsync(wv As WebView2) As Task
        ' writeText still performs the real clipboard write. Every call is also forwarded to the
        ' host. Without a Clipboard type, the script retries on every animation frame until
        ' navigator.clipboard.writeText exists.
        Const js As String = "
(function() {
  if (window.bridgeitCopyToastInstalled) return;
  window.bridgeitCopyToastInstalled = true;

  function showBridgeitToast(htmlMessage) {
    let toast = document.querySelector('pellania-copied-toast');
    if (!toast) {
      toast = document.createElement('pellania-copied-toast');
      document.body.appendChild(toast);
    }
    toast.innerHTML = htmlMessage;
    if (typeof toast.show === 'function') toast.show();
  }

  // Expose globally so the host / BlazorWebView can call it
  window.showBridgeitToast = showBridgeitToast;

  let stubHooked = false;

  function hookWriteText(proto) {
    const original = proto.writeText;
    if (typeof original !== 'function') return;

    proto.writeText = function(text) {
      const p = original.call(this, text);   // preserve real clipboard write

      // Every call is forwarded so each copy reaches the host
      window.chrome?.webview?.postMessage?.({
        type: 'copyHtml',
        html: text,
        text: text
      });
      return p;
    };
  }

  function ensureStub() {
    // WebView2: patch Clipboard.prototype.writeText
    if (typeof Clipboard !== 'undefined') {
      hookWriteText(Clipboard.prototype);

      // Supply a fallback `navigator.clipboard` if missing
      if (!navigator.clipboard && !stubHooked) {
        navigator.clipboard = Object.create(Clipboard.prototype);
        stubHooked = true;
        console.log('[bridgeit] stubbing navigator.clipboard', navigator.clipboard);
      } else {
        console.log('[bridgeit] patched existing navigator.clipboard', navigator.clipboard);
      }
      return;
    }

    // Pure desktop browsers: patch live navigator.clipboard
    if (navigator.clipboard?.writeText) {
      hookWriteText(Object.getPrototypeOf(navigator.clipboard));
    } else {
      requestAnimationFrame(ensureStub);   // retry next frame
    }
  }

  ensureStub();
})();
"
        ' Wrapping writeText on the prototype makes every Clipboard instance, including
        ' navigator.clipboard, forward its text to the host as a 'copyHtml' message with the same
        ' string in html and text. The original writeText still performs the browser-side write,
        ' and its promise is returned unchanged. showBridgeitToast creates its toast element on
        ' the first call, reuses it after that, and calls show() only when the element defines it.
        ' The window flag stops a second registration from wrapping writeText twice in one
        ' document, which would post each copy twice.
        Await wv.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(js)
    End Function

    ''' <summary>
    ''' Produces CF_HTML: a text header of byte offsets followed by the HTML. Every offset is a
    ''' UTF-8 byte count from the start of the whole string. Each is written as eight zero-padded
    ''' digits, so the header has the same length whether it holds zeros or real values, which is
    ''' why it can be measured with zeros first. fullHtml must contain both fragment comments, as
    ''' CopyHtmlToClipboard ensures.
    ''' </summary>
    Private Function BuildCFHtml(fullHtml As String) As String
        ' Byte offsets requirement: header length (offset markers are 0 because length is unknown at this point)
        Const header As String = "Version:1.0" & vbCrLf &
                         "StartHTML:{0:00000000}" & vbCrLf &
                         "EndHTML:{1:00000000}" & vbCrLf &
                         "StartFragment:{2:00000000}" & vbCrLf &
                         "EndFragment:{3:00000000}" & vbCrLf

        Dim htmlUtf8 As String = fullHtml
        ' With fixed-width fields the header is always 97 bytes: 13 for the version line, 20 for
        ' StartHTML, 18 for EndHTML, 24 for StartFragment and 22 for EndFragment, each counting
        ' its CRLF.
        Dim headerPrefix As String = String.Format(header, 0, 0, 0, 0)
        Dim headerBytes() As Byte = Encoding.UTF8.GetBytes(headerPrefix)
        ' Byte counts are needed, not character counts. An emoji is two UTF-16 chars but four
        ' UTF-8 bytes, so character indexes would misplace every offset after non-ASCII text.
        Dim totalBytes() As Byte = Encoding.UTF8.GetBytes(htmlUtf8)

        Dim startHtml As Integer = headerBytes.Length
        ' Example: a 500-byte document gives StartHTML 97 and EndHTML 597.
        Dim endHtml As Integer = startHtml + totalBytes.Length

        ' Compute offsets once we know the final lengths
        Dim startIndex As Integer = htmlUtf8.IndexOf("<!--StartFragment-->", StringComparison.Ordinal)
        ' An ordinal search keeps the marker lookup exact, unaffected by culture or by Option
        ' Compare Text.
        Dim endIndex As Integer = htmlUtf8.IndexOf("<!--EndFragment-->", StringComparison.Ordinal)
        ' StartFragment points just past the start comment, so its prefix includes that comment.
        ' EndFragment points at the start of the end comment, so that comment is excluded.
        ' Encoding each prefix measures the bytes up to that point.
        Dim startBytes() As Byte = Encoding.UTF8.GetBytes(htmlUtf8.Substring(0, startIndex + "<!--StartFragment-->".Length))
        Dim endBytes() As Byte = Encoding.UTF8.GetBytes(htmlUtf8.Substring(0, endIndex))
        Dim startFrag As Integer = startHtml + startBytes.Length
        ' Example: if 60 bytes run up to and include <!--StartFragment--> and 460 bytes precede
        ' <!--EndFragment-->, the fragment spans 157 to 557.
        Dim endFrag As Integer = startHtml + endBytes.Length

        ' The header is formatted again with the real offsets. Its length does not change, so
        ' offsets computed against the zero-filled header remain correct.
        Return String.Format(header, startHtml, endHtml, startFrag, endFrag) & htmlUtf8
    End Function

    ' Hide the attachment scroll icon in chat messages
    Private Async Function InjectHideAttachmentCssAsync(wv As WebView2) As Task
        ' Two guards apply: the window flag skips a repeat run in the same document, and the
        ' element id check skips adding the rule when a style with that id already exists.
        Const js As String = "
(function() {
  if (window.bridgeitHideAttCssInstalled) return;          // idempotent
  window.bridgeitHideAttCssInstalled = true;

  // Create the stylesheet only if it is NOT yet present
  if (!document.getElementById('pellania-hide-att')) {
    const st = document.createElement('style');
    st.id = 'pellania-hide-att';
    st.textContent = `
.attachment-panel-message-scroll-icon {
  display: none !important;
}
`;
    // head may not be ready when the doc starts loading
    (document.head || document.documentElement || document.body)
      .appendChild(st);
  }
})();
"
        Await wv.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(js)
    End Function

    ' -- Copy override: fires when the click has already happened -----------------
    ' We hook document.execCommand('copy') which is exactly what DX's clipboard
    ' write ends up calling after the click events resolve.  By overriding it we
    ' capture the selection AFTER the click has finished.
    Private Async Function InjectCopyOverrideAsync(wv As WebView2) As Task
        ' Replaces document.execCommand for the life of the document. For 'copy', it clones the
        ' contents of every selection range into a detached div, which keeps inline markup. It
        ' wraps that HTML with the text of the first <style> in <head> and writes it through
        ' navigator.clipboard.write as text/html, with a tag-stripped copy as text/plain. It
        ' returns true at once without awaiting the asynchronous write, whose outcome is only
        ' logged. Every other command goes to the original, bound to document so it keeps its this
        ' value. An empty selection writes empty content.
        Const js As String = "
(function() {
  if (window.bridgeitCopyOv) return;
  window.bridgeitCopyOv = true;

  const origExec = document.execCommand.bind(document);

  document.execCommand = function(command, ...args) {
    console.log('execCommand', command);                       // debug
    if (command === 'copy') {
      const sel = window.getSelection();
      let html = '';
      if (sel && sel.rangeCount > 0) {
        const frag = document.createElement('div');
        for (let i = 0; i < sel.rangeCount; i++) {
          frag.appendChild(sel.getRangeAt(i).cloneContents()); // keeps inline styles
        }
        html = frag.innerHTML;
      }

      /*  replace the whole call with a direct HTML write -- */
      console.log('[hook] clipboard-write');                      // debug
      const htmlString =
        `<html><head><meta charset=""utf-8""><style>` +
        document.head.querySelector('style')?.textContent +
        `</style></head><body>${html}</body></html>`;

      console.log('[hook] html length=', htmlString.length);   // debug
      // mimic a real DX copy - synchronous-ish
      navigator.clipboard.write([
        new ClipboardItem({
          'text/html':  new Blob([htmlString],  {type:'text/html'}),
          'text/plain': new Blob([html.replace(/<[^>]+>/g,'')], {type:'text/plain'})
        })
      ]).then(()=>console.log('[hook] write done')).catch(e=>console.error('[hook] write failed', e));

      return true;                 // pretend success
    }
    return origExec(command, ...args);
  };
})();
"
        Await wv.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(js)
    End Function

    ''' <summary>
    ''' Searches the immediate child controls of <paramref name="root"/>. If the control is
    ''' not the target type, recurses into its children.
    ''' </summary>
    Private Function FindControlRecursive(Of T As Class)(root As Control) As T
        ' Searches depth-first in pre-order: a matching child is returned before its own
        ' descendants and before later siblings, so the first match in that order wins. root
        ' itself is never tested. Nothing means no control of type T exists anywhere under root.
        For Each child As Control In root.Controls
            Dim hit As T = TryCast(child, T)
            If hit IsNot Nothing Then Return hit
            Dim nested As T = FindControlRecursive(Of T)(child) ' ...else search deeper
            If nested IsNot Nothing Then Return nested
        Next
        Return Nothing ' nothing found
    End Function

    ''' <summary>
    ''' Builds a RenderFragment that draws one message as a row holding a timestamp and a bubble
    ''' with the text, and omits any attachments. Nothing is rendered until Blazor invokes the
    ''' returned delegate with a RenderTreeBuilder.
    ''' </summary>
    Private Function RenderMessageThemeAwareNoFiles(m As BlazorChatMessage) _
                                          As RenderFragment
        ' The sequence numbers 0 to 11 are fixed literals, one per source position, as Blazor's
        ' diffing expects. A new element needs new unique literal numbers, not computed ones.
        Return Sub(builder As RenderTreeBuilder)
                   ' "message-row" is always in the selector; "message-user"/"message-assistant"
                   ' depend on the role.
                   Dim rowSelector As String = If(m.Role.ToString().ToLower() = "user",
                                                  "message-row message-user",
                                                  "message-row message-assistant")

                   ' -- root node --------------
                   builder.OpenElement(0, "div")
                   ' Any role other than user, including system, gets the assistant class. The
                   ' check is case-insensitive through both ToLower and Option Compare Text.
                   builder.AddAttribute(1, "class", rowSelector)

                   ' -- 1) Timestamp - the CSS hides it unless you hover the
                   '                     element that carries the class 'message-row'
                   builder.OpenElement(2, "div")
                   builder.AddAttribute(3, "class", "message-usage")
                   builder.AddContent(4, ToTimestampString(m))
                   builder.CloseElement()

                   ' -- 2) Actual bubble
                   builder.OpenElement(5, "div")
                   builder.AddAttribute(6, "class", "message-bubble")

                   ' a) animated react icon
                   builder.OpenElement(7, "div")
                   builder.AddAttribute(8, "class", "message-animated-react-icon")
                   builder.CloseElement()

                   ' b) text content
                   builder.OpenElement(9, "div")
                   builder.AddAttribute(10, "class", "message-text")
                   ' AddContent with a string renders it as text, so markup in m.Content shows as
                   ' literal characters rather than being parsed as HTML.
                   builder.AddContent(11, m.Content)
                   builder.CloseElement()
                   ' files are omitted

                   builder.CloseElement() ' close 'message-bubble'
                   ' Open and close calls must balance; this closes the row opened with sequence
                   ' 0.
                   builder.CloseElement() ' close 'message-row'
               End Sub
    End Function

    ''' <summary>
    ''' The role is stored by its ToString name, which FromDto maps back. Files stays Nothing when
    ''' the message has none, because of the ?. operator. The timestamp comes from
    ''' BridgitChatMessageTimestamps, not from a property of the message.
    ''' </summary>
    Private Function ToDto(m As BlazorChatMessage) As ChatMessageDto
        Return New ChatMessageDto With {
            .Content = m.Content,
            .Role = m.Role.ToString(),
            .Files = m.Files?.Select(Function(f) ToFileDto(f)).ToList(),
            .Typing = m.Typing,
            .TimestampUtc = BridgitChatMessageTimestamps.GetTimestampUtc(m)
        }
    End Function

    ''' <summary>
    ''' A null entry maps to Nothing. Convert.ToInt32 throws OverflowException if Size is outside
    ''' the Integer range. The MIME type is resolved through BridgitChatFileUploadSettings, the same
    ''' resolver BuildFilesFromDto uses on the way back.
    ''' </summary>
    Private Function ToFileDto(uploadFile As AIChatUploadFileInfo) As ChatFileDto
        If uploadFile Is Nothing Then Return Nothing
        Return New ChatFileDto With {
            .Name = uploadFile.Name,
            .Type = BridgitChatFileUploadSettings.ResolveMimeType(uploadFile.Name, uploadFile.Type),
            .Size = Convert.ToInt32(uploadFile.Size),
            .Data = uploadFile.Data.ToArray()
        }
    End Function

    ''' <summary>
    ''' Reverses ToDto. With includeFiles False the message is built without attachments. Content
    ''' that is Nothing becomes an empty string, and the stored timestamp is restored after
    ''' construction.
    ''' </summary>
    Private Function FromDto(d As ChatMessageDto,
                             Optional includeFiles As Boolean = True) As BlazorChatMessage
        Dim role As String = If(d.Role, "").Trim()
        Dim roleValue As ChatRole
        ' Role matching trims and ignores case, so ' Assistant ' maps to Assistant. Anything
        ' unrecognised, including Nothing, an empty string or any other name, falls back to User.
        If String.Equals(role, "assistant", StringComparison.OrdinalIgnoreCase) Then
            roleValue = ChatRole.Assistant
        ElseIf String.Equals(role, "system", StringComparison.OrdinalIgnoreCase) Then
            roleValue = ChatRole.System
        Else
            roleValue = ChatRole.User
        End If

        Dim files As List(Of AIChatUploadFileInfo) = Nothing
        If includeFiles Then
            files = BuildFilesFromDto(d.Files)
        End If

        Dim message As New BlazorChatMessage(roleValue, If(d.Content, String.Empty), files)
        BridgitChatMessageTimestamps.RestoreTimestamp(message, d.TimestampUtc)
        Return message
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when the input is Nothing or no entry survives
    ''' filtering. A message whose stored files are all filtered out therefore carries Nothing for
    ''' its files, as with includeFiles False.
    ''' </summary>
    Private Function BuildFilesFromDto(files As IEnumerable(Of ChatFileDto)) _
                                    As List(Of AIChatUploadFileInfo)
        If files Is Nothing Then Return Nothing

        Dim uploaded As New List(Of AIChatUploadFileInfo)()
        For Each f As ChatFileDto In files
            ' Null entries in the stored list are skipped.
            If f Is Nothing Then Continue For

            Dim name As String = If(f.Name, String.Empty).Trim()
            ' The MIME type is resolved from the trimmed name before the blank-name fallback
            ' below, so a nameless file resolves from an empty name.
            Dim mime As String = BridgitChatFileUploadSettings.ResolveMimeType(name, f.Type)
            Dim bytes As Byte() = If(f.Data, Array.Empty(Of Byte)())
            ' A missing or non-positive Size falls back to the data length: Size 0 with 1,024
            ' bytes of data gives 1024.
            Dim size As Integer = If(f.Size.GetValueOrDefault() > 0, f.Size.Value, bytes.Length)

            ' An entry with neither a name nor data carries nothing and is skipped. An entry with
            ' data but no name is kept under a placeholder name.
            If String.IsNullOrWhiteSpace(name) AndAlso bytes.Length = 0 Then
                Continue For
            End If

            If String.IsNullOrWhiteSpace(name) Then
                name = "attachment.bin"
            End If

            uploaded.Add(New AIChatUploadFileInfo(name, mime, size, bytes))
        Next

        Return If(uploaded.Count = 0, Nothing, uploaded)
    End Function

    ''' <summary>
    ''' Builds fresh metadata for a history being saved. From existing, only the creation time and
    ''' TotalTokens carry over. The type, label, connection, view and counts are recomputed from the
    ''' current chat, and no Messages are set on the result.
    ''' </summary>
    Private Function BuildChatHistoryMetadata(
        historyPath As String,
        chatId As String,
        messages As ChatMessageDto(),
        existing As ChatHistoryFileDto) _
        As ChatHistoryFileDto

        Dim result As New ChatHistoryFileDto()
        ' A single clock read serves both UpdatedAtUtc and, when nothing older is found,
        ' CreatedAtUtc, so the two match exactly for a new history.
        Dim nowUtc As DateTime = DateTime.UtcNow

        result.ChatId = If(chatId, "").Trim()
        result.CreatedAtUtc = ResolveHistoryCreatedAtUtc(historyPath, existing, nowUtc)
        result.UpdatedAtUtc = nowUtc
        ' ChatType is derived before ContextLabel because the label is looked up from it.
        result.ChatType = ResolveActiveHistoryChatType(result.ChatId)
        result.ContextLabel = ResolveChatTypeDisplayLabel(result.ChatType)
        result.ConnectionName = ResolveActiveHistoryConnectionName(result.ChatId)
        result.ViewName = ResolveActiveHistoryViewName(result.ChatId)
        ' Example: messages user 'hi', assistant 'hello', system 'x' and user '  ' give
        ' MessageCount 2 and TurnCount 1.
        result.MessageCount = CountUserFacingHistoryMessages(messages)
        result.TurnCount = CountHistoryTurns(messages)

        If existing IsNot Nothing Then
            If existing.TotalTokens.HasValue Then
                result.TotalTokens = existing.TotalTokens
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' The order of preference is the creation time already stored in existing, normalised to UTC,
    ''' then the history file's creation time, then fallbackUtc. File-system errors are swallowed so
    ''' that the fallback still applies.
    ''' </summary>
    Private Function ResolveHistoryCreatedAtUtc(
        historyPath As String,
        existing As ChatHistoryFileDto,
        fallbackUtc As DateTime) _
        As DateTime

        If existing IsNot Nothing Then
            If existing.CreatedAtUtc.HasValue Then
                Return NormalizeUtcDate(existing.CreatedAtUtc.Value)
            End If
        End If

        Try
            If Not String.IsNullOrWhiteSpace(historyPath) AndAlso File.Exists(historyPath) Then
                Return File.GetCreationTimeUtc(historyPath)
            End If
        Catch
        End Try

        Return fallbackUtc
    End Function

    ''' <summary>
    ''' An Unspecified kind is relabelled as UTC without shifting the clock value, so 10:00
    ''' Unspecified becomes 10:00 UTC. 10:00 Local is converted by the machine's offset.
    ''' </summary>
    Private Shared Function NormalizeUtcDate(value As DateTime) As DateTime
        If value.Kind = DateTimeKind.Utc Then Return value
        If value.Kind = DateTimeKind.Local Then Return value.ToUniversalTime()
        Return DateTime.SpecifyKind(value, DateTimeKind.Utc)
    End Function

    ''' <summary>
    ''' Uses the chat's registered settings when chatId is found in ChatSettingsRegistry; otherwise
    ''' it uses the form's _standaloneContextType.
    ''' </summary>
    Private Function ResolveActiveHistoryChatType(chatId As String) As String
        Dim settings As BridgeitSettings = Nothing
        If Not String.IsNullOrWhiteSpace(chatId) AndAlso
            ChatSettingsRegistry.TryGet(chatId, settings) AndAlso
            settings IsNot Nothing Then
            Return settings.ChatType.ToString()
        End If

        Return _standaloneContextType.ToString()
    End Function

    ''' <summary>
    ''' Sources are tried in order: the builder context registered for chatId, then the report
    ''' viewer voice context, then the globally selected connection, then an empty string. Each
    ''' lookup sits in its own Try, so a failure in one still lets the next be tried. Returned names
    ''' are trimmed.
    ''' </summary>
    Private Function ResolveActiveHistoryConnectionName(chatId As String) As String
        Try
            Dim context As BuilderChatContext = Nothing
            If Not String.IsNullOrWhiteSpace(chatId) AndAlso
                BuilderChatContextRegistry.TryGet(chatId, context) AndAlso
                context IsNot Nothing AndAlso
                Not String.IsNullOrWhiteSpace(context.ConnectionName) Then
                Return context.ConnectionName.Trim()
            End If
        Catch
        End Try

        Try
            Dim voiceContext As ReportViewerVoiceContext = Nothing
            If Not String.IsNullOrWhiteSpace(chatId) AndAlso
                ReportViewerVoiceContextRegistry.TryGet(chatId, voiceContext) AndAlso
                voiceContext IsNot Nothing AndAlso
                Not String.IsNullOrWhiteSpace(voiceContext.ConnectionName) Then
                Return voiceContext.ConnectionName.Trim()
            End If
        Catch
        End Try

        Try
            Return If(GlobalVars.AppConnections.SelectedConnection, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Follows the same order as ResolveActiveHistoryConnectionName, except that the voice context
    ''' contributes its ReportName. The last fallback, GetCurrentViewName, has no surrounding Try,
    ''' so its exceptions reach the caller.
    ''' </summary>
    Private Function ResolveActiveHistoryViewName(chatId As String) As String
        Try
            Dim context As BuilderChatContext = Nothing
            If Not String.IsNullOrWhiteSpace(chatId) AndAlso
                BuilderChatContextRegistry.TryGet(chatId, context) AndAlso
                context IsNot Nothing AndAlso
                Not String.IsNullOrWhiteSpace(context.ViewName) Then
                Return context.ViewName.Trim()
            End If
        Catch
        End Try

        Try
            Dim voiceContext As ReportViewerVoiceContext = Nothing
            If Not String.IsNullOrWhiteSpace(chatId) AndAlso
                ReportViewerVoiceContextRegistry.TryGet(chatId, voiceContext) AndAlso
                voiceContext IsNot Nothing AndAlso
                Not String.IsNullOrWhiteSpace(voiceContext.ReportName) Then
                Return voiceContext.ReportName.Trim()
            End If
        Catch
        End Try

        Return GetCurrentViewName()
    End Function

    ''' <summary>
    ''' Counts only user and assistant messages with non-blank content; null entries and system or
    ''' other roles are ignored.
    ''' </summary>
    Private Shared Function CountUserFacingHistoryMessages(messages As IEnumerable(Of ChatMessageDto)) As Integer
        If messages Is Nothing Then Return 0
        Return messages.Count(Function(message)
                                  If message Is Nothing Then Return False
                                  If Not IsUserFacingHistoryRole(message.Role) Then Return False
                                  Return Not String.IsNullOrWhiteSpace(If(message.Content, ""))
                              End Function)
    End Function

    ''' <summary>
    ''' A turn is one user message with non-blank content, so assistant replies do not add to the
    ''' count.
    ''' </summary>
    Private Shared Function CountHistoryTurns(messages As IEnumerable(Of ChatMessageDto)) As Integer
        If messages Is Nothing Then Return 0
        Return messages.Count(Function(message)
                                  If message Is Nothing Then Return False
                                  If Not String.Equals(If(message.Role, "").Trim(), "user", StringComparison.OrdinalIgnoreCase) Then Return False
                                  Return Not String.IsNullOrWhiteSpace(If(message.Content, ""))
                              End Function)
    End Function

    ''' <summary>
    ''' Trims the role and ignores case, so ' USER ' counts as user-facing.
    ''' </summary>
    Private Shared Function IsUserFacingHistoryRole(role As String) As Boolean
        Dim normalized As String = If(role, "").Trim()
        Return String.Equals(normalized, "user", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalized, "assistant", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns Nothing for a blank path, a missing file, a blank file, or any read or
    ''' deserialisation error, so callers cannot tell these cases apart.
    ''' </summary>
    Private Function TryReadChatHistoryFile(historyPath As String) As ChatHistoryFileDto
        If String.IsNullOrWhiteSpace(historyPath) OrElse Not File.Exists(historyPath) Then Return Nothing

        Try
            Dim raw As String = File.ReadAllText(historyPath).Trim()
            If String.IsNullOrWhiteSpace(raw) Then Return Nothing
            Return DeserializeChatHistory(raw)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keys are trimmed so that lookups in ResolveChatHistoryMetadata, which also trim, hit the
    ''' same entry. A later call for the same name replaces the earlier metadata.
    ''' </summary>
    Private Sub CacheChatHistoryMetadata(historyName As String, metadata As ChatHistoryFileDto)
        If String.IsNullOrWhiteSpace(historyName) OrElse metadata Is Nothing Then Return
        _chatHistoryMetadataByName(historyName.Trim()) = metadata
    End Sub

    ''' <summary>
    ''' Moves state from one history name to another. The work-context history is moved first, even
    ''' when no metadata is cached. A cached entry is removed from the old name and, when it is not
    ''' Nothing, stored under the new name, replacing any entry already there.
    ''' </summary>
    Private Sub MoveCachedChatHistoryMetadata(oldName As String, newName As String)
        Dim sourceName As String = If(oldName, "").Trim()
        Dim targetName As String = If(newName, "").Trim()
        If String.IsNullOrWhiteSpace(sourceName) OrElse String.IsNullOrWhiteSpace(targetName) Then Return
        MoveWorkContextHistory(sourceName, targetName)

        Dim metadata As ChatHistoryFileDto = Nothing
        If _chatHistoryMetadataByName.TryGetValue(sourceName, metadata) Then
            _chatHistoryMetadataByName.Remove(sourceName)
            If metadata IsNot Nothing Then
                _chatHistoryMetadataByName(targetName) = metadata
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears both the cached metadata and the work-context visibility entry for the name.
    ''' </summary>
    Private Sub RemoveCachedChatHistoryMetadata(historyName As String)
        Dim normalizedName As String = If(historyName, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then Return
        _chatHistoryMetadataByName.Remove(normalizedName)
        _workContextVisibleHistories.Remove(normalizedName)
    End Sub

    ''' <summary>
    ''' Checks the cache first, then the history file. Cached entries still pass through
    ''' EnsureChatHistoryDisplayMetadata, so gaps are filled on each read. A file that cannot be
    ''' read yields Nothing and nothing is cached, so the next call tries the file again.
    ''' </summary>
    Private Function ResolveChatHistoryMetadata(historyName As String) As ChatHistoryFileDto
        Dim normalizedName As String = If(historyName, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then Return Nothing

        Dim metadata As ChatHistoryFileDto = Nothing
        If _chatHistoryMetadataByName.TryGetValue(normalizedName, metadata) Then
            Return EnsureChatHistoryDisplayMetadata(normalizedName, metadata)
        End If

        metadata = TryReadChatHistoryFile(BuildChatHistoryPath(normalizedName))
        If metadata IsNot Nothing Then
            metadata = EnsureChatHistoryDisplayMetadata(normalizedName, metadata)
            CacheChatHistoryMetadata(normalizedName, metadata)
        End If
        Return metadata
    End Function

    ''' <summary>
    ''' Fills or corrects display fields on the given object itself, so a cached instance is updated
    ''' for later readers. Missing timestamps come from the history file's creation and last-write
    ''' times, and missing counts are computed from Messages.
    ''' </summary>
    Private Function EnsureChatHistoryDisplayMetadata(historyName As String,
                                                     metadata As ChatHistoryFileDto) As ChatHistoryFileDto
        If metadata Is Nothing Then Return Nothing

        Dim historyPath As String = BuildChatHistoryPath(historyName)
        If Not metadata.CreatedAtUtc.HasValue Then
            Try
                If File.Exists(historyPath) Then
                    metadata.CreatedAtUtc = File.GetCreationTimeUtc(historyPath)
                End If
            Catch
            End Try
        End If

        If Not metadata.UpdatedAtUtc.HasValue Then
            Try
                If File.Exists(historyPath) Then
                    metadata.UpdatedAtUtc = File.GetLastWriteTimeUtc(historyPath)
                End If
            Catch
            End Try
        End If

        Dim inferredChatType As String = InferHistoryChatType(historyName, metadata)
        ' The stored type is replaced when it is blank, or when it is the generic Bridgit type but
        ' inference finds a specific one. Example: stored 'Bridgit' with chat ID 'ReportBuilder_7'
        ' becomes ReportBuilder. A specific stored type is never overwritten.
        If String.IsNullOrWhiteSpace(metadata.ChatType) OrElse
           (String.Equals(metadata.ChatType, BridgitChatType.Bridgit.ToString(), StringComparison.OrdinalIgnoreCase) _
            AndAlso Not String.Equals(inferredChatType, BridgitChatType.Bridgit.ToString(), StringComparison.OrdinalIgnoreCase)) Then
            metadata.ChatType = inferredChatType
        End If

        Dim resolvedContextLabel As String = ResolveChatTypeDisplayLabel(metadata.ChatType)
        ' The label follows the same rule: a blank label, or a 'Bridgit' label when the resolved
        ' type maps to a different label, is replaced.
        If String.IsNullOrWhiteSpace(metadata.ContextLabel) OrElse
           (String.Equals(metadata.ContextLabel, "Bridgit", StringComparison.OrdinalIgnoreCase) _
            AndAlso Not String.Equals(resolvedContextLabel, "Bridgit", StringComparison.OrdinalIgnoreCase)) Then
            metadata.ContextLabel = ResolveChatTypeDisplayLabel(metadata.ChatType)
        End If

        If Not metadata.MessageCount.HasValue Then
            metadata.MessageCount = CountUserFacingHistoryMessages(metadata.Messages)
        End If

        If Not metadata.TurnCount.HasValue Then
            metadata.TurnCount = CountHistoryTurns(metadata.Messages)
        End If

        Return metadata
    End Function

    ''' <summary>
    ''' The inference order is the stored chat ID, then a chat ID found in the messages, which is
    ''' also written back to metadata.ChatId, then the history name, then the Bridgit default. A
    ''' non-blank result is always returned.
    ''' </summary>
    Private Function InferHistoryChatType(historyName As String,
                                         metadata As ChatHistoryFileDto) As String
        Dim chatId As String = If(metadata?.ChatId, "").Trim()
        If String.IsNullOrWhiteSpace(chatId) AndAlso metadata IsNot Nothing Then
            chatId = If(ExtractChatIdFromDtos(metadata.Messages), "").Trim()
            If Not String.IsNullOrWhiteSpace(chatId) Then
                metadata.ChatId = chatId
            End If
        End If
        Dim chatIdMap As String = InferHistoryChatTypeFromChatId(chatId)
        If Not String.IsNullOrWhiteSpace(chatIdMap) Then
            Return chatIdMap
        End If

        Dim nameMap As String = InferHistoryChatTypeFromName(historyName)
        If Not String.IsNullOrWhiteSpace(nameMap) Then
            Return nameMap
        End If

        Return BridgitChatType.Bridgit.ToString()
    End Function

    ''' <summary>
    ''' Returns an empty string when no rule matches, which InferHistoryChatType treats as a signal
    ''' to try the next source. Prefixes are checked before the fixed IDs, and both ignore case:
    ''' 'reportbuilder_42' gives ReportBuilder and 'frviewer_chat' gives FRViewer.
    ''' </summary>
    Private Shared Function InferHistoryChatTypeFromChatId(chatId As String) As String
        Dim normalizedChatId As String = If(chatId, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedChatId) Then Return ""

        If normalizedChatId.StartsWith("ReportBuilder_", StringComparison.OrdinalIgnoreCase) Then
            Return BridgitChatType.ReportBuilder.ToString()
        ElseIf normalizedChatId.StartsWith("VizDesigner_", StringComparison.OrdinalIgnoreCase) Then
            Return BridgitChatType.VizDesigner.ToString()
        End If

        ' Upper-casing with the invariant culture keeps the match independent of the current
        ' culture.
        Select Case normalizedChatId.ToUpperInvariant()
            Case "FRVIEWER_CHAT"
                Return BridgitChatType.FRViewer.ToString()
            Case "VISUALIZEVIEWER_CHAT"
                Return BridgitChatType.VizViewer.ToString()
            Case "FRDESIGNER_CHAT"
                Return BridgitChatType.FRDesigner.ToString()
            Case "VIZDESIGNER_CHAT"
                Return BridgitChatType.VizDesigner.ToString()
        End Select

        Return ""
    End Function

End Class
