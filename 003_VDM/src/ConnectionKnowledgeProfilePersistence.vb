Imports System.IO
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Locking, atomic writes and three-way merging for knowledge profile files. A profile remembers the
''' JSON it was read from; on save, fields that another writer changed on disk since then and that
''' this copy left alone are taken from disk instead of being overwritten. The editor does the same
''' per item: fields the user did not touch follow the freshest stored item.
''' </summary>
Friend Module ConnectionKnowledgeProfilePersistence

    Private ReadOnly PathLocks As New Concurrent.ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Baselines As New ConditionalWeakTable(Of Object, JObject)()
    Private ReadOnly EditorBaselines As New ConditionalWeakTable(Of Object, JObject)()

    Private NotInheritable Class PathLock
        Implements IDisposable
        Private _gate As Object
        Public Sub New(gate As Object)
            _gate = gate
            Threading.Monitor.Enter(_gate)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dim gate = Threading.Interlocked.Exchange(_gate, Nothing)
            If gate IsNot Nothing Then Threading.Monitor.Exit(gate)
        End Sub
    End Class

    ''' <summary>Holds the per-file lock (re-entrant on one thread) until disposed.</summary>
    Friend Function Acquire(path As String) As IDisposable
        Dim key = IO.Path.GetFullPath(If(path, ""))
        Return New PathLock(PathLocks.GetOrAdd(key, Function(k) New Object()))
    End Function

    ''' <summary>Writes through a temporary file beside the target, so readers never see a half-written file.</summary>
    Friend Sub WriteAtomic(path As String, contents As String)
        Dim folder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
        If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)
        Dim temp = path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        File.WriteAllText(temp, If(contents, ""))
        Try
            If File.Exists(path) Then
                File.Replace(temp, path, Nothing)
            Else
                File.Move(temp, path)
            End If
        Finally
            If File.Exists(temp) Then File.Delete(temp)
        End Try
    End Sub

    ''' <summary>Records the stored JSON this profile instance matches (Nothing when nothing was stored).</summary>
    Friend Sub Remember(profile As ConnectionKnowledgeProfile, path As String, json As String)
        If profile Is Nothing Then Return
        Baselines.Remove(profile)
        Baselines.Add(profile, If(String.IsNullOrWhiteSpace(json), New JObject(), JObject.Parse(json)))
    End Sub

    ''' <summary>
    ''' Three-way merge of the profile being saved with the JSON now stored. Returns the same instance when
    ''' nothing changed on disk since it was read; otherwise a merged profile with ConcurrentChangesMerged set.
    ''' </summary>
    Friend Function Merge(profile As ConnectionKnowledgeProfile, path As String, persistedJson As String, normalize As Action(Of ConnectionKnowledgeProfile)) As ConnectionKnowledgeProfile
        Dim baseline As JObject = Nothing
        If profile Is Nothing OrElse String.IsNullOrWhiteSpace(persistedJson) OrElse Not Baselines.TryGetValue(profile, baseline) Then Return profile
        Dim stored = JObject.Parse(persistedJson)
        If JToken.DeepEquals(stored, baseline) Then Return profile

        Dim mine = JObject.FromObject(profile)
        Dim merged = CType(mine.DeepClone(), JObject)
        For Each storedProperty In stored.Properties()
            Dim mineValue = mine(storedProperty.Name)
            Dim baseValue = baseline(storedProperty.Name)
            ' This copy left the field as read, so the other writer's value stands.
            If JToken.DeepEquals(mineValue, baseValue) Then merged(storedProperty.Name) = storedProperty.Value.DeepClone()
        Next
        Dim result = merged.ToObject(Of ConnectionKnowledgeProfile)()
        normalize?.Invoke(result)
        result.ConcurrentChangesMerged = True
        Return result
    End Function

    ''' <summary>Takes the named fields from a freshly loaded profile, and counts them as read so a later save does not treat them as edits.</summary>
    Friend Sub AcceptRefreshedFields(target As ConnectionKnowledgeProfile, refreshed As ConnectionKnowledgeProfile, ParamArray fieldNames As String())
        If target Is Nothing OrElse refreshed Is Nothing Then Return
        Dim baseline As JObject = Nothing
        Dim refreshedJson = JObject.FromObject(refreshed)
        Dim refreshedBaseline As JObject = Nothing
        Baselines.TryGetValue(refreshed, refreshedBaseline)
        If Not Baselines.TryGetValue(target, baseline) Then
            baseline = New JObject()
            Baselines.Add(target, baseline)
        End If
        For Each name In If(fieldNames, Array.Empty(Of String)())
            Dim prop = GetType(ConnectionKnowledgeProfile).GetProperty(name)
            If prop Is Nothing Then Continue For
            prop.SetValue(target, prop.GetValue(refreshed))
            Dim source = If(refreshedBaseline?(name), refreshedJson(name))
            baseline(name) = If(source Is Nothing, Nothing, source.DeepClone())
        Next
    End Sub

    ''' <summary>Remembers an item as bound into the editor (keyed by the editor's first field); editorValues give values as the editor shows them.</summary>
    Friend Sub RememberEditorItem(editorKey As Object, item As Object, editorValues As IDictionary(Of String, Object))
        If editorKey Is Nothing Then Return
        EditorBaselines.Remove(editorKey)
        If item Is Nothing Then Return
        Dim snapshot = JObject.FromObject(item)
        If editorValues IsNot Nothing Then
            For Each pair In editorValues
                snapshot(pair.Key) = If(pair.Value Is Nothing, JValue.CreateNull(), JToken.FromObject(pair.Value))
            Next
        End If
        EditorBaselines.Add(editorKey, snapshot)
    End Sub

    ''' <summary>
    ''' For each named field the user left as bound, the stored item's current value is kept, so changes
    ''' saved meanwhile (by Bridgit or another window) are not undone. Returns the edited item.
    ''' </summary>
    Friend Function MergeEditorItem(Of T As Class)(editorKey As Object, edited As T, existing As T, ParamArray fieldNames As String()) As T
        Dim baseline As JObject = Nothing
        If edited Is Nothing OrElse existing Is Nothing OrElse editorKey Is Nothing OrElse Not EditorBaselines.TryGetValue(editorKey, baseline) Then Return edited
        Dim editedJson = JObject.FromObject(edited)
        For Each name In If(fieldNames, Array.Empty(Of String)())
            Dim prop = GetType(T).GetProperty(name)
            If prop Is Nothing OrElse Not prop.CanWrite Then Continue For
            If JToken.DeepEquals(editedJson(name), baseline(name)) Then prop.SetValue(edited, prop.GetValue(existing))
        Next
        Return edited
    End Function
End Module
