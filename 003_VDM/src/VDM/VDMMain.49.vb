' Handles the field-linking surface of the main form. A mouse-down on a field label in another
' table's list box opens a context menu of join choices. The link routines then turn the chosen
' pair of fields into a VDMTableLink on CurrentVDM. They share state kept in form fields:
' cParentTable is the parent-side field, LabelDragStart is the field picked on the other table,
' and Link is an existing link whose join type the VDM menu actions change. cParentTable must be
' set before a label mouse-down, and both controls must be set before any link routine runs; after
' a change, the panels are invalidated and ReOrderVDM is called.
Option Compare Text

Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraEditors
Imports System.Runtime.CompilerServices
Imports My.Resources
Imports Newtonsoft.Json
Imports VDM.Forms
Imports System.Data.Common
Imports System.ServiceProcess
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Security.Cryptography
Imports VDM.BusinessLogicLayer
Imports DevExpress.XtraScheduler
Imports DevExpress.Data.Mask
Imports DevExpress.Utils
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.DataAccess.Excel
Imports DevExpress.XtraEditors.Text
Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.Utils.Text
Imports DevExpress.Utils.Filtering.Internal
Imports DevExpress.XtraCharts
Imports DevExpress.Utils.OAuth
Imports DevExpress.XtraPrinting.Native.ExportOptionsPropertiesNames
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraEditors.DXErrorProvider
Imports DevExpress.Office
Imports DevExpress.XtraLayout
Imports DevExpress.XtraEditors.Repository

Namespace VDM
Partial Public Class VDMMain

    Inherits RibbonForm

#Region "Variables"
    ''' <summary>
    ''' Field control on the parent side of a link; its Name becomes the link's SourceField, and its
    ''' grandparent's Name becomes the source table name and alias.
    ''' </summary>
    Dim cParentTable As Control
    ''' <summary>
    ''' Field label picked on the other table; its Name becomes DestinationField, and its
    ''' grandparent's Name becomes the destination table.
    ''' </summary>
    Dim LabelDragStart As Control
    ''' <summary>
    ''' Colors saved by ListBoxFields_Enter so that ListBoxFields_LeaveFocus can put them back; they
    ''' are reset to the empty Color between uses.
    ''' </summary>
    Dim HoverColor As Color
    Dim HoverForeColor As Color
    ''' <summary>
    ''' Existing link whose Type the VDM menu actions overwrite; it must be set before UnionCorVDM
    ''' or BaseVsCorVDM run, or the resulting exception is caught and shown as a message.
    ''' </summary>
    Dim Link As VDMTableLink


