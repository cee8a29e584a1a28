''' <summary>
''' The source of the standing instructions a structured ReportBuilder task is sent with, as chosen
''' by ReportBuilderInstructionsScope.GetInstructionsProvider and handed to ExecuteStructuredOpenAiTaskAsync.
''' </summary>
Friend Interface IInstructionsProvider
End Interface
