' Works out which imported layout surfaces a user's request is about (the finished report, the
' Visualize dashboard, both, or neither) and writes an example report's imported layout material
' into a prompt buffer. ResolveLayoutScope first builds intent text from the latest message. If
' that message is only a bare affirmation, it folds in the prior substantive message. It then runs
' the keyword regexes over the text to choose a ReportBuilderImportedLayoutScope.
' AppendImportedLayoutSections uses that scope to decide whether raw XML is written, while
' descriptions and expressions are written whatever the scope. HasImportedLayoutKnowledge reports
' whether a VDM example report holds any of this material at all.
Imports System.Text
Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderImportedLayoutContextHelper
    ''' <summary>
    ''' Anchored at both ends, so only a message that is nothing but the phrase matches: "Sure!"
    ''' does, but "sure, add a chart" does not.
    ''' </summary>
    Private Shared ReadOnly GenericAffirmationPattern As New Regex("^\s*(?:yes|yeah|yep|yup|sure|ok|okay|please|do it|go ahead|exactly|correct|that's right|sounds good)\s*[.!?]*\s*$", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    Private Shared ReadOnly FinishedReportSpecificPattern As New Regex("\b(?:finished\s+report|report\s+layout|detail\s+band|group\s+header|page\s+header|page\s+footer|xrlabel|xrtable|xrchart|xrcontrol|print\s+layout|export\s+layout|rendered\s+report|report\s+expression)\b", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    ''' <summary>
    ''' The bare word "designer" is ambiguous, so it only counts toward the finished report when no
    ''' Visualize term matched.
    ''' </summary>
    Private Shared ReadOnly FinishedReportDesignerPattern As New Regex("\bdesigner\b", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Word boundaries keep "xrchart" from matching "chart" here, because there is no boundary
    ''' between "r" and "c".
    ''' </summary>
    Private Shared ReadOnly VisualizePattern As New Regex("\b(?:visualize|visualization|dashboard|dashboard\s+xml|dashboard\s+item|chart|gauge|map|tile|grid\s+item|measure|dimension|drill\s+down|slideshow|visualize\s+designer|visualize\s+expression)\b", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    ''' <summary>
    ''' In both alternatives the dashboard term must come last, after a report term and an action
    ''' word in either order, each within 120 characters; Singleline lets the gaps cross line
    ''' breaks.
    ''' </summary>
    Private Shared ReadOnly DualSurfacePattern As New Regex("\b(?:compare|comparison|translate|coordinate|align|map)\b.{0,120}\b(?:finished\s+report|report\s+layout)\b.{0,120}\b(?:visualize|visualization|dashboard)\b|\b(?:finished\s+report|report\s+layout)\b.{0,120}\b(?:compare|comparison|translate|coordinate|align|map)\b.{0,120}\b(?:visualize|visualization|dashboard)\b", RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>
    ''' All members are shared, and the private constructor blocks instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Example: "add a page header" gives FinishedReportOnly, while "compare the report layout with
    ''' the dashboard" gives Both.
    ''' </summary>
    Friend Shared Function ResolveLayoutScope(latestUserMessage As String, priorSubstantiveUserMessage As String) As ReportBuilderImportedLayoutScope
        Dim intentText As String = ResolveIntentText(latestUserMessage, priorSubstantiveUserMessage)
        ' Empty intent text, meaning neither message had text, yields None without running any
        ' pattern.
        If String.IsNullOrWhiteSpace(intentText) Then
            Return ReportBuilderImportedLayoutScope.None
        End If

        Dim wantsVisualize As Boolean = VisualizePattern.IsMatch(intentText)
        Dim wantsFinishedReport As Boolean = FinishedReportSpecificPattern.IsMatch(intentText)
        ' "open the designer" counts as a finished-report request, but "open the visualize
        ' designer" stays VisualizeOnly because VisualizePattern already matched.
        If Not wantsVisualize AndAlso FinishedReportDesignerPattern.IsMatch(intentText) Then
            wantsFinishedReport = True
        End If

        If DualSurfacePattern.IsMatch(intentText) Then
            wantsFinishedReport = True
            wantsVisualize = True
        End If

        If wantsFinishedReport AndAlso wantsVisualize Then
            Return ReportBuilderImportedLayoutScope.Both
        End If
        If wantsFinishedReport Then
            Return ReportBuilderImportedLayoutScope.FinishedReportOnly
        End If
        If wantsVisualize Then
            Return ReportBuilderImportedLayoutScope.VisualizeOnly
        End If

        Return ReportBuilderImportedLayoutScope.None
    End Function

    ''' <summary>
    ''' Returns False for Nothing or a non-VDM report; otherwise True if any of the four layout
    ''' texts is non-blank or at least one normalized embedded expression remains.
    ''' </summary>
    Friend Shared Function HasImportedLayoutKnowledge(exampleReport As KnowledgeExampleReport) As Boolean
        If exampleReport Is Nothing OrElse Not ConnectionKnowledgeStore.IsVdmExampleReport(exampleReport) Then
            Return False
        End If

        Return Not String.IsNullOrWhiteSpace(exampleReport.FinishedReportDescription) _
            OrElse Not String.IsNullOrWhiteSpace(exampleReport.FinishedReportXml) _
            OrElse Not String.IsNullOrWhiteSpace(exampleReport.VisualizeDescription) _
            OrElse Not String.IsNullOrWhiteSpace(exampleReport.VisualizeXml) _
            OrElse ConnectionKnowledgeStore.NormalizeEmbeddedExpressions(exampleReport.EmbeddedExpressions).Count > 0
    End Function

    ''' <summary>
    ''' Does nothing if the builder or report is Nothing. A section heading is written only when at
    ''' least one line will follow it.
    ''' </summary>
    Friend Shared Sub AppendImportedLayoutSections(builder As StringBuilder, exampleReport As KnowledgeExampleReport, scope As ReportBuilderImportedLayoutScope)
        If builder Is Nothing OrElse exampleReport Is Nothing Then
            Return
        End If

        If Not String.IsNullOrWhiteSpace(exampleReport.SourceViewName) Then
            builder.AppendLine($"Imported VDM View: {exampleReport.SourceViewName.Trim()}")
        End If

        ' None enables neither flag, so only descriptions, the view name and expressions can be
        ' written.
        Dim includeFinishedReport As Boolean = scope = ReportBuilderImportedLayoutScope.FinishedReportOnly OrElse scope = ReportBuilderImportedLayoutScope.Both
        Dim includeVisualize As Boolean = scope = ReportBuilderImportedLayoutScope.VisualizeOnly OrElse scope = ReportBuilderImportedLayoutScope.Both

        ' A description is written even when the scope excludes this surface: with scope
        ' VisualizeOnly and a finished-report description present, "Finished Reports:" and the
        ' description appear but the XML does not.
        If Not String.IsNullOrWhiteSpace(exampleReport.FinishedReportDescription) _
            OrElse (includeFinishedReport AndAlso Not String.IsNullOrWhiteSpace(exampleReport.FinishedReportXml)) Then
            builder.AppendLine("Finished Reports:")
            If Not String.IsNullOrWhiteSpace(exampleReport.FinishedReportDescription) Then
                builder.AppendLine(exampleReport.FinishedReportDescription.Trim())
            End If
            If includeFinishedReport AndAlso Not String.IsNullOrWhiteSpace(exampleReport.FinishedReportXml) Then
                builder.AppendLine("Finished Report XML:")
                builder.AppendLine(exampleReport.FinishedReportXml.Trim())
            End If
        End If

        If Not String.IsNullOrWhiteSpace(exampleReport.VisualizeDescription) _
            OrElse (includeVisualize AndAlso Not String.IsNullOrWhiteSpace(exampleReport.VisualizeXml)) Then
            builder.AppendLine("Visualize:")
            If Not String.IsNullOrWhiteSpace(exampleReport.VisualizeDescription) Then
                builder.AppendLine(exampleReport.VisualizeDescription.Trim())
            End If
            If includeVisualize AndAlso Not String.IsNullOrWhiteSpace(exampleReport.VisualizeXml) Then
                builder.AppendLine("Visualize XML:")
                builder.AppendLine(exampleReport.VisualizeXml.Trim())
            End If
        End If

        ' Expressions are appended for every scope, after both layout sections.
        Dim embeddedExpressionsText As String = ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(exampleReport.EmbeddedExpressions)
        If Not String.IsNullOrWhiteSpace(embeddedExpressionsText) Then
            builder.AppendLine("Expressions:")
            builder.AppendLine(embeddedExpressionsText.Trim())
        End If
    End Sub

    ''' <summary>
    ''' An empty latest message falls back to the trimmed prior message. An affirmation with a prior
    ''' message gives "prior latest", for example "add a detail band yes". Otherwise the prior
    ''' message is ignored.
    ''' </summary>
    Private Shared Function ResolveIntentText(latestUserMessage As String, priorSubstantiveUserMessage As String) As String
        Dim current As String = If(latestUserMessage, "").Trim()
        If String.IsNullOrWhiteSpace(current) Then
            Return If(priorSubstantiveUserMessage, "").Trim()
        End If

        If GenericAffirmationPattern.IsMatch(current) AndAlso Not String.IsNullOrWhiteSpace(priorSubstantiveUserMessage) Then
            Return $"{priorSubstantiveUserMessage.Trim()} {current}".Trim()
        End If

        Return current
    End Function
End Class