#End Region

    ''' <summary>
    ''' Scrolling moves the field controls, so anything PanelLinking paints against their positions
    ''' is redrawn.
    ''' </summary>
    Private Sub PanelLinking_Scroll(sender As Object, e As ScrollEventArgs)
        PanelLinking.Invalidate()
    End Sub
    ''' <summary>
    ''' Requests the same repaint on wheel input as on Scroll.
    ''' </summary>
    Private Sub PanelLinking_MouseWheel(sender As Object, e As Windows.Forms.MouseEventArgs)
        PanelLinking.Invalidate()
    End Sub

#Region "Starting/Stopping draging"
    ''' <summary>
    ''' Restores the colors saved by ListBoxFields_Enter and then clears them; if Enter did not run
    ''' first, both colors applied are the empty Color.
    ''' </summary>
    Private Sub ListBoxFields_LeaveFocus(sender As Object, e As EventArgs)
        Dim ListBoxField As Object = CType(sender.Items, ListBox)
        sender.BackColor = HoverColor
        sender.ForeColor = HoverForeColor

        ' Clearing means a second Leave without a new Enter applies the empty Color, not colors
        ' left over from an earlier field.
        HoverColor = Nothing
        HoverForeColor = Nothing


    End Sub

    ''' <summary>
    ''' Saves the label's own colors before giving it the list box's colors, so this handler and
    ''' ListBoxFields_LeaveFocus swap the colors and back; sender is late bound and must expose
    ''' Items, BackColor and ForeColor.
    ''' </summary>
    Private Sub ListBoxFields_Enter(sender As Object, e As EventArgs)
        Dim ListBoxField As Object = CType(sender.Items, ListBox)
        HoverColor = CType(sender, DevExpress.XtraEditors.LabelControl).BackColor
        HoverForeColor = CType(sender, DevExpress.XtraEditors.LabelControl).ForeColor
        sender.BackColor = ListBoxField.BackColor
        sender.ForeColor = ListBoxField.ForeColor
    End Sub
    ''' <summary>
    ''' Dragging control of fields of view
    ''' </summary>
    ''' <param name="sender">label</param>
    ''' <param name="e"></param>
    Private Sub lbl_MouseDown(sender As DevExpress.XtraEditors.LabelControl, e As DragEventArgs)
        Dim Label As Object = sender
        ' Acts only when the clicked label's list box has a different name from the parent field's
        ' list box, so a field is never offered a join with a field of its own table.
        If Not CType(sender.Parent, ListBox).Name = cParentTable.Parent.Name Then
            ' Remembered so the link routines can read the destination field and table from it.
            LabelDragStart = Label
            If Not cParentTable.Parent.Name = LabelDragStart.Parent.Name Then
                Dim menu As New ContextMenuStrip()
                menu.Items.Add("Unión con Módulo Correlacionado", Nothing, AddressOf UnionCor) 'Enviar mensaje con el nombre de las vistas
                menu.Items.Add(New ToolStripSeparator())
                menu.Items.Add("Unión con Módulo Destino", Nothing, AddressOf UnionDes)
                menu.Items.Add("Unión de Módulos Base y Correlacionado", Nothing, AddressOf BaseVsCor)
                menu.Items.Add("Unión de Módulos Correlacionado y Destino", Nothing, AddressOf CorVsDes) 'Enviar mensaje con el nombre de las vistas
                menu.Items.Add("Unión de Módulos Base y Destino", Nothing, AddressOf BaseVsDes)
                ' Disposal is queued with BeginInvoke, so the menu is disposed after its Closed
                ' event has finished, not inside its own event.
                AddHandler menu.Closed, Sub(s, a) Me.BeginInvoke(New MethodInvoker(AddressOf menu.Dispose))
                ' Shown at the cursor's screen position; each qualifying mouse-down builds a new
                ' menu.
                menu.Show(Control.MousePosition)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same checks and menu layout as lbl_MouseDown, but each of the five choices routes to an
    ''' Inner handler instead of the Union ones.
    ''' </summary>
    Private Sub lblBD_MouseDown(sender As DevExpress.XtraEditors.LabelControl, e As DragEventArgs)
        Dim Label As Object = sender
        If Not CType(sender.Parent, ListBox).Name = cParentTable.Parent.Name Then
            LabelDragStart = Label
            If Not cParentTable.Parent.Name = LabelDragStart.Parent.Name Then
                Dim menu As New ContextMenuStrip()
                menu.Items.Add("Unión con Módulo Correlacionado", Nothing, AddressOf InnerCor) 'Enviar mensaje con el nombre de las vistas
                menu.Items.Add(New ToolStripSeparator())
                menu.Items.Add("Unión con Módulo Destino", Nothing, AddressOf InnerDes)
                menu.Items.Add("Unión de Módulos Base y Correlacionado", Nothing, AddressOf InnerBaseVsCor)
                menu.Items.Add("Unión de Módulos Correlacionado y Destino", Nothing, AddressOf InnerCorVsDes) 'Enviar mensaje con el nombre de las vistas
                menu.Items.Add("Unión de Módulos Base y Destino", Nothing, AddressOf InnerBaseVsDes)
                AddHandler menu.Closed, Sub(s, a) Me.BeginInvoke(New MethodInvoker(AddressOf menu.Dispose))
                menu.Show(Control.MousePosition)
            End If
        End If
    End Sub
#End Region

#Region "Context menu "
#Region "Management of context menu tables of Data base Expire"

#Region "Left Join"
    ''' <summary>
    ''' Records a left-join link from the parent field to the picked field. Both tables are looked
    ''' up on CurrentVDM by their grandparent control name. If a table is not found, it is created
    ''' with that name as both TableName and TableAlias, its fields are loaded from the matching
    ''' view, and it is added to ReportTables. Example: parent field CustomerId in a list box inside
    ''' panel Orders, and picked field Id inside panel Customers, give SourceTable Orders,
    ''' SourceField CustomerId, DestinationTable Customers and DestinationField Id.
    ''' </summary>
    Private Sub LinkUnionCor()
        Try
            Dim ViewParent As ViewInfo = ReturnCurrentView(cParentTable.Parent.Parent.Name)
            Dim ViewChild As ViewInfo = ReturnCurrentView(LabelDragStart.Parent.Parent.Name)
            ' Only a Nothing result leads to creating a table, so a table already on the VDM is
            ' reused together with its existing Links.
            Dim vdmParent As VDMTable = FindVDMTable(CurrentVDM, cParentTable.Parent.Parent.Name)
            Dim vdmChild As VDMTable = FindVDMTable(CurrentVDM, LabelDragStart.Parent.Parent.Name)

            If vdmParent Is Nothing Then
                vdmParent = New VDMTable With {.TableName = cParentTable.Parent.Parent.Name, .TableAlias = cParentTable.Parent.Parent.Name}
                vdmParent.Fields = AddFieldsDB(ViewParent)
                CurrentVDM.ReportTables.Add(vdmParent)
            End If

            If vdmChild Is Nothing Then
                vdmChild = New VDMTable With {.TableName = LabelDragStart.Parent.Parent.Name, .TableAlias = LabelDragStart.Parent.Parent.Name}
                vdmChild.Fields = AddFieldsDB(ViewChild)
                CurrentVDM.ReportTables.Add(vdmChild)
            End If
            ' The direction is fixed: the parent field's table is the source and the picked
            ' label's table is the destination.
            Dim LinkTables As New VDMTableLink With {.SourceTable = vdmParent.TableAlias, .DestinationTable = vdmChild.TableAlias,
                                                    .SourceField = cParentTable.Name, .DestinationField = LabelDragStart.Name, .Type = cLeftJoin}

            ' Contains keeps the parent from being listed twice among the source tables.
            If CurrentVDM.VDMSourceTables.Contains(vdmParent) = False Then
                CurrentVDM.VDMSourceTables.Add(vdmParent)
            End If

            ' Links is appended without a duplicate check, so choosing the same pair twice stores
            ' two links.
            vdmParent.Links.Add(LinkTables)
            PanelVoVs.Invalidate()
            ' ReOrderVDM runs after the link is stored, so it sees the new link.
            ReOrderVDM()


        Catch ex As Exception
            ' Failures are logged through ToXML with error code 3083 and then shown; tables added
            ' before the failure stay in CurrentVDM.
            ToXML(MEErrorFileLog, CurrentView.View.ViewName, CurrentSecurity.cMEorigin + "ListBoxFields_DragDrop : " + ex.Message, False, "LinkUnionCor", CurrentModule.ModuleName, 3083, CurrentDataBase.ReturnConnection(CurrentDataBase.SelectedConnection))
            Dim dr As DialogResult = XtraMessageBox.Show(CurrentSecurity.cMEorigin + "ListBoxFields_DragDrop : " + ex.Message, "System status")
            PanelLinking.Invalidate()
        End Try
    End Sub
    ''' <summary>
    ''' Same find-or-create and link sequence as LinkUnionCor; failures are logged with code 3084.
    ''' </summary>
    Private Sub LinkInnerCor()
        Try
            Dim ViewParent As ViewInfo = ReturnCurrentView(cParentTable.Parent.Parent.Name)
            Dim ViewChild As ViewInfo = ReturnCurrentView(LabelDragStart.Parent.Parent.Name)
            Dim vdmParent As VDMTable = FindVDMTable(CurrentVDM, cParentTable.Parent.Parent.Name)
            Dim vdmChild As VDMTable = FindVDMTable(CurrentVDM, LabelDragStart.Parent.Parent.Name)

            If vdmParent Is Nothing Then
                vdmParent = New VDMTable With {.TableName = cParentTable.Parent.Parent.Name, .TableAlias = cParentTable.Parent.Parent.Name}
                vdmParent.Fields = AddFieldsDB(ViewParent)
                CurrentVDM.ReportTables.Add(vdmParent)
            End If

            If vdmChild Is Nothing Then
                vdmChild = New VDMTable With {.TableName = LabelDragStart.Parent.Parent.Name, .TableAlias = LabelDragStart.Parent.Parent.Name}
                vdmChild.Fields = AddFieldsDB(ViewChild)
                CurrentVDM.ReportTables.Add(vdmChild)
            End If
            Dim LinkTables As New VDMTableLink With {.SourceTable = vdmParent.TableAlias, .DestinationTable = vdmChild.TableAlias,
                                                    .SourceField = cParentTable.Name, .DestinationField = LabelDragStart.Name, .Type = cLeftJoin}
            If CurrentVDM.VDMSourceTables.Contains(vdmParent) = False Then
                CurrentVDM.VDMSourceTables.Add(vdmParent)
            End If
            vdmParent.Links.Add(LinkTables)
            PanelVoVs.Invalidate()
            ReOrderVDM()
        Catch ex As Exception
            ToXML(MEErrorFileLog, CurrentView.View.ViewName, CurrentSecurity.cMEorigin + "ListBoxFields_DragDrop : " + ex.Message, False, "LinkInnerCor", CurrentModule.ModuleName, 3084, CurrentDataBase.ReturnConnection(CurrentDataBase.SelectedConnection))
            Dim dr As DialogResult = XtraMessageBox.Show(CurrentSecurity.cMEorigin + "ListBoxFields_DragDrop : " + ex.Message, "System status")
            PanelLinking.Invalidate()
        End Try
    End Sub
