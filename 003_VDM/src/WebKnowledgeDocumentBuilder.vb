' Fetches one http or https page, reduces it to plain text and wraps it in a Markdown knowledge
' document with a provenance header and a suggested file name. BuildKnowledgeDocumentAsync checks
' the URL, downloads with the shared client, then derives the title, body text and file name
' through the shared helpers. Both HTML and non-HTML bodies end in NormalizePlainText, so the
' stored text has no blank lines and single-spaced words. A bad URL, a failed status code and
' empty extracted text each raise InvalidOperationException with a message meant for the user.
Option Compare Text

Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class WebKnowledgeDocumentBuilder

    ''' <summary>
    ''' Limit on the cleaned body text. Longer text is cut to this length, and a truncation note is
    ''' added to the header.
    ''' </summary>
    Private Const MaxContentCharacters As Integer = 200000
    ''' <summary>
    ''' One client per builder instance, reused for every call. The 60-second timeout covers the
    ''' whole request, including buffering the body.
    ''' </summary>
    Private ReadOnly _httpClient As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(60)
    }

    Public Async Function BuildKnowledgeDocumentAsync(connectionName As String, url As String, cancellationToken As CancellationToken) As Task(Of WebKnowledgeDocumentResult)
        Dim sourceUri As Uri = Nothing

        If Not Uri.TryCreate(url, UriKind.Absolute, sourceUri) OrElse
           (sourceUri.Scheme <> Uri.UriSchemeHttp AndAlso
            sourceUri.Scheme <> Uri.UriSchemeHttps) Then
            Throw New InvalidOperationException("Enter a valid http or https URL.")
        End If

        Using request As New HttpRequestMessage(HttpMethod.Get, sourceUri)
            request.Headers.UserAgent.ParseAdd("VDM Knowledge/1.0")
            request.Headers.Accept.ParseAdd("text/html, text/plain, text/markdown, application/xhtml+xml;q=0.9, */*;q=0.1")

            Using response As HttpResponseMessage = Await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(False)
                Dim content As String = Await response.Content.ReadAsStringAsync(cancellationToken).ConfigureAwait(False)

                ' The message carries the numeric code, for example "Documentation fetch failed:
                ' 404 Not Found."
                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException($"Documentation fetch failed: {CInt(response.StatusCode)} {response.ReasonPhrase}.")
                End If

                ' With no Content-Type header the body counts as plain text, so no HTML stripping
                ' happens.
                Dim mediaType As String = If(response.Content.Headers.ContentType?.MediaType, "text/plain")
                Dim title As String = ExtractTitle(sourceUri, mediaType, content)
                Dim bodyText As String = ExtractBodyText(mediaType, content)

                If String.IsNullOrWhiteSpace(bodyText) Then
                    Throw New InvalidOperationException("The URL did not return readable documentation text.")
                End If

                Dim wasTruncated As Boolean = False
                ' The cut is made after normalization, so the limit counts cleaned characters, not
                ' raw markup.
                If bodyText.Length > MaxContentCharacters Then
                    bodyText = bodyText.Substring(0, MaxContentCharacters)
                    wasTruncated = True
                End If

                Dim knowledgeDocument As String =
                    "# Web documentation snapshot" & vbCrLf & vbCrLf &
                    "Connection: " & connectionName & vbCrLf &
                    "Source URL: " & sourceUri.ToString() & vbCrLf &
                    "Retrieved at UTC: " & DateTime.UtcNow.ToString("O") & vbCrLf &
                    "Title: " & title & vbCrLf &
                    "Content type: " & mediaType & vbCrLf & vbCrLf &
                    "The content below was captured from the referenced documentation URL and stored for retrieval during natural language SQL generation." & vbCrLf &
                    "Use the source URL for provenance. Prefer the stored content for retrieval." & vbCrLf &
                    If(wasTruncated, "Note: the fetched page content was truncated to keep the knowledge file manageable.", "") & vbCrLf & vbCrLf &
                    bodyText

                Return New WebKnowledgeDocumentResult() With {
                    .Url = sourceUri.ToString(),
                    .Title = title,
                    .FileName = BuildFileName(sourceUri, title),
                    .Content = knowledgeDocument
                }
            End Using
        End Using
    End Function

    Private Shared Function ExtractTitle(sourceUri As Uri, mediaType As String, content As String) As String
        If mediaType.IndexOf("html", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim titleMatch As Match = Regex.Match(content, "<title[^>]*>(?<title>.*?)</title>",
                RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If titleMatch.Success Then
                Dim title As String = NormalizeWhitespace(WebUtility.HtmlDecode(titleMatch.Groups("title").Value))
                If Not String.IsNullOrWhiteSpace(title) Then
                    Return title
                End If
            End If
        End If

        Dim lastSegment As String = sourceUri.Segments.LastOrDefault()
        If lastSegment IsNot Nothing Then
            lastSegment = lastSegment.Trim("/"c)
        End If

        If String.IsNullOrWhiteSpace(lastSegment) Then
            Return sourceUri.Host
        End If

        Return lastSegment
    End Function

    Private Shared Function ExtractBodyText(mediaType As String, content As String) As String
        If mediaType.IndexOf("html", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return NormalizePlainText(content)
        End If

        ' Script and style blocks go first, contents included, so code does not leak into the
        ' text. The lazy ".*?" stops each match at the nearest closing tag.
        Dim textContent As String = Regex.Replace(content, "<script[^>]*>.*?</script>", " ", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        textContent = Regex.Replace(textContent, "<style[^>]*>.*?</style>", " ", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        textContent = Regex.Replace(textContent, "<!--.*?-->", " ", RegexOptions.Singleline)
        ' Block-level tags become line breaks so paragraphs, rows and list items stay on separate
        ' lines. The next step turns every remaining tag into a space.
        textContent = Regex.Replace(textContent, "</?(p|div|section|article|aside|header|footer|main|nav|h1|h2|h3|h4|h5|h6|li|ul|ol|table|tr|td|th|br)[^>]*>", Environment.NewLine, RegexOptions.IgnoreCase)
        textContent = Regex.Replace(textContent, "<[^>]+>", " ", RegexOptions.Singleline)
        ' Entities are decoded last, so an encoded "&lt;p&gt;" stays as literal text instead of
        ' being stripped as a tag.
        textContent = WebUtility.HtmlDecode(textContent)

        Return NormalizePlainText(textContent)
    End Function

    ''' <summary>
    ''' Treats CRLF, CR and LF alike, collapses the spacing inside each line and drops blank lines.
    ''' For example, "a  b" CRLF CRLF " c" becomes "a b" and "c" joined by Environment.NewLine.
    ''' </summary>
    Private Shared Function NormalizePlainText(text As String) As String
        Dim lines = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split({vbLf}, StringSplitOptions.None) _
            .Select(Function(line) NormalizeWhitespace(line)) _
            .Where(Function(line) Not String.IsNullOrWhiteSpace(line))

        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' Because \s also matches line breaks, the result is always a single trimmed line.
    ''' </summary>
    Private Shared Function NormalizeWhitespace(text As String) As String
        Return Regex.Replace(text, "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Every character of "host-title" that is not a letter or digit becomes "-". Dashes are then
    ''' trimmed from both ends, and the name is cut to 80 characters before ".md" is added. For
    ''' example, host "example.com" with title "API Guide" gives "example-com-API-Guide.md".
    ''' </summary>
    Private Shared Function BuildFileName(sourceUri As Uri, title As String) As String
        Dim baseName As String = $"{sourceUri.Host}-{title}"
        Dim safeName As String = New String(baseName.Select(Function(ch) If(Char.IsLetterOrDigit(ch), ch, "-"c)).ToArray()).Trim("-"c)

        If String.IsNullOrWhiteSpace(safeName) Then
            safeName = "web-doc"
        End If

        If safeName.Length > 80 Then
            safeName = safeName.Substring(0, 80)
        End If

        Return $"{safeName}.md"
    End Function

End Class
