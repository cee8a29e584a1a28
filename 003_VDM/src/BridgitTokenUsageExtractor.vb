' Converts token counts reported by a model provider into a BridgitTokenUsage. The counts come
' either from a Microsoft.Extensions.AI ChatResponse or UsageDetails, or from a raw JSON response
' body. The JSON path accepts both the input/output and the prompt/completion spellings by handing
' each lookup a list of alias names. Both builders return Nothing instead of an empty result when
' no count was found, and Describe and FormatDetails then render a result for output.
Imports System.Text.Json.Nodes

''' <summary>
''' Extracts provider-reported token usage from SDK objects and Responses-style
''' JSON without forcing a fragile common schema across providers.
''' </summary>
Friend Module BridgitTokenUsageExtractor

    Friend Function FromChatResponse(response As Microsoft.Extensions.AI.ChatResponse) As BridgitTokenUsage
        If response Is Nothing Then
            Return Nothing
        End If
        Return FromUsageDetails(response.Usage)
    End Function

    Friend Function FromUsageDetails(usage As Microsoft.Extensions.AI.UsageDetails) As BridgitTokenUsage
        If usage Is Nothing Then
            Return Nothing
        End If

        Dim result As New BridgitTokenUsage()
        ' Each count is carried into an Integer? and passed through PositiveOrZero, so a reported
        ' -5 ends up Nothing while 0 stays 0.
        result.InputTokens = PositiveOrZero(If(usage.InputTokenCount.HasValue, CType(usage.InputTokenCount.Value, Integer?), Nothing))
        result.OutputTokens = PositiveOrZero(If(usage.OutputTokenCount.HasValue, CType(usage.OutputTokenCount.Value, Integer?), Nothing))
        result.TotalTokens = PositiveOrZero(If(usage.TotalTokenCount.HasValue, CType(usage.TotalTokenCount.Value, Integer?), Nothing))
        result.CachedInputTokens = PositiveOrZero(If(usage.CachedInputTokenCount.HasValue, CType(usage.CachedInputTokenCount.Value, Integer?), Nothing))
        result.ReasoningTokens = PositiveOrZero(If(usage.ReasoningTokenCount.HasValue, CType(usage.ReasoningTokenCount.Value, Integer?), Nothing))
        Return If(result.HasValues, result, Nothing)
    End Function

    ''' <summary>
    ''' Reads only the top-level usage object. For example
    ''' {"usage":{"prompt_tokens":10,"completion_tokens":4}} yields InputTokens 10, OutputTokens 4
    ''' and no total, since total_tokens is absent.
    ''' </summary>
    Friend Function FromResponsesApiJson(json As JsonObject) As BridgitTokenUsage
        If json Is Nothing Then
            Return Nothing
        End If

        Dim usage = TryGetObject(json, "usage")
        If usage Is Nothing Then
            Return Nothing
        End If

        Dim result As New BridgitTokenUsage With {
            .InputTokens = ReadInteger(usage, "input_tokens", "prompt_tokens"),
            .OutputTokens = ReadInteger(usage, "output_tokens", "completion_tokens"),
            .TotalTokens = ReadInteger(usage, "total_tokens")
        }

        ' Cached and reasoning counts live in nested detail objects whose names also differ
        ' between the two spellings; a missing detail object leaves those fields unset.
        Dim inputDetails = TryGetObject(usage, "input_tokens_details", "prompt_tokens_details")
        If inputDetails IsNot Nothing Then
            result.CachedInputTokens = ReadInteger(inputDetails, "cached_tokens", "cached_input_tokens")
            result.CacheWriteTokens = PositiveOrZero(ReadInteger(inputDetails, "cache_write_tokens"))
        End If

        Dim outputDetails = TryGetObject(usage, "output_tokens_details", "completion_tokens_details")
        If outputDetails IsNot Nothing Then
            result.ReasoningTokens = ReadInteger(outputDetails, "reasoning_tokens")
        End If

        Return If(result.HasValues, result, Nothing)
    End Function

    ''' <summary>
    ''' Returns an anonymous object whose property names follow the members read, InputTokens
    ''' through ReasoningTokens, with unreported counts left as Nothing; null or empty usage gives
    ''' Nothing.
    ''' </summary>
    Friend Function Describe(usage As BridgitTokenUsage) As Object
        If usage Is Nothing OrElse Not usage.HasValues Then
            Return Nothing
        End If
        Return New With {
            usage.InputTokens,
            usage.OutputTokens,
            usage.TotalTokens,
            usage.CachedInputTokens,
            usage.CacheWriteTokens,
            usage.ReasoningTokens
        }
    End Function

    ''' <summary>
    ''' Always returns a list, empty for null or empty usage. Fields without a value are skipped, so
    ''' usage with only InputTokens 120 and OutputTokens 30 gives input_tokens=120 and
    ''' output_tokens=30.
    ''' </summary>
    Friend Function FormatDetails(usage As BridgitTokenUsage) As List(Of String)
        Dim details As New List(Of String)()
        If usage Is Nothing OrElse Not usage.HasValues Then
            Return details
        End If
        AddDetail(details, "input_tokens", usage.InputTokens)
        AddDetail(details, "output_tokens", usage.OutputTokens)
        AddDetail(details, "total_tokens", usage.TotalTokens)
        AddDetail(details, "cached_input_tokens", usage.CachedInputTokens)
        AddDetail(details, "cache_write_tokens", usage.CacheWriteTokens)
        AddDetail(details, "reasoning_tokens", usage.ReasoningTokens)
        Return details
    End Function

    Private Sub AddDetail(details As List(Of String), name As String, value As Integer?)
        If details Is Nothing OrElse String.IsNullOrWhiteSpace(name) OrElse Not value.HasValue Then
            Return
        End If
        details.Add($"{name}={value.Value}")
    End Sub

    ''' <summary>
    ''' A negative or missing value becomes Nothing; 0 and positive values pass through unchanged.
    ''' </summary>
    Private Function PositiveOrZero(value As Integer?) As Integer?
        If Not value.HasValue OrElse value.Value < 0 Then
            Return Nothing
        End If
        Return value.Value
    End Function

    ''' <summary>
    ''' Tries each alias in order and returns the first property holding a JSON object; an alias
    ''' whose value is null or not an object is passed over.
    ''' </summary>
    Private Function TryGetObject(parent As JsonObject, ParamArray names() As String) As JsonObject
        If parent Is Nothing OrElse names Is Nothing Then
            Return Nothing
        End If
        For Each name In names
            If String.IsNullOrWhiteSpace(name) Then
                Continue For
            End If
            Dim node As JsonNode = Nothing
            If parent.TryGetPropertyValue(name, node) AndAlso node IsNot Nothing Then
                Dim obj = TryCast(node, JsonObject)
                If obj IsNot Nothing Then
                    Return obj
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' For each alias in order, tries the property as Integer, then as a Long within Integer range,
    ''' then as a numeric string. If all three fail for one alias, the next alias is tried; Nothing
    ''' means no alias gave a number.
    ''' </summary>
    Private Function ReadInteger(parent As JsonObject, ParamArray names() As String) As Integer?
        If parent Is Nothing OrElse names Is Nothing Then
            Return Nothing
        End If
        For Each name In names
            If String.IsNullOrWhiteSpace(name) Then
                Continue For
            End If
            Dim node As JsonNode = Nothing
            If parent.TryGetPropertyValue(name, node) AndAlso node IsNot Nothing Then
                Try
                    ' GetValue throws when the node holds a string, an object or an out-of-range
                    ' number, and the empty Catch turns that into a fall-through to the next
                    ' attempt.
                    Return node.GetValue(Of Integer)()
                Catch
                End Try
                Try
                    Dim longValue = node.GetValue(Of Long)()
                    If longValue >= Integer.MinValue AndAlso longValue <= Integer.MaxValue Then
                        Return CType(longValue, Integer)
                    End If
                Catch
                End Try
                Try
                    Dim parsed As Integer
                    ' Covers counts sent as JSON strings: "42" fails both numeric reads above and
                    ' parses here to 42.
                    If Integer.TryParse(node.GetValue(Of String)(), parsed) Then
                        Return parsed
                    End If
                Catch
                End Try
            End If
        Next
        Return Nothing
    End Function

End Module