#End Region
#Region "Rigth Join"
    ''' <summary>
    ''' Same sequence as LinkUnionCor, but the link is stored as cRightJoin; failures are logged
    ''' with code 3085.
    ''' </summary>
    Private Sub LinkUnionDes()
        Try
            Dim ViewParent As ViewInfo = ReturnCurrentView(cParentTable.Parent.Parent.Name)
            Dim ViewChild As ViewInfo = ReturnCurrentView(LabelDragStart.Parent.Parent.Name)
            Dim vdmParent As VDMTable = FindVDMTable(CurrentVDM, cParentTable.Parent.Parent.Name)
            Dim vdmChild As VDMTable = FindVDMTable(CurrentVDM, LabelDragStart.Parent.Parent.Name)


            If vdmParent Is Nothing Then
                vdmParent = New VDMTable With {.TableName = cParentTable.Parent.Parent.Name, .TableAlias = cParentTable.Parent.Parent.Name}
                vdmParent.Fields = AddFieldsDB(ViewParent)
                CurrentVDM.ReportTables.Add(vdmParent)
            End If

            If vdmChild Is Nothing Then
                vdmChild = New VDMTable With {.TableName = LabelDragStart.Parent.Parent.Name, .TableAlias = LabelDragStart.Parent.Parent.Name}
                vdmChild.Fields = AddFieldsDB(ViewChild)
                CurrentVDM.ReportTables.Add(vdmChild)
            End If


            Dim LinkTables As New VDMTableLink With {.SourceTable = vdmParent.TableAlias, .DestinationTable = vdmChild.TableAlias,
                                                    .SourceField = cParentTable.Name, .DestinationField = LabelDragStart.Name, .Type = cRightJoin}
            If CurrentVDM.VDMSourceTables.Contains(vdmParent) = False Then
                CurrentVDM.VDMSourceTables.Add(vdmParent)
            End If
            vdmParent.Links.Add(LinkTables)
            PanelVoVs.Invalidate()
            ReOrderVDM()
        Catch ex As Exception
            ToXML(MEErrorFileLog, CurrentView.View.ViewName, CurrentSecurity.cMEorigin + "ListBoxFields_DragDrop : " + ex.Message, False, "LinkUnionDes", CurrentModule.ModuleName, 3085, CurrentDataBase.ReturnConnection(CurrentDataBase.SelectedConnection))
            Dim dr As DialogResult = XtraMessageBox.Show(CurrentSecurity.cMEorigin + "ListBoxFields_DragDrop : " + ex.Message, "System status")
            PanelLinking.Invalidate()
        End Try
    End Sub
