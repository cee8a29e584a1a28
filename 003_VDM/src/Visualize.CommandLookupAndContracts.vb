' Part of the Visualize ribbon form. It finds the native DevExpress dashboard and rich-edit bar
' commands and their gallery items by reflection, and it applies assistant-supplied dashboard XML
' to the live designer. The gallery and command helpers read properties by name through
' GetReflectedPropertyValue and EnumerateReflectedObjects, so they work on any object that exposes
' Caption, Gallery, Groups or Items. The host interface methods move work onto the UI thread.
' While a request runs, they record its cancellation token and ownership check in
' designerActiveCancellation and designerActiveOwnership. ApplyVisualizeDesignerDashboardXml then
' checks, rewrites, stages and validates the XML, commits it into the existing Dashboard instance,
' and rolls back to a snapshot if the commit fails.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports DevExpress.DashboardCommon
Imports DevExpress.Utils
Imports DevExpress.XtraBars

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

    ''' <summary>
    ''' Walks command.Gallery.Groups and then each group's Items, and returns one (token,
    ''' description) pair for each distinct token, in gallery order. Tokens are compared
    ''' case-insensitively, so only the first item that produces a given token is listed.
    ''' </summary>
    Private Shared Function GetNativeVisualizeDesignerGalleryOptions(command As BarItem) As List(Of KeyValuePair(Of String, String))
        Dim options As New List(Of KeyValuePair(Of String, String))()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim gallery = GetReflectedPropertyValue(command, "Gallery")

        For Each groupObject In EnumerateReflectedObjects(GetReflectedPropertyValue(gallery, "Groups"))
            For Each galleryItem In EnumerateReflectedObjects(GetReflectedPropertyValue(groupObject, "Items"))
                Dim token As String = GetNativeVisualizeDesignerGalleryItemToken(galleryItem)
                ' Blank tokens are skipped. So are repeats, because HashSet.Add returns False for
                ' a token already seen. For example, two caption-less items of the same type whose
                ' descriptions are longer than 60 characters both fall back to the type name, and
                ' only the first one is kept.
                If String.IsNullOrWhiteSpace(token) OrElse Not seen.Add(token) Then
                    Continue For
                End If

                ' The paired value is always the trimmed Description, even when the token came
                ' from the Caption. Convert.ToString turns a missing property into an empty
                ' string, so Trim never sees Nothing.
                Dim decodeOption = Convert.ToString(GetReflectedPropertyValue(galleryItem, "Description"), System.Globalization.CultureInfo.InvariantCulture).Trim()
                options.Add(New KeyValuePair(Of String, String)(token, decodeOption))
            Next
        Next

        Return options
    End Function

    ''' <summary>
    ''' Picks a short label for a gallery item: the trimmed Caption if present, otherwise a
    ''' Description of at most 60 characters, otherwise the runtime type name. A Nothing item gives
    ''' an empty token, which callers treat as blank.
    ''' </summary>
    Private Shared Function GetNativeVisualizeDesignerGalleryItemToken(galleryItem As Object) As String
        If galleryItem Is Nothing Then
            Return ""
        End If

        Dim caption As String = Convert.ToString(GetReflectedPropertyValue(galleryItem, "Caption"), System.Globalization.CultureInfo.InvariantCulture).Trim()
        If Not String.IsNullOrWhiteSpace(caption) Then
            Return caption
        End If

        Dim description As String = Convert.ToString(GetReflectedPropertyValue(galleryItem, "Description"), System.Globalization.CultureInfo.InvariantCulture).Trim()
        If Not String.IsNullOrWhiteSpace(description) AndAlso description.Length <= 60 Then
            Return description
        End If

        Return galleryItem.GetType().Name
    End Function

    ''' <summary>
    ''' Decides whether a caller-supplied value names this gallery item. Only the requested value is
    ''' trimmed, and the comparison ignores case.
    ''' </summary>
    Private Shared Function NativeVisualizeDesignerGalleryItemMatches(galleryItem As Object, requestedValue As String) As Boolean
        Dim requested As String = If(requestedValue, "").Trim()
        If galleryItem Is Nothing OrElse String.IsNullOrWhiteSpace(requested) Then
            Return False
        End If

        ' The candidates are the computed token, the type name, and the string forms of Caption,
        ' Description, Hint, Value and Tag. An item can therefore match on a Tag or Hint that
        ' never appears in the option list.
        Dim candidates As New List(Of String) From {
            GetNativeVisualizeDesignerGalleryItemToken(galleryItem),
            galleryItem.GetType().Name
        }

        For Each propertyName In {"Caption", "Description", "Hint", "Value", "Tag"}
            candidates.Add(Convert.ToString(GetReflectedPropertyValue(galleryItem, propertyName), System.Globalization.CultureInfo.InvariantCulture))
        Next

        Return candidates.Any(Function(candidate) String.Equals(candidate, requested, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Returns the first item, in group-then-item order, that
    ''' NativeVisualizeDesignerGalleryItemMatches accepts. When two items share a matching value,
    ''' the earlier one always wins, and the out parameter stays Nothing when nothing matches.
    ''' </summary>
    Private Shared Function TryResolveNativeVisualizeDesignerGalleryItem(command As BarItem, requestedValue As String, ByRef galleryItem As Object) As Boolean
        galleryItem = Nothing
        Dim gallery = GetReflectedPropertyValue(command, "Gallery")
        For Each groupObject In EnumerateReflectedObjects(GetReflectedPropertyValue(gallery, "Groups"))
            For Each candidate In EnumerateReflectedObjects(GetReflectedPropertyValue(groupObject, "Items"))
                If NativeVisualizeDesignerGalleryItemMatches(candidate, requestedValue) Then
                    galleryItem = candidate
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Reads a public instance property by exact, case-sensitive name and returns Nothing for a
    ''' missing instance, a missing property or any exception from the getter. Callers can therefore
    ''' chain calls without null checks.
    ''' </summary>
    Private Shared Function GetReflectedPropertyValue(instance As Object, propertyName As String) As Object
        If instance Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then
            Return Nothing
        End If

        Try
            Dim instanceType As Type = instance.GetType()
            ' GetProperties can return several properties with the same name when a derived type
            ' hides a base property. Sorting on whether the property is declared by the runtime
            ' type itself puts the most-derived one first.
            Dim property_ = instanceType.GetProperties(BindingFlags.Instance Or BindingFlags.Public).
                Where(Function(candidate) String.Equals(candidate.Name, propertyName, StringComparison.Ordinal)).
                OrderByDescending(Function(candidate) candidate.DeclaringType Is instanceType).
                FirstOrDefault()
            Return property_?.GetValue(instance)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Normalises a reflected value into a sequence. Nothing yields no elements, a non-enumerable
    ''' object yields just itself, and an IEnumerable yields its elements, so a single object can
    ''' stand in where a collection is expected.
    ''' </summary>
    Private Shared Iterator Function EnumerateReflectedObjects(value As Object) As IEnumerable(Of Object)
        If value Is Nothing Then
            Exit Function
        End If

        Dim sequence As System.Collections.IEnumerable = TryCast(value, System.Collections.IEnumerable)
        If sequence Is Nothing Then
            Yield value
            Exit Function
        End If

        For Each item In sequence
            Yield item
        Next
    End Function

    ''' <summary>
    ''' Chooses a display label in the order trimmed Text, then trimmed Name, then the runtime type
    ''' name. It returns Nothing only when the value itself is Nothing.
    ''' </summary>
    Private Shared Function GetReflectedDisplayName(value As Object) As String
        Dim displayText As String = Convert.ToString(GetReflectedPropertyValue(value, "Text"), System.Globalization.CultureInfo.InvariantCulture)
        If Not String.IsNullOrWhiteSpace(displayText) Then
            Return displayText.Trim()
        End If

        Dim displayName As String = Convert.ToString(GetReflectedPropertyValue(value, "Name"), System.Globalization.CultureInfo.InvariantCulture)
        If Not String.IsNullOrWhiteSpace(displayName) Then
            Return displayName.Trim()
        End If

        Return value?.GetType().Name
    End Function

    ''' <summary>
    ''' Falls back from Caption to Name. Slashes are turned into hyphens and line breaks into
    ''' spaces, so a caption cannot add an extra level to the slash-separated paths that
    ''' GetNativeVisualizeDesignerCommandParentPath splits.
    ''' </summary>
    Private Shared Function GetNativeVisualizeDesignerCommandCaption(item As BarItem) As String
        If item Is Nothing Then
            Return "Command"
        End If

        Dim caption As String = If(item.Caption, "").Trim()
        If String.IsNullOrWhiteSpace(caption) Then caption = If(item.Name, "").Trim()
        Return caption.Replace("/", "-").Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ")
    End Function

    ''' <summary>
    ''' Looks up a command by its exact, case-sensitive BarItem.Name among the commands enumerated
    ''' from the freshly built command paths. It fails immediately when the ribbon is absent or the
    ''' name is blank.
    ''' </summary>
    Private Function TryResolveNativeVisualizeDesignerCommand(commandName As String, ByRef command As BarItem) As Boolean
        command = Nothing
        Dim requestedCommand As String = If(commandName, "").Trim()
        If RibbonControl1 Is Nothing OrElse String.IsNullOrWhiteSpace(requestedCommand) Then
            Return False
        End If

        Dim paths As Dictionary(Of BarItem, HashSet(Of String)) = BuildNativeVisualizeDesignerCommandPaths()
        command = EnumerateNativeVisualizeDesignerCommands(paths).FirstOrDefault(Function(candidate) String.Equals(candidate.Name, requestedCommand, StringComparison.Ordinal))
        Return command IsNot Nothing
    End Function

    ''' <summary>
    ''' Builds a markdown label with the name inside backticks. Backticks in the name or caption
    ''' become apostrophes so the code span cannot be broken. For example, name barBold with caption
    ''' Bold gives `barBold` (Bold), while a caption equal to the name, ignoring case, gives just
    ''' `barBold`.
    ''' </summary>
    Private Shared Function FormatNativeVisualizeDesignerCommandLabel(item As BarItem) As String
        Dim commandName As String = If(item?.Name, "").Replace("`", "'")
        Dim caption As String = GetNativeVisualizeDesignerCommandCaption(item).Replace("`", "'")
        If String.IsNullOrWhiteSpace(caption) OrElse String.Equals(caption, commandName, StringComparison.OrdinalIgnoreCase) Then
            Return String.Format("`{0}`", commandName)
        End If

        Return String.Format("`{0}` ({1})", commandName, caption)
    End Function

    ''' <summary>
    ''' Returns everything before the last slash, so Ribbon/Home/Bold gives Ribbon/Home. A path with
    ''' no slash, or with a slash only at position 0, is returned unchanged. A blank path is placed
    ''' under a fixed catch-all heading.
    ''' </summary>
    Private Shared Function GetNativeVisualizeDesignerCommandParentPath(path As String) As String
        Dim value As String = If(path, "").Trim()
        If String.IsNullOrWhiteSpace(value) Then
            Return "Other native commands"
        End If

        Dim separator As Integer = value.LastIndexOf("/"c)
        If separator <= 0 Then
            Return value
        End If

        Return value.Substring(0, separator)
    End Function

    ''' <summary>
    ''' Ranks a path by its prefix, case-sensitively: Context/ is 0, Ribbon/ is 1, Popup Menu/ is 2,
    ''' and anything else is 3.
    ''' </summary>
    Private Shared Function GetNativeVisualizeDesignerCommandPathPriority(path As String) As Integer
        Dim value As String = If(path, "")
        If value.StartsWith("Context/", StringComparison.Ordinal) Then
            Return 0
        ElseIf value.StartsWith("Ribbon/", StringComparison.Ordinal) Then
            Return 1
        ElseIf value.StartsWith("Popup Menu/", StringComparison.Ordinal) Then
            Return 2
        End If

        Return 3
    End Function

    ''' <summary>
    ''' A bar item counts as a native command only if it has a name and its runtime type lives in
    ''' exactly one of the two DevExpress namespaces listed below. Items of subclasses declared in
    ''' other namespaces are excluded.
    ''' </summary>
    Private Shared Function IsNativeVisualizeDesignerCommand(item As BarItem) As Boolean
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Name) Then
            Return False
        End If

        Dim namespaceName As String = If(item.GetType().Namespace, "")
        Return String.Equals(namespaceName, "DevExpress.DashboardWin.Bars", StringComparison.Ordinal) OrElse
            String.Equals(namespaceName, "DevExpress.XtraRichEdit.UI", StringComparison.Ordinal)
    End Function

#Region "Bridgit Visualize Designer Host Implementation"

    ''' <summary>
    ''' Any exception while reading the selected connection is reported as an empty name rather than
    ''' passed to the caller.
    ''' </summary>
    Private Function GetVisualizeDesignerConnectionName() As String _
        Implements IVisualizeDesignerBridgitHost.GetVisualizeDesignerConnectionName

        Try
            Return If(GlobalVars.AppConnections.SelectedConnection, "").Trim()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function ApplyVisualizeDesignerContractAsync(contract As VisualizeDesignerAssistantContract) As Task(Of VisualizeDesignerApplyResult) _
        Implements IVisualizeDesignerBridgitHost.ApplyVisualizeDesignerContractAsync

        ' Callers without their own token get one that never cancels. Their ownership check is
        ' simply that the form has not been, and is not being, disposed.
        Return ApplyVisualizeDesignerContractAsync(contract, Threading.CancellationToken.None, Function() Not IsDisposed AndAlso Not Disposing)
    End Function

    Private Function ApplyVisualizeDesignerContractAsync(contract As VisualizeDesignerAssistantContract,
                                                         cancellationToken As Threading.CancellationToken,
                                                         ownsHost As Func(Of Boolean)) As Task(Of VisualizeDesignerApplyResult) _
        Implements IVisualizeDesignerCancellableHost.ApplyVisualizeDesignerContractAsync

        ' Cancellation is checked before any marshalling, so a request that is already cancelled
        ' never queues work on the UI thread.
        cancellationToken.ThrowIfCancellationRequested()
        ' The designer may be touched only on the UI thread. Calls from other threads are posted
        ' with BeginInvoke, and the outcome is bridged back through a TaskCompletionSource.
        If InvokeRequired Then
            ' RunContinuationsAsynchronously stops the caller's continuation from running inline
            ' on the UI thread inside TrySetResult.
            Dim completion As New TaskCompletionSource(Of VisualizeDesignerApplyResult)(TaskCreationOptions.RunContinuationsAsynchronously)
            BeginInvoke(Async Sub()
                            Try
                                completion.TrySetResult(Await ApplyVisualizeDesignerContractOnUiAsync(contract, cancellationToken, ownsHost))
                            Catch ex As OperationCanceledException
                                completion.TrySetCanceled(ex.CancellationToken)
                            Catch ex As Exception
                                completion.TrySetException(ex)
                            End Try
                        End Sub)
            Return completion.Task
        End If

        Return ApplyVisualizeDesignerContractOnUiAsync(contract, cancellationToken, ownsHost)
    End Function

    Private Function PublishVisualizeDesignerAnswerAsync(answer As String) As Task _
        Implements IVisualizeDesignerBridgitHost.PublishVisualizeDesignerAnswerAsync

        ' Same marshalling pattern as the contract apply. The Boolean result only signals
        ' completion.
        If InvokeRequired Then
            Dim completion As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            BeginInvoke(Async Sub()
                            Try
                                Await NotifyVisualizeDesignerVoiceTextAsync(answer, True, "")
                                completion.TrySetResult(True)
                            Catch ex As OperationCanceledException
                                completion.TrySetCanceled(ex.CancellationToken)
                            Catch ex As Exception
                                completion.TrySetException(ex)
                            End Try
                        End Sub)
            Return completion.Task
        End If

        ' On the UI thread, the voice-text notification is awaited directly, with no extra hop.
        Return NotifyVisualizeDesignerVoiceTextAsync(answer, True, "")
    End Function

    Private Function PublishVisualizeDesignerResultAsync(contract As VisualizeDesignerAssistantContract,
                                                         result As VisualizeDesignerApplyResult) As Task _
        Implements IVisualizeDesignerBridgitHost.PublishVisualizeDesignerResultAsync

        ' Marshals result publication to the UI thread in the same way, passing on cancellation
        ' and faults unchanged.
        If InvokeRequired Then
            Dim completion As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            BeginInvoke(Async Sub()
                            Try
                                Await NotifyVisualizeDesignerApplyResultAsync(contract, result)
                                completion.TrySetResult(True)
                            Catch ex As OperationCanceledException
                                completion.TrySetCanceled(ex.CancellationToken)
                            Catch ex As Exception
                                completion.TrySetException(ex)
                            End Try
                        End Sub)
            Return completion.Task
        End If

        Return NotifyVisualizeDesignerApplyResultAsync(contract, result)
    End Function

    ''' <summary>
    ''' Makes the request's token and ownership check visible to
    ''' EnsureVisualizeDesignerTransactionActive for the duration of the apply.
    ''' </summary>
    Private Async Function ApplyVisualizeDesignerContractOnUiAsync(contract As VisualizeDesignerAssistantContract,
                                                                   cancellationToken As Threading.CancellationToken,
                                                                   ownsHost As Func(Of Boolean)) As Task(Of VisualizeDesignerApplyResult)
        ' The previous values are saved and restored in Finally. A nested or overlapping apply on
        ' the UI thread therefore gets the outer request's state back, even when the inner one
        ' throws.
        Dim previousCancellation As Threading.CancellationToken = designerActiveCancellation
        Dim previousOwnership As Func(Of Boolean) = designerActiveOwnership
        designerActiveCancellation = cancellationToken
        designerActiveOwnership = ownsHost
        Try
            Return Await ApplyVisualizeDesignerContractCoreAsync(contract, cancellationToken, ownsHost)
        Finally
            designerActiveCancellation = previousCancellation
            designerActiveOwnership = previousOwnership
        End Try
    End Function

    ''' <summary>
    ''' Aborts the current apply with OperationCanceledException when any of these holds: the
    ''' request token is cancelled, the form is disposed or disposing, the ownership callback
    ''' returns False, or the designer now shows a different Dashboard instance than the one being
    ''' edited.
    ''' </summary>
    Private Sub EnsureVisualizeDesignerTransactionActive(dashboard As Dashboard)
        designerActiveCancellation.ThrowIfCancellationRequested()
        If IsDisposed OrElse
            Disposing OrElse
            (designerActiveOwnership IsNot Nothing AndAlso Not designerActiveOwnership()) OrElse
            Not Object.ReferenceEquals(DashboardDesigner1?.Dashboard, dashboard) Then
            Throw New OperationCanceledException("The Visualize Designer dashboard, conversation or request changed.", designerActiveCancellation)
        End If
    End Sub

    Private Async Function ApplyVisualizeDesignerContractCoreAsync(contract As VisualizeDesignerAssistantContract,
                                                                    cancellationToken As Threading.CancellationToken,
                                                                    ownsHost As Func(Of Boolean)) As Task(Of VisualizeDesignerApplyResult)
        ' Only contracts without operations are applied, by their DashboardXml. A Nothing contract
        ' passes Nothing XML, which normalises to empty and returns the empty-definition failure.
        If contract Is Nothing OrElse Not contract.HasOperations Then
            Return ApplyVisualizeDesignerDashboardXml(DashboardDesigner1?.Dashboard, contract?.DashboardXml)
        End If

        ' Contracts that carry operations are refused with a failure result. The current state
        ' revision is included so the caller can tell that nothing changed.
        Return New VisualizeDesignerApplyResult() With {
            .Success = False,
            .StateRevision = GetVisualizeDesignerStateRevision().Revision,
            .ErrorMessage = "Structured native command application is disabled for Visualize Designer. Use complete dashboard XML from dashboardXmlSchema instead."
        }
    End Function

    Private Function ApplyVisualizeDesignerDashboardXml(dashboard As Dashboard,
                                                         dashboardXml As String,
                                                         Optional recordUndo As Boolean = True) As VisualizeDesignerApplyResult
        ' Rejects the input before touching anything. A definition of 2,000,001 characters or more
        ' fails the length check after normalisation, so surrounding whitespace does not count
        ' towards the limit.
        Dim normalizedXml As String = NormalizeVisualizeDesignerDashboardXml(dashboardXml)
        If String.IsNullOrWhiteSpace(normalizedXml) Then
            Return New VisualizeDesignerApplyResult() With {.Success = False, .ErrorMessage = "the advanced dashboard definition was empty."}
        End If
        If normalizedXml.Length > 2000000 Then
            Return New VisualizeDesignerApplyResult() With {.Success = False, .ErrorMessage = "the advanced dashboard definition exceeded the 2 MB safety limit."}
        End If

        ' The snapshot is taken before any change. It supplies the data-source bindings used to
        ' rewrite the XML and is the rollback target if the live commit fails.
        Dim snapshot As VisualizeDesignerDashboardSnapshot = CaptureVisualizeDesignerSnapshot(dashboard)
        ' liveDashboard is True only between the start of the live commit and success. It decides
        ' whether the catch block must restore the snapshot, because failures before that point
        ' never modify the live dashboard.
        Dim liveDashboard As Boolean = False
        ' stage is updated before each step so that the diagnostic log and the returned error
        ' message name the step that threw.
        Dim stage As String = "preparing the native dashboard XML"
        Try
            stage = "preparing trusted live data-source bindings"
            ' The rewritten bytes are used both for the staged load and for the later live commit,
            ' so both see the same data-source payloads.
            Dim rawXml As Byte() = PrepareVisualizeDesignerDashboardXmlForLoad(normalizedXml, snapshot.DataSourceBindings)
            stage = "deserializing the native DevExpress dashboard"
            ' The XML is first loaded into a separate Dashboard and validated there. A malformed
            ' or disallowed definition then fails without disturbing the designer.
            Dim stagedDashboard As New Dashboard()
            Using stream As New MemoryStream(rawXml, False)
                DeserializationSettings.InvokeTrusted(Sub() stagedDashboard.LoadFromXml(stream))
            End Using

            ' The staged dashboard is compared with the live one. Data sources must be unchanged
            ' and no new custom item types may appear, and the bound live data is reattached
            ' before the round-trip check.
            stage = "validating native data sources and item types"
            ValidateVisualizeDesignerDataSourcesUnchanged(dashboard, stagedDashboard)
            ValidateNoNewCustomVisualizeDesignerItems(dashboard, stagedDashboard)
            stage = "restoring live bound data"
            RestoreVisualizeDesignerDataSourceBindings(stagedDashboard, snapshot.DataSourceBindings)
            stage = "round-tripping the staged native dashboard"
            ValidateStagedVisualizeDesignerDashboard(stagedDashboard, snapshot.DataSourceBindings)

            stage = "committing into the existing live dashboard"
            ' The transaction is checked again just before the commit, because validation may have
            ' taken long enough for the request to be cancelled or the designer to change.
            EnsureVisualizeDesignerTransactionActive(dashboard)
            ' Commit in place so the DevExpress designer never rebinds to a different Dashboard object.
            liveDashboard = True
            LoadVisualizeDesignerDashboardIntoExistingInstance(dashboard, rawXml, snapshot.DataSourceBindings)
            ' Checked again after the load, so a cancellation or ownership change during the
            ' commit still triggers rollback while liveDashboard is True.
            EnsureVisualizeDesignerTransactionActive(dashboard)
            If Not ReferenceEquals(DashboardDesigner1.Dashboard, dashboard) Then
                Throw New InvalidOperationException("the live Dashboard reference changed during advanced XML commit")
            End If
            ' The undo entry is the pre-change snapshot, and it is pushed only after the commit is
            ' verified. A failed apply leaves the undo stack untouched.
            If recordUndo Then
                PushVisualizeDesignerUndoSnapshot(snapshot)
            End If
            ' Marks the window title as having unsaved changes.
            Text = "Visualize*"
            Try
                BridgitChatLogger.LogEvent(designerChatId, "visualize_designer.dashboard_xml_applied", New With {
                    .XmlLength = normalizedXml.Length,
                    .ItemCount = dashboard.Items.Count,
                    .DataSourceCount = dashboard.DataSources.Count,
                    .LiveDashboardReferenceStable = ReferenceEquals(DashboardDesigner1.Dashboard, dashboard),
                    .StateRevision = GetVisualizeDesignerStateRevision().Revision
                },
                "",
                BridgitChatType.VizDesigner.ToString())
            Catch
                ' assistant-only diagnostics must never affect dashboard state
            End Try
            ' Cleared before the result is built, so an exception from here on cannot trigger a
            ' rollback of a commit that succeeded.
            liveDashboard = False
            ' The whole XML replacement counts as one applied operation.
            Return New VisualizeDesignerApplyResult() With {
                .Success = True,
                .AppliedOperationCount = 1,
                .StateRevision = GetVisualizeDesignerStateRevision().Revision,
                .StatusMarkdown = "Applied the advanced dashboard design in Visualize Designer."
            }
        Catch ex As Exception
            Try
                BridgitChatLogger.LogEvent(designerChatId, "visualize_designer.dashboard_xml_apply_diagnostic", New With {
                    .Stage = stage,
                    .ExceptionType = ex.GetType().FullName,
                    .ExceptionMessage = ex.Message,
                    .Exception = ex.ToString()
                },
                "",
                BridgitChatType.VizDesigner.ToString())
            Catch
                ' assistant-only diagnostics must never affect dashboard state
            End Try

            ' If the live dashboard was never touched, the host is healthy as it is. Otherwise
            ' health depends on whether restoring and verifying the snapshot succeeds.
            Dim healthy As Boolean = Not liveDashboard OrElse RestoreVisualizeDesignerSnapshot(dashboard, snapshot)
            ' A cancellation propagates only when the dashboard is intact. A cancellation that
            ' left an unverified rollback is returned as a failure with HostHealthy False, so the
            ' caller learns that changes must stop.
            If TypeOf ex Is OperationCanceledException AndAlso healthy Then Throw
            Return New VisualizeDesignerApplyResult() With {
                .Success = False,
                .HostHealthy = healthy,
                .StateRevision = GetVisualizeDesignerStateRevision().Revision,
                .ErrorMessage = If(healthy,
                                   String.Format("the advanced dashboard definition was rejected while {0} ({1}); the original dashboard was restored and verified.", stage, ex.Message),
                                   String.Format("the advanced dashboard definition failed while {0} ({1}); rollback could not be verified, so Bridgit dashboard changes are disabled until Visualize Designer is reopened.", stage, ex.Message))
            }
        End Try
    End Function

    ''' <summary>
    ''' Trims the text, removes leading U+FEFF characters, and removes a fixed three-character
    ''' prefix and the whitespace after it, so the XML parser sees the root element first.
    ''' </summary>
    Private Shared Function NormalizeVisualizeDesignerDashboardXml(value As String) As String
        Dim result As String = If(value, "").Trim()
        result = result.TrimStart(ChrW(&HFEFF))
        If result.StartsWith("ï»¿", StringComparison.Ordinal) Then
            result = result.Substring(3).TrimStart()
        End If
        Return result
    End Function

    ''' <summary>
    ''' DTD processing is prohibited, so any DOCTYPE raises an XmlException, and no resolver is set,
    ''' so no external resources are fetched. The root's local name must be Dashboard, and its
    ''' namespace is not checked.
    ''' </summary>
    Private Shared Function ValidateVisualizeDesignerDashboardXmlSyntax(dashboardXml As String) As XDocument
        Dim settings As New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing
        }
        Dim document As XDocument

        Using textSource As New StringReader(dashboardXml)
            Using reader As XmlReader = XmlReader.Create(textSource, settings)
                document = XDocument.Load(reader, LoadOptions.None)
            End Using
        End Using

        If document.Root Is Nothing OrElse
            Not String.Equals(document.Root.Name.LocalName, "Dashboard", StringComparison.Ordinal) Then
            Throw New InvalidOperationException("the XML root must be Dashboard")
        End If

        Return document
    End Function

    ''' <summary>
    ''' Every ObjectDataSource element, at any depth, must name a live binding. Its embedded
    ''' DataSource children are replaced with that binding's own serialized payload, so the XML
    ''' cannot supply its own object data-source definitions.
    ''' </summary>
    Private Shared Function PrepareVisualizeDesignerDashboardXmlForLoad(dashboardXml As String, bindings As IEnumerable(Of VisualizeDesignerDataSourceBinding)) As Byte()
        Dim document As XDocument = ValidateVisualizeDesignerDashboardXmlSyntax(dashboardXml)
        ' Bindings with blank names are dropped. Keys are trimmed and compared case-insensitively,
        ' so two bindings whose names differ only by case make ToDictionary throw an
        ' ArgumentException.
        Dim bindingByName As Dictionary(Of String, VisualizeDesignerDataSourceBinding) =
            If(bindings, Enumerable.Empty(Of VisualizeDesignerDataSourceBinding)()).
                Where(Function(binding) binding IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(binding.Name)).
                ToDictionary(Function(binding) binding.Name.Trim(), Function(binding) binding, StringComparer.OrdinalIgnoreCase)

        For Each objectDataSource As XElement In document.Descendants().
                Where(Function(element) String.Equals(element.Name.LocalName, "ObjectDataSource", StringComparison.Ordinal))
            ' A missing Name attribute becomes an empty string. That can never match, because
            ' blank-named bindings were filtered out, so such an element always throws.
            Dim dataSourceName As String = If(objectDataSource.Attribute("Name")?.Value, "").Trim()
            Dim binding As VisualizeDesignerDataSourceBinding = Nothing
            If Not bindingByName.TryGetValue(dataSourceName, binding) Then
                Throw New InvalidOperationException(String.Format("bound object data source `{0}` is not available in the live dashboard", dataSourceName))
            End If

            ' ToList takes a copy of the matching children before any are removed, so the loop
            ' does not change the collection it is iterating.
            For Each embeddedDataSource As XElement In objectDataSource.Elements().
                    Where(Function(element) String.Equals(element.Name.LocalName, "DataSource", StringComparison.Ordinal)).
                    ToList()
                embeddedDataSource.Remove()
            Next
            If String.IsNullOrWhiteSpace(binding.SerializedDataSourceXml) Then
                Throw New InvalidOperationException(String.Format("bound object data source `{0}` does not have a trusted serialized payload", dataSourceName))
            End If
            ' The binding payload is parsed and inserted as the first child of the
            ' ObjectDataSource element. A payload that is not well-formed XML throws here, and the
            ' throw is reported under this stage.
            objectDataSource.AddFirst(XElement.Parse(binding.SerializedDataSourceXml, LoadOptions.None))
        Next

        Using buffer As New MemoryStream()
            ' DisableFormatting writes the document without added indentation.
            document.Save(buffer, SaveOptions.DisableFormatting)
            Return buffer.ToArray()
        End Using
    End Function

#End Region

End Class
