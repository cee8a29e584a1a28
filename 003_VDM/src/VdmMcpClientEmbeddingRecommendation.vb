''' <summary>
''' Holds the recommended client-side embedding setup that VDM reports to assistants: the model, the
''' FastEmbed runtime version, the artifact hashes and the preprocessing rules. Nothing is installed
''' or run here. Describe returns an anonymous object, and the same constants are concatenated into
''' the SetupSummary text.
''' </summary>
Friend Module VdmMcpClientEmbeddingRecommendation
    Friend Const ModelName As String = "BAAI/bge-small-en-v1.5"
    Friend Const RuntimeVersion As String = "0.9.1"
    ''' <summary>
    ''' Constant concatenation is resolved at compile time, so the summary follows ModelName and
    ''' RuntimeVersion automatically. Its 384 dimensions and weight size are written by hand and
    ''' must agree with the values in Describe.
    ''' </summary>
    Friend Const SetupSummary As String = "For a new MCP embedding index, the recommended client-side model is " & ModelName & " with FastEmbed " & RuntimeVersion & " (384 dimensions, about 67 MB of model weights)."
    Friend Const FullRefreshGuidance As String = "A user-requested full MCP setup or schema refresh authorizes running the already-installed compatible offline model for the requested profiles. Complete all pending MCP embeddings in the same workflow without asking again. Verify the embedded count and index freshness with get_external_knowledge_status before reporting completion. If the model or index is unavailable, report the pending count and the blocker. Respect an explicit schema-only request."
    Private Const WeightsSha256 As String = "51f1bd0addd6e859e42c2c8021a5e5461385bb676a649f4b269aa445449f2431"
    Private Const TokenizerSha256 As String = "d241a60d5e8f04cc1b2b3e9ef7a4921b27bf526d9f6050ab90f9267a1f9e5c66"

    ''' <summary>
    ''' embedding_space_id joins the model, the runtime version, the full weights hash, the first 16
    ''' characters of the tokenizer hash and a preprocessing tag. Changing any of these constants
    ''' therefore yields a different id, so vectors built another way can't claim this one.
    ''' </summary>
    Friend Function Describe() As Object
        Return New With {
            Key .model = ModelName,
            Key .runtime = "FastEmbed",
            Key .runtime_version = RuntimeVersion,
            Key .dimensions = 384,
            Key .weights_repository = "Qdrant/bge-small-en-v1.5-onnx-Q",
            Key .weights_bytes = 66465124,
            Key .weights_sha256 = WeightsSha256,
            Key .tokenizer_sha256 = TokenizerSha256,
            Key .embedding_space_id = $"{ModelName}|fastembed-{RuntimeVersion}|{WeightsSha256}|{TokenizerSha256.Substring(0, 16)}|w384-mean-v1-query-prefix",
            Key .query_prefix = "Represent this sentence for searching relevant passages: ",
            Key .preprocessing = "Use the supplied tokenizer without truncation or padding to measure and split the complete text into nonoverlapping 384-token windows. Embed each window using FastEmbed TextEmbedding.embed, average vectors weighted by each window's input token count, and normalize the result. Prefix queries before splitting; documents have no prefix.",
            Key .installation = "Set up the model and runtime on the assistant's machine if approved. VDM does not install or run it. Use an existing index's exact model and preprocessing when assigned. Claim this recommended embedding_space_id only when both artifacts and preprocessing match."}
    End Function
End Module
