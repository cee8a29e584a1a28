' Checks a proposed dashboard before it replaces the current one, and keeps a bounded undo
' history. The two comparison validators reject data sources that were added, removed, renamed or
' retyped, and reject new items whose type lies outside the standard namespace. The staged
' validator rejects duplicate component names and requires the dashboard to survive an XML save
' and load once its data source bindings are restored. The undo push shares designerUndoSnapshots
' and the revision from GetVisualizeDesignerStateRevision.
Option Compare Text

Imports System.IO
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardCommon.Native
Imports DevExpress.Utils
Imports DevExpress.XtraBars.Ribbon

Partial Public Class Visualize
    Inherits RibbonForm
    Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost, IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

    Private Shared Sub ValidateVisualizeDesignerDataSourcesUnchanged(currentDashboard As Dashboard, proposedDashboard As Dashboard)
        ' Keys are trimmed names compared case-insensitively, and nameless sources key on the
        ' empty string. Two sources whose names match after trimming make ToDictionary throw
        ' ArgumentException.
        Dim currentDataSources = currentDashboard.DataSources.Cast(Of IDashboardDataSource)() _
            .ToDictionary(Function(source) If(DirectCast(source, IDashboardComponent).Name, "").Trim(), Function(source) source.GetType(), StringComparer.OrdinalIgnoreCase)
        Dim proposedDataSources = proposedDashboard.DataSources.Cast(Of IDashboardDataSource)() _
            .ToDictionary(Function(source) If(DirectCast(source, IDashboardComponent).Name, "").Trim(), Function(source) source.GetType(), StringComparer.OrdinalIgnoreCase)
        ' The loop below only walks current sources, so this count check is what catches an extra
        ' proposed source.
        If currentDataSources.Count <> proposedDataSources.Count Then
            Throw New InvalidOperationException("bound data sources cannot be added or removed")
        End If
        For Each currentDataSource In currentDataSources
            Dim proposedType As Type = Nothing
            ' The type match is exact, so a subclass of the current source's type fails.
            If Not proposedDataSources.TryGetValue(currentDataSource.Key, proposedType) _
                    OrElse proposedType IsNot currentDataSource.Value Then
                Throw New InvalidOperationException(String.Format("bound data source `{0}` must retain its existing name and type", currentDataSource.Key))
            End If
        Next
    End Sub
    Private Shared Sub ValidateNoNewCustomVisualizeDesignerItems(currentDashboard As Dashboard, proposedDashboard As Dashboard)
        ' Blank names are left out, so a proposed item with a blank name passes only through the
        ' namespace check.
        Dim currentNames = New HashSet(Of String)(currentDashboard.Items.Cast(Of DashboardItem)() _
            .Select(Function(item) If(item.ComponentName, "").Trim()).Where(Function(name) Not String.IsNullOrWhiteSpace(name)), StringComparer.OrdinalIgnoreCase)
        For Each item As DashboardItem In proposedDashboard.Items
            ' An item with an existing name passes whatever its type. An unseen name needs an
            ' ordinal, exact namespace match, so a type in any sub-namespace fails.
            If Not currentNames.Contains(If(item.ComponentName, "").Trim()) _
                AndAlso Not String.Equals(item.[GetType]().Namespace, "DevExpress.DashboardCommon", StringComparison.Ordinal) Then
                Throw New InvalidOperationException(String.Format("new dashboard item `{0}` must be a standard DevExpress Visualize item", item.ComponentName))
            End If
        Next
    End Sub
    Private Shared Sub ValidateStagedVisualizeDesignerDashboard(proposed As Dashboard, bindings As IEnumerable(Of VisualizeDesignerDataSourceBinding))
        If proposed Is Nothing Then
            Throw New InvalidOperationException("The staged dashboard is empty.")
        End If
        ' Names are collected across every object the enumerator yields, trimmed and compared
        ' ignoring case, so "Grid1" and " grid1" count as duplicates.
        Dim duplicate = EnumerateVisualizeDesignerDashboardObjects(proposed).[Select](Function(item) If(item.ComponentName, "").Trim()) _
            .Where(Function(name) Not String.IsNullOrWhiteSpace(name)).ToList().GroupBy(Function(name) name, StringComparer.OrdinalIgnoreCase) _
            .FirstOrDefault(Function(group) group.Count() > 1)
        If duplicate IsNot Nothing Then
            Throw New InvalidOperationException(String.Format("The staged dashboard contains duplicate component name `{0}`.", duplicate.Key))
        End If
        Dim serialized As Byte()
        Using stream = New MemoryStream()
            proposed.SaveToXml(stream)
            serialized = stream.ToArray()
        End Using
        Dim roundTripped = New Dashboard()
        Using stream = New MemoryStream(serialized, False)
            DeserializationSettings.InvokeTrusted(Sub() roundTripped.LoadFromXml(stream))
        End Using
        ' The bindings are applied to the reloaded copy before its counts are compared with the
        ' proposed dashboard.
        RestoreVisualizeDesignerDataSourceBindings(roundTripped, bindings)
        ' Only counts are compared, so a renamed or changed item with the same totals still
        ' passes.
        If roundTripped.Items.Count <> proposed.Items.Count _
                OrElse roundTripped.DataSources.Count <> proposed.DataSources.Count Then
            Throw New InvalidOperationException("The staged dashboard did not preserve its native items and data sources through a DevExpress serialization round trip.")
        End If
        Using roundTripStream = New MemoryStream()
            roundTripped.SaveToXml(roundTripStream)
            ' A second save confirms that the reloaded copy still produces non-empty XML.
            If roundTripStream.Length = 0 Then
                Throw New InvalidOperationException("The staged dashboard produced an empty native serialization.")
            End If
        End Using
    End Sub
    Private Sub PushVisualizeDesignerUndoSnapshot(snapshot As VisualizeDesignerDashboardSnapshot)
        ' A null snapshot is ignored and the history is left as it is.
        If snapshot Is Nothing Then Return
        ' History chains only consecutive snapshots of one dashboard object. The stack is cleared
        ' when the top entry refers to another dashboard or expected a different revision than
        ' this snapshot carries.
        If designerUndoSnapshots.Count > 0 _
                AndAlso (Not Object.ReferenceEquals(designerUndoSnapshots.Peek().DashboardReference, snapshot.DashboardReference) _
                    OrElse designerUndoSnapshots.Peek().ExpectedContentRevision <> snapshot.Revision) Then
            designerUndoSnapshots.Clear()
        End If
        ' This records the state revision at push time, which the next push compares against its
        ' own Revision.
        snapshot.ExpectedContentRevision = GetVisualizeDesignerStateRevision().Revision
        designerUndoSnapshots.Push(snapshot)
        ' This caps the history at 10. Take(10) reads newest first, and Reverse makes the re-push
        ' restore the original order. With 11 entries, the oldest is dropped.
        If designerUndoSnapshots.Count > 10 Then
            Dim recentSnapshots = designerUndoSnapshots.Take(10).Reverse().ToArray()
            designerUndoSnapshots.Clear()
            For Each recentSnapshot In recentSnapshots
                designerUndoSnapshots.Push(recentSnapshot)
            Next
        End If
    End Sub
End Class