#End Region
#Region "Full Join"
    ''' <summary>
    ''' Same sequence again, with the link stored as cFullJoin; failures are logged with code 3086.
    ''' </summary>
    Private Sub LinkBaseVsCor()
        Try
            Dim ViewParent As ViewInfo = ReturnCurrentView(cParentTable.Parent.Parent.Name)
            Dim ViewChild As ViewInfo = ReturnCurrentView(LabelDragStart.Parent.Parent.Name)
            Dim vdmParent As VDMTable = FindVDMTable(CurrentVDM, cParentTable.Parent.Parent.Name)
            Dim vdmChild As VDMTable = FindVDMTable(CurrentVDM, LabelDragStart.Parent.Parent.Name)

            If vdmParent Is Nothing Then
                vdmParent = New VDMTable With {.TableName = cParentTable.Parent.Parent.Name, .TableAlias = cParentTable.Parent.Parent.Name}
                vdmParent.Fields = AddFieldsDB(ViewParent)
                CurrentVDM.ReportTables.Add(vdmParent)
            End If

            If vdmChild Is Nothing Then
                vdmChild = New VDMTable With {.TableName = LabelDragStart.Parent.Parent.Name, .TableAlias = LabelDragStart.Parent.Parent.Name}
                vdmChild.Fields = AddFieldsDB(ViewChild)
                CurrentVDM.ReportTables.Add(vdmChild)
            End If


            Dim LinkTables As New VDMTableLink With {.SourceTable = vdmParent.TableAlias, .DestinationTable = vdmChild.TableAlias,
                                                    .SourceField = cParentTable.Name, .DestinationField = LabelDragStart.Name, .Type = cFullJoin}

            If CurrentVDM.VDMSourceTables.Contains(vdmParent) = False Then
                CurrentVDM.VDMSourceTables.Add(vdmParent)
            End If
            vdmParent.Links.Add(LinkTables)
            PanelVoVs.Invalidate()
            ReOrderVDM()
        Catch ex As Exception
            ToXML(MEErrorFileLog, CurrentView.View.ViewName, CurrentSecurity.cMEorigin + "ListBoxFields_DragDrop : " + ex.Message, False, "LinkBaseVsCor", CurrentModule.ModuleName, 3086, CurrentDataBase.ReturnConnection(CurrentDataBase.SelectedConnection))
            Dim dr As DialogResult = XtraMessageBox.Show(CurrentSecurity.cMEorigin + "ListBoxFields_DragDrop : " + ex.Message, "System status")
            PanelLinking.Invalidate()
        End Try
    End Sub
#End Region

#End Region
#Region "Management of context menu tables of VDM"

#Region "Left Join VDM"
    ''' <summary>
    ''' Changes only the join type of the existing Link in place; it redraws PanelLinking but does
    ''' not call ReOrderVDM, and errors are only shown, not logged.
    ''' </summary>
    Private Sub UnionCorVDM()
        Try

            Link.Type = cLeftJoin
            PanelLinking.Invalidate()
        Catch ex As Exception
            Dim dr As DialogResult = XtraMessageBox.Show(CurrentSecurity.cMEorigin + "UnionCorVDM : " + ex.Message, "System status")

        End Try
    End Sub

#End Region
#Region "Full Join VDM"
    ''' <summary>
    ''' Sets the existing Link to a full join, then repaints PanelVoVs and reorders the VDM, unlike
    ''' UnionCorVDM, which only repaints PanelLinking; errors are shown but not logged.
    ''' </summary>
    Private Sub BaseVsCorVDM()
        Try
            Link.Type = cFullJoin
            PanelVoVs.Invalidate()
            ReOrderVDM()
        Catch ex As Exception
            Dim dr As DialogResult = XtraMessageBox.Show(CurrentSecurity.cMEorigin + "BaseVsCorVDM : " + ex.Message, "System status")

        End Try
    End Sub
#End Region

#End Region

#End Region


End Class
End Namespace
