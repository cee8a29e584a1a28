Option Compare Text

Imports DevExpress.LookAndFeel
Imports DevExpress.Utils.DirectXPaint
Imports DevExpress.Utils.Helpers
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraNavBar
Namespace PELLANIA
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ' This class defines the Insights page within the application,
    ' where insight pages are organized in groups of the navigation bar.

    ' Class-level settings variable
    Private Settings As InsightsSettings

    ' Variable to track the selected group in NavBar
    Dim SelectedgroupNavBar As NavBarGroup

    ' Variable for NavBar hit information (for drag-and-drop detection)
    Dim DragNavBarHitInfo As NavBarHitInfo

    ' This method is triggered when the "Add Group" button is clicked in the navigation bar.
    Private Sub BtnAddGroup_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddGroup.ItemClick

        ' Increment the usage counter for Insights group additions
        LicenseUsage.InsightsGroupAdded += 1

        Dim TempGroup As New DevExpress.XtraNavBar.NavBarGroup()

        ' Add a new group with a unique name and caption based on the current design group count
        TempGroup.Name = StringTable.GetText(97264) & DesignGroupCount() + 1
        ' In VB, + binds tighter than &, so Name and Caption get the same text. For example, with
        ' 3 design groups, both become that text followed by "4".
        TempGroup.Caption = StringTable.GetText(97264) & (DesignGroupCount() + 1)

        ' Set the group to be expanded by default
        TempGroup.Expanded = True

        ' Keep a reference to the new group
        Dim current_group As DevExpress.XtraNavBar.NavBarGroup
        current_group = TempGroup

        ' Add the group to the NavBar and set it as the active group
        NavBarControlInsights.Groups.Add(current_group)
        ' The group is added to Groups first, so it is already in the control when it becomes the
        ' active group.
        NavBarControlInsights.ActiveGroup = current_group

        ' Save the updated design to the database
        Save_DesignsDB()
    End Sub

    ' This method is triggered when the "Rename Group" button is clicked in the navigation bar.
    Private Sub BtnRenameGroup_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRenameGroup.ItemClick
        ' Increment the usage counter for renaming insight groups
        LicenseUsage.InsightsRenameGroup += 1

        ' Initialize the input box for renaming the group
        Dim renameBox = New PELLANIAInputBox()

        ' Set the input question and type for the dialog
        renameBox.InputQuestion = StringTable.GetText(97275)
        renameBox.InputType = StringTable.GetText(96091)

        ' Display the input box dialog for renaming
        Dim result As DialogResult = renameBox.ShowDialog()

        ' If the input value is not empty, update the group caption
        If renameBox.InputValue.Replace(StringTable.GetText(8724), "") <> "" Then
            ' The emptiness test ignores occurrences of that StringTable text. The caption still
            ' receives the input unchanged. Save_DesignsDB runs whether or not the caption
            ' changed.
            SelectedgroupNavBar.Caption = renameBox.InputValue
        End If

        ' Save the updated design to the database
        Save_DesignsDB()
    End Sub

    ' This method is triggered when the mouse is pressed down on the NavBar.
    Private Sub NavBarControlInsights_MouseDown(sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NavBarControlInsights.MouseDown
        Try
            ' Get the hit information for the current mouse position
            Dim hit As NavBarHitInfo = NavBarControlInsights.CalcHitInfo(e.Location)

            ' Set the active group based on the hit test location
            NavBarControlInsights.ActiveGroup = hit.Group

            ' Reset the saved NavBar hit information for drag-and-drop operations
            Dim nvc As NavBarControl = CType(sender, NavBarControl)
            ' The hit is cleared on every press, so a stale caption hit from an earlier press
            ' cannot start a drag.
            DragNavBarHitInfo = Nothing

            ' Calculate hit information based on the current mouse position
            Dim NavBarhitInfo As NavBarHitInfo = nvc.CalcHitInfo(New Point(e.X, e.Y))

            ' If the left mouse button is pressed and it's in the group caption area, store the hit info
            If e.Button = System.Windows.Forms.MouseButtons.Left And NavBarhitInfo.InGroupCaption Then
                ' Only a left press on a group caption can start a drag. The stored HitPoint
                ' becomes the centre of a SystemInformation.DragSize rectangle. For example, a 4x4
                ' size and a press at (100,20) start the drag once the pointer leaves
                ' (98,18)-(102,22).
                DragNavBarHitInfo = NavBarhitInfo
            End If
        Catch ex As Exception
            ShowError(pellania_14, "", StringTable.GetText(97332) & ex.Message, False, "", StringTable.GetText(1749), 7023, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ' This method is triggered when the mouse is moved on the NavBar.
    Private Sub NavBarControlInsights_MouseMove(sender As Object, ByVal e As MouseEventArgs) Handles NavBarControlInsights.MouseMove
        ' Get the NavBarControl instance
        Dim view As DevExpress.XtraNavBar.NavBarControl = CType(sender, DevExpress.XtraNavBar.NavBarControl)

        ' If the left mouse button is pressed and a group caption was hit before
        If e.Button = System.Windows.Forms.MouseButtons.Left And DragNavBarHitInfo IsNot Nothing Then
            ' Get the size of the drag area based on system preferences
            Dim dragSize As Size = SystemInformation.DragSize

            ' Create a rectangle around the drag location to check if the drag operation should start
            Dim dragRect As New Rectangle(New Point(CType(DragNavBarHitInfo.HitPoint.X - (dragSize.Width / 2), Integer), CType(DragNavBarHitInfo.HitPoint.Y - (dragSize.Height / 2), Integer)), dragSize)

            ' Check if the mouse movement has gone beyond the drag area
            If Not dragRect.Contains(New Point(e.X, e.Y)) Then
                ' Begin drag-and-drop of the group
                Dim result As System.Windows.Forms.DragDropEffects = view.DoDragDrop(DragNavBarHitInfo.Group, System.Windows.Forms.DragDropEffects.Move)

                ' Clear the hit info after the drag-and-drop operation
                DragNavBarHitInfo = Nothing
                ' DoDragDrop returns only after the drop ends. Marking the event handled keeps the
                ' NavBar from also processing this move.
                DevExpress.Utils.DXMouseEventArgs.GetMouseArgs(e).Handled = True
            End If
        End If
    End Sub

    ' This method is triggered when something is dragged over the NavBar.
    Private Sub NavBarControlInsights_DragOver(sender As Object, ByVal e As DragEventArgs) Handles NavBarControlInsights.DragOver
        ' Ignore dragged item links
        If e.Data.GetDataPresent(GetType(DevExpress.XtraNavBar.NavBarItemLink)) Then
            ' Exiting here leaves e.Effect as it was for dragged item links.
            Exit Sub
        End If

        ' Get the target NavBarControl where the drop operation is occurring
        Dim tvc As DevExpress.XtraNavBar.NavBarControl = CType(sender, DevExpress.XtraNavBar.NavBarControl)

        ' Get the mouse position relative to the NavBar control
        Dim pt As Point = tvc.PointToClient(New Point(e.X, e.Y))

        ' Get the hit info at the current mouse position to identify the drop target
        Dim hitInfo As DevExpress.XtraNavBar.NavBarHitInfo = tvc.CalcHitInfo(pt)

        ' If a group is dragged over a group, allow the drop operation to be a move
        If hitInfo.InGroup And e.Data.GetDataPresent(GetType(DevExpress.XtraNavBar.NavBarGroup)) Then
            ' Move is allowed only for a group dragged over a group area. Every other drag gets
            ' None, so DragDrop fires only for group-on-group drops.
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ' This method is triggered when a drop operation occurs on the NavBar.
    Private Sub NavBarControlInsights_DragDrop(sender As Object, ByVal e As DragEventArgs) Handles NavBarControlInsights.DragDrop
        ' Get the target NavBarControl and drop data
        Dim tvc As DevExpress.XtraNavBar.NavBarControl = CType(sender, DevExpress.XtraNavBar.NavBarControl)
        ' GetData gives Nothing when the dragged data holds no NavBarGroup.
        Dim clonedNode As DevExpress.XtraNavBar.NavBarGroup = CType(e.Data.GetData(GetType(DevExpress.XtraNavBar.NavBarGroup)), DevExpress.XtraNavBar.NavBarGroup)

        ' If there is a group to drop
        If clonedNode IsNot Nothing Then
            ' Get the drop target location in the NavBar
            Dim pt As Point = tvc.PointToClient(New Point(e.X, e.Y))
            Dim hitInfo As DevExpress.XtraNavBar.NavBarHitInfo = tvc.CalcHitInfo(pt)
            ' hit.Group is Nothing when the drop point is outside every group, and then nothing
            ' moves.
            Dim dropBefore As DevExpress.XtraNavBar.NavBarGroup = hitInfo.Group

            ' If a drop target is found, move the group
            If dropBefore IsNot Nothing Then
                ' Both indices are read before the move, so dropping a group onto itself leaves
                ' the order unchanged. This handler does not call Save_DesignsDB.
                tvc.Groups.Move(tvc.Groups.IndexOf(clonedNode), tvc.Groups.IndexOf(dropBefore))
            End If
        End If
    End Sub

    ' This method is triggered when the "Delete Group" button is clicked.
    Private Sub BtnDeleteGroup_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteGroup.ItemClick

        ' Show a confirmation dialog asking if the user wants to delete the group
        Dim input = New PELLANIAYesNoMessageBox()
        input.LabelControl1.Text = StringTable.GetText(97381)
        input.YesNoType = StringTable.GetText(86309)
        Dim result As DialogResult = input.ShowDialog()
        ' The decision comes from Response, not the returned DialogResult. Under Option Compare
        ' Text the comparison with the confirm text is case-insensitive.
        Dim response = input.Response

        ' If the user confirms, proceed with deleting the group
        If response = StringTable.GetText(9300) Then

            ' The deletion is counted only after confirmation. Add and rename are counted before
            ' anything else happens.
            Try
                ' Increment the deletion count in the license usage
                LicenseUsage.InsightsDeleteGroup += 1

                ' List to store the items that need to be deleted from the NavBar
                Dim ItemsToDelete As New List(Of DevExpress.XtraNavBar.NavBarItem)

                ' Loop through the group's item links and delete matching items
                For Each linkItem As DevExpress.XtraNavBar.NavBarItemLink In SelectedgroupNavBar.ItemLinks
                    For Each element In Settings.Pages
                        ' Option Compare Text makes this match case-insensitive. A link with no
                        ' matching page keeps its item in NavBarControlInsights.Items, but the
                        ' group is still removed below.
                        If linkItem.Item.Caption = element.Name Then  ' Check if the item's caption matches a page name
                            ' Remove the item from the settings and navigation pane
                            Settings.Pages.Remove(element)
                            Dim pag = GetNavigationPage(element.Name)
                            pag.Controls.Clear()  ' Clear the page's content
                            NavigationPaneInsights.Pages.Remove(pag)

                            ' Add the item to the list for deletion
                            ItemsToDelete.Add(linkItem.Item)
                            ' Leaving at once after Settings.Pages.Remove means the changed
                            ' collection is never enumerated again. It also means each link
                            ' removes at most one page.
                            Exit For  ' Exit the loop once the item is found and deleted
                        End If
                    Next
                Next

                ' Remove all found items from the NavBar
                For Each item As DevExpress.XtraNavBar.NavBarItem In ItemsToDelete
                    ' Items are collected first and removed here, outside the loop, so the
                    ' ItemLinks collection being enumerated above does not change during the loop.
                    NavBarControlInsights.Items.Remove(item)
                Next

                ' Remove the selected group from the NavBar
                NavBarControlInsights.Groups.Remove(SelectedgroupNavBar)

                ' Save the updated design without the deleted group
                Save_DesignsDB()


            Catch ex As Exception
                ' Handle any errors that occur during the deletion process
                ShowError(pellania_14, "", StringTable.GetText(97545) & ex.Message, False, "", StringTable.GetText(1749), 7021, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
            End Try
        End If
    End Sub

End Class
End Namespace
