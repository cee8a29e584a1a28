' Keeps the main ribbon form's chrome in step with whichever navigation page is showing, and
' handles mouse interaction on the table-linking panel. The SelectedPageChanged handler is the
' hub: for each page it sets the save buttons, hints, search caption and which ribbon categories
' and pages appear, often by calling SetDefaultPageTexts first, and it ends with
' UpdateTablesFieldsHeaderLayout whichever branch ran. EnableLicButtons copies the license flags
' in GlobalVars.VDMSettings onto the application info labels. Both linking-panel click handlers
' find their target through ReturnLinkingLinkAt and share SelectedLink with the link property grid
' and the repaint code. Option Compare Text makes the = string tests here case-insensitive, such
' as the VoV option check and parameter name matching.
Option Compare Text

Imports System.Drawing.Drawing2D
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation

Partial Public Class VDMMain
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Functions"

	''' <summary>
	''' The type flags are tested in the order Developer, ViewOnly, Express, so a license with
	''' several flags set shows the first one. Only Developer and View Only can be converted, and
	''' the convert caption names the other of those two.
	''' </summary>
	Public Sub EnableLicButtons()

		lblAppInfoInstallationID.Text = GlobalVars.VDMSettings.ID

		If GlobalVars.VDMSettings.VDMLicense.Developer = True Then
			lblAppInfoType.Text = "Developer"
			BtnConvertLicense.Text = "Convert License to View Only"
			BtnConvertLicense.Enabled = True
		ElseIf GlobalVars.VDMSettings.VDMLicense.ViewOnly = True Then
			lblAppInfoType.Text = "View Only"
			BtnConvertLicense.Text = "Convert License to Developer"
			BtnConvertLicense.Enabled = True
		ElseIf GlobalVars.VDMSettings.VDMLicense.Express = True Then
			lblAppInfoType.Text = "Express"
			BtnConvertLicense.Enabled = False
		Else
			lblAppInfoType.Text = "None"
			BtnConvertLicense.Enabled = False
		End If

		If GlobalVars.VDMSettings.VDMLicense.Site = True Then
			lblAppInfoSite.Text = "True"
		Else
			lblAppInfoSite.Text = "False"
		End If

		' Deactivate and Reactivate act as an exclusive pair: a bad license shows only Reactivate,
		' and any other license shows only Deactivate.
		If GlobalVars.VDMSettings.VDMLicense.BadLicense = True Then
			LabelControl90.Text = "Inactive"
			BtnDeactivateLicense.Visible = False
			BtnReactivate.Visible = True
		Else
			LabelControl90.Text = "Active"
			BtnDeactivateLicense.Visible = True
			BtnReactivate.Visible = False
		End If

	End Sub

	''' <summary>
	''' Each branch sets the full ribbon state for its own page rather than undoing the previous
	''' page's settings, so a new branch must set every item it depends on. Pages that no branch
	''' matches fall through to the Else branch.
	''' </summary>
	Private Sub NavigationFrameMain_SelectedPageChanged(sender As Object,
		e As SelectedPageChangedEventArgs) Handles NavigationFrameMain.SelectedPageChanged


		' Any open advanced-query autocomplete popup is dismissed first so it does not stay over
		' the page being shown.
		CloseAdvancedQueryAutocomplete()

		If NavigationFrameMain.SelectedPage Is NavPageLinking Then
			PropertyGridTable.SelectedObject = Nothing
			iSave.Enabled = True
			iSaveAs.Enabled = True
			SetLinkingSplitter()
			UpdateSaveWithDataButtonState()

			iOpen.Hint = "Open a View"
			iSave.Hint = "Save the Current View"
			iSaveAs.Hint = "Save View with a different name"
			ResetToolStripMenuItem.Hint = "Reset " & GlobalVars.ApplicationName
			btnSearch.Caption = "Run View"
			btnSearch.Enabled = True

			' Report tables are built on entry to linking only while the progress bar is hidden
			' and the global created flag is still False. The field lists are then repopulated
			' from the view that RunInfo returns.
			If ProgressBar1.Visibility = BarItemVisibility.Never And
			   GlobalVars.VDMReportTablesCreated = False Then
				VDMLinking.CreateReportTables(GlobalVars.RunInfo.View, False, False)
				GlobalVars.RepopulateFields(GlobalVars.RunInfo.ReturnView(), False)
			End If

			GridCategory.Visible = False
			categoryCharting.Visible = False
			RibbonControl.SelectedPage = homeRibbonPage

		ElseIf NavigationFrameMain.SelectedPage Is NavPageStandardChart Then
			iSave.Enabled = True
			iSaveAs.Enabled = True
			UpdateSaveWithDataButtonState()

			iOpen.Hint = "Open a View"
			iSave.Hint = "Save the Current View"
			iSaveAs.Hint = "Save View with a different name"
			ResetToolStripMenuItem.Hint = "Reset " & GlobalVars.ApplicationName
			btnSearch.Caption = "Run View"
			btnSearch.Enabled = True

			RibbonControl.SelectedPage = homeRibbonPage
			categoryCharting.Visible = False
			GridCategory.Visible = False
			tcCharting.Visible = True

		ElseIf NavigationFrameMain.SelectedPage Is NavPageAdvChart Then
			iSave.Enabled = True
			iSaveAs.Enabled = True
			UpdateSaveWithDataButtonState()

			iOpen.Hint = "Open a View"
			iSave.Hint = "Save the Current View"
			iSaveAs.Hint = "Save View with a different name"
			ResetToolStripMenuItem.Hint = "Reset " & GlobalVars.ApplicationName
			btnSearch.Caption = "Run View"
			btnSearch.Enabled = True

			RibbonControl.SelectedPage = homeRibbonPage
			tcCharting.Visible = False
			ChartControl1.Visible = True
			GridCategory.Visible = False

		ElseIf NavigationFrameMain.SelectedPage Is NavPageViewOfViews Then
			' View of Views disables Run View and save-with-data, and relabels the open, save and
			' reset hints for VoV objects.
			iSaveWithData.Enabled = False
			categoryCharting.Visible = False
			GridCategory.Visible = False

			iOpen.Hint = "Select VoV"
			iSave.Hint = "Save VoV"
			iSaveAs.Hint = "Save VoV with a different name"
			ResetToolStripMenuItem.Hint = "Reset VoV Builder"
			btnSearch.Caption = "Run View"
			btnSearch.Enabled = False

		ElseIf NavigationFrameMain.SelectedPage Is NavPageFormulas Then
			iSave.Enabled = True
			iSaveAs.Enabled = True
			iSaveWithData.Enabled = False
			categoryCharting.Visible = False
			GridCategory.Visible = False

			iOpen.Hint = "Select Formula"
			iSave.Hint = "Save Formula"
			iSaveAs.Hint = "Save Formula with a different name"
			ResetToolStripMenuItem.Hint = "Reset Formula"
			btnSearch.Caption = "Run View"
			btnSearch.Enabled = True

			' The formula tree is rebuilt from scratch on each visit. Node 0 holds the report
			' fields and node 1 the grouped summary fields, each shown by the last dot-separated
			' part of its name, so "Orders.Customer.Name" appears as "Name". Any exception while
			' building is shown in a message box.
			Try
				tvFormulas.Nodes.Clear()
				With tvFormulas
					.BeginUpdate()
					.Nodes.Add("Details")
					.Nodes.Add("Summary")
					For i = 0 To lstReportFields.Items.Count - 1
						Dim fieldParts() As String = lstReportFields.Items(i).Value.Split({"."}, StringSplitOptions.RemoveEmptyEntries)
						.Nodes(0).Nodes.Add(fieldParts(fieldParts.Count - 1))
					Next
					For i = 0 To GlobalVars.VDMCSGroupedFieldsName.Count - 1
						Dim groupParts() As String = GlobalVars.VDMCSGroupedFieldsName(i).Value.Split({"."}, StringSplitOptions.RemoveEmptyEntries)
						.Nodes(1).Nodes.Add(groupParts(groupParts.Count - 1))
					Next
					.EndUpdate()
				End With
			Catch ex As Exception
				' EndUpdate is repeated here so a failure part-way through does not leave the
				' tree's painting suspended.
				tvFormulas.EndUpdate()
				MsgBox("Error building formula list. " & ex.Message)
			End Try

		ElseIf NavigationFrameMain.SelectedPage Is NavPageDetails Then
			' Usage counters are bumped once for each visit to the page.
			GlobalVars.Usage.Detail += 1
			SetDefaultPageTexts()
			GridCategory.Visible = True
			RibbonControl.SelectedPage = RbnPageGridOptions
			RbnPageGroupGrid.Visible = True
			RbnPageGridGrouping.Visible = True
			RbnPageGridColumns.Visible = True
			btnSearch.Enabled = True

			' The VoV view selector is shown only for a VoV that builds a dataset with no source
			' tables and no union-all. An unselected selector is set to its first entry so that a
			' view is chosen.
			If GlobalVars.RunInfo.IsVoV = True AndAlso
				(GlobalVars.RunInfo.VoV.VoVOption = "BuildDataSet" And
					GlobalVars.RunInfo.VoV.VDMSourceTables.Count = 0 And
					GlobalVars.RunInfo.VoV.VoVSettings.UnionAll = False) Then

				If CmbVoVViews.SelectedIndex = -1 Then
					CmbVoVViews.SelectedIndex = 0
				End If

				CmbVoVViews.BringToFront()
				CmbVoVViews.Visible = True

			End If

			If GlobalVars.RunInfo.View.TransposeDetail = True Then
				CmbTransposedDetails.Visible = True
			Else
				CmbTransposedDetails.Visible = False
			End If

			If GlobalVars.RunInfo.MultiQuery = True Then
				CmbMultiQuery.Visible = True
			Else
				CmbMultiQuery.Visible = False
			End If

			Dim i As Integer

			' The grid chooser lists each view in the results grid's view collection. When that
			' collection is empty, the main view's name is the only entry. The bar item is set to
			' the main view in both cases.
			CmbGrids.Items.Clear()
			For i = 0 To dvgReportResults.ViewCollection.Count - 1
				CmbGrids.Items.Add(dvgReportResults.ViewCollection(i).Name)
			Next i
			If dvgReportResults.ViewCollection.Count = 0 Then
				CmbGrids.Items.Add(dvgReportResults.MainView.Name)
			End If

			BarEditItemCmbGrid.EditValue = dvgReportResults.MainView.Name

			UpdateRenameGridButtonState()

		ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then
			GlobalVars.Usage.Summary += 1
			SetDefaultPageTexts()
			GridCategory.Visible = True
			RibbonControl.SelectedPage = RbnPageGridOptions
			RbnPageGroupGrid.Visible = True
			RbnPageGridGrouping.Visible = True
			RbnPageGridColumns.Visible = True
			btnSearch.Enabled = True

			' Same VoV, transpose and multi-query handling as the Details page, but using the
			' summary grid and the summary transpose flag.
			If GlobalVars.RunInfo.IsVoV = True AndAlso (GlobalVars.RunInfo.VoV.VoVOption = "BuildDataSet" And GlobalVars.RunInfo.VoV.VDMSourceTables.Count = 0 And GlobalVars.RunInfo.VoV.VoVSettings.UnionAll = False) Then
				If CmbVoVViews.SelectedIndex = -1 Then
					CmbVoVViews.SelectedIndex = 0
				End If
				CmbVoVViews.BringToFront()
				CmbVoVViews.Visible = True
			End If

			If GlobalVars.RunInfo.View.TransposeSummary = True Then
				CmbTransposedSummary.Visible = True
			Else
				CmbTransposedSummary.Visible = False
			End If

			If GlobalVars.RunInfo.MultiQuery = True Then
				CmbMultiQuery.Visible = True
			Else
				CmbMultiQuery.Visible = False
			End If

			Dim i As Integer

			CmbGrids.Items.Clear()
			For i = 0 To dvgSummary.ViewCollection.Count - 1
				CmbGrids.Items.Add(dvgSummary.ViewCollection(i).Name)
			Next i
			If dvgSummary.ViewCollection.Count = 0 Then
				CmbGrids.Items.Add(dvgSummary.MainView.Name)
			End If

			BarEditItemCmbGrid.EditValue = dvgSummary.MainView.Name

			UpdateRenameGridButtonState()


		ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then
			' The pivot page hides the grid grouping and column ribbon pages and leaves the grid
			' chooser empty.
			GlobalVars.Usage.PivotGrid += 1
			SetDefaultPageTexts()
			GridCategory.Visible = True
			RbnPageGroupGrid.Visible = False
			RbnPageGridGrouping.Visible = False
			RbnPageGridColumns.Visible = False
			CmbGrids.Items.Clear()
			btnSearch.Enabled = True
		ElseIf NavigationFrameMain.SelectedPage Is NavPageNotes Then
			GlobalVars.Usage.Notes += 1
			SetDefaultPageTexts()
			RbnPageCatNotes.Visible = True
			btnSearch.Enabled = True
			RibbonControl.SelectedPage = RbnPageNotes
		ElseIf NavigationFrameMain.SelectedPage Is NavPageTotals Then
			btnSearch.Enabled = True
			SetDefaultPageTexts()

		ElseIf NavigationFrameMain.SelectedPage Is NavPageAdvQuery Then
			GlobalVars.Usage.AdvQuery += 1
			iSave.Enabled = True
			iSaveAs.Enabled = True
			UpdateSaveWithDataButtonState()

			iOpen.Hint = "Open a View"
			iSave.Hint = "Save the Current View"
			iSaveAs.Hint = "Save View with a different name"
			ResetToolStripMenuItem.Hint = "Reset " & GlobalVars.ApplicationName
			btnSearch.Caption = "Run View"
			btnSearch.Enabled = True

			' suppressAdvancedQueryRibbonSelection lets the page be shown without changing the
			' selected ribbon page. Otherwise home is selected first, then the advanced-query
			' options page that was just made visible.
			If Not suppressAdvancedQueryRibbonSelection Then
				RibbonControl.SelectedPage = homeRibbonPage
			End If

			categoryCharting.Visible = False
			GridCategory.Visible = False
			rbnPageAdvQueryOptions.Visible = True

			If Not suppressAdvancedQueryRibbonSelection Then
				RibbonControl.SelectedPage = rbnPageAdvQueryOptions
			End If
		ElseIf NavigationFrameMain.SelectedPage Is NavPageAddOns Then
			SetDefaultPageTexts()
			btnSearch.Enabled = True
		ElseIf NavigationFrameMain.SelectedPage Is NavPageViewParameters Then
			btnSearch.Enabled = True
			' The parameter list box gets entries added only when its count differs from the
			' view's parameter count. The outer loop walks order positions 1 to n. For each
			' position, the inner loop adds the first parameter whose Order equals that position
			' and whose name, with question marks removed, is not yet listed. So "?B" (Order 2)
			' and "?A" (Order 1) are added as A then B.
			Dim VI As ViewInfo = GlobalVars.RunInfo.ReturnView()
			If ViewParameterListbox.Items.Count <> VI.Parameters.Count Then
				For i = 0 To VI.Parameters.Count - 1
					For VPI = 0 To VI.Parameters.Count - 1
						Dim VP As ViewParameter = VI.Parameters(VPI)
						If ViewParameterListbox.Items.Contains(VP.Name.Replace("?", "")) = False AndAlso (i + 1) = VP.Order Then
							Dim VPStr As String = VP.Name.Replace("?", "")
							If VP Is Nothing Then
								VP = New ViewParameter With {
									.Name = VP.Name,
									.Order = i + 1
								}
							End If
							ViewParameterListbox.Items.Add(VPStr)
							Exit For
						End If
					Next
				Next
			End If
			For i = 0 To VI.Parameters.Count - 1
				Dim VP As ViewParameter = VI.Parameters(i)
				If VP Is Nothing Then
					VP = New ViewParameter With {
						.Name = VP.Name,
						.Order = i + 1
					}
				End If
			Next

			' A stored page count of zero is shown as 1.
			If VI.NumberOfParameterPages = 0 Then
				txtNumberOfParameterPages.EditValue = 1
			Else
				txtNumberOfParameterPages.EditValue = VI.NumberOfParameterPages
			End If

			SetDefaultPageTexts()
			' Runs only when no parameter is in the grid. It clears the preview area, then loads
			' the first parameter whose stripped name matches the list box selection into the grid
			' and renders it with CreateParameter.
			If ParameterGrid.SelectedObject Is Nothing Then
				ParameterScrollableControl.Controls.Clear()
				For Y = 0 To VI.Parameters.Count - 1
					Dim VP As ViewParameter = VI.Parameters(Y)
					If VP.Name.Replace("?", "") = ViewParameterListbox.SelectedItem Then
						ParameterGrid.SelectedObject = VP
						CreateParameter(VP)
						Exit For
					End If
				Next
			End If
		Else
			btnSearch.Enabled = True
			SetDefaultPageTexts()
		End If

		' Header layout is refreshed after every page switch, after the branch-specific visibility
		' changes.
		UpdateTablesFieldsHeaderLayout()

	End Sub

	''' <summary>
	''' Adds the Edit Knowledge item once, at run time only (never in the designer), and only when
	''' the ribbon and both popup menus exist. Its id comes from MaxItemId, which is then
	''' incremented so later items get a different id. The item starts hidden and is linked into
	''' both menus, starting a new group in each.
	''' </summary>
	Private Sub SetupKnowledgeEditing()

		If ComponentModel.LicenseManager.UsageMode <> ComponentModel.LicenseUsageMode.Designtime Then

			If Me.editKnowledgeBarItem Is Nothing AndAlso Me.RibbonControl IsNot Nothing AndAlso PMDatabase IsNot Nothing AndAlso PMTable IsNot Nothing Then

				editKnowledgeBarItem = New DevExpress.XtraBars.BarButtonItem()
				editKnowledgeBarItem.Caption = "Edit Knowledge (Beta)"
				editKnowledgeBarItem.Id = RibbonControl.MaxItemId
				editKnowledgeBarItem.Name = "BtnEditKnowledge"
				editKnowledgeBarItem.Visibility = BarItemVisibility.Never

				' The image is assigned only when the image index falls inside the collection.
				If ImageCollection1 IsNot Nothing AndAlso ImageCollection1.Images.Count > ParameterLibraryRenameMenuImageIndex Then
					editKnowledgeBarItem.ImageOptions.Image = ImageCollection1.Images(ParameterLibraryRenameMenuImageIndex)
				End If

				RibbonControl.MaxItemId += 1
				RibbonControl.Items.Add(editKnowledgeBarItem)

				PMDatabase.ItemLinks.Add(editKnowledgeBarItem, True)
				PMTable.ItemLinks.Add(editKnowledgeBarItem, True)

				AddHandler editKnowledgeBarItem.ItemClick, AddressOf BtnEditKnowledge_ItemClick

			End If
		End If
	End Sub

	''' <summary>
	''' Resets the ribbon to the shared view-editing state: save buttons on, view hints, the Run
	''' View caption, home page selected, and the chart, grid, advanced-query and notes categories
	''' hidden. It leaves btnSearch.Enabled alone. Callers that need the grid or notes category make
	''' it visible again after calling this, as the Details and Notes branches do.
	''' </summary>
	Private Sub SetDefaultPageTexts()
		iSave.Enabled = True
		iSaveAs.Enabled = True
		UpdateSaveWithDataButtonState()

		iOpen.Hint = "Open a View"
		iSave.Hint = "Save the Current View"
		iSaveAs.Hint = "Save View with a different name"
		ResetToolStripMenuItem.Hint = "Reset " & GlobalVars.ApplicationName
		btnSearch.Caption = "Run View"

		RibbonControl.SelectedPage = homeRibbonPage
		categoryCharting.Visible = False
		GridCategory.Visible = False

		rbnPageAdvQueryOptions.Visible = False
		RbnPageCatNotes.Visible = False
	End Sub

