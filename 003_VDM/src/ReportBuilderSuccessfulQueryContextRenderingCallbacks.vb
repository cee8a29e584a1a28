' Carries one settable callback that turns SQL text into a list of SqlProjectionInfo entries.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

Friend NotInheritable Class ReportBuilderSuccessfulQueryContextRenderingCallbacks

    Friend Property ExtractSqlProjections As Func(Of String, List(Of SqlProjectionInfo))

End Class
