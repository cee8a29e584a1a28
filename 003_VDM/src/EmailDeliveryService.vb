' Sends a System.Net.Mail MailMessage either over SMTP or through the Microsoft Graph REST API,
' chosen by the profile's transport. Send and SendAsync are the only entry points, and both run
' the same routing. The Graph path gets an app-only token, turns the MailMessage into Graph JSON
' and posts it. A message with no attachments goes out in a single sendMail call. A message with
' attachments is created as a draft first, each attachment is added by a base64 post or a chunked
' upload session, and then the draft is sent.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Mail
Imports System.Text
Imports System.Threading
Imports Microsoft.Identity.Client
Imports Newtonsoft.Json.Linq

Public NotInheritable Class EmailDeliveryService
    ''' <summary>
    ''' Every Graph request URL is built by joining this base to a path under /users/{sender}.
    ''' </summary>
    Private Const GraphBaseUrl As String = "https://graph.microsoft.com/v1.0"
    ''' <summary>
    ''' Byte threshold for attachment handling: an attachment smaller than this is posted inline as
    ''' base64, and one of this size or more goes through an upload session.
    ''' </summary>
    Private Const SmallAttachmentLimit As Long = 3000000
    ''' <summary>
    ''' Largest attachment accepted, in bytes, checked as each attachment is reached in the send
    ''' loop.
    ''' </summary>
    Private Const MaximumAttachmentSize As Long = 150000000
    ''' <summary>
    ''' Bytes per PUT in a chunked upload. A 4000000-byte attachment goes up in two chunks of
    ''' 3276800 and 723200 bytes.
    ''' </summary>
    Private Const UploadChunkSize As Integer = 3276800
    ''' <summary>
    ''' The .default scope asks for whatever application permissions the app registration already
    ''' holds, which is the form client-credential tokens require.
    ''' </summary>
    Private Shared ReadOnly GraphScopes() As String = {"https://graph.microsoft.com/.default"}
    ''' <summary>
    ''' A single shared client serves every Graph call, including each upload chunk. The long
    ''' timeout covers one request at a time, not the whole send.
    ''' </summary>
    Private Shared ReadOnly GraphHttpClient As HttpClient = New HttpClient() With {.Timeout = TimeSpan.FromMinutes(15)}

    ''' <summary>
    ''' Private constructor, so the class is used only through its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Blocking wrapper: the calling thread waits until SendAsync completes, and any exception it
    ''' raises is rethrown here.
    ''' </summary>
    Public Shared Function Send(ByVal profile As EmailProfile, ByVal message As MailMessage, Optional ByVal cancellationToken As CancellationToken = Nothing) As EmailDeliveryResult
        Return SendAsync(profile, message, cancellationToken).GetAwaiter().GetResult()
    End Function

    Public Shared Async Function SendAsync(ByVal profile As EmailProfile, ByVal message As MailMessage, Optional ByVal cancellationToken As CancellationToken = Nothing) As Task(Of EmailDeliveryResult)
        If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))
        If message Is Nothing Then Throw New ArgumentNullException(NameOf(message))

        ' Any transport other than MicrosoftGraph falls through to SMTP.
        Select Case profile.Transport
            Case EmailTransport.MicrosoftGraph
                ' Required Graph settings are checked before any network call, so an incomplete
                ' profile fails with one message that names every missing field.
                ValidateGraphProfile(profile)
                Return Await SendWithMicrosoftGraphAsync(profile, message, cancellationToken).ConfigureAwait(False)
            Case Else
                SendWithSmtp(profile, message)
                ' SMTP returns no status code or request id, so the result carries Nothing and an
                ' empty string.
                Return New EmailDeliveryResult(EmailTransport.Smtp, Nothing, String.Empty)
        End Select
    End Function

    Private Shared Sub SendWithSmtp(ByVal profile As EmailProfile, ByVal message As MailMessage)
        ' A new SmtpClient is created and disposed for each message. The cancellation token is not
        ' used on this path.
        Using smtp As New SmtpClient()
            smtp.Host = profile.MailServer
            smtp.Port = profile.Port
            smtp.DeliveryMethod = SmtpDeliveryMethod.Network
            smtp.Credentials = New NetworkCredential(profile.UserName, profile.Password)
            smtp.EnableSsl = profile.SSL
            smtp.Send(message)
        End Using
    End Sub

    Private Shared Sub ValidateGraphProfile(ByVal profile As EmailProfile)
        ' Collects every missing field before throwing, instead of stopping at the first one.
        Dim missing As New List(Of String)()
        If String.IsNullOrWhiteSpace(profile.GraphTenantId) Then missing.Add("Tenant ID")
        If String.IsNullOrWhiteSpace(profile.GraphClientId) Then missing.Add("Client ID")
        If String.IsNullOrWhiteSpace(profile.GraphClientSecret) Then missing.Add("Client Secret")
        ' From is checked because it later becomes the mailbox in every /users/{sender} URL.
        If String.IsNullOrWhiteSpace(profile.From) Then missing.Add("Sender Mailbox")
        If missing.Count > 0 Then
            Throw New InvalidOperationException("Microsoft Graph email profile is missing: " & String.Join(", ", missing) & ".")
        End If
    End Sub

    Private Shared Async Function SendWithMicrosoftGraphAsync(ByVal profile As EmailProfile, ByVal message As MailMessage, ByVal cancellationToken As CancellationToken) As Task(Of EmailDeliveryResult)
        ' The tenant is trimmed and URL-escaped before it becomes the authority path segment. The
        ' client ID is trimmed as well, while the secret is passed exactly as stored.
        Dim authority As String = "https://login.microsoftonline.com/" & Uri.EscapeDataString(profile.GraphTenantId.Trim())
        Dim app As IConfidentialClientApplication = ConfidentialClientApplicationBuilder.Create(profile.GraphClientId.Trim()) _
            .WithClientSecret(profile.GraphClientSecret) _
            .WithAuthority(authority, True) _
            .Build()
        ' Client-credentials flow: the app signs in as itself, so the mailbox is chosen by the URL
        ' and not by the token.
        Dim auth As AuthenticationResult = Await app.AcquireTokenForClient(GraphScopes).ExecuteAsync(cancellationToken).ConfigureAwait(False)
        ' The sender address is escaped once here and reused in every URL below.
        Dim sender As String = Uri.EscapeDataString(profile.From.Trim())
        ' Attachments are collected up front, because their count decides between a single
        ' sendMail call and the draft path.
        Dim attachments As List(Of GraphEmailAttachment) = GetGraphAttachments(message)

        If attachments.Count = 0 Then
            ' saveToSentItems asks Graph to keep a copy of the sent message in the sender's
            ' mailbox.
            Dim payload As JObject = New JObject() From {
                {"message", CreateGraphMessage(message)},
                {"saveToSentItems", True}
            }
            Dim sendResponse As GraphResponse = Await SendGraphRequestAsync(HttpMethod.Post, $"{GraphBaseUrl}/users/{sender}/sendMail", auth.AccessToken, payload, cancellationToken).ConfigureAwait(False)
            Return New EmailDeliveryResult(EmailTransport.MicrosoftGraph, sendResponse.StatusCode, sendResponse.RequestId)
        End If

        ' The draft is created without attachments. Its id from the response is needed to attach
        ' files to it and then send it.
        Dim draftResponse As GraphResponse = Await SendGraphRequestAsync(HttpMethod.Post, $"{GraphBaseUrl}/users/{sender}/messages", auth.AccessToken, CreateGraphMessage(message), cancellationToken).ConfigureAwait(False)
        Dim draft As JObject = JObject.Parse(draftResponse.Body)
        ' If the response has no id, draft("id") is Nothing and CStr yields Nothing, which the
        ' check below turns into a Graph exception.
        Dim messageId As String = CStr(draft("id"))
        If String.IsNullOrWhiteSpace(messageId) Then
            Throw New GraphEmailDeliveryException("Microsoft Graph did not return a draft message ID.", draftResponse.RequestId, draftResponse.StatusCode)
        End If

        ' Attachments are added one by one, in collection order, before the draft is sent.
        For Each graphAttachment As GraphEmailAttachment In attachments
            If graphAttachment.Size > MaximumAttachmentSize Then
                Throw New InvalidOperationException($"Attachment '{graphAttachment.Name}' is larger than the Microsoft Graph 150 MB limit.")
            End If

            ' A 3000000-byte attachment fails the "<" test, so it goes to an upload session.
            If graphAttachment.Size < SmallAttachmentLimit Then
                Await AddSmallAttachmentAsync(sender, messageId, auth.AccessToken, graphAttachment, cancellationToken).ConfigureAwait(False)
            Else
                Await AddLargeAttachmentAsync(sender, messageId, auth.AccessToken, graphAttachment, cancellationToken).ConfigureAwait(False)
            End If
        Next

        ' Sending the draft needs no request body, so Nothing is passed as the payload.
        Dim sendDraftResponse As GraphResponse = Await SendGraphRequestAsync(HttpMethod.Post, $"{GraphBaseUrl}/users/{sender}/messages/{Uri.EscapeDataString(messageId)}/send", auth.AccessToken, Nothing, cancellationToken).ConfigureAwait(False)
        Return New EmailDeliveryResult(EmailTransport.MicrosoftGraph, sendDraftResponse.StatusCode, sendDraftResponse.RequestId)
    End Function

    ''' <summary>
    ''' Builds the Graph message JSON shared by sendMail and draft creation. Recipient arrays are
    ''' always present, even when empty, while from and replyTo are added only when set.
    ''' </summary>
    Private Shared Function CreateGraphMessage(ByVal message As MailMessage) As JObject
        Dim body As GraphMessageBody = GetPreferredBody(message)
        Dim graphMessage As JObject = New JObject() From {
            {"subject", If(message.Subject, String.Empty)},
            {"body", New JObject() From {
                {"contentType", If(body.IsHtml, "HTML", "Text")},
                {"content", body.Content}
            }},
            {"toRecipients", CreateRecipientArray(message.To)},
            {"ccRecipients", CreateRecipientArray(message.CC)},
            {"bccRecipients", CreateRecipientArray(message.Bcc)}
        }

        ' from is set only if the MailMessage has one. Otherwise it is left out of the JSON.
        If message.From IsNot Nothing Then graphMessage("from") = CreateRecipient(message.From)
        If message.ReplyToList.Count > 0 Then graphMessage("replyTo") = CreateRecipientArray(message.ReplyToList)
        Return graphMessage
    End Function

    Private Shared Function CreateRecipientArray(ByVal addresses As MailAddressCollection) As JArray
        Dim recipients As JArray = New JArray()
        For Each address As MailAddress In addresses
            recipients.Add(CreateRecipient(address))
        Next
        Return recipients
    End Function

    ''' <summary>
    ''' Graph wraps each address in an emailAddress object. The name is added only when a display
    ''' name is non-blank.
    ''' </summary>
    Private Shared Function CreateRecipient(ByVal address As MailAddress) As JObject
        Dim emailAddress As JObject = New JObject() From {
            {"address", address.Address}
        }
        If Not String.IsNullOrWhiteSpace(address.DisplayName) Then emailAddress("name") = address.DisplayName
        Return New JObject() From {{"emailAddress", emailAddress}}
    End Function

    ''' <summary>
    ''' Chooses the body in this order: an HTML alternate view, then an HTML Body, then a plain-text
    ''' alternate view, then Body as text. A plain-text Body with an HTML alternate view therefore
    ''' sends the HTML view.
    ''' </summary>
    Private Shared Function GetPreferredBody(ByVal message As MailMessage) As GraphMessageBody
        ' Alternate views are searched in collection order, and the first HTML view found is used.
        For Each view As AlternateView In message.AlternateViews
            If String.Equals(view.ContentType.MediaType, "text/html", StringComparison.OrdinalIgnoreCase) Then
                Return New GraphMessageBody(ReadText(view.ContentStream, view.ContentType.CharSet), True)
            End If
        Next

        If message.IsBodyHtml Then
            Return New GraphMessageBody(If(message.Body, String.Empty), True)
        End If

        For Each view As AlternateView In message.AlternateViews
            If String.Equals(view.ContentType.MediaType, "text/plain", StringComparison.OrdinalIgnoreCase) Then
                Return New GraphMessageBody(ReadText(view.ContentStream, view.ContentType.CharSet), False)
            End If
        Next

        Return New GraphMessageBody(If(message.Body, String.Empty), False)
    End Function

    ''' <summary>
    ''' Regular attachments come first, followed by the linked resources of every alternate view,
    ''' all marked inline so HTML can reference them by content id.
    ''' </summary>
    Private Shared Function GetGraphAttachments(ByVal message As MailMessage) As List(Of GraphEmailAttachment)
        Dim attachments As List(Of GraphEmailAttachment) = New List(Of GraphEmailAttachment)()
        For Each mailAttachment As Attachment In message.Attachments
            ' An attachment counts as inline only if it has a ContentDisposition whose Inline flag
            ' is set.
            attachments.Add(CreateGraphAttachment(mailAttachment.Name, mailAttachment.ContentType.MediaType, mailAttachment.ContentStream, mailAttachment.ContentDisposition IsNot Nothing AndAlso mailAttachment.ContentDisposition.Inline, mailAttachment.ContentId))
        Next

        For Each view As AlternateView In message.AlternateViews
            For Each resource As LinkedResource In view.LinkedResources
                ' A resource's name falls back from the content-type name to the content id, and
                ' then to a fixed placeholder.
                Dim resourceName As String = resource.ContentType.Name
                If String.IsNullOrWhiteSpace(resourceName) Then resourceName = resource.ContentId
                If String.IsNullOrWhiteSpace(resourceName) Then resourceName = "inline-resource"
                attachments.Add(CreateGraphAttachment(resourceName, resource.ContentType.MediaType, resource.ContentStream, True, resource.ContentId))
            Next
        Next

        Return attachments
    End Function

    ''' <summary>
    ''' Seekable streams are used in place and stay owned by the caller. Non-seekable streams are
    ''' copied into a MemoryStream so their size is known, and that copy is owned, so the code that
    ''' reads it disposes it afterwards.
    ''' </summary>
    Private Shared Function CreateGraphAttachment(ByVal name As String, ByVal contentType As String, ByVal contentStream As Stream, ByVal isInline As Boolean, ByVal contentId As String) As GraphEmailAttachment
        If contentStream Is Nothing Then Throw New InvalidOperationException($"Attachment '{name}' has no content stream.")
        If contentStream.CanSeek Then
            ' Size is the stream's full Length, no matter what its current position is. Both read
            ' paths rewind to 0 before reading.
            Return New GraphEmailAttachment(name, contentType, contentStream, contentStream.Length, isInline, contentId, False)
        End If

        Dim buffer As MemoryStream = New MemoryStream()
        contentStream.CopyTo(buffer)
        ' The copy is rewound so it reads from the start.
        buffer.Position = 0
        Return New GraphEmailAttachment(name, contentType, buffer, buffer.Length, isInline, contentId, True)
    End Function

    Private Shared Async Function AddSmallAttachmentAsync(ByVal sender As String, ByVal messageId As String, ByVal accessToken As String, ByVal attachment As GraphEmailAttachment, ByVal cancellationToken As CancellationToken) As Task
        ' Reads the whole attachment into memory and base64-encodes it inside the JSON body, which
        ' is why only attachments under the small limit take this path.
        Dim content() As Byte = Await ReadAttachmentBytesAsync(attachment, cancellationToken).ConfigureAwait(False)
        Dim payload As JObject = New JObject() From {
            {"@odata.type", "#microsoft.graph.fileAttachment"},
            {"name", attachment.Name},
            {"contentType", attachment.ContentType},
            {"contentBytes", Convert.ToBase64String(content)},
            {"isInline", attachment.IsInline}
        }
        ' contentId is sent only when present. Inline images need it so the HTML body can
        ' reference them as cid:.
        If Not String.IsNullOrWhiteSpace(attachment.ContentId) Then payload("contentId") = attachment.ContentId
        Await SendGraphRequestAsync(HttpMethod.Post, $"{GraphBaseUrl}/users/{sender}/messages/{Uri.EscapeDataString(messageId)}/attachments", accessToken, payload, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Opens an upload session on the draft, describing the file by name, size and type, and then
    ''' streams the bytes to the URL the session returns.
    ''' </summary>
    Private Shared Async Function AddLargeAttachmentAsync(ByVal sender As String, ByVal messageId As String, ByVal accessToken As String, ByVal attachment As GraphEmailAttachment, ByVal cancellationToken As CancellationToken) As Task
        Dim attachmentItem As JObject = New JObject() From {
            {"attachmentType", "file"},
            {"name", attachment.Name},
            {"size", attachment.Size},
            {"contentType", attachment.ContentType},
            {"isInline", attachment.IsInline}
        }
        If Not String.IsNullOrWhiteSpace(attachment.ContentId) Then attachmentItem("contentId") = attachment.ContentId

        ' The attachment description is wrapped in an AttachmentItem property, as
        ' createUploadSession expects.
        Dim payload As JObject = New JObject() From {{"AttachmentItem", attachmentItem}}
        Dim sessionResponse As GraphResponse = Await SendGraphRequestAsync(HttpMethod.Post, $"{GraphBaseUrl}/users/{sender}/messages/{Uri.EscapeDataString(messageId)}/attachments/createUploadSession", accessToken, payload, cancellationToken).ConfigureAwait(False)
        Dim session As JObject = JObject.Parse(sessionResponse.Body)
        Dim uploadUrl As String = CStr(session("uploadUrl"))
        If String.IsNullOrWhiteSpace(uploadUrl) Then Throw New GraphEmailDeliveryException("Microsoft Graph did not return an attachment upload URL.", sessionResponse.RequestId, sessionResponse.StatusCode)
        ' No further Graph call follows the upload. The attachment belongs to the draft once its
        ' last chunk is accepted.
        Await UploadAttachmentAsync(uploadUrl, attachment, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends the stream as sequential PUTs with Content-Range headers. No Authorization header is
    ''' added here, because the requests go to the upload URL the session returned.
    ''' </summary>
    Private Shared Async Function UploadAttachmentAsync(ByVal uploadUrl As String, ByVal attachment As GraphEmailAttachment, ByVal cancellationToken As CancellationToken) As Task
        Dim stream As Stream = attachment.ContentStream
        Dim originalPosition As Long = 0
        ' Seekable streams are rewound so the upload starts at byte 0 no matter where the caller
        ' left them. The position is restored in Finally.
        If stream.CanSeek Then
            originalPosition = stream.Position
            stream.Position = 0
        End If

        Try
            Dim buffer() As Byte = New Byte(UploadChunkSize - 1) {}
            Dim position As Long = 0
            Do While position < attachment.Size
                ' Each chunk is the buffer size or the remaining byte count, whichever is smaller.
                ' The second chunk of a 4000000-byte file asks for 723200 bytes.
                Dim requested As Integer = CInt(Math.Min(CLng(buffer.Length), attachment.Size - position))
                Dim read As Integer = Await ReadFullChunkAsync(stream, buffer, requested, cancellationToken).ConfigureAwait(False)
                ' A stream shorter than the declared size surfaces here: the loop still expects
                ' bytes, but the read returns none.
                If read = 0 Then Throw New EndOfStreamException($"Attachment '{attachment.Name}' ended before its declared size.")

                Using request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Put, uploadUrl)
                    Dim content As ByteArrayContent = New ByteArrayContent(buffer, 0, read)
                    content.Headers.ContentType = New MediaTypeHeaderValue("application/octet-stream")
                    content.Headers.ContentLength = read
                    ' The range end is inclusive. The first chunk of a 4000000-byte file is bytes
                    ' 0-3276799/4000000.
                    content.Headers.ContentRange = New ContentRangeHeaderValue(position, position + read - 1, attachment.Size)
                    request.Content = content
                    ' ResponseHeadersRead returns once headers arrive. The body is still read in
                    ' full so that a failure's details go into the exception.
                    Using response As HttpResponseMessage = Await GraphHttpClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken).ConfigureAwait(False)
                        Dim body As String = Await response.Content.ReadAsStringAsync(cancellationToken).ConfigureAwait(False)
                        If Not response.IsSuccessStatusCode Then
                            Throw CreateGraphException("Microsoft Graph attachment upload failed.", response, body)
                        End If
                    End Using
                End Using

                ' position advances only after Graph accepts the chunk, so a failed chunk stops
                ' the loop through the exception.
                position += read
            Loop
        Finally
            ' Restores the caller's position on success and on failure. Streams copied earlier are
            ' disposed because this code owns them.
            If stream.CanSeek Then stream.Position = originalPosition
            If attachment.OwnsStream Then stream.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A single ReadAsync may return fewer bytes than asked for, so reads repeat until the chunk is
    ''' full. A shorter total means the stream ended, and 0 means nothing was left.
    ''' </summary>
    Private Shared Async Function ReadFullChunkAsync(ByVal stream As Stream, ByVal buffer() As Byte, ByVal requested As Integer, ByVal cancellationToken As CancellationToken) As Task(Of Integer)
        Dim total As Integer = 0
        Do While total < requested
            Dim read As Integer = Await stream.ReadAsync(buffer.AsMemory(total, requested - total), cancellationToken).ConfigureAwait(False)
            If read = 0 Then Exit Do
            total += read
        Loop
        Return total
    End Function

    ''' <summary>
    ''' Copies from the start to the end of the stream, not just Size bytes, then restores the
    ''' position or disposes an owned copy.
    ''' </summary>
    Private Shared Async Function ReadAttachmentBytesAsync(ByVal attachment As GraphEmailAttachment, ByVal cancellationToken As CancellationToken) As Task(Of Byte())
        Dim stream As Stream = attachment.ContentStream
        Dim originalPosition As Long = 0
        If stream.CanSeek Then
            originalPosition = stream.Position
            stream.Position = 0
        End If

        Try
            Using memory As MemoryStream = New MemoryStream()
                Await stream.CopyToAsync(memory, cancellationToken).ConfigureAwait(False)
                Return memory.ToArray()
            End Using
        Finally
            If stream.CanSeek Then stream.Position = originalPosition
            If attachment.OwnsStream Then stream.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Decodes an alternate view's content using its declared charset. UTF-8 is used when the
    ''' charset is blank or unknown to Encoding.GetEncoding, and a byte order mark still overrides
    ''' either choice.
    ''' </summary>
    Private Shared Function ReadText(ByVal stream As Stream, ByVal characterSet As String) As String
        If stream Is Nothing Then Return String.Empty
        Dim originalPosition As Long = 0
        If stream.CanSeek Then
            originalPosition = stream.Position
            ' The view stream is rewound so the whole body is read even if something has already
            ' consumed it.
            stream.Position = 0
        End If

        Try
            Dim textEncoding As Encoding = Encoding.UTF8
            If Not String.IsNullOrWhiteSpace(characterSet) Then
                Try
                    textEncoding = Encoding.GetEncoding(characterSet)
                Catch ex As ArgumentException
                    textEncoding = Encoding.UTF8
                End Try
            End If

            ' The last argument leaves the stream open, so disposing the reader does not close the
            ' MailMessage's view stream.
            Using reader As StreamReader = New StreamReader(stream, textEncoding, True, 1024, True)
                Return reader.ReadToEnd()
            End Using
        Finally
            If stream.CanSeek Then stream.Position = originalPosition
        End Try
    End Function

    ''' <summary>
    ''' Common path for JSON Graph calls: adds a bearer token and a JSON Accept header, and attaches
    ''' a body only when a payload is given. A non-success status becomes an exception. On success
    ''' it returns the status, the full body text and the request id.
    ''' </summary>
    Private Shared Async Function SendGraphRequestAsync(ByVal method As HttpMethod, ByVal url As String, ByVal accessToken As String, ByVal payload As JObject, ByVal cancellationToken As CancellationToken) As Task(Of GraphResponse)
        Using request As HttpRequestMessage = New HttpRequestMessage(method, url)
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            If payload IsNot Nothing Then
                ' The payload is serialised compactly as UTF-8 application/json.
                request.Content = New StringContent(payload.ToString(Newtonsoft.Json.Formatting.None), Encoding.UTF8, "application/json")
            End If

            Using response As HttpResponseMessage = Await GraphHttpClient.SendAsync(request, cancellationToken).ConfigureAwait(False)
                ' The body is read before the status is checked, so error details are available to
                ' CreateGraphException.
                Dim body As String = Await response.Content.ReadAsStringAsync(cancellationToken).ConfigureAwait(False)
                If Not response.IsSuccessStatusCode Then
                    Throw CreateGraphException("Microsoft Graph email request failed.", response, body)
                End If
                Return New GraphResponse(response.StatusCode, body, GetRequestId(response))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds a message such as "Microsoft Graph email request failed. HTTP 400 (Bad Request).
    ''' {body}", keeping at most the first 4000 characters of the body.
    ''' </summary>
    Private Shared Function CreateGraphException(ByVal message As String, ByVal response As HttpResponseMessage, ByVal responseBody As String) As GraphEmailDeliveryException
        Dim detail As String = responseBody
        If detail IsNot Nothing AndAlso detail.Length > 4000 Then detail = detail.Substring(0, 4000)
        Return New GraphEmailDeliveryException($"{message} HTTP {CInt(response.StatusCode)} ({response.ReasonPhrase}). {detail}", GetRequestId(response), response.StatusCode)
    End Function

    Private Shared Function GetRequestId(ByVal response As HttpResponseMessage) As String
        Dim values As IEnumerable(Of String) = Nothing
        ' The request-id header is preferred, and client-request-id is tried only if it is absent.
        ' If neither header is present, an empty string is returned.
        If response.Headers.TryGetValues("request-id", values) OrElse response.Headers.TryGetValues("client-request-id", values) Then
            Return values.FirstOrDefault()
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Body text plus its type. A null content becomes an empty string, so the JSON content field
    ''' is never null.
    ''' </summary>
    Private NotInheritable Class GraphMessageBody
        Public Sub New(ByVal content As String, ByVal isHtml As Boolean)
            _Content = If(content, String.Empty)
            _IsHtml = isHtml
        End Sub

        Public ReadOnly Property Content As String
        Public ReadOnly Property IsHtml As Boolean
    End Class

    ''' <summary>
    ''' An attachment ready for Graph, whatever its source. OwnsStream tells the readers whether to
    ''' dispose ContentStream after use.
    ''' </summary>
    Private NotInheritable Class GraphEmailAttachment
        Public Sub New(ByVal name As String, ByVal contentType As String, ByVal contentStream As Stream, ByVal size As Long, ByVal isInline As Boolean, ByVal contentId As String, ByVal ownsStream As Boolean)
            ' Only a null name gets the placeholder, so an empty name stays empty.
            _Name = If(name, "attachment")
            ' A blank content type defaults to application/octet-stream.
            _ContentType = If(String.IsNullOrWhiteSpace(contentType), "application/octet-stream", contentType)
            _ContentStream = contentStream
            _Size = size
            _IsInline = isInline
            _ContentId = contentId
            _OwnsStream = ownsStream
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property ContentType As String
        Public ReadOnly Property ContentStream As Stream
        Public ReadOnly Property Size As Long
        Public ReadOnly Property IsInline As Boolean
        Public ReadOnly Property ContentId As String
        Public ReadOnly Property OwnsStream As Boolean
    End Class

    ''' <summary>
    ''' Status, body text and request id of a successful Graph call. Null body and id become empty
    ''' strings, so callers can parse or report them without null checks.
    ''' </summary>
    Private NotInheritable Class GraphResponse
        Public Sub New(ByVal statusCode As HttpStatusCode, ByVal body As String, ByVal requestId As String)
            _StatusCode = statusCode
            _Body = If(body, String.Empty)
            _RequestId = If(requestId, String.Empty)
        End Sub

        Public ReadOnly Property StatusCode As HttpStatusCode
        Public ReadOnly Property Body As String
        Public ReadOnly Property RequestId As String
    End Class
End Class
