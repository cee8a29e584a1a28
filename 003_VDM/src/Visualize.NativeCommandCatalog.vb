' Builds a text catalog of the DevExpress bar items reachable from this designer's ribbon and
' popup menu, and appends it to a caller's StringBuilder. BuildNativeVisualizeDesignerCommandPaths
' walks ribbon pages, contextual category pages, the popup menu and then the ribbon's flat Items
' collection. For each command item it records every slash-separated path by which that item was
' reached. The catalog method keeps leaf items that have at least one path outside the "Command
' Registry" root, drops duplicate names, and writes path lines, gallery choices and the currently
' enabled commands. Pages, Groups and ItemLinks are read through reflection helpers rather than
' typed collections.
Imports DevExpress.XtraBars

Partial Public Class Visualize
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm
	Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost, IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

	Private Sub AppendNativeVisualizeDesignerCommandCatalog(ByVal sb As Text.StringBuilder)
		If sb Is Nothing OrElse RibbonControl1 Is Nothing Then Return

		Dim commandPaths = BuildNativeVisualizeDesignerCommandPaths()

		' Deduplicating by name, ignoring case, keeps the first item in enumeration order, so
		' ribbon Items order wins over path-only items. A submenu that still holds links is
		' filtered out as not executable, while its leaf children remain. An item found only by
		' the registry pass is filtered out as not connected.
		Dim commands = EnumerateNativeVisualizeDesignerCommands(commandPaths).
			Where(AddressOf IsExecutableNativeVisualizeDesignerCommand).
			Where(Function(item) IsConnectedNativeVisualizeDesignerCommand(item, commandPaths)).
			GroupBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase).
			Select(Function(group) group.First()).
			ToList()
		' When nothing survives the filters, not even the heading is written.
		If commands.Count = 0 Then Return

		sb.AppendLine()
		sb.AppendLine("## Native Visualize Designer command surface")
		sb.AppendLine("These are the executable DevExpress commands connected to this DashboardDesigner, including normal ribbon, contextual ribbon, popup-menu, and nested submenu actions. Paths are descriptive; nativeCommandName must be the exact name in backticks. Contextual commands normally need targetItemName. execute_native_command invokes the same native command as the Designer UI and never creates a custom control.")
		' These are independent counts. A command on both a contextual page and the popup menu is
		' counted in both totals.
		Dim contextualCommandCount = Enumerable.Count(commands, Function(item) commandPaths.ContainsKey(item) AndAlso commandPaths(item).Any(Function(path) path.StartsWith("Context/", StringComparison.Ordinal)))
		Dim popupCommandCount = Enumerable.Count(commands, Function(item) commandPaths.ContainsKey(item) AndAlso commandPaths(item).Any(Function(path) path.StartsWith("Popup Menu/", StringComparison.Ordinal)))
		sb.AppendLine($"- Catalog coverage: {commands.Count} executable native commands; {contextualCommandCount} appear on contextual ribbon pages; {popupCommandCount} also appear on the dashboard popup menu.")
		' Each command is listed under the single path GetNativeVisualizeDesignerCommandPath
		' returns for it. Groups are sorted by that helper's priority, with ties broken by path
		' text.
		Dim commandSurface =
				commands.
					Select(Function(command) New With {
						.Command = command,
						.Path = GetNativeVisualizeDesignerCommandPath(command, commandPaths)
					}).
					GroupBy(Function(entry) entry.Path, StringComparer.OrdinalIgnoreCase).
					OrderBy(Function(group) GetNativeVisualizeDesignerCommandPathPriority(group.Key)).
					ThenBy(Function(group) group.Key, StringComparer.OrdinalIgnoreCase).
					ToList()

		For Each group In commandSurface
			Dim entries = group.
				OrderBy(Function(entry) entry.Command.Name, StringComparer.OrdinalIgnoreCase).
				Select(Function(entry) FormatNativeVisualizeDesignerCommandLabel(entry.Command)).
				ToList()
			' Labels are emitted eight per line. With 19 entries the lines hold 8, 8 and 3 labels,
			' and the second and third carry the "(continued)" suffix.
			For index = 0 To entries.Count - 1 Step 8
				Dim pathLabel = If(index = 0, group.Key, group.Key & " (continued)")
				sb.AppendLine($"- {pathLabel}: {String.Join(", ", entries.Skip(index).Take(8))}")
			Next
		Next

		' Only gallery items with at least one option are listed. Backticks inside keys and values
		' become apostrophes so the backtick-quoted names stay well formed. A value appears in
		' parentheses only when it is non-blank and differs from its key, ignoring case.
		Dim namedCommands = commands.
			Where(Function(command) TypeOf command Is RibbonGalleryBarItem).
			Select(Function(command) New With {.Command = command, .Options = GetNativeVisualizeDesignerGalleryOptions(command)}).
			Where(Function(entry) entry.Options.Count > 0).
			OrderBy(Function(entry) entry.Command.Name, StringComparer.OrdinalIgnoreCase).
			ToList()
		If namedCommands.Count > 0 Then
			sb.AppendLine("- Native gallery choices use nativeCommandValue exactly as shown:")
			For Each commandEntry In namedCommands
				For index = 0 To commandEntry.Options.Count - 1 Step 8
					Dim prefix = If(index = 0, $"  - `{commandEntry.Command.Name}`: ", "    continued: ")
					sb.AppendLine(prefix & String.Join(", ", commandEntry.Options.Skip(index).Take(8).Select(Function(choice) $"`{choice.Key.Replace("`", "'")}`" & If(String.IsNullOrWhiteSpace(choice.Value) OrElse String.Equals(choice.Key, choice.Value, StringComparison.OrdinalIgnoreCase), "", $" ({choice.Value.Replace("`", "'")})"))))
				Next
			Next
		End If

		' Enabled and visibility state is read at call time, so this section changes with the
		' current selection. Items are listed twelve per line.
		Dim currentlyEnabledCommands = commands.
			Where(Function(item) item.Enabled AndAlso item.Visibility <> BarItemVisibility.Never).
			ToList()
		If currentlyEnabledCommands.Count > 0 Then
			For index = 0 To currentlyEnabledCommands.Count - 1 Step 12
				Dim prefix = If(index = 0, "- Currently enabled for the present selection: ", "- Currently enabled (continued): ")
				sb.AppendLine(prefix & String.Join(", ", currentlyEnabledCommands.Skip(index).Take(12).Select(Function(item) $"`{item.Name}`")))
			Next
		End If
	End Sub

	''' <summary>
	''' The registry pass runs last and adds a "Command Registry/&lt;caption&gt;" path to every
	''' command in Items, including ones already found elsewhere.
	''' IsConnectedNativeVisualizeDesignerCommand therefore has to ignore that prefix. Each
	''' top-level walk starts with a fresh ancestors set.
	''' </summary>
	Private Function BuildNativeVisualizeDesignerCommandPaths() As Dictionary(Of DevExpress.XtraBars.BarItem, HashSet(Of String))
		Dim result As New Dictionary(Of DevExpress.XtraBars.BarItem, HashSet(Of String))()
		If RibbonControl1 Is Nothing Then Return result

		AppendNativeVisualizeDesignerPagePaths(GetReflectedPropertyValue(RibbonControl1, "Pages"), "Ribbon", result)
		For Each category In EnumerateReflectedObjects(GetReflectedPropertyValue(RibbonControl1, "PageCategories"))
			Dim categoryName = GetReflectedDisplayName(category)
			' Contextual pages are rooted at "Context/<category>" so the catalog's prefix test can
			' tell them apart from normal ribbon pages.
			AppendNativeVisualizeDesignerPagePaths(GetReflectedPropertyValue(category, "Pages"), $"Context/{categoryName}", result)
		Next
		If DashboardPopupMenu1 IsNot Nothing Then
			AppendNativeVisualizeDesignerCommandLinkPaths(GetReflectedPropertyValue(DashboardPopupMenu1, "ItemLinks"), "Popup Menu", result, New HashSet(Of DevExpress.XtraBars.BarItem)())
		End If
		For Each item In RibbonControl1.Items.Cast(Of DevExpress.XtraBars.BarItem)()
			AppendNativeVisualizeDesignerCommandPath(item, "Command Registry", result, New HashSet(Of DevExpress.XtraBars.BarItem)())
		Next
		Return result
	End Function

	Private Sub AppendNativeVisualizeDesignerPagePaths(ByVal pages As Object, ByVal parentPath As String, ByVal paths As Dictionary(Of DevExpress.XtraBars.BarItem, HashSet(Of String)))
		For Each page In EnumerateReflectedObjects(pages)
			Dim pageName = GetReflectedDisplayName(page)
			Dim pagePath = $"{parentPath}/{pageName}"
			For Each group In EnumerateReflectedObjects(GetReflectedPropertyValue(page, "Groups"))
				Dim groupName = GetReflectedDisplayName(group)
				Dim groupPath = $"{pagePath}/{groupName}"
				AppendNativeVisualizeDesignerCommandLinkPaths(GetReflectedPropertyValue(group, "ItemLinks"), groupPath, paths, New HashSet(Of DevExpress.XtraBars.BarItem)())
			Next
		Next
	End Sub

	Private Sub AppendNativeVisualizeDesignerCommandLinkPaths(ByVal links As Object, ByVal parentPath As String, ByVal paths As Dictionary(Of DevExpress.XtraBars.BarItem, HashSet(Of String)), ByVal ancestors As HashSet(Of DevExpress.XtraBars.BarItem))
		For Each link In EnumerateReflectedObjects(links)
			' Links whose Item is missing or is not a BarItem are skipped silently.
			Dim item = TryCast(GetReflectedPropertyValue(link, "Item"), DevExpress.XtraBars.BarItem)
			If item Is Nothing Then Continue For
			AppendNativeVisualizeDesignerCommandPath(item, parentPath, paths, ancestors)
		Next
	End Sub

	Private Sub AppendNativeVisualizeDesignerCommandPath(ByVal item As DevExpress.XtraBars.BarItem, ByVal parentPath As String, ByVal paths As Dictionary(Of DevExpress.XtraBars.BarItem, HashSet(Of String)), ByVal ancestors As HashSet(Of DevExpress.XtraBars.BarItem))
		If item Is Nothing Then Return

		' Nested submenus extend the path at each level, for example "Ribbon/Home/File/Save".
		' Paths are collected in a case-insensitive set, so the same path reached twice is stored
		' once.
		Dim itemPath = $"{parentPath}/{GetNativeVisualizeDesignerCommandCaption(item)}"
		If IsNativeVisualizeDesignerCommand(item) Then
			Dim itemPaths As HashSet(Of String) = Nothing
			If Not paths.TryGetValue(item, itemPaths) Then
				itemPaths = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
				paths(item) = itemPaths
			End If
			itemPaths.Add(itemPath)
		End If

		' The path is recorded before the cycle check, so an item that contains itself is still
		' listed at the repeated point but is not descended again. The item is removed in Finally
		' so it can be walked again under sibling branches.
		If ancestors.Contains(item) Then Return
		ancestors.Add(item)
		Try
			AppendNativeVisualizeDesignerCommandLinkPaths(GetReflectedPropertyValue(item, "ItemLinks"), itemPath, paths, ancestors)
		Finally
			ancestors.Remove(item)
		End Try
	End Sub

	Private Function EnumerateNativeVisualizeDesignerCommands(ByVal paths As Dictionary(Of DevExpress.XtraBars.BarItem, HashSet(Of String))) As IEnumerable(Of DevExpress.XtraBars.BarItem)
		Dim result As New List(Of DevExpress.XtraBars.BarItem)()
		' Identity comparison keeps distinct item instances apart even if they compare equal.
		' Ribbon items are added first, then any items reached only through links.
		Dim seen As New HashSet(Of DevExpress.XtraBars.BarItem)(ReferenceEqualityComparer.Instance)
		If RibbonControl1 IsNot Nothing Then
			For Each item In RibbonControl1.Items.Cast(Of DevExpress.XtraBars.BarItem)()
				If IsNativeVisualizeDesignerCommand(item) AndAlso seen.Add(item) Then result.Add(item)
			Next
		End If
		If paths IsNot Nothing Then
			For Each item In paths.Keys
				If IsNativeVisualizeDesignerCommand(item) AndAlso seen.Add(item) Then result.Add(item)
			Next
		End If
		Return result
	End Function

	Private Shared Function IsExecutableNativeVisualizeDesignerCommand(ByVal item As DevExpress.XtraBars.BarItem) As Boolean
		' An item counts as executable when its ItemLinks yields nothing, which covers both plain
		' buttons and items with no readable ItemLinks property.
		Return IsNativeVisualizeDesignerCommand(item) AndAlso Not EnumerateReflectedObjects(GetReflectedPropertyValue(item, "ItemLinks")).Any()
	End Function

	Private Shared Function IsConnectedNativeVisualizeDesignerCommand(ByVal item As DevExpress.XtraBars.BarItem, ByVal paths As Dictionary(Of DevExpress.XtraBars.BarItem, HashSet(Of String))) As Boolean
		If item Is Nothing OrElse paths Is Nothing Then Return False

		Dim itemPaths As HashSet(Of String) = Nothing
		If Not paths.TryGetValue(item, itemPaths) OrElse itemPaths Is Nothing Then Return False
		' The registry path is added to every ribbon item, so at least one other path is required
		' to prove the item is actually placed on a page, a group or the popup menu.
		Return itemPaths.Any(Function(path) Not path.StartsWith("Command Registry/", StringComparison.Ordinal))
	End Function

End Class
