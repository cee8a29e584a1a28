' Drives the dashboard designer's own ribbon commands from code. It resolves a named command,
' optionally selects a target item, then clicks it, sets a check state, assigns an edit value, or
' picks a gallery entry. Finally it names the single object the command created. Gallery picks go
' through reflection: the item's ribbon link is found across the main and category pages, and a
' built click event argument is passed to the link's non-public popup-click handler. The designer
' transaction is re-ensured around each stage, and a snapshot of dashboard objects taken
' beforehand is diffed afterwards to find what the command added.
Option Compare Text

Imports System.Globalization
Imports System.Reflection
Imports DevExpress.DashboardCommon
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Each stage that cannot proceed throws InvalidOperationException naming the command or
    ''' target, so the caller sees where application stopped.
    ''' </summary>
    Private Sub ApplyNativeVisualizeDesignerCommand(dashboard As Dashboard, operation As VisualizeDesignerOperation)
        Dim command As BarItem = Nothing
        If Not TryResolveNativeVisualizeDesignerCommand(operation.nativeCommandName, command) Then
            Throw New InvalidOperationException($"Native Visualize Designer command `{operation.nativeCommandName}` was not found.")
        End If

        ' The snapshot must be taken before selection and execution so that new objects can be
        ' isolated by difference afterwards.
        Dim beforeObjects = EnumerateVisualizeDesignerDashboardObjects(dashboard).ToList()
        Dim targetName = If(operation.targetItemName, "").Trim()
        If Not String.IsNullOrWhiteSpace(targetName) Then
            Dim target = FindVisualizeDesignerDashboardItem(dashboard, targetName)
            If target Is Nothing Then
                Throw New InvalidOperationException($"Native dashboard target `{targetName}` was not found.")
            End If

            DashboardDesigner1.SelectedDashboardItem = target
            Dim selectedTab = TryCast(target, DashboardTabPage)
            If selectedTab IsNot Nothing Then
                DashboardDesigner1.SetSelectedTabPage(selectedTab.ComponentName)
            End If

            ' Pumping pending messages lets the designer process the selection change before the
            ' command's Enabled and Visibility are checked below.
            Application.DoEvents()
            EnsureVisualizeDesignerTransactionActive(dashboard)
        End If

        If Not command.Enabled OrElse command.Visibility = BarItemVisibility.Never Then
            Throw New InvalidOperationException($"Native Visualize Designer command `{command.Name}` is not available for the current selection.")
        End If

        EnsureVisualizeDesignerTransactionActive(dashboard)
        Dim checkCommand = TryCast(command, BarCheckItem)
        Dim editCommand = TryCast(command, BarEditItem)
        Dim galleryCommand = TryCast(command, RibbonGalleryBarItem)
        Dim checkState = If(operation.nativeCheckState, "").Trim().ToLowerInvariant()

        ' Branch order matters: galleries come first, then check items only when a state is given,
        ' then edit items only when a value is given. Anything else falls back to a plain click,
        ' so a check item without a state is simply clicked.
        If galleryCommand IsNot Nothing Then
            ApplyNativeVisualizeDesignerGallerySelection(galleryCommand, operation.nativeCommandValue)
        ElseIf checkCommand IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(checkState) Then
            ' Example: state "checked" while Checked is already True gives False, so nothing is
            ' clicked, while "toggle" always clicks. An unrecognized state matches no clause and
            ' never clicks.
            Dim shouldClick = checkState = "toggle" OrElse
                (checkState = "checked" AndAlso Not checkCommand.Checked) OrElse
                (checkState = "unchecked" AndAlso checkCommand.Checked)
            If shouldClick Then command.PerformClick()
        ElseIf editCommand IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(operation.nativeCommandValue) Then
            editCommand.EditValue = operation.nativeCommandValue
        Else
            command.PerformClick()
        End If

        Application.DoEvents()
        EnsureVisualizeDesignerTransactionActive(dashboard)
        ' Items are compared through IndexOf, so equality follows Equals. Example: before {A, B},
        ' after {A, B, C} yields {C}.
        Dim createdObjects = EnumerateVisualizeDesignerDashboardObjects(dashboard).ToList().Where(Function(item) beforeObjects.IndexOf(item) < 0).ToList()
        Dim requestedName = If(operation.newItemName, "").Trim()
        Dim requestedTitle = If(operation.title, "").Trim()
        ' The created objects are only resolved when a name or title is requested, so commands
        ' that create several objects or none still succeed without naming.
        If Not String.IsNullOrWhiteSpace(requestedName) OrElse Not String.IsNullOrWhiteSpace(requestedTitle) Then
            Dim created = ResolvePrimaryNativeCreatedObject(dashboard, createdObjects)
            If created Is Nothing Then
                Throw New InvalidOperationException($"Native command `{command.Name}` did not create one identifiable dashboard object to name.")
            End If

            If Not String.IsNullOrWhiteSpace(requestedName) Then
                ' ComponentName is the identifier and Name is the displayed title. The identifier
                ' is passed through CreateUniqueDashboardComponentName along with the created
                ' item.
                created.ComponentName = CreateUniqueDashboardComponentName(dashboard, requestedName, created)
            End If

            If Not String.IsNullOrWhiteSpace(requestedTitle) Then
                created.Name = requestedTitle
            End If
        End If
    End Sub

    Private Sub ApplyNativeVisualizeDesignerGallerySelection(command As RibbonGalleryBarItem, requestedValue As String)
        Dim galleryItem As Object = Nothing
        If Not TryResolveNativeVisualizeDesignerGalleryItem(command, requestedValue, galleryItem) Then
            Throw New InvalidOperationException($"Native gallery command `{command.Name}` does not contain value `{If(requestedValue, "")}`.")
        End If

        ' If the reflected value is not a Boolean, for example when the property is absent, the
        ' availability check is skipped.
        Dim itemEnabled = GetReflectedPropertyValue(galleryItem, "Enabled")
        If TypeOf itemEnabled Is Boolean AndAlso Not CBool(itemEnabled) Then
            Throw New InvalidOperationException($"Native gallery value `{If(requestedValue, "")}` is not available for the current `{command.Name}` target.")
        End If

        Dim galleryLink = FindNativeVisualizeDesignerGalleryLink(command)
        If galleryLink Is Nothing Then
            Throw New InvalidOperationException($"Native gallery command `{command.Name}` is not connected to an active Visualize Designer ribbon link.")
        End If

        Dim gallery = GetReflectedPropertyValue(command, "Gallery")
        ' The type is looked up with throwOnError False, so an absent type yields Nothing and the
        ' descriptive exception below.
        Dim eventArgsType = GetType(RibbonGalleryBarItem).Assembly.GetType("DevExpress.XtraBars.Ribbon.GalleryItemClickEventArgs", False)
        If eventArgsType Is Nothing Then
            Throw New InvalidOperationException("The installed DevExpress gallery click contract is unavailable.")
        End If

        ' Non-public constructors are included. The arguments are the link, the gallery and the
        ' item, in that order.
        Dim eventArgs = Activator.CreateInstance(eventArgsType, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Object() {galleryLink, gallery, galleryItem}, CultureInfo.InvariantCulture)
        ' The handler is matched by exact ordinal name and a parameter count of two. It is then
        ' invoked with the gallery and the event argument, as a popup item click would be.
        Dim clickMethod = galleryLink.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic).
            FirstOrDefault(Function(method) String.Equals(method.Name, "OnGalleryPopupItemClick", StringComparison.Ordinal) AndAlso method.GetParameters().Length = 2)
        If eventArgs Is Nothing OrElse clickMethod Is Nothing Then
            Throw New InvalidOperationException("The installed DevExpress native gallery action pipeline is unavailable.")
        End If

        Try
            clickMethod.Invoke(galleryLink, New Object() {gallery, eventArgs})
        Catch exception As TargetInvocationException When exception.InnerException IsNot Nothing
            Throw New InvalidOperationException($"Native gallery command `{command.Name}` rejected value `{If(requestedValue, "")}`: {exception.InnerException.Message}", exception.InnerException)
        End Try
    End Sub

    Private Function FindNativeVisualizeDesignerGalleryLink(command As RibbonGalleryBarItem) As Object
        If command Is Nothing OrElse RibbonControl1 Is Nothing Then Return Nothing
        ' Main pages are searched before category pages, and the first match wins.
        Dim fromMainPages = FindNativeVisualizeDesignerGalleryLinkInPages(GetReflectedPropertyValue(RibbonControl1, "Pages"), command)
        If fromMainPages IsNot Nothing Then Return fromMainPages

        For Each category In EnumerateReflectedObjects(GetReflectedPropertyValue(RibbonControl1, "PageCategories"))
            Dim fromCategoryPages = FindNativeVisualizeDesignerGalleryLinkInPages(GetReflectedPropertyValue(category, "Pages"), command)
            If fromCategoryPages IsNot Nothing Then Return fromCategoryPages
        Next

        Return Nothing
    End Function

    Private Shared Function FindNativeVisualizeDesignerGalleryLinkInPages(pages As Object, command As RibbonGalleryBarItem) As Object
        For Each page In EnumerateReflectedObjects(pages)
            For Each group As Object In EnumerateReflectedObjects(GetReflectedPropertyValue(page, "Groups"))
                For Each itemLink As Object In EnumerateReflectedObjects(GetReflectedPropertyValue(group, "ItemLinks"))
                    ' Both the same item instance and the exact link type name are required, so
                    ' links of any other type that point to the command are skipped.
                    If Object.ReferenceEquals(GetReflectedPropertyValue(itemLink, "Item"), command) AndAlso
                       String.Equals(itemLink.GetType().FullName, "DevExpress.XtraBars.RibbonGalleryBarItemLink", StringComparison.Ordinal) Then
                        Return itemLink
                    End If
                Next
            Next
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Null or empty input yields Nothing. Example: created {chart, group} where group is
    ''' scaffolding returns chart, while two non-scaffolding items return Nothing. If every created
    ''' object is scaffolding, it is returned only when exactly one was created.
    ''' </summary>
    Private Shared Function ResolvePrimaryNativeCreatedObject(dashboard As Dashboard, newObjects As IEnumerable(Of DashboardItem)) As DashboardItem
        Dim createdObjects = If(newObjects, Enumerable.Empty(Of DashboardItem)()).ToList()
        If createdObjects.Count = 0 Then Return Nothing

        Dim primaryObjects = createdObjects.Where(Function(item)
            Return Not IsVisualizeDesignerNativeScaffoldingObject(dashboard, item)
        End Function).ToList()

        If primaryObjects.Count = 1 Then Return primaryObjects(0)
        If primaryObjects.Count > 1 Then Return Nothing
        If createdObjects.Count = 1 Then Return createdObjects(0)
        Return Nothing
    End Function

End Class
