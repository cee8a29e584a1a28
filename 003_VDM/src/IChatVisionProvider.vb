''' <summary>
''' The chat model a structured ReportBuilder task runs on when its input may carry images, as
''' created for a chat by TryCreateVisionProvider and handed to ExecuteStructuredOpenAiTaskAsync.
''' </summary>
Friend Interface IChatVisionProvider
End Interface
