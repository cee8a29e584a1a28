Imports System.ComponentModel

Partial Public Class Settings
    ''' <summary>
    ''' Static chunk size (tokens) for knowledge files sent to OpenAI vector stores; 0 means the
    ''' largest size OpenAIVectorStoreService allows.
    ''' </summary>
    <Category("Bridgit AI"), DisplayName("Knowledge Chunk Size"), DescriptionAttribute("Tokens per chunk when knowledge files are added to an OpenAI vector store (100 to 4096; 0 uses 4096).")>
    Public Property Bridgit_KnowledgeChunkSize As Integer
End Class