#End Region

#Region "Classes and Variables"

	''' <summary>
	''' A left click selects the link under the cursor, or clears the selection when there is none,
	''' then repaints and shows the selection in the link grid. HighLight changes only when a link
	''' was hit. A right click on a link opens a one-off menu whose Remove Link action uses
	''' Removingtable and RemovingLink set here. BeginInvoke defers the menu's disposal until after
	''' its own Closed event has finished.
	''' </summary>
	Private Sub PanelLinking_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PanelLinking.MouseClick

		Try
			Dim VDMT As VDMTable = Nothing
			Dim L As VDMTableLink = ReturnLinkingLinkAt(e.Location, VDMT)

			Select Case e.Button

				Case MouseButtons.Left

					SelectedLink = L

					If SelectedLink IsNot Nothing Then
						HighLight = SelectedLink.Type
					End If

					RepaintLinkingSurface(False)
					PropertyGridLink.SelectedObject = SelectedLink
					PropertyGridLink.Refresh()

				Case MouseButtons.Right

					If L IsNot Nothing Then
						Dim RightClickMenu As New System.Windows.Forms.ContextMenuStrip()
						AddHandler RightClickMenu.Closed, Sub(s, a) BeginInvoke(New MethodInvoker(AddressOf RightClickMenu.Dispose))
						Removingtable = VDMT
						RemovingLink = L
						RightClickMenu.Items.Add("Remove Link", Nothing, AddressOf RemoveGraphicalLink)
						RightClickMenu.Show(PanelLinking, e.Location)
					End If

			End Select

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' A double click on a link selects it and opens the join-type menu, whose five choices are
	''' wired to the join update handlers. Failures are written to the log rather than shown.
	''' </summary>
	Private Sub PanelLinking_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PanelLinking.MouseDoubleClick

		Try

			Dim VDMT As VDMTable = Nothing
			Dim L As VDMTableLink = ReturnLinkingLinkAt(e.Location, VDMT)

			If L IsNot Nothing Then

				SelectedLink = L

				CreateLinkingJoinMenu(AddressOf VDMUpdateJoinImplicit, AddressOf VDMUpdateJoinEqual, AddressOf VDMUpdateJoinFull, AddressOf VDMUpdateLeftJoin, AddressOf VDMUpdateRightJoin).Show(PanelLinking, e.Location)

			End If

		Catch ex As Exception
			GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error updating link. " & ex.Message, False, "", "Error", 3140, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
		End Try

	End Sub

	''' <summary>
	''' Hit-tests the stored link paths with a wide pen, so a click near a thin line still counts.
	''' The pen width is the larger of 14 and DpiPx(12, PanelLinking). Tables and their links are
	''' searched in order, the first hit wins, and sourceTable receives its owning table. Links with
	''' no Path are skipped, and Nothing comes back when there is no view, no source tables or no
	''' hit.
	''' </summary>
	Private Function ReturnLinkingLinkAt(location As Point, Optional ByRef sourceTable As VDMTable = Nothing) As VDMTableLink
		If GlobalVars.RunInfo Is Nothing OrElse GlobalVars.RunInfo.View Is Nothing OrElse GlobalVars.RunInfo.View.VDMSourceTables Is Nothing Then Return Nothing

		Dim tolerance As Single = Math.Max(14.0F, CSng(DpiPx(12, PanelLinking)))

		Using pen As New Pen(Color.Black, tolerance)
			For t As Integer = 0 To GlobalVars.RunInfo.View.VDMSourceTables.Count - 1
				For Each link As VDMTableLink In GlobalVars.RunInfo.View.VDMSourceTables(t).Links
					If link.Path IsNot Nothing AndAlso link.Path.IsOutlineVisible(location, pen) Then
						sourceTable = GlobalVars.RunInfo.View.VDMSourceTables(t)
						Return link
					End If
				Next
			Next
		End Using

		Return Nothing
	End Function

	''' <summary>
	''' Draws a chevron: two lines meet at (16, 12), coming from (6, 4) and (6, 20). Each x is
	''' multiplied by widthscale and each y by heightscale, so with both scales at 1.5 the tip lands
	''' at (24, 18).
	''' </summary>
	Private Sub AddButtonPaint(sender As Object, e As PaintEventArgs)

		Using blackPen As New System.Drawing.Pen(Brushes.Black, 2 * GlobalVars.heightscale)

		e.Graphics.SmoothingMode = SmoothingMode.HighQuality

		e.Graphics.DrawLine(blackPen, New Point(16 * GlobalVars.widthscale, 12 * GlobalVars.heightscale), New Point(6 * GlobalVars.widthscale, 4 * GlobalVars.heightscale))
		e.Graphics.DrawLine(blackPen, New Point(16 * GlobalVars.widthscale, 12 * GlobalVars.heightscale), New Point(6 * GlobalVars.widthscale, 20 * GlobalVars.heightscale))
		End Using

	End Sub

	''' <summary>
	''' Same pen and smoothing as AddButtonPaint. Here three lines meet at (16, 10): two slanted
	''' strokes, plus a horizontal shaft starting from (4, 10).
	''' </summary>
	Private Sub AddIndividualButtonPaint(sender As Object, e As PaintEventArgs)

		Using blackPen As New System.Drawing.Pen(Brushes.Black, 2 * GlobalVars.heightscale)

		e.Graphics.SmoothingMode = SmoothingMode.HighQuality

		e.Graphics.DrawLine(blackPen, New Point(16 * GlobalVars.widthscale, 10 * GlobalVars.heightscale), New Point(10 * GlobalVars.widthscale, 5 * GlobalVars.heightscale))
		e.Graphics.DrawLine(blackPen, New Point(16 * GlobalVars.widthscale, 10 * GlobalVars.heightscale), New Point(10 * GlobalVars.widthscale, ParameterLibraryDeleteMenuImageIndex * GlobalVars.heightscale))
		e.Graphics.DrawLine(blackPen, New Point(16 * GlobalVars.widthscale, 10 * GlobalVars.heightscale), New Point(4 * GlobalVars.widthscale, 10 * GlobalVars.heightscale))
		End Using

	End Sub

#End Region

End Class
