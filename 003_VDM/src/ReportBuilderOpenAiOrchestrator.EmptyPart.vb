Imports System.Runtime.CompilerServices
Imports System.Threading
Imports DevExpress.Utils.Controls
Imports DevExpress.XtraPivotGrid.Data
Imports Microsoft.Extensions.AI

Partial Friend NotInheritable Class ReportBuilderOpenAiOrchestrator

End Class
