Partial Public Class Visualize

    ''' <summary>
    ''' The menu a native command is listed under: the parent of its highest-priority known path
    ''' (then alphabetical ignoring case, so the choice is repeatable). An unknown command goes
    ''' under "Other native commands".
    ''' </summary>
    Private Shared Function GetNativeVisualizeDesignerCommandPath(command As DevExpress.XtraBars.BarItem, commandPaths As Dictionary(Of DevExpress.XtraBars.BarItem, HashSet(Of String))) As String
        Dim knownPaths As HashSet(Of String) = Nothing
        If commandPaths IsNot Nothing Then commandPaths.TryGetValue(command, knownPaths)
        Dim representativePath = If(knownPaths, New HashSet(Of String)(StringComparer.Ordinal)).OrderBy(Function(path) GetNativeVisualizeDesignerCommandPathPriority(path)).ThenBy(Function(path) path, StringComparer.OrdinalIgnoreCase).FirstOrDefault()
        Return GetNativeVisualizeDesignerCommandParentPath(representativePath)
    End Function

    ''' <summary>
    ''' True when the item's component name or caption is the requested name, as typed or
    ''' normalized, ignoring case.
    ''' </summary>
    Private Shared Function ItemMatchesRequestedField(item As DevExpress.DashboardCommon.DashboardItem, requested As String) As Boolean
        Dim name = If(requested, "").Trim()
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(name) Then Return False
        Dim normalized = NormalizeDashboardComponentName(name)
        Return {If(item.ComponentName, ""), If(item.Name, "")}.Any(Function(candidate) String.Equals(candidate, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(candidate, normalized, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' True when the tab container has a page named tabName (component name or caption).
    ''' </summary>
    Private Shared Function DashboardTabPageMatchesName(dashboard As DevExpress.DashboardCommon.Dashboard, container As DevExpress.DashboardCommon.TabContainerDashboardItem, tabName As String) As Boolean
        If dashboard Is Nothing OrElse container Is Nothing Then Return False
        Return container.TabPages.Cast(Of DevExpress.DashboardCommon.DashboardTabPage)().Any(Function(page) ItemMatchesRequestedField(page, tabName))
    End Function

    ''' <summary>
    ''' Two field names are the same when they match after trimming, ignoring case.
    ''' </summary>
    Private Shared Function SameVisualizeDesignerFieldName(left As String, right As String) As Boolean
        Return String.Equals(If(left, "").Trim(), If(right, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Groups, tab pages and tab containers the designer creates around a new item are scaffolding,
    ''' not the item the user asked for.
    ''' </summary>
    Private Shared Function IsVisualizeDesignerNativeScaffoldingObject(dashboard As DevExpress.DashboardCommon.Dashboard, item As DevExpress.DashboardCommon.DashboardItem) As Boolean
        Return TypeOf item Is DevExpress.DashboardCommon.DashboardItemGroup OrElse TypeOf item Is DevExpress.DashboardCommon.TabContainerDashboardItem
    End Function
End Class
