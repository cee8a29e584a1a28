' Option Compare Text makes the plain `<>` string comparison in SetScripts case-insensitive. The
' class reads and edits a report's native DevExpress event-script wiring. Components lists the
' report, its bands and its controls by name. Bindings reads each component's Scripts object for
' the events that have a handler. Fingerprint hashes the language, source and bindings; Describe
' hands that hash out, and SetScripts accepts edits only when the caller sends the same hash back.
' Observation briefly attaches counting handlers to the bound events so rendering can show which
' ones actually ran.
Option Compare Text

Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UI

''' <summary>Challenge-checked generic script introspection and native edits for Finished Reports.</summary>
Friend NotInheritable Class FinishedReportDesignerScripts
    ''' <summary>
    ''' Create it before rendering or exporting, read Evidence afterwards, then Dispose it so the
    ''' report keeps none of the counting handlers.
    ''' </summary>
    Friend NotInheritable Class Observation
        Implements IDisposable

        ''' <summary>
        ''' Holds each delegate exactly as it was attached, because RemoveEventHandler removes only
        ''' that same delegate instance.
        ''' </summary>
        Private ReadOnly Hooks As New List(Of (Control As XRControl, Eventx As EventInfo, Handler As [Delegate]))
        ''' <summary>
        ''' Keyed as "component|event", for example "report|OnBeforePrint". Ordinal comparison keeps
        ''' names that differ only in case apart.
        ''' </summary>
        Private ReadOnly Counts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ''' <summary>
        ''' A snapshot of the bindings taken at construction. Evidence reports against this list, so
        ''' bindings changed later are neither hooked nor reported.
        ''' </summary>
        Private ReadOnly Wiring As List(Of FinishedReportDesignerScriptBinding)

        Public Sub New(report As XtraReport)
            Wiring = Bindings(report)
            ' ToDictionary throws if two components share a name, so the name "report" and every
            ' band and control name must be unique.
            Dim controls = Components(report).ToDictionary(Function(item) item.Key, Function(item) item.Value, StringComparer.Ordinal)
            For Each binding In Wiring
                Dim control = controls(binding.componentName)
                ' Strips the two-character "On" prefix, which Bindings guarantees, so
                ' "OnBeforePrint" looks up the CLR event "BeforePrint".
                Dim eventx = control.GetType().GetEvent(binding.eventName.Substring(2))
                Dim key = binding.componentName & "|" & binding.eventName
                ' Set to zero before the Nothing check, so Evidence always finds a key, even for a
                ' script property that has no matching CLR event.
                Counts(key) = 0
                If eventx Is Nothing Then Continue For
                ' The lambda captures this iteration's key, so each hook increments only its own
                ' counter.
                Dim increment As Action = Sub() Counts(key) += 1
                ' Builds parameters that match the event delegate's Invoke signature.
                ' AddEventHandler needs a delegate of the exact handler type, and the compiled
                ' lambda ignores these arguments and only calls increment.
                Dim parameters = eventx.EventHandlerType.GetMethod("Invoke").
                    GetParameters().Select(Function(parameter) Expression.Parameter(parameter.ParameterType, parameter.Name)).ToArray()
                Dim handler = Expression.Lambda(eventx.EventHandlerType, Expression.Invoke(Expression.Constant(increment)), parameters).Compile()
                eventx.AddEventHandler(control, handler)
                Hooks.Add((control, eventx, handler))
            Next
        End Sub

        ''' <summary>
        ''' Returns one entry per snapshot binding with its invocation count. The limitation text
        ''' makes clear that a zero count proves nothing about the event's behaviour.
        ''' </summary>
        Public Function Evidence() As Object
            Return New With {
                .observed = True,
                .limitation = "Observed native scripted events during rendering and requested exports. Zero observations do not verify that event or its branches. Model review must assess behavior using rendered text, pages, arithmetic and actual workbook evidence.",
                .events = Wiring.Select(Function(binding) New With {.component = binding.componentName, .eventx = binding.eventName, .handler = binding.handlerName, .invocations = Counts(binding.componentName & "|" & binding.eventName)}).ToArray()
            }
        End Function

        ''' <summary>
        ''' Detaches every handler the constructor attached, so later renders of the same report are
        ''' not counted.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each hook In Hooks
                hook.Eventx.RemoveEventHandler(hook.Control, hook.Handler)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Both marker strings must be present, matched ordinally, for the issue to be reported. A null
    ''' or unrelated source yields an empty list.
    ''' </summary>
    Friend Shared Function RuntimeCompatibilityIssues(report As XtraReport) As List(Of String)
        Dim reportScripts = If(report.ScriptsSource, "")
        Dim issues As New List(Of String)
        If reportScripts.Contains("assembly.GetName().Name != ""BRATAREX""", StringComparison.Ordinal) AndAlso
            reportScripts.Contains("""FinishedReportDesignerChartPoints""", StringComparison.Ordinal) Then
            issues.Add("This report contains a generated chart bridge that requires the desktop BRATAREX assembly and FinishedReportDesignerChartPoints helper. QuaneVo does not provide that runtime. Replace it with native chart bindings/summaries/filter parameters or self-contained native report scripts before claiming QuaneVo compatibility.")
        End If
        Return issues
    End Function

    ''' <summary>
    ''' The report itself comes first under the fixed key "report", then all bands, then all
    ''' controls under their Name. SetScripts and Observation resolve binding component names
    ''' through this sequence.
    ''' </summary>
    Friend Shared Function Components(report As XtraReport) As IEnumerable(Of KeyValuePair(Of String, XRControl))
        Return {New KeyValuePair(Of String, XRControl)("report", report)}.Concat(
            FinishedReportDesignerNativeBuilder.AllBands(report).Cast(Of XRControl)().Concat(FinishedReportDesignerNativeBuilder.AllControls(report)).
                Select(Function(control) New KeyValuePair(Of String, XRControl)(control.Name, control)))
    End Function

    ''' <summary>
    ''' Looks the property up by name through TypeDescriptor, so components without a "Scripts"
    ''' property give Nothing and are skipped by the callers.
    ''' </summary>
    Private Shared Function ScriptObject(component As XRControl) As Object
        Return TypeDescriptor.GetProperties(component)("Scripts")?.GetValue(component)
    End Function

    ''' <summary>
    ''' Order follows Components, then property descriptor order within each Scripts object.
    ''' Fingerprint serialises this list, so that order feeds the hash.
    ''' </summary>
    Friend Shared Function Bindings(report As XtraReport) As List(Of FinishedReportDesignerScriptBinding)
        Dim result As New List(Of FinishedReportDesignerScriptBinding)()
        For Each item In Components(report)
            Dim scripts = ScriptObject(item.Value)
            If scripts Is Nothing Then Continue For
            For Each [property] As PropertyDescriptor In TypeDescriptor.GetProperties(scripts)
                ' Only string properties named "On…" count as event slots. Blank values mean the
                ' event is unbound and are left out.
                If [property].PropertyType Is GetType(String) AndAlso [property].Name.StartsWith("On", StringComparison.Ordinal) Then
                    Dim handler = DirectCast([property].GetValue(scripts), String)
                    If Not String.IsNullOrWhiteSpace(handler) Then
                        result.Add(New FinishedReportDesignerScriptBinding With {
                            .componentName = item.Key, .eventName = [property].Name, .handlerName = handler})
                    End If
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Any change to the language, any character of the source, or any handler name changes the
    ''' JSON and therefore the hash. SetScripts uses this as its optimistic concurrency check.
    ''' </summary>
    Friend Shared Function Fingerprint(report As XtraReport) As String
        Dim value = JsonSerializer.Serialize(New With {.language = report.ScriptLanguage.ToString(), .source = If(report.ScriptsSource, ""), .bindings = Bindings(report)})
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(value)))
    End Function

    ''' <summary>
    ''' The source text is sent only when includeSource is set, but contextHash always covers the
    ''' full source.
    ''' </summary>
    Friend Shared Function Describe(report As XtraReport, includeSource As Boolean) As Object
        Return New With {
            .contextHash = Fingerprint(report),
            .language = report.ScriptLanguage.ToString(),
            .sourceLength = If(report.ScriptsSource, "").Length,
            .includeSource = includeSource,
            .runtimeCompatibilityIssues = RuntimeCompatibilityIssues(report),
            .nativeLanguages = [Enum].GetNames(report.ScriptLanguage.GetType()),
            .scriptsSource = If(includeSource, report.ScriptsSource, ""),
            .eventBindings = Bindings(report),
            .components = Components(report).GroupBy(Function(component) component.Value.GetType()).Select(
                Function(group)
                    ' The first member of each type group stands in for the whole group when
                    ' listing its available script events.
                    Dim scripts = ScriptObject(group.First().Value)
                    Return New With {
                        .componentType = group.First().Value.GetType().FullName,
                        .components = group.Select(Function(component) component.Key).ToArray(),
                        .events = If(scripts Is Nothing, Array.Empty(Of Object)(), TypeDescriptor.GetProperties(scripts).Cast(Of PropertyDescriptor)().
                            Where(Function(prop) prop.PropertyType Is GetType(String) AndAlso Not prop.IsReadOnly AndAlso prop.Name.StartsWith("On", StringComparison.Ordinal)).
                            Select(Function(prop) As Object
                                       ' handlerType and parameters come out null or empty when
                                       ' the script property has no CLR event of the same name.
                                       Dim eventx = group.First().Value.GetType().GetEvent(prop.Name.Substring(2))
                                       Return New With {.name = prop.Name, .handlerType = eventx?.EventHandlerType?.FullName,
                                                        .parameters = If(eventx Is Nothing, Array.Empty(Of String)(), eventx.EventHandlerType.GetMethod("Invoke").GetParameters().Select(Function(parameter) parameter.ParameterType.FullName).ToArray())}
                                   End Function).ToArray())}
                End Function).ToArray(),
            .guidance = "Use native expressions/options when sufficient. For custom report behavior, request component 'report' to read complete source before set_report_scripts. Supply its exact hash, complete preserved source, an available native language, and only the event bindings being changed. Scripts use the same functionality, permissions and assembly references as the existing Finished Reports script editor. DevExpress compiles and previews the detached report, and requested exports are inspected before application. Preserve unrelated code and existing report requirements."}
    End Function

    ''' <summary>
    ''' Every check runs before anything is written. A rejected operation therefore leaves the
    ''' language, source and bindings untouched.
    ''' </summary>
    Friend Shared Sub SetScripts(report As XtraReport, operation As FinishedReportDesignerOperation)
        If operation.expectedScriptHash Is Nothing Then Throw New InvalidOperationException("set_report_scripts requires expectedScriptHash from the current context.")
        ' The comparison is ordinal, so the caller must echo the hash exactly as Describe returned
        ' it.
        If Not String.Equals(operation.expectedScriptHash, Fingerprint(report), StringComparison.Ordinal) Then Throw New InvalidOperationException("The script source or event bindings changed. Request the complete current report script context before editing.")
        If operation.scriptSource Is Nothing Then Throw New InvalidOperationException("Report script source must be supplied.")
        ' The language must match an enum name exactly under ordinal comparison, for example the
        ' same case as the names returned in nativeLanguages.
        If Not [Enum].GetNames(report.ScriptLanguage.GetType()).Contains(operation.scriptLanguage, StringComparer.Ordinal) Then
            Throw New InvalidOperationException("Use an available native report script language from the current context.")
        End If
        ' Once the report has non-blank script code, the current language is locked. A language
        ' switch is allowed only while the source is empty or whitespace.
        If Not String.IsNullOrWhiteSpace(report.ScriptsSource) AndAlso operation.scriptLanguage <> report.ScriptLanguage.ToString() Then
            Throw New InvalidOperationException("Preserve the existing script language when the report already contains script code.")
        End If

        Dim componentMap = Components(report).ToDictionary(Function(item) item.Key, Function(item) item.Value, StringComparer.Ordinal)
        Dim assignments As New List(Of (provider As Object, prop As PropertyDescriptor, handler As String))()
        Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
        ' A null scriptBindings list is treated as empty, so only the language and source are
        ' replaced.
        For Each binding In If(operation.scriptBindings, New List(Of FinishedReportDesignerScriptBinding)())
            Dim component As XRControl = Nothing
            If Not componentMap.TryGetValue(binding.componentName, component) Then Throw New InvalidOperationException("The script binding component is unavailable: " & binding.componentName)
            Dim scripts = ScriptObject(component)
            Dim prop = If(scripts Is Nothing, Nothing, TypeDescriptor.GetProperties(scripts)(binding.eventName))
            If prop Is Nothing OrElse prop.IsReadOnly OrElse prop.PropertyType IsNot GetType(String) OrElse Not prop.Name.StartsWith("On", StringComparison.Ordinal) Then Throw New InvalidOperationException("The native script event is unavailable: " & binding.eventName)
            ' Rejects a second change to the same component and event within one operation.
            If Not seen.Add($"{binding.componentName}|{binding.eventName}") Then Throw New InvalidOperationException("A script event binding cannot be changed twice in one operation.")
            Dim handler = If(binding.handlerName, "")
            ' AndAlso binds tighter than OrElse. "Handle_1" passes, while "1x" fails on its first
            ' character and "a-b" fails on the dash. An empty string skips the check and clears
            ' the binding.
            If handler.Length > 0 AndAlso (Not Char.IsLetter(handler(0)) AndAlso handler(0) <> "_"c OrElse handler.Any(Function(ch) Not Char.IsLetterOrDigit(ch) AndAlso ch <> "_"c)) Then
                Throw New InvalidOperationException("Script handler names must be native method identifiers; an empty name removes the binding.")
            End If
            ' Assignments are queued here and applied only after every binding has passed
            ' validation.
            assignments.Add((scripts, prop, handler))
        Next

        ' The language and source are written before the bindings, so the handler names are stored
        ' against the new source.
        report.ScriptLanguage = CType([Enum].Parse(report.ScriptLanguage.GetType(), operation.scriptLanguage), ScriptLanguage)
        report.ScriptsSource = operation.scriptSource
        For Each assignment In assignments
            assignment.prop.SetValue(assignment.provider, assignment.handler)
        Next
    End Sub
End Class
