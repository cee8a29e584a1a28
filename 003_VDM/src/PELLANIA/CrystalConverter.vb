' Reads a Crystal Reports file, copies its data model into the application's shared view and main
' form, and rebuilds Crystal areas, sections and objects as DevExpress report bands and controls.
' ConvertInternal loads the document, and ReadReportProperties copies the used tables, join links,
' used fields, the record selection formula and the parameters into Globals.ViewManager and
' PELLANIAMain. ConvertParameterFields then turns report parameters into TargetReport parameters.
' The band helpers share reportSectionToBandMap, paramDic, the query cache and postponedActions,
' so parameters must exist before field objects bind to them, and cross-band end points can be
' resolved only after every section has a band. With Option Compare Text, every = and <> string
' comparison here ignores case, while String.Replace, String.Contains, ArrayList.Contains and
' dictionary lookups stay case-sensitive.
Option Compare Text

Imports System.Collections.Generic
Imports System.Drawing.Printing
Imports DevExpress.DataAccess.Sql
Imports DevExpress.Drawing
Imports DevExpress.Office.Utils
Imports DevExpress.Printing.Core
Imports DevExpress.Utils
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Import
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI
Imports PELLANIA
Imports CRENGINE = CrystalDecisions.CrystalReports.Engine
Imports CRENGINExt = CrystalDecisions.ReportAppServer.DataDefModel
Imports CRENGINEaPP = CrystalDecisions.ReportAppServer.Controllers
Imports CRREPDEF = CrystalDecisions.ReportAppServer.ReportDefModel
Imports SCR = CrystalDecisions.Shared

Namespace PELLANIA
	Partial Public Class CrystalConverter
		Inherits ExternalConverterBase
		''' <summary>
		''' Runs once per process, before the first use of the type: it calls the shared
		''' assembly-resolve subscription, then creates and disposes a throwaway ReportDocument so
		''' the Crystal engine is loaded early, and the Finally block repeats the subscription even
		''' if that construction throws.
		''' </summary>
		Shared Sub New()
			ConverterBase.SubscribeAssemblyResolveEventStatic()
			Try
				Using doc = New CRENGINE.ReportDocument()
				End Using
			Finally
				ConverterBase.SubscribeAssemblyResolveEventStatic()
			End Try
		End Sub

		Public Shared ReadOnly Property FilterString As String
			Get
				' The filter text for file dialogs comes from the base class's external key table;
				' the number is only a lookup key.
				Return GetExternalFilterString(2043)
			End Get
		End Property

		Public Sub New()
		End Sub

		#Region "Debug"
		''' <summary>
		''' Entry point for one file: the document is loaded and kept open for the whole Using
		''' block, because both passes below read live engine collections from it.
		''' </summary>
		Protected Overrides Sub ConvertInternal(ByVal fileName As String)
			Tracer.TraceInformation(GetExternalNameKey(), Constants.StartMessage)
			Dim debug As Boolean = False
			Try
				Using report As New CRENGINE.ReportDocument()
					report.Load(fileName)

					' Fills the shared view and form first; parameter conversion comes second and
					' reads the same open document.
					ReadReportProperties(report)
					ConvertParameterFields(report.ParameterFields, report.Database.Tables)
				End Using
			Catch ex As Exception
				' Rethrows unchanged, so load or conversion errors reach the caller with their
				' original stack.
				Throw
			End Try
		End Sub
		''' <summary>
		''' Copies what the Crystal report actually uses into Globals.ViewManager.View, in this
		''' order: tables, then links (which need the tables), then used fields, then the selection
		''' formula, then parameters.
		''' </summary>
		Private Sub ReadReportProperties(ByVal crRep As CRENGINE.ReportDocument)
			Dim reportClientDoc As CrystalDecisions.ReportAppServer.ClientDoc.ISCDReportClientDocument = crRep.ReportClientDocument

			' The count comes from the client document's table list, but the body indexes
			' crRep.Database.Tables with the same i, so both collections must list the same tables
			' in the same order.
			For i As Integer = 0 To DirectCast(DirectCast(DirectCast(reportClientDoc.DatabaseController, CRENGINEaPP.ISCRDatabaseController).Database, CRENGINExt.ISCRDatabase).Tables, CRENGINExt.ISCRTables).Count - 1
				' Only tables with a used field, or tables that are the source of some link, are
				' copied; unused lookup tables are skipped.
				If IsRptTableInReport(crRep.Database.Tables(i), crRep) Then
					Dim newTable As New PELLANIATable()
					' The Crystal table name becomes the alias, and the qualified name from the
					' client document becomes TableName and TablePrefix.
					newTable.TableAlias = crRep.Database.Tables(i).Name
					SetTableNameAndPrefix(newTable, (CType(DirectCast(DirectCast(reportClientDoc.DatabaseController, CRENGINEaPP.ISCRDatabaseController).Database, CRENGINExt.ISCRDatabase).Tables, CRENGINExt.ISCRTables)(i)).QualifiedName)
					' Deduplicates by alias, compared without case because of Option Compare Text,
					' so a second table with the same alias is not added again.
					If Not IsTableInView(newTable) Then
						Globals.ViewManager.View.ReportTables.Add(newTable)
					End If
				End If
			Next
			' Refreshes the view after all tables are in and before links are attached to them.
			ViewHelper.RefreshView(Globals.ViewManager.View, True, False)

			' Links
			For i As Integer = 0 To crRep.Database.Links.Count - 1
				' Skips links whose destination table contributes nothing, as decided by
				' IsLinkUsed.
				If IsLinkUsed(crRep.Database.Links(i), crRep) Then
					Dim aLink As CRENGINE.TableLink = crRep.Database.Links(i)

					' A link over several field pairs becomes one PELLANIATableLink per pair, each
					' carrying the same join type; SourceFields and DestinationFields are read
					' with the same index, so both must have the same length.
					For ii As Integer = 0 To aLink.SourceFields.Count - 1
						Dim newLink As New PELLANIATableLink
						' The table pass adds every table that is a link source, and
						' GetTableByAlias finds it here by the source field's table name.
						Dim srcTable = GetTableByAlias(aLink.SourceFields(ii).TableName)
						Dim destTable = GetTableByAlias(aLink.DestinationFields(ii).TableName)

						newLink.SourceTable = aLink.SourceFields(ii).TableName
						newLink.SourceField = aLink.SourceFields(ii).Name
						newLink.DestinationTable = aLink.DestinationFields(ii).TableName
						newLink.DestinationField = aLink.DestinationFields(ii).Name

						' Only the three listed join kinds set Type; any other join kind leaves
						' Type at its default.
						Select Case aLink.JoinType
							Case SCR.LinkJoinType.Equal
								' An Equal join in the engine object is further split using the
								' client document's link at the same index i: one specific join
								' enum value gives a full outer join, and anything else gives an
								' inner join.
								If DirectCast(DirectCast(DirectCast(reportClientDoc.Database, CRENGINExt.ISCRDatabase).TableLinks, CRENGINExt.ISCRTableLinks)(i), CRENGINExt.ISCRTableLink).JoinType = CType(3, CRENGINExt.CrTableJoinTypeEnum) Then
									newLink.Type = "full outer join"
								Else
									newLink.Type = "inner join"
								End If
							Case SCR.LinkJoinType.LeftOuter
								newLink.Type = "left outer join"
							Case SCR.LinkJoinType.RightOuter
								newLink.Type = "right outer join"
						End Select
						' Each source table is registered once in PELLANIASourceTables, however
						' many links start from it.
						If Globals.ViewManager.View.PELLANIASourceTables.Contains(srcTable) = False Then
							Globals.ViewManager.View.PELLANIASourceTables.Add(srcTable)
						End If
						' Links hang off their source table, so the destination side is known only
						' through the link's DestinationTable and DestinationField text.
						srcTable.Links.Add(newLink)
					Next ii

				End If
			Next
			' Fields and parameters below go into the view returned by ReturnView, while table
			' lookups still read View.ReportTables.
			Dim v As ViewInfo = Globals.ViewManager.ReturnView()
			For i As Integer = 0 To crRep.Database.Tables.Count - 1
				For ii As Integer = 0 To crRep.Database.Tables(i).Fields.Count - 1
					Dim rptFld = crRep.Database.Tables(i).Fields(ii)
					' Only fields the report uses (UseCount above zero) are listed; the same index
					' i again pairs engine tables with client document tables.
					If rptFld.UseCount > 0 Then
						' The list item's value is the qualified table name plus the field name,
						' for example "dbo.Orders" and "Qty" give "dbo.Orders.Qty".
						Dim f As DevExpress.XtraEditors.Controls.ImageListBoxItem = New DevExpress.XtraEditors.Controls.ImageListBoxItem With {
						.Value = reportClientDoc.DatabaseController.Database.Tables(i).QualifiedName & "." & rptFld.Name
						}
						Dim splitted() As String
						With f
							' Splitting "dbo.Orders" on "." gives tblname "Orders"; a name without
							' a dot is used whole.
							splitted = Split(reportClientDoc.DatabaseController.Database.Tables(i).QualifiedName, ".")
							Dim tblname As String = ""
							If splitted.Count > 1 Then
								tblname = splitted(1)
							Else
								tblname = reportClientDoc.DatabaseController.Database.Tables(i).QualifiedName
							End If
							' The icon's data type is looked up by alias first and then by table
							' name; when neither lookup finds the field, the item keeps its
							' default image index.
							Dim realfield As PELLANIAField = GetFieldFromList(GetTableByAlias(crRep.Database.Tables(i).Name), rptFld.Name)
							If realfield Is Nothing Then
								realfield = GetFieldFromList(GetTableByName(tblname), rptFld.Name)
							End If
							If Not realfield Is Nothing Then .ImageOptions.ImageIndex = realfield.DataTypeIndex
						End With
						Dim aField As New ReportField
						aField.Field = rptFld.Name
						' Schema and Table come from the same split, for example "dbo" and
						' "Orders"; an undotted name leaves Schema unset and puts the whole name
						' in Table.
						If splitted.Count > 1 Then
							aField.Schema = splitted(0)
							aField.Table = splitted(1)
						Else
							aField.Table = reportClientDoc.DatabaseController.Database.Tables(i).QualifiedName
						End If

						aField.Connection = Globals.ConnectionManager.SelectedConnection
						aField.Type = GetExternalNameKey(2086)
						v.ReportFields.Add(aField)
						' The same field is added both to the view's ReportFields and to the main
						' form's field list, so the two stay in step.
						PELLANIAMain.lstReportFields.Items.Add(f)
					End If
				Next
			Next
			' An empty selection formula leaves the filter box and the advanced-filtering check
			' box untouched.
			If crRep.DataDefinition.RecordSelectionFormulaRaw.ToString <> "" Then
				Dim formula As String = crRep.DataDefinition.RecordSelectionFormulaRaw
				Dim hashsels As New ArrayList
				For i = 0 To crRep.DataDefinition.ParameterFields.Count - 1
					' A parameter's formula name such as "{?MinQty}" is stripped to "MinQty"
					' before it is searched in the formula text.
					Dim hashedItem As String = crRep.DataDefinition.ParameterFields(i).FormulaName.Replace("{?", "")
					hashedItem = hashedItem.Replace("}", "")
					' hashsels stops a parameter that appears twice in ParameterFields from being
					' suffixed twice, which would give "MinQty::".
					If Not IsParameterAddedToFilter(hashedItem, hashsels) Then
						' Every occurrence of the name gets a colon appended; for example
						' "{Orders.Qty} > {?MinQty}" becomes "{Orders.Qty} > {?MinQty:}", and
						' SQLFilterStatement then strips "{?" and "}" to give "{Orders.Qty >
						' MinQty:".
						formula = formula.Replace(hashedItem, hashedItem & ":")
						hashsels.Add(hashedItem)
					End If
				Next
				PELLANIAMain.txtFilterStatement.Text = SQLFilterStatement(formula)
				PELLANIAMain.chkAdvFiltering.Checked = True
			End If
			' Order numbers start at 1 and advance only for parameters that are actually added, so
			' they stay consecutive.
			Dim position As Integer = 1
			For i = 0 To crRep.DataDefinition.ParameterFields.Count - 1
				Dim hashedItem As String = crRep.DataDefinition.ParameterFields(i).FormulaName.Replace("{?", "")
				hashedItem = hashedItem.Replace("}", "")
				Dim parm As ViewParameter = New ViewParameter
				' Builds the view's parameter name: "{?Start_Date}" becomes "Start_Date", then
				' "Start Date", then ":Start Date:".
				Dim pName As String = hashedItem.Replace(":", "")
				pName = pName.Replace("_", " ")
				pName = ":" & pName & ":"
				parm.Name = pName
				parm.Type = GetExternalNameKey(1947)
				' Both conditions are evaluated, because VB's And does not short-circuit; a
				' parameter is skipped when its name is already in the view (without case) or when
				' its upper-cased formula name contains the key text looked up here.
				If Not checkIfParameterExistsInView(parm) And Not crRep.DataDefinition.ParameterFields(i).FormulaName.ToUpper.Contains(GetExternalNameKey(2091)) Then
					parm.Order = position
					position += 1
					v.Parameters.Add(parm)
				End If
			Next
		End Sub
		''' <summary>
		''' A table counts as used when any of its fields has a nonzero UseCount, or when it is the
		''' source table of any link in the report.
		''' </summary>
		Private Function IsRptTableInReport(ByVal table As CRENGINE.Table, ByVal crRep As CRENGINE.ReportDocument) As Boolean
			For i = 0 To table.Fields.Count - 1
				Dim rptFld = table.Fields(i)
				If rptFld.UseCount > 0 Then
					Return True
				End If
			Next
			For i = 0 To crRep.Database.Links.Count - 1
				If crRep.Database.Links(i).SourceTable.Name = table.Name Then
					Return True
				End If
			Next
			Return False
		End Function
		''' <summary>
		''' A link is used when its destination table has a used field, or when that destination is
		''' itself the source of another link; in a chain A to B to C where B has no used fields, A
		''' to B still counts because B links on to C.
		''' </summary>
		Private Function IsLinkUsed(ByVal link As CRENGINE.TableLink, ByVal crRep As CRENGINE.ReportDocument) As Boolean
			For i = 0 To link.DestinationTable.Fields.Count - 1
				Dim rptFld = link.DestinationTable.Fields(i)
				If rptFld.UseCount > 0 Then
					Return True
				End If
			Next
			For i = 0 To crRep.Database.Links.Count - 1
				If crRep.Database.Links(i).SourceTable.Name = link.DestinationTable.Name Then
					Return True
				End If
			Next
			Return False
		End Function
		''' <summary>
		''' For "sales.Orders" this gives TablePrefix "sales" and TableName "sales.Orders"; the full
		''' qualified name is kept as TableName, and only the first segment becomes the prefix.
		''' </summary>
		Private Sub SetTableNameAndPrefix(ByVal newTable As PELLANIATable, ByVal fName As String)
			If fName.Contains(".") Then
				Dim tmp() As String = Split(fName, ".")
				newTable.TablePrefix = tmp(0)
				newTable.TableName = fName
			Else
				newTable.TableName = fName
			End If

		End Sub
		''' <summary>
		''' Returns True on the first alias match; when nothing matches, the function ends without a
		''' Return and yields Boolean's default, False.
		''' </summary>
		Private Function IsTableInView(ByVal newTable As PELLANIATable) As Boolean
			For i As Integer = 0 To Globals.ViewManager.View.ReportTables.Count - 1
				If Globals.ViewManager.View.ReportTables(i).TableAlias = newTable.TableAlias Then
					Return True
				End If
			Next
		End Function
		''' <summary>
		''' Linear search by alias, compared without case; returns Nothing when no table has that
		''' alias.
		''' </summary>
		Private Function GetTableByAlias(ByVal tbl As String) As PELLANIATable
			For i As Integer = 0 To Globals.ViewManager.View.ReportTables.Count - 1
				If Globals.ViewManager.View.ReportTables(i).TableAlias = tbl Then
					Return Globals.ViewManager.View.ReportTables(i)
				End If
			Next
			Return Nothing
		End Function
		''' <summary>
		''' ArrayList.Contains uses Object.Equals, so this check is case-sensitive, unlike the =
		''' comparisons elsewhere; with no match the function returns the default False.
		''' </summary>
		Private Function IsParameterAddedToFilter(ByVal fld As String, ByVal lst As ArrayList) As Boolean
			If lst.Contains(fld) Then
				Return True
			End If
		End Function
		''' <summary>
		''' Looks in the view-of-views when ViewManager is in that mode and in the plain view
		''' otherwise, matching names without case and returning False when none matches.
		''' </summary>
		Private Function checkIfParameterExistsInView(ByVal param As ViewParameter) As Boolean
			Dim v As ViewInfo
			If Globals.ViewManager.IsVoV Then
				v = Globals.ViewManager.VoV
			Else
				v = Globals.ViewManager.View
			End If

			For i As Integer = 0 To v.Parameters.Count - 1
				If v.Parameters(i).Name = param.Name Then
					Return True
				End If
			Next
		End Function
		''' <summary>
		''' Compares against TableName, which SetTableNameAndPrefix stores as the full qualified
		''' name; returns Nothing on no match.
		''' </summary>
		Private Function GetTableByName(ByVal tbl As String) As PELLANIATable
			For i As Integer = 0 To Globals.ViewManager.View.ReportTables.Count - 1
				If Globals.ViewManager.View.ReportTables(i).TableName = tbl Then
					Return Globals.ViewManager.View.ReportTables(i)
				End If
			Next
			Return Nothing
		End Function
		''' <summary>
		''' Accepts Nothing for the table, so the caller can chain it directly onto GetTableByAlias
		''' or GetTableByName.
		''' </summary>
		Private Function GetFieldFromList(ByVal tbl As PELLANIATable, ByVal fld As String) As PELLANIAField
			If tbl Is Nothing Then Return Nothing
			For i As Integer = 0 To tbl.Fields.Count - 1
				If tbl.Fields(i).FieldName = fld Then
					Return tbl.Fields(i)
				End If
			Next
			Return Nothing
		End Function
		''' <summary>
		''' Rewrites Crystal selection text toward the application's filter syntax using ordinal,
		''' case-sensitive replacements: "AND" becomes "And" and "&lt;&gt;" becomes "Is Not", but
		''' "and" in lower case is left as it is.
		''' </summary>
		Private Function SQLFilterStatement(ByVal crystalFilterStatement As String) As String
			crystalFilterStatement = crystalFilterStatement.Replace("{?", "")
			crystalFilterStatement = crystalFilterStatement.Replace("}", "")
			crystalFilterStatement = crystalFilterStatement.Replace("AND", "And")
			crystalFilterStatement = crystalFilterStatement.Replace("OR", "Or")
			crystalFilterStatement = crystalFilterStatement.Replace("<>", "Is Not")
			Dim dateCount As Integer = 0
			' Each pass rewrites one Date( call; the cap of 51 passes ends the loop when a pass
			' leaves the text unchanged, for example "Date(y, m, d)", which has no quote and is
			' returned as it is every time.
			Do While crystalFilterStatement.Contains("Date(") And dateCount <= 50
				crystalFilterStatement = RemoveFunctionFromString(crystalFilterStatement)
				dateCount += 1
			Loop
			Dim i As Integer = 0
			' The same bounded loop for DateSerial calls; ConvertDS returns its input unchanged
			' when it cannot rebuild the call, so without the cap such text would loop forever.
			Do While crystalFilterStatement.Contains("DateSerial") And i <= 50
				crystalFilterStatement = ConvertDS(crystalFilterStatement)
				i += 1
			Loop
			Return crystalFilterStatement
		End Function
		''' <summary>
		''' Turns "{?Name}" into "[Name]" and deletes every "And", matching case-sensitively.
		''' </summary>
		Private Function ConvertCrystalToXIFilter(ByVal crystalFilterStatement As String) As String
			crystalFilterStatement = crystalFilterStatement.Replace("{?", "[")
			crystalFilterStatement = crystalFilterStatement.Replace("}", "]")
			crystalFilterStatement = crystalFilterStatement.Replace("And", "")
			Return crystalFilterStatement
		End Function
		''' <summary>
		''' Takes the first DateSerial( call, splits what follows on commas, and replaces the call
		''' text rebuilt from the first three pieces with a quoted, trimmed 'a-b-c' value.
		''' </summary>
		Private Function ConvertDS(ByVal FuncStr As String) As String
			Try
				Dim str As String() = Split(FuncStr, "DateSerial(")
				Dim dtParts As String() = Split(str(1), ",")
				' The replacement happens only if the rebuilt call text is found verbatim; if it
				' is not, the string comes back unchanged.
				FuncStr = FuncStr.Replace("DateSerial(" & dtParts(0) & "," & dtParts(1) & "," & dtParts(2).Replace("'", "") & "')", "'" & Trim(dtParts(0)) & "-" & Trim(dtParts(1)) & "-" & Trim(dtParts(2).Replace("'", "")) & "'")
			Catch ex As Exception
				' Do Nothing...This is just incase the function Parameters end up being double nested...this makes sure it fails silently.
			End Try
			Return FuncStr
		End Function
		''' <summary>
		''' Takes the text after the first "Date(" up to the next single quote and replaces "Date("
		''' plus that text plus the quote with "(" plus that text, so the quote is dropped along
		''' with the function name.
		''' </summary>
		Private Function RemoveFunctionFromString(ByVal FuncStr As String) As String
			Try
				Dim str As String() = Split(FuncStr, "Date(")
				Dim dtParts As String() = Split(str(1), "'")
				Dim datePart As String = dtParts(0)
				FuncStr = FuncStr.Replace("Date(" & dtParts(0) & "'", "(" & datePart & "")
			Catch ex As Exception
				' Do Nothing...This is just incase the function Parameters end up being double nested...this makes sure it fails silently.
			End Try

			Return FuncStr
		End Function
		#End Region
		#Region "CopyEachReport"
		''' <summary>
		''' Applies Crystal group conditions and sort directions to the group header bands; group i
		''' must correspond to band i, so both come from report order.
		''' </summary>
		Private Sub ConvertDataDefinition(ByVal crDataDefinition As CRENGINE.DataDefinition,
			ByVal reportHeaderBands As IList(Of GroupHeaderBand))
			Dim ss As CRENGINE.Groups = crDataDefinition.Groups
			' Does nothing when there are no group header bands, or when the number of Crystal
			' groups and bands differ, so no band gets another group's field.
			If reportHeaderBands.Count = 0 Then Return
			If Not ss.Count = reportHeaderBands.Count Then Return
			' Walks from the last band to the first, so the bands are added to TargetReport.Bands
			' in reverse order.
			For i As Integer = reportHeaderBands.Count - 1 To 0 Step -1
				Dim info As New GroupField(ss(i).ConditionField.Name)
				' Takes the direction of the first sort field whose name matches the group's
				' condition field; when none matches, the GroupField keeps its default sort order.
				For Each item As CRENGINE.SortField In crDataDefinition.SortFields
					If item.Field.Name = ss(i).ConditionField.Name Then
						info.SortOrder = If(item.SortDirection = SCR.SortDirection.AscendingOrder, XRColumnSortOrder.Ascending, XRColumnSortOrder.Descending)
						Exit For
					End If
				Next
				reportHeaderBands(i).GroupFields.Add(info)
				TargetReport.Bands.Add(reportHeaderBands(i))
			Next
		End Sub
		''' <summary>
		''' Turns each group header area into a band through CreateBand, which also records its name
		''' in reportSectionToBandMap; ToList runs that conversion immediately.
		''' </summary>
		Private Function ConvertAreasToBands(ByVal crAreas As CRENGINE.Areas) As List(Of GroupHeaderBand)
			Return crAreas.Cast(Of CRENGINE.Area)().
				Where(Function(ara) CrConverterEnumConverter.GetReportBandType(ara.Kind) Is GetType(GroupHeaderBand)).
				Select(Function(ara) CreateBand(Of GroupHeaderBand)(GetOrCreateBandByType(Of GroupHeaderBand)(), ara)).
				ToList()
		End Function
		''' <summary>
		''' Converts every group footer area into a band, in area order, and adds them all at once.
		''' </summary>
		Private Sub ConvertSuppressedSectionsToBands(ByVal crAreas As CRENGINE.Areas)
			Dim items As GroupFooterBand() = crAreas.Cast(Of CRENGINE.Area)().
				Where(Function(ara) CrConverterEnumConverter.GetReportBandType(ara.Kind) Is GetType(GroupFooterBand)).
				Select(Function(ara) CreateBand(Of GroupFooterBand)(GetOrCreateBandByType(Of GroupFooterBand)(), ara)).
				ToArray()
			TargetReport.Bands.AddRange(items)
		End Sub
		''' <summary>
		''' Margins takes left, right, top, bottom; each twips value is converted on its own, for
		''' example 720 twips gives 50 hundredths of an inch.
		''' </summary>
		Private Shared Function MapMargins(ByVal crMargins As SCR.PageMargins) As Margins
			Return New Margins(TwipsToGraphicsUnits(crMargins.leftMargin), TwipsToGraphicsUnits(crMargins.rightMargin), TwipsToGraphicsUnits(crMargins.topMargin), TwipsToGraphicsUnits(crMargins.bottomMargin))
		End Function
		Private Sub ConvertPrintOptions(ByVal crPrintOptions As CRENGINE.PrintOptions)
			TargetReport.PaperKind = CrConverterEnumConverter.GetPaperKind(crPrintOptions.PaperSize)
			' Only a custom paper kind needs an explicit size: the page is content plus margins,
			' for example 12240 plus 720 plus 720 twips gives 850 + 50 + 50 = 900, with each term
			' rounded separately.
			If TargetReport.PaperKind = DevExpress.Drawing.Printing.DXPaperKind.Custom Then
				TargetReport.PageHeight = TwipsToGraphicsUnits(crPrintOptions.PageContentHeight) + TwipsToGraphicsUnits(crPrintOptions.PageMargins.topMargin) + TwipsToGraphicsUnits(crPrintOptions.PageMargins.bottomMargin)
				TargetReport.PageWidth = TwipsToGraphicsUnits(crPrintOptions.PageContentWidth) + TwipsToGraphicsUnits(crPrintOptions.PageMargins.leftMargin) + TwipsToGraphicsUnits(crPrintOptions.PageMargins.rightMargin)
			End If
			TargetReport.Margins = MapMargins(crPrintOptions.PageMargins)
			' The orientation flag is set after the size, so a custom page keeps its stated width
			' and height.
			TargetReport.Landscape = crPrintOptions.PaperOrientation = SCR.PaperOrientation.Landscape
		End Sub
		''' <summary>
		''' Called with suppressedOnly True, GetReportBandType maps group headers and footers to
		''' Nothing, so only non-group areas are converted here; group bands come from
		''' ConvertDataDefinition.
		''' </summary>
		Private Sub ConvertSections(ByVal crAreas As CRENGINE.Areas)
			For Each item In crAreas.Cast(Of CRENGINE.Area)().Select(Function(Item1) New With {Item1, .BandType = CrConverterEnumConverter.GetReportBandType(Item1.Kind, True)}).Where(Function(t) t.BandType IsNot Nothing)
				CreateBand(GetOrCreateBandByType(item.BandType), item.Item1)
			Next item
		End Sub
		#End Region
		#Region "Source classes"
		''' <summary>
		''' Passed to String.Split with a count of 2, so "Orders.Qty" splits once into table and
		''' field.
		''' </summary>
		Private Shared ReadOnly PointSeparator As Char() = {"."c}
		''' <summary>
		''' Maps both area names and section names to the band that renders them; cross-band
		''' controls look up their end section here.
		''' </summary>
		Private ReadOnly reportSectionToBandMap As New Dictionary(Of String, Band)()
		''' <summary>
		''' Filled by ConvertParameterFields with Crystal parameter names as keys and read by
		''' BindParameter; the lookup is case-sensitive.
		''' </summary>
		Private ReadOnly paramDic As New Dictionary(Of String, Parameter)()
		Private ReadOnly crDatasourceDic As New Dictionary(Of String, SqlDataSource)()
		''' <summary>
		''' Caches one SelectQuery for each pair of data source and table name, so repeated lookups
		''' for the same table share a query.
		''' </summary>
		Private ReadOnly crQueryDic As New Dictionary(Of Tuple(Of SqlDataSource, String), SelectQuery)()
		''' <summary>
		''' Deferred work for cross-band controls that needs every section to already have a band.
		''' </summary>
		Private ReadOnly postponedActions As New List(Of Action)()
		''' <summary>
		''' Compares two Crystal connection property collections by content.
		''' </summary>
		Private Class ConnectionEqualityComparer

			''' <summary>
			''' Collections are equal only when the counts match and every name in c1 is present in
			''' c2 with an equal value; nested DbConnectionAttributes values are compared
			''' recursively by their own collections.
			''' </summary>
			Private Shared Function CollectionsEqual(ByVal c1 As SCR.NameValuePairs2, ByVal c2 As SCR.NameValuePairs2) As Boolean
				If c1.Count <> c2.Count Then
					Return False
				End If
				For Each propertyPair As SCR.NameValuePair2 In TryCast(c1, System.Collections.IEnumerable)
					Dim valueFromC2 As Object = c2.Lookup(propertyPair.Name)
					Dim attributesPair1 As SCR.DbConnectionAttributes = TryCast(propertyPair.Value, SCR.DbConnectionAttributes)
					Dim attributesPair2 As SCR.DbConnectionAttributes = TryCast(valueFromC2, SCR.DbConnectionAttributes)
					If attributesPair1 IsNot Nothing AndAlso attributesPair2 IsNot Nothing Then
						If CollectionsEqual(attributesPair1.Collection, attributesPair2.Collection) = False Then
							Return False
						End If
					Else
						' A name missing from c2, or a value whose Equals fails, makes the
						' collections unequal.
						If (valueFromC2 Is Nothing) OrElse (valueFromC2.Equals(propertyPair.Value) = False) Then
							Return False
						End If
					End If
				Next propertyPair
				Return True
			End Function

			Public Shared ReadOnly [Default] As New ConnectionEqualityComparer()
		End Class
		Private NotInheritable Class CrConverterEnumConverter
			Private Sub New()
			End Sub
			''' <summary>
			''' Every result is top-aligned; left and any unlisted alignment give TopLeft.
			''' </summary>
			Public Shared Function GetHorizontalAlignment(ByVal crHorAlign As SCR.Alignment) As TextAlignment
				Select Case crHorAlign
					Case SCR.Alignment.HorizontalCenterAlign
						Return TextAlignment.TopCenter
					Case SCR.Alignment.Justified
						Return TextAlignment.TopJustify
					Case SCR.Alignment.RightAlign
						Return TextAlignment.TopRight
					Case Else
						Return TextAlignment.TopLeft
				End Select
			End Function
			''' <summary>
			''' Any Crystal paper size not listed, including a user-defined one, becomes Custom,
			''' which makes ConvertPrintOptions set an explicit page size.
			''' </summary>
			Public Shared Function GetPaperKind(ByVal crPaperSize As SCR.PaperSize) As PaperKind
				Select Case crPaperSize
					Case SCR.PaperSize.Paper10x14
						Return PaperKind.Standard10x14
					Case SCR.PaperSize.Paper11x17
						Return PaperKind.Standard11x17
					Case SCR.PaperSize.PaperA4
						Return PaperKind.A4
					Case SCR.PaperSize.PaperA4Small
						Return PaperKind.A4Small
					Case SCR.PaperSize.PaperA5
						Return PaperKind.A5
					Case SCR.PaperSize.PaperB4
						Return PaperKind.B4
					Case SCR.PaperSize.PaperB5
						Return PaperKind.B5
					Case SCR.PaperSize.PaperCsheet
						Return PaperKind.CSheet
					Case SCR.PaperSize.PaperDsheet
						Return PaperKind.DSheet
					Case SCR.PaperSize.PaperEnvelope10
						Return PaperKind.Number10Envelope
					Case SCR.PaperSize.PaperEnvelope11
						Return PaperKind.Number11Envelope
					Case SCR.PaperSize.PaperEnvelope12
						Return PaperKind.Number12Envelope
					Case SCR.PaperSize.PaperEnvelope14
						Return PaperKind.Number14Envelope
					Case SCR.PaperSize.PaperEnvelope9
						Return PaperKind.Number9Envelope
					Case SCR.PaperSize.PaperEnvelopeB4
						Return PaperKind.B4Envelope
					Case SCR.PaperSize.PaperEnvelopeB5
						Return PaperKind.B5Envelope
					Case SCR.PaperSize.PaperEnvelopeB6
						Return PaperKind.B6Envelope
					Case SCR.PaperSize.PaperEnvelopeC3
						Return PaperKind.C3Envelope
					Case SCR.PaperSize.PaperEnvelopeC4
						Return PaperKind.C4Envelope
					Case SCR.PaperSize.PaperEnvelopeC5
						Return PaperKind.C5Envelope
					Case SCR.PaperSize.PaperEnvelopeC6
						Return PaperKind.C6Envelope
					Case SCR.PaperSize.PaperEnvelopeC65
						Return PaperKind.C65Envelope
					Case SCR.PaperSize.PaperEnvelopeDL
						Return PaperKind.DLEnvelope
					Case SCR.PaperSize.PaperEnvelopeItaly
						Return PaperKind.ItalyEnvelope
					Case SCR.PaperSize.PaperEnvelopeMonarch
						Return PaperKind.MonarchEnvelope
					Case SCR.PaperSize.PaperEsheet
						Return PaperKind.ESheet
					Case SCR.PaperSize.PaperExecutive
						Return PaperKind.Executive
					Case SCR.PaperSize.PaperFanfoldLegalGerman
						Return PaperKind.GermanLegalFanfold
					Case SCR.PaperSize.PaperFanfoldStdGerman
						Return PaperKind.GermanStandardFanfold
					Case SCR.PaperSize.PaperFanfoldUS
						Return PaperKind.USStandardFanfold
					Case SCR.PaperSize.PaperFolio
						Return PaperKind.Folio
					Case SCR.PaperSize.PaperLedger
						Return PaperKind.Ledger
					Case SCR.PaperSize.PaperLegal
						Return PaperKind.Legal
					Case SCR.PaperSize.PaperLetter
						Return PaperKind.Letter
					Case SCR.PaperSize.PaperLetterSmall
						Return PaperKind.LetterSmall
					Case SCR.PaperSize.PaperNote
						Return PaperKind.Note
					Case SCR.PaperSize.PaperQuarto
						Return PaperKind.Quarto
					Case SCR.PaperSize.PaperStatement
						Return PaperKind.Statement
					Case SCR.PaperSize.PaperTabloid
						Return PaperKind.Tabloid
					Case Else
						Return PaperKind.Custom
				End Select
			End Function
			''' <summary>
			''' With suppressedOnly set, group headers and footers yield Nothing; unknown section
			''' kinds always yield Nothing, and callers use that to skip an area.
			''' </summary>
			Public Shared Function GetReportBandType(ByVal rptSection As SCR.AreaSectionKind, Optional ByVal supressedOnly As Boolean = False) As Type
				Select Case rptSection
					Case SCR.AreaSectionKind.ReportHeader
						Return GetType(ReportHeaderBand)
					Case SCR.AreaSectionKind.PageHeader
						Return GetType(PageHeaderBand)
					Case SCR.AreaSectionKind.GroupHeader
						Return If(supressedOnly, Nothing, GetType(GroupHeaderBand))
					Case SCR.AreaSectionKind.Detail
						Return GetType(DetailBand)
					Case SCR.AreaSectionKind.GroupFooter
						Return If(supressedOnly, Nothing, GetType(GroupFooterBand))
					Case SCR.AreaSectionKind.PageFooter
						Return GetType(PageFooterBand)
					Case SCR.AreaSectionKind.ReportFooter
						Return GetType(ReportFooterBand)
					Case Else
						Return Nothing
				End Select
			End Function
			''' <summary>
			''' Only dash and dot lines keep their pattern; every other style, including no line,
			''' draws solid.
			''' </summary>
			Public Shared Function GetLineStyle(ByVal crLineStyle As SCR.LineStyle) As System.Drawing.Drawing2D.DashStyle
				Select Case crLineStyle
					Case SCR.LineStyle.DashLine
						Return System.Drawing.Drawing2D.DashStyle.Dash
					Case SCR.LineStyle.DotLine
						Return System.Drawing.Drawing2D.DashStyle.Dot
					Case Else
						Return System.Drawing.Drawing2D.DashStyle.Solid
				End Select
			End Function
			''' <summary>
			''' Date, date-time and time parameters all become Date; an unknown kind sets type to
			''' Nothing and returns False.
			''' </summary>
			Public Shared Function TryGetParameterType(ByVal valueKind As SCR.ParameterValueKind, ByRef type As Type) As Boolean
				Select Case valueKind
					Case SCR.ParameterValueKind.BooleanParameter
						type = GetType(Boolean)
					Case SCR.ParameterValueKind.CurrencyParameter
						type = GetType(Decimal)
					Case SCR.ParameterValueKind.DateParameter, SCR.ParameterValueKind.DateTimeParameter, SCR.ParameterValueKind.TimeParameter
						type = GetType(Date)
					Case SCR.ParameterValueKind.NumberParameter
						type = GetType(Double)
					Case SCR.ParameterValueKind.StringParameter
						type = GetType(String)
					Case Else
						type = Nothing
				End Select
				Return type IsNot Nothing
			End Function
			''' <summary>
			''' func is preset so it is defined on the False path; only Sum looks at isRunning,
			''' giving RunningSum when it is set.
			''' </summary>
			Public Shared Function TryGetSummaryFunc(ByVal operation As SCR.SummaryOperation, ByVal isRunning As Boolean, ByRef func As SummaryFunc) As Boolean
				func = SummaryFunc.Avg
				Select Case operation
					Case SCR.SummaryOperation.Average
						func = SummaryFunc.Avg
					Case SCR.SummaryOperation.Count
						func = SummaryFunc.Count
					Case SCR.SummaryOperation.DistinctCount
						func = SummaryFunc.DCount
					Case SCR.SummaryOperation.Maximum
						func = SummaryFunc.Max
					Case SCR.SummaryOperation.Median
						func = SummaryFunc.Median
					Case SCR.SummaryOperation.Minimum
						func = SummaryFunc.Min
					Case SCR.SummaryOperation.PopulationStandardDeviation
						func = SummaryFunc.StdDevP
					Case SCR.SummaryOperation.PopulationVariance
						func = SummaryFunc.VarP
					Case SCR.SummaryOperation.SampleVariance
						func = SummaryFunc.Var
					Case SCR.SummaryOperation.SampleStandardDeviation
						func = SummaryFunc.StdDev
					Case SCR.SummaryOperation.Sum
						func = If(isRunning, SummaryFunc.RunningSum, SummaryFunc.Sum)
					Case Else
						Return False
				End Select
				Return True
			End Function
			''' <summary>
			''' Unlike GetFieldType, NumberField maps to Int32 here, and unsigned integers share the
			''' signed types; every unlisted kind gives None.
			''' </summary>
			Public Shared Function MapFieldTypeToFieldValueType(ByVal valueTypeIdentifier As SCR.FieldValueType) As FieldType
				Select Case valueTypeIdentifier
					Case SCR.FieldValueType.BlobField, SCR.FieldValueType.ChartField, CType(21, SCR.FieldValueType), CType(22, SCR.FieldValueType)
						Return FieldType.Byte
					Case SCR.FieldValueType.BooleanField
						Return FieldType.Boolean
					Case SCR.FieldValueType.CurrencyField
						Return FieldType.Decimal
					Case SCR.FieldValueType.DateField, SCR.FieldValueType.TimeField, SCR.FieldValueType.DateTimeField
						Return FieldType.DateTime
					Case SCR.FieldValueType.Int16sField, SCR.FieldValueType.Int16uField
						Return FieldType.Int16
					Case SCR.FieldValueType.Int32sField, SCR.FieldValueType.Int32uField, SCR.FieldValueType.NumberField
						Return FieldType.Int32
					Case SCR.FieldValueType.Int8sField, SCR.FieldValueType.Int8uField
						Return FieldType.Byte
					Case SCR.FieldValueType.StringField, SCR.FieldValueType.TransientMemoField, SCR.FieldValueType.PersistentMemoField
						Return FieldType.String
					Case CType(23, SCR.FieldValueType), CType(24, SCR.FieldValueType), SCR.FieldValueType.SameAsInputField, SCR.FieldValueType.UnknownField
						Return FieldType.None
					Case SCR.FieldValueType.BitmapField, SCR.FieldValueType.IconField, SCR.FieldValueType.PictureField, SCR.FieldValueType.OleField
						Return FieldType.None
					Case Else
						Return FieldType.None
				End Select
			End Function
			''' <summary>
			''' Every kind not matched above, including picture and unknown kinds, falls back to
			''' String.
			''' </summary>
			Public Shared Function GetFieldType(ByVal valueTypeIdentifier As SCR.FieldValueType) As Type
				Select Case valueTypeIdentifier
					Case SCR.FieldValueType.BlobField, SCR.FieldValueType.ChartField, CType(21, SCR.FieldValueType), CType(22, SCR.FieldValueType)
						Return GetType(Byte())
					Case SCR.FieldValueType.BooleanField
						Return GetType(Boolean)
					Case SCR.FieldValueType.CurrencyField
						Return GetType(Decimal)
					Case SCR.FieldValueType.DateField, SCR.FieldValueType.TimeField, SCR.FieldValueType.DateTimeField
						Return GetType(Date)
					Case SCR.FieldValueType.Int16sField
						Return GetType(Short)
					Case SCR.FieldValueType.Int16uField
						Return GetType(UShort)
					Case SCR.FieldValueType.Int32sField
						Return GetType(Integer)
					Case SCR.FieldValueType.Int32uField
						Return GetType(UInteger)
					Case SCR.FieldValueType.NumberField
						Return GetType(Double)
					Case SCR.FieldValueType.Int8sField
						Return GetType(SByte)
					Case SCR.FieldValueType.Int8uField
						Return GetType(Byte)
					Case SCR.FieldValueType.StringField, SCR.FieldValueType.TransientMemoField, SCR.FieldValueType.PersistentMemoField
						Return GetType(String)
					Case CType(23, SCR.FieldValueType), CType(24, SCR.FieldValueType), SCR.FieldValueType.SameAsInputField, SCR.FieldValueType.UnknownField
						Return GetType(String)
					Case SCR.FieldValueType.BitmapField, SCR.FieldValueType.IconField, SCR.FieldValueType.PictureField, SCR.FieldValueType.OleField
						Return GetType(String)
					Case Else
						Return GetType(String)
				End Select
			End Function
		End Class
		''' <summary>
		''' Message templates for the tracer; {0} and {1} are filled with String.Format by the code
		''' that reports the problem.
		''' </summary>
		Private NotInheritable Class Constants
			Private Sub New()
			End Sub
			Friend Shared StartMessage As String = ""
			Friend Shared SourceCreationError As String = "Source Creation Error: {0}"
			Friend Shared UnknownControlName As String = "Unknown Control Name: {0}"
			Friend Shared NotBoundControlInfo As String = "The control {0} hasn't bound. The conversion of a control, which has a field as a data source, is not supported."
			Friend Shared GroupsDiffer As String = "Cannot apply the group and sort order settings, since the count of groups in the Crystal report differs from the count of the group bands in the TargetReport"
			Friend Shared AreaSectionKindIsNotSupported As String = "Cannot find the ""{0}"" AreaSectionKind"
			Friend Shared NotSupportedType As String = "This type ""{0}"" of {1} is not supported. The report control will not be converted."
			Friend Shared FieldKindIsNotSupported As String = ""
			Friend Shared CannotConvertSpecVarField As String = "Cannot convert the ""{0}"" field with the {1} SpecialVarType."
			Friend Shared CannotApplyFunction As String = "Cannot apply the ""{0}"" summary function for the ""{1}"" field"
			Friend Shared PictureObjectNotSupported As String = ""
			Friend Shared SubreportObjectNotSupported As String = ""
			Friend Shared ChartObjectNotSupported As String = ""
			Friend Shared CrossTabObjectNotSupported As String = ""
			Friend Shared ReportObjectKindIsNotSupported As String = "Could not find a counterpart for the {0} report object from Crystal Reports. The report object's kind is {1}"
			Friend Shared UnknownType As String = "In the Crystal report the parameter ""{0}"" has an unknown type"
			Friend Shared ParameterNotFound As String = ""
			Friend Shared NotConvertedText As String = ""
			Friend Shared ParameterNotFoundText As String = ""
		End Class
		#End Region
		#Region "ConvertChildObjects"
		''' <summary>
		''' Pairs the parent and child fields by position, and Zip stops at the shorter collection,
		''' so extra fields on either side are dropped.
		''' </summary>
		Private Shared Function ConvertCrLinks(ByVal crChildFields As CRENGINE.DatabaseFieldDefinitions, ByVal crParentFields As CRENGINE.DatabaseFieldDefinitions) As RelationColumnInfo()
			Return crParentFields.Cast(Of CRENGINE.DatabaseFieldDefinition)().Zip(
				crChildFields.Cast(Of CRENGINE.DatabaseFieldDefinition)(),
				Function(p, c) New RelationColumnInfo(p.Name, c.Name)).ToArray()
		End Function
		Private Sub ConvertFormulaFields(ByVal crFormulaFieldDefinitions As CRENGINE.FormulaFieldDefinitions)
			' One warning is written for the whole set, not one per formula.
			If crFormulaFieldDefinitions.Count > 0 Then
				Tracer.TraceWarning(GetExternalNameKey(), Constants.NotSupportedType)
			End If
			Dim dataSource = TargetReport.DataSource

			' Each Crystal formula becomes a calculated field on the report's current data source,
			' with its formula text wrapped in brackets and its name passed through NamingMapper.
			Dim calcFields = crFormulaFieldDefinitions.Cast(Of CRENGINE.FormulaFieldDefinition)().
				Select(Function(ff) New CalculatedField() With {
				.DataSource = dataSource,
				.Name = ff.Name,
				.Expression = "[" & ff.Text & "]",
				.FieldType = CrConverterEnumConverter.MapFieldTypeToFieldValueType(ff.ValueType),
				.DataMember = ""
			}).Select(Function(calcField) NamingMapper.GenerateAndAssignXRControlName(Of CalculatedField)(calcField, calcField.Name)).ToArray()

			TargetReport.CalculatedFields.AddRange(calcFields)
		End Sub
		''' <summary>
		''' Only parameters of the ReportParameter type are converted; the query is lazy, so
		''' CreateParameter runs for each one as the loop reaches it.
		''' </summary>
		Private Sub ConvertParameterFields(ByVal crParamFields As SCR.ParameterFields, ByVal crTables As CRENGINE.Tables)
			Dim parameters = crParamFields.Cast(Of SCR.ParameterField)().
				Where(Function(paramField) paramField.ReportParameterType = SCR.ParameterType.ReportParameter).
				Select(Function(paramField) Me.CreateParameter(paramField, crTables))
			For Each pair As KeyValuePair(Of String, Parameter) In parameters
				' A repeated name overwrites the dictionary entry, but the earlier Parameter stays
				' in TargetReport.Parameters.
				paramDic(pair.Key) = pair.Value
				TargetReport.Parameters.Add(pair.Value)
			Next pair
		End Sub
		''' <summary>
		''' Group headers are converted and given group fields first, then the group footers are
		''' added.
		''' </summary>
		Private Sub ConvertDataDefinition(ByVal crReportDocument As CRENGINE.ReportDocument)
			ConvertDataDefinition(crReportDocument.DataDefinition,
				ConvertAreasToBands(crReportDocument.ReportDefinition.Areas))
			ConvertSuppressedSectionsToBands(crReportDocument.ReportDefinition.Areas)
		End Sub
		#End Region
		#Region "CreateObject"
		''' <summary>
		''' The start point comes from the object's top-left now; the end band and end Y are set by
		''' a postponed action, because the end section may not have a band yet, and the end X is
		''' left as the control already has it.
		''' </summary>
		Private Sub ConvertCrossBandControl(ByVal control As XRCrossBandControl, ByVal drawingObject As CRENGINE.DrawingObject)
			control.StartPointF = New PointF(TwipsToGraphicsUnitsF(drawingObject.Left), TwipsToGraphicsUnitsF(drawingObject.Top))
			postponedActions.Add(Sub()
									 Dim endBand As Band = Nothing
									 If reportSectionToBandMap.TryGetValue(drawingObject.EndSectionName, endBand) Then control.EndBand = endBand
									 control.EndPointF = New PointF(control.EndPointF.X, TwipsToGraphicsUnitsF(drawingObject.Bottom))
								 End Sub)
		End Sub
		''' <summary>
		''' Each Crystal object yields exactly one control: unsupported kinds get an empty
		''' placeholder of a matching type or a label, so positions and names still carry over.
		''' </summary>
		Private Sub ConvertReportObjects(ByVal band As Band, ByVal section As CRENGINE.Section)
			For Each reportObject As CRENGINE.ReportObject In section.ReportObjects
				Dim control As XRControl = Nothing
				Select Case reportObject.Kind
					Case SCR.ReportObjectKind.FieldObject
						control = ConvertFieldObject(TargetReport, band, CType(reportObject, CRENGINE.FieldObject))
					Case SCR.ReportObjectKind.TextObject
						control = ConvertTextObject(band, CType(reportObject, CRENGINE.TextObject))
					Case SCR.ReportObjectKind.BlobFieldObject
						control = ConvertBlobFieldObject(TargetReport, band, CType(reportObject, CRENGINE.BlobFieldObject))
					Case SCR.ReportObjectKind.PictureObject
						Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.PictureObjectNotSupported, reportObject.Name))
						control = CreateXRControl(Of XRPictureBox)(band, reportObject.Name, Nothing)
					Case SCR.ReportObjectKind.LineObject
						control = ConvertLineObject(section, band, CType(reportObject, CRENGINE.LineObject))
					Case SCR.ReportObjectKind.BoxObject
						control = ConvertBoxObject(band, CType(reportObject, CRENGINE.BoxObject))
					Case SCR.ReportObjectKind.SubreportObject
						Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.SubreportObjectNotSupported, reportObject.Name))
						control = CreateXRControl(Of XRSubreport)(band, reportObject.Name, Nothing)
					Case SCR.ReportObjectKind.ChartObject
						Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.ChartObjectNotSupported, reportObject.Name))
						control = CreateXRControl(Of XRChart)(band, reportObject.Name, Nothing)
					Case SCR.ReportObjectKind.CrossTabObject
						Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.CrossTabObjectNotSupported, reportObject.Name))
						control = CreateXRControl(Of XRPivotGrid)(band, reportObject.Name, Nothing)
					Case Else
						Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.ReportObjectKindIsNotSupported, reportObject.Name, reportObject.Kind))
				End Select
				If control Is Nothing Then
					control = CreateXRControl(Of XRLabel)(band, reportObject.Name, Nothing)
					control.Text = Constants.NotConvertedText
				End If
				' Position, size, name, visibility and border are applied after the kind-specific
				' conversion for every object, including placeholders.
				ApplyCommonProperties(control, reportObject)
			Next
		End Sub
		''' <summary>
		''' Registers the area name first; a single-section area renders straight into the band,
		''' while a multi-section area gets height zero and one SubBand per section, each registered
		''' under its own section name.
		''' </summary>
		Private Function CreateBand(Of TBand As Band)(ByVal band As TBand, ByVal area As CRENGINE.Area) As TBand
			reportSectionToBandMap(area.Name) = band
			If area.Sections.Count = 1 Then
				ConvertSection(band, area.Sections(0))
			Else
				band.Height = 0
				For Each section As CRENGINE.Section In area.Sections
					Dim subBand As SubBand = CreateXRControl(Of SubBand)(band, section.Name, Nothing)
					ConvertSection(subBand, section)
				Next
			End If
			Return band
		End Function
		''' <summary>
		''' Height is converted from twips; if both page-break flags are set, the later assignment
		''' wins and the break comes before the band.
		''' </summary>
		Private Sub ConvertSection(ByVal band As Band, ByVal section As CRENGINE.Section)
			reportSectionToBandMap(section.Name) = band
			band.Height = TwipsToGraphicsUnits(section.Height)
			If section.SectionFormat.EnableNewPageAfter Then band.PageBreak = PageBreak.AfterBand
			If section.SectionFormat.EnableNewPageBefore Then band.PageBreak = PageBreak.BeforeBand
			If section.SectionFormat.EnableKeepTogether Then band.KeepTogether = True
			band.Visible = Not section.SectionFormat.EnableSuppress
			ConvertReportObjects(band, section)
		End Sub
		''' <summary>
		''' Chooses the control type from the field kind; any kind that yields no control falls back
		''' to a label with the not-converted text, so the caller always gets a control.
		''' </summary>
		Private Function ConvertFieldObject(ByVal report As XtraReport, ByVal band As Band, ByVal fieldObject As CRENGINE.FieldObject) As XRControl
			Dim control As XRControl = Nothing
			Dim fieldDefinition As CRENGINE.FieldDefinition = fieldObject.DataSource
			If fieldDefinition IsNot Nothing Then
				Select Case fieldDefinition.Kind
					Case SCR.FieldKind.DatabaseField
						control = CreateXRControl(Of XRLabel)(band, fieldObject.Name, Nothing)
						AddBinding(report, control, "", fieldDefinition.FormulaName, False, False)
					Case SCR.FieldKind.ParameterField
						control = CreateXRControl(Of XRLabel)(band, fieldObject.Name, Nothing)
						BindParameter(control, fieldDefinition)
					Case SCR.FieldKind.SpecialVarField
						Dim specialVar As CRENGINE.SpecialVarFieldDefinition = CType(fieldObject.DataSource, CRENGINE.SpecialVarFieldDefinition)
						Select Case specialVar.SpecialVarType
							Case SCR.SpecialVarType.PageNumber
								' InlineAssignHelper lets the setup lambda assign PageInfo as an
								' expression; VB writes a property passed ByRef back after the
								' call returns.
								control = CreateXRControl(Of XRPageInfo)(band, fieldObject.Name, Function(pi) InlineAssignHelper(pi.PageInfo, PageInfo.Number))
							Case SCR.SpecialVarType.PageNofM
								control = CreateXRControl(Of XRPageInfo)(band, fieldObject.Name, Function(pi) InlineAssignHelper(pi.PageInfo, PageInfo.NumberOfTotal))
							Case SCR.SpecialVarType.TotalPageCount
								control = CreateXRControl(Of XRPageInfo)(band, fieldObject.Name, Function(pi) InlineAssignHelper(pi.PageInfo, PageInfo.Total))
							Case SCR.SpecialVarType.PrintDate, SCR.SpecialVarType.ModificationDate, SCR.SpecialVarType.DataDate
								' Print, modification and data dates all become a date-time page
								' info, as do the matching times below, which differ only by the
								' Format assignment.
								control = CreateXRControl(Of XRPageInfo)(band, fieldObject.Name, Function(pi) InlineAssignHelper(pi.PageInfo, PageInfo.DateTime))
							Case SCR.SpecialVarType.PrintTime, SCR.SpecialVarType.ModificationTime, SCR.SpecialVarType.DataTime
								control = CreateXRControl(Of XRPageInfo)(band, fieldObject.Name, Sub(pi)
																									 pi.PageInfo = PageInfo.DateTime
																									 pi.Format = ""
																								 End Sub)
							Case Else
								Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.CannotConvertSpecVarField, fieldObject.Name, specialVar.SpecialVarType))
						End Select
					Case SCR.FieldKind.GroupNameField
						control = CreateXRControl(Of XRLabel)(band, fieldObject.Name, Nothing)
						AddBinding(report, control, "", fieldDefinition.FormulaName, True, False)
					Case SCR.FieldKind.SummaryField
						Dim summaryDefinition As CRENGINE.SummaryFieldDefinition = CType(fieldObject.DataSource, CRENGINE.SummaryFieldDefinition)
						' CreateSummaryLabel returns Nothing for an unmapped operation; in that
						' case summary is a fresh XRSummary that is never attached, and the
						' fallback label is created below.
						control = CreateSummaryLabel(report, band, fieldObject.Name, summaryDefinition.Operation, False, SummaryRunning.Report, summaryDefinition.SummarizedField.FormulaName)
						Dim label As XRLabel = CType(control, XRLabel)
						Dim summary As XRSummary = If(label IsNot Nothing, label.Summary, New XRSummary())
						Dim summaryField As CRENGINE.SummaryFieldDefinition = CType(fieldObject.DataSource, CRENGINE.SummaryFieldDefinition)
						If TypeOf summaryField.SummarizedField Is CRENGINE.DatabaseFieldDefinition Then
							Dim databaseField As CRENGINE.DatabaseFieldDefinition = CType(summaryField.SummarizedField, CRENGINE.DatabaseFieldDefinition)
							' For summaries over database fields, Sum, Average and Count override
							' the function set by CreateSummaryLabel, and Running depends only on
							' whether the summary has a group.
							Select Case summaryField.Operation
								Case SCR.SummaryOperation.Sum
									summary.Func = SummaryFunc.Sum
								Case SCR.SummaryOperation.Average
									summary.Func = SummaryFunc.Avg
								Case SCR.SummaryOperation.Count
									summary.Func = SummaryFunc.Count
							End Select
							If summaryField.Group Is Nothing Then
								summary.Running = SummaryRunning.Report
							Else
								summary.Running = SummaryRunning.Group
							End If
						ElseIf TypeOf summaryField.SummarizedField Is CRENGINE.FormulaFieldDefinition Then
							Dim formulaField As CRENGINE.FormulaFieldDefinition = CType(summaryField.SummarizedField, CRENGINE.FormulaFieldDefinition)
							Select Case summaryField.Operation
								Case SCR.SummaryOperation.Sum
									summary.Func = SummaryFunc.Sum
								Case SCR.SummaryOperation.Average
									summary.Func = SummaryFunc.Avg
								Case SCR.SummaryOperation.Count
									summary.Func = SummaryFunc.Count
							End Select
							If summaryField.Group Is Nothing Then
								summary.Running = SummaryRunning.Report
							Else
								summary.Running = SummaryRunning.Group
							End If
						End If
						If label IsNot Nothing Then label.Summary = summary
					Case SCR.FieldKind.RunningTotalField
						Dim runningTotal As CRENGINE.RunningTotalFieldDefinition = CType(fieldObject.DataSource, CRENGINE.RunningTotalFieldDefinition)
						' A running total resets per group only when its evaluation condition is
						' on change of group; every other condition runs over the whole report.
						Dim running As SummaryRunning = If(runningTotal.EvaluationConditionType = SCR.RunningTotalCondition.OnChangeOfGroup, SummaryRunning.Group, SummaryRunning.Report)
						control = CreateSummaryLabel(report, band, fieldObject.Name, runningTotal.Operation, True, running, runningTotal.SummarizedField.FormulaName)
					Case SCR.FieldKind.FormulaField
						' Created under the field definition's name; ApplyCommonProperties later
						' renames it to the report object's name.
						control = CreateXRControl(Of XRLabel)(band, fieldDefinition.Name, Nothing)
						AddBinding(report, control, "", fieldObject.DataSource.FormulaName, False, True)
					Case Else
						Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.FieldKindIsNotSupported, fieldObject.Name, fieldDefinition.Kind))
				End Select
			End If
			If control Is Nothing Then
				control = CreateXRControl(Of XRLabel)(band, fieldObject.Name, Nothing)
				control.Text = Constants.NotConvertedText
			End If
			' The font is cloned so the report control does not share the Crystal object's font
			' instance.
			control.ForeColor = fieldObject.Color
			control.Font = CType(fieldObject.Font.Clone(), Font)
			Return control
		End Function
		''' <summary>
		''' Only database fields get bound; every other case still returns an unbound picture box.
		''' </summary>
		Private Function ConvertBlobFieldObject(ByVal report As XtraReport, ByVal band As Band, ByVal blobFieldObject As CRENGINE.BlobFieldObject) As XRControl
			Dim control As XRControl = Nothing
			Dim fieldDefinition As CRENGINE.FieldDefinition = blobFieldObject.DataSource
			If fieldDefinition IsNot Nothing Then
				Select Case fieldDefinition.Kind
					Case SCR.FieldKind.DatabaseField
						control = CreateXRControl(Of XRPictureBox)(band, blobFieldObject.Name, Nothing)
						AddBinding(report, control, "", fieldDefinition.FormulaName, False, False)
					Case Else
						Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.FieldKindIsNotSupported, blobFieldObject.Name, fieldDefinition.Kind))
				End Select
			End If
			If control Is Nothing Then control = CreateXRControl(Of XRPictureBox)(band, blobFieldObject.Name, Nothing)
			Return control
		End Function
		''' <summary>
		''' Returns Nothing and writes a warning when the Crystal operation has no summary function,
		''' so callers must handle a missing label.
		''' </summary>
		Private Function CreateSummaryLabel(ByVal report As XtraReport, ByVal band As Band, ByVal name As String, ByVal operation As SCR.SummaryOperation, ByVal isRunning As Boolean, ByVal running As SummaryRunning, ByVal formulaName As String) As XRLabel
			Dim func As SummaryFunc
			Dim label As XRLabel = Nothing
			If CrConverterEnumConverter.TryGetSummaryFunc(operation, isRunning, func) Then
				label = CreateXRControl(Of XRLabel)(band, name, Function(lbl) InlineAssignHelper(lbl.Summary, New XRSummary(running, func, "")))
				AddBinding(report, label, "", formulaName.Replace("", ""), False, False)
			Else
				Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.CannotApplyFunction, name, operation))
			End If
			Return label
		End Function
		Private Function ConvertLineObject(ByVal section As CRENGINE.Section, ByVal band As Band, ByVal lineObject As CRENGINE.LineObject) As XRControl
			Dim control As XRControl
			' A line that starts and ends in the same section becomes a plain XRLine; otherwise it
			' becomes a cross-band line finished by a postponed action.
			If section.Name = lineObject.EndSectionName Then
				Dim line As XRLine = CreateXRControl(Of XRLine)(band, lineObject.Name, Nothing)
				line.LineStyle = CrConverterEnumConverter.GetLineStyle(lineObject.LineStyle)
				line.ForeColor = lineObject.LineColor
				line.Borders = BorderSide.None
				' Thickness is converted from twips (1440 per inch) to pixels, and it is kept at
				' least 1 so very thin lines still draw.
				Dim lineWidth As Integer = GraphicsUnitConverter.Convert(lineObject.LineThickness, 1440.0F, GraphicsDpi.Pixel)
				line.LineWidth = Math.Max(lineWidth, 1)
				' A line no wider than it is tall counts as vertical, which includes a zero-size
				' line.
				line.LineDirection = If(lineObject.Width <= lineObject.Height, LineDirection.Vertical, LineDirection.Horizontal)
				control = line
			Else
				Dim crossBandLine As XRCrossBandLine = CreateXRControl(Of XRCrossBandLine)(band, lineObject.Name, Nothing)
				crossBandLine.ForeColor = lineObject.LineColor
				ConvertCrossBandControl(crossBandLine, lineObject)
				control = crossBandLine
			End If
			Return control
		End Function
		Private Function ConvertTextObject(ByVal band As Band, ByVal textObject As CRENGINE.TextObject) As XRLabel
			Dim label As XRLabel = CreateXRControl(Of XRLabel)(band, textObject.Name, Nothing)
			label.Text = textObject.Text
			label.ForeColor = textObject.Color
			label.Font = CType(textObject.Font.Clone(), Font)
			Return label
		End Function
		''' <summary>
		''' Boxes always become cross-band boxes, even inside one section, so the end point is
		''' always resolved later.
		''' </summary>
		Private Function ConvertBoxObject(ByVal band As Band, ByVal boxObject As CRENGINE.BoxObject) As XRCrossBandBox
			Dim box As XRCrossBandBox = CreateXRControl(Of XRCrossBandBox)(band, boxObject.Name, Nothing)
			box.BorderWidth = GraphicsUnitConverter.Convert(boxObject.LineThickness, 1440.0F, GraphicsDpi.Pixel)
			box.BackColor = boxObject.FillColor
			ConvertCrossBandControl(box, boxObject)
			Return box
		End Function
		''' <summary>
		''' Sides are only ORed in, never removed, so borders already set on the control stay.
		''' </summary>
		Private Sub ConvertBorder(ByVal control As XRControl, ByVal border As CRENGINE.Border)
			control.BackColor = border.BackgroundColor
			control.BorderColor = border.BorderColor
			If border.BottomLineStyle <> SCR.LineStyle.NoLine Then control.Borders = control.Borders Or BorderSide.Bottom
			If border.TopLineStyle <> SCR.LineStyle.NoLine Then control.Borders = control.Borders Or BorderSide.Top
			If border.LeftLineStyle <> SCR.LineStyle.NoLine Then control.Borders = control.Borders Or BorderSide.Left
			If border.RightLineStyle <> SCR.LineStyle.NoLine Then control.Borders = control.Borders Or BorderSide.Right
		End Sub
		Private Sub ApplyCommonProperties(ByVal control As XRControl, ByVal reportObject As CRENGINE.ReportObject)
			SetControlName(control, reportObject.Name)
			SetParentStyleUsing(control, False)
			control.LeftF = TwipsToGraphicsUnitsF(reportObject.Left)
			control.TopF = TwipsToGraphicsUnitsF(reportObject.Top)
			' A cross-band line's width is its line thickness, not the Crystal object's width.
			If TypeOf control Is XRCrossBandLine AndAlso TypeOf reportObject Is CRENGINE.LineObject Then
				control.WidthF = TwipsToGraphicsUnitsF(CType(reportObject, CRENGINE.LineObject).LineThickness)
			Else
				control.WidthF = TwipsToGraphicsUnitsF(reportObject.Width)
			End If
			control.HeightF = TwipsToGraphicsUnitsF(reportObject.Height)
			control.BackColor = reportObject.Border.BackgroundColor
			control.CanGrow = reportObject.ObjectFormat.EnableCanGrow
			control.Visible = Not reportObject.ObjectFormat.EnableSuppress
			control.TextAlignment = CrConverterEnumConverter.GetHorizontalAlignment(reportObject.ObjectFormat.HorizontalAlignment)
			ConvertBorder(control, reportObject.Border)
			Dim hyperLink As String = Nothing
			' The navigate URL is set only for URL-type hyperlinks with non-empty text.
			If CheckHyperlink(reportObject.ObjectFormat, hyperLink) Then control.NavigateUrl = hyperLink
		End Sub
		Private Sub AddBinding(ByVal report As XtraReport, ByVal control As XRControl, ByVal propertyName As String, ByVal formulaName As String, Optional ByVal isGroupName As Boolean = False, Optional ByVal isFormula As Boolean = False)
			Dim fieldName As String = formulaName
			' For group names, surrounding parentheses are trimmed as well.
			If isGroupName Then fieldName = fieldName.Replace("", "").Trim("("c, ")"c)
			fieldName = fieldName.Trim("{"c, "}"c)
			If isFormula Then fieldName = fieldName.TrimStart("@"c)
			' Text before the first dot is the table name and is dropped; a name without a dot is
			' used whole.
			Dim parts As String() = fieldName.Split(PointSeparator, 2)
			Dim dataMember As String = If(parts.Length < 2, fieldName, parts(1))
			If Not isFormula Then
				Dim prefix As String = If(String.IsNullOrEmpty(report.DataMember), "", report.DataMember & ".")
				dataMember = prefix & dataMember
			End If
			control.DataBindings.Add(propertyName, report.DataSource, "" & dataMember)
		End Sub
		''' <summary>
		''' "{?Region}" is trimmed to "Region" and looked up in paramDic, so parameters must be
		''' converted before field objects that show them.
		''' </summary>
		Private Sub BindParameter(ByVal control As XRControl, ByVal fieldDefinition As CRENGINE.FieldDefinition)
			Dim parameterName As String = fieldDefinition.FormulaName.Trim("{"c, "?"c, "}"c)
			Dim param As Parameter = Nothing
			If paramDic.TryGetValue(parameterName, param) Then
				control.DataBindings.Add(New XRBinding(param, "", ""))
			Else
				Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.ParameterNotFound, fieldDefinition.Name, fieldDefinition.FormulaName))
				control.Text = Constants.ParameterNotFoundText
			End If
		End Sub
		#End Region
		#Region "Utilities"
		''' <summary>
		''' Twips are 1/1440 inch and report units are hundredths of an inch: 1440 twips gives 100,
		''' and 36 twips gives 2.5, which CInt rounds to the even 2.
		''' </summary>
		Private Shared Function TwipsToGraphicsUnits(ByVal twips As Integer) As Integer
			Return CInt(100 * twips / 1440.0)
		End Function
		''' <summary>
		''' Same conversion without rounding, so 36 twips gives 2.5.
		''' </summary>
		Private Shared Function TwipsToGraphicsUnitsF(ByVal twips As Integer) As Single
			Return 100.0F * twips / 1440.0F
		End Function
		''' <summary>
		''' On the first request for a table, builds a query that selects only the requested column
		''' and adds its schema; later requests for the same table reuse that query, even when they
		''' ask for a different column.
		''' </summary>
		Private Function CreateDatasource(ByVal dataSource As SqlDataSource, ByVal table As CRENGINE.Table, ByVal columnName As String) As String
			Dim tableName As String = table.Name
			Dim queryKey = Tuple.Create(dataSource, tableName)
			Dim crQuery As SelectQuery = Nothing
			If Not crQueryDic.TryGetValue(queryKey, crQuery) Then
				crQuery = SelectQueryFluentBuilder.AddTable(tableName).SelectColumn(columnName).Build(tableName)
				dataSource.Queries.Add(crQuery)
				crQueryDic.Add(queryKey, crQuery)
				' First throws if the table has no field with this column name.
				Dim rptField As CRENGINE.DatabaseFieldDefinition = table.Fields.Cast(Of CRENGINE.DatabaseFieldDefinition)().First(Function(f) f.Name = columnName)
				FieldListResultSchemaProvider.AppendViewToSchema(dataSource, table.Location, columnName, CrConverterEnumConverter.GetFieldType(rptField.ValueType))
			End If
			' The query is built under the table name, and that name becomes the lookup's data
			' member.
			Return crQuery.Name
		End Function
		''' <summary>
		''' Unknown Crystal value types fall back to String after a warning; the returned pair is
		''' keyed by the Crystal parameter name, which BindParameter later looks up.
		''' </summary>
		Private Function CreateParameter(ByVal crParamField As SCR.ParameterField, ByVal crReportTables As CRENGINE.Tables) As KeyValuePair(Of String, Parameter)
			Dim type As Type = Nothing
			If Not CrConverterEnumConverter.TryGetParameterType(crParamField.ParameterValueType, type) Then
				Tracer.TraceWarning(GetExternalNameKey(), String.Format(Constants.UnknownType, crParamField.Name))
				type = GetType(String)
			End If
			Dim resultParameter As New Parameter() With {
				.Type = type,
				.Visible = crParamField.ParameterFieldUsage2.HasFlag(CType(8, SCR.ParameterFieldUsage2)),
				.Description = crParamField.PromptText,
				.MultiValue = crParamField.EnableAllowMultipleValue,
				.Value = GetCrParamValue(crParamField)
			}
			NamingMapper.GenerateAndAssignXRControlName(resultParameter, crParamField.Name)
			' Discrete default values become a static lookup list, and range values are skipped by
			' OfType; without defaults, a DB_TABLENAMES attribute such as "Orders.Region" gives a
			' dynamic lookup over that column.
			If (crParamField.DefaultValues IsNot Nothing) AndAlso (crParamField.DefaultValues.Count > 0) Then
				Dim lookupSettings = New StaticListLookUpSettings()
				Dim lookupValues = crParamField.DefaultValues.OfType(Of SCR.ParameterDiscreteValue)(). _
					Select(Function(discreteValue) New LookUpValue(discreteValue.Value, discreteValue.Description))
				lookupSettings.LookUpValues.AddRange(lookupValues)
				resultParameter.LookUpSettings = lookupSettings
			Else
				If crParamField.Attributes.ContainsKey("DB_TABLENAMES") Then
					Dim s = CStr(crParamField.Attributes("DB_TABLENAMES"))
					Dim array = s.Split(PointSeparator, 2)
					' The dictionary indexer throws KeyNotFoundException when no data source is
					' registered under the table name.
					Dim activeDatasource = crDatasourceDic(array(0))
					Dim backendTable = crReportTables.Cast(Of CRENGINE.Table)().First(Function(crTbl) crTbl.Name = array(0))
					Dim tableId = CreateDatasource(activeDatasource, backendTable, array(1))
					Dim lookupSettings = New DynamicListLookUpSettings() With { _
						.DataSource = activeDatasource, _
						.DataMember = tableId, _
						.ValueMember = array(1), _
						.DisplayMember = array(1) _
					}
					resultParameter.LookUpSettings = lookupSettings
				End If
			End If
			Return New KeyValuePair(Of String, Parameter)(crParamField.Name, resultParameter)
		End Function
		''' <summary>
		''' A multi-value parameter gets an array of its discrete current values, possibly empty;
		''' otherwise it gets the first value or Nothing.
		''' </summary>
		Private Shared Function GetCrParamValue(ByVal crParamField As SCR.ParameterField) As Object
			Dim res = crParamField.CurrentValues.OfType(Of SCR.ParameterDiscreteValue)(). _
					Select(Function(v) v.Value)
			Return If(crParamField.EnableAllowMultipleValue, res.ToArray(), res.FirstOrDefault())
		End Function
		''' <summary>
		''' Reads the engine object's non-public ISCRObject property by reflection; TryCast gives
		''' Nothing when it is not of type T.
		''' </summary>
		Private Shared Function GetPrivateProperty(Of T As Class)(ByVal obj As CRENGINE.EngineObjectBase) As T
			Return TryCast(GetType(CRENGINE.EngineObjectBase).GetProperty("ISCRObject", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(obj, Nothing), T)
		End Function
		''' <summary>
		''' Returns True and sets hyperLink only for a URL-type hyperlink with non-empty text; every
		''' other case returns False and leaves hyperLink as Nothing.
		''' </summary>
		Private Shared Function CheckHyperlink(ByVal fmt As CRENGINE.EngineObjectBase, ByRef hyperLink As String) As Boolean
			hyperLink = Nothing
			Dim crObjFormat = GetPrivateProperty(Of CRREPDEF.ISCRObjectFormat)(fmt)
			If crObjFormat IsNot Nothing AndAlso crObjFormat.HyperlinkType = CRREPDEF.CrHyperlinkTypeEnum.crHyperlinkTypeURL AndAlso (Not String.IsNullOrEmpty(crObjFormat.HyperlinkText)) Then
				hyperLink = crObjFormat.HyperlinkText
				Return True
			End If
			Return False
		End Function
		''' <summary>
		''' Assigns and returns the value, so assignments can appear inside single-line lambdas.
		''' </summary>
		Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
			target = value
			Return value
		End Function
		#End Region
	End Class
End Namespace
