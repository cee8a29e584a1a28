' Handles mouse clicks on the table panels of two linking canvases: PanelLinking for the report
' view and PanelVoVs for the VoV view. A right click opens a context menu whose delete action
' removes the table. A left click shows the table, or its VoV settings, in a property grid. On the
' report canvas, a left click while the grid holds an editing value applies that value as a new
' alias. The fields actpanel, actreptable and actreptablebefore carry the clicked panel and
' selected table from one click handler to the next or to the menu handler. Under Option Compare
' Text every alias and name comparison with = or <> ignores letter case.
Option Compare Text

Imports DevExpress.Spreadsheet
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraVerticalGrid
Imports InterSystems.Data.IRISClient
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Net.Mail
Imports My.Resources

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Definieren von privaten Variablen bzw. Objekten zur Kommunikation zwischen OnOpen - CLick
    Private actpanel As Control
    ''' <summary>
    ''' Report table currently shown in PropertyGridTable; a later left click renames this object
    ''' when the grid's editing value differs from its alias.
    ''' </summary>
    Private actreptable As VDMTable
    ''' <summary>
    ''' Alias the selected table had when it was picked; the panel and link endpoints still carry
    ''' this name until the rename rewrites them, so it is the lookup key.
    ''' </summary>
    Private actreptablebefore As String

    ''' <summary>
    ''' Right button builds a delete menu. Left button selects a table when the grid has no editing
    ''' value; otherwise it first tries a rename, then selects the clicked panel's table.
    ''' </summary>
    Private Sub actreptable_EditValueChanged(sender As Object, e As System.Windows.Forms.MouseEventArgs)

        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Dim TPanel = CType(sender, PanelControl)
            Dim MousePanel = CType(sender, PanelControl)
            'With contextmenu strip
            Dim GridContextMenu As New System.Windows.Forms.ContextMenuStrip
            ' Stored because the menu handler runs later without the sender and deletes whatever
            ' panel this holds.
            actpanel = TPanel
            Dim menuitem = GridContextMenu.Items.Add("Tabelle löschen", Nothing, New EventHandler(AddressOf DeleteReportTaböe))

            'Neue Position der Maus auf dem Bildschirm feststellen und das Menu dort öffnen
            Dim CurrentMousePosition As Point = MousePanel.PointToClient(System.Windows.Forms.Control.MousePosition)

            ' Show(control, x, y) expects coordinates relative to the control, hence the
            ' PointToClient conversion of the screen mouse position.
            GridContextMenu.Show(TPanel, CurrentMousePosition.X, CurrentMousePosition.Y)

        ElseIf e.Button = System.Windows.Forms.MouseButtons.Left Then

            'Aktuelle Aus Objektmenge bestimmen und Objekt in Propertygrid eintragen und aktuelle Tabelle zur Kommunikation festhalten
            If PropertyGridTable.EditingValue Is Nothing Then
                Dim TPanel = CType(sender, PanelControl)
                ' Panel Name equals the table alias, so the alias identifies the table; if nothing
                ' matches, no selection changes.
                For f1 = 0 To VDMMdl.actView.View.ReportTables.Count - 1
                    If VDMMdl.actView.View.ReportTables(f1).TableAlias = TPanel.Name Then
                        actreptable = VDMMdl.actView.View.ReportTables(f1)
                        actreptablebefore = VDMMdl.actView.View.ReportTables(f1).TableAlias
                        PropertyGridTable.SelectedObject = VDMMdl.actView.View.ReportTables(f1)
                        Exit For
                    End If
                Next
            Else
                'Aktualisieren bei EditValueChanged Ereignis
                Try

                    Dim tpanel As PanelControl
                    ' Case-insensitive: changing only letter case, e.g. "pat" to "PAT", compares
                    ' equal, so no rename is done.
                    If actreptable.TableAlias <> PropertyGridTable.EditingValue Then

                        actreptable.TableAlias = PropertyGridTable.EditingValue
                        ' The panel is still keyed by the old alias, so it is fetched through
                        ' actreptablebefore; setting Name makes later lookups by the new alias
                        ' find it.
                        PanelLinking.Controls(actreptablebefore).Tag = actreptable.TableAlias
                        PanelLinking.Controls(actreptablebefore).Name = actreptable.TableAlias

                        Dim c1 As Integer
                        ' Only the first LabelControl child is taken as the caption and receives
                        ' the new alias.
                        For c1 = 0 To PanelLinking.Controls(actreptable.TableAlias).Controls.Count - 1
                            Dim c2 As Control
                            c2 = PanelLinking.Controls(actreptable.TableAlias).Controls.Item(c1)
                            If TypeOf c2 Is LabelControl Then
                                PanelLinking.Controls(actreptable.TableAlias).Controls.Item(c1).Text = actreptable.TableAlias
                                Exit For
                            End If
                        Next

                        'Links anpassen
                        For j = 0 To VDMMdl.actView.View.VDMSourceTables.Count - 1
                            ' Both ends of every link in every source table are rewritten, so
                            ' links keep resolving to the renamed panel.
                            For f = 0 To VDMMdl.actView.View.VDMSourceTables(j).Links.Count - 1
                                If VDMMdl.actView.View.VDMSourceTables(j).Links(f).DestinationTable = actreptablebefore Then
                                    VDMMdl.actView.View.VDMSourceTables(j).Links(f).DestinationTable = actreptable.TableAlias
                                End If
                                If VDMMdl.actView.View.VDMSourceTables(j).Links(f).SourceTable = actreptablebefore Then
                                    VDMMdl.actView.View.VDMSourceTables(j).Links(f).SourceTable = actreptable.TableAlias
                                End If
                            Next
                        Next
                        ' Advancing the old alias lets a further rename of the same table start
                        ' from the current name.
                        actreptablebefore = actreptable.TableAlias

                        ' Fehler-Panels anpassen
                        DrawErrorPanels(actreptable)

                        ' Repaint so the canvas is redrawn after the change.
                        PanelLinking.Invalidate()
                    End If
                    'Aktualisieren beim einfachen Click auf die Tabelle
                    tpanel = CType(sender, PanelControl)
                    ' After any rename, the clicked panel's table is reselected; it may differ
                    ' from the one just renamed.
                    For f2 = 0 To VDMMdl.actView.View.ReportTables.Count - 1
                        If VDMMdl.actView.View.ReportTables(f2).TableAlias = tpanel.Name Then

                            ' Clearing SelectedObject before reassigning makes the grid drop and
                            ' reload the object even when it is the same table.
                            actreptable = Nothing
                            PropertyGridTable.SelectedObject = Nothing
                            actreptable = VDMMdl.actView.View.ReportTables(f2)
                            actreptablebefore = VDMMdl.actView.View.ReportTables(f2).TableAlias
                            PropertyGridTable.SelectedObject = VDMMdl.actView.View.ReportTables(f2)
                            Exit For
                        End If
                    Next

                Catch ex As Exception
                    ' Changes applied before the exception, such as the new alias, stay in place;
                    ' only a message is shown.
                    XtraMessageBox.Show("Beim Umbenennen der Tabelle ist ein Fehler aufgetreten. Fehlermeldung: " + ex.Message)
                End Try
            End If
        End If
    End Sub
    'Click Event für die Untersuchungsmaterialien Panels
    Private Sub VoVVariable_EditValueChanged(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        'Contextmenu
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Dim TPanel = CType(sender, PanelControl)
            Dim MousePanel = CType(sender, PanelControl)
            'With contextmenu strip
            Dim GridContextMenu As New System.Windows.Forms.ContextMenuStrip
            actpanel = TPanel
            ' Same menu pattern as the report canvas, but the delete action is DeleteVoVTable.
            Dim menuitem = GridContextMenu.Items.Add("Tabelle löschen", Nothing, New EventHandler(AddressOf DeleteVoVTable))

            'Neue Position der Maus auf dem Bildschirm feststellen und das Menu dort öffnen
            Dim CurrentMousePosition As Point = MousePanel.PointToClient(System.Windows.Forms.Control.MousePosition)

            GridContextMenu.Show(TPanel, CurrentMousePosition.X, CurrentMousePosition.Y)
            'Click
        ElseIf e.Button = System.Windows.Forms.MouseButtons.Left Then
            ' VoV panels have no rename path; a left click only shows the settings of the VoV job
            ' whose ViewName matches the panel name.
            Dim TPanel = CType(sender, PanelControl)
            For f1 = 0 To VDMMdl.actVoVView.VoVJobs.Count - 1
                If VDMMdl.actVoVView.VoVJobs(f1).ViewName = TPanel.Name Then
                    PropertyGridView.SelectedObject = VDMMdl.actVoVView.VoVJobs(f1).VoVViewSettings
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Deletes the panel in actpanel from the VoV view. It strips links pointing at it, removes it
    ''' from the table lists and the job list, disposes the panel, then calls
    ''' Update_Report_Definition.
    ''' </summary>
    Private Sub DeleteVoVTable()
        Try
            'Alle Links löschen
            For j = 0 To VDMMdl.actVoVView.VDMSourceTables.Count - 1
                'Links löschen
                For I = VDMMdl.actVoVView.VDMSourceTables(j).Links.Count - 1 To 0 Step -1
                    ' The loop runs backwards so RemoveAt does not shift links not yet visited.
                    If VDMMdl.actVoVView.VDMSourceTables(j).Links(I).DestinationTable = actpanel.Name Then
                        ' Child 3 of a table panel is used as the field container, with each field
                        ' control named after its field; the highlight is cleared because the
                        ' field loses this link. An exception here is not caught locally and ends
                        ' the whole deletion in the outer Catch.
                        PanelVoVs.Controls(VDMMdl.actVoVView.VDMSourceTables(j).Links(I).SourceTable).Controls.Item(3).Controls.Item(VDMMdl.actVoVView.VDMSourceTables(j).Links(I).SourceField).BackColor = Color.Transparent

                        VDMMdl.actVoVView.VDMSourceTables(j).Links.RemoveAt(I)
                    End If
                Next
            Next


            'Tabelle löschen 
            For g = 0 To VDMMdl.actVoVView.ReportTables.Count - 1
                ' Only the first report table whose alias matches the panel name is removed.
                If actpanel.Name = VDMMdl.actVoVView.ReportTables(g).TableAlias Then

                    'Erst Verknüpfungen Löschen
                    If VDMMdl.actVoVView.VDMSourceTables.Contains(VDMMdl.actVoVView.ReportTables(g)) Then

                        ' If the deleted table itself owns links, each destination field's
                        ' highlight is reset and the table leaves VDMSourceTables. Contains
                        ' matches the same object.
                        For d = 0 To VDMMdl.actVoVView.ReportTables(g).Links.Count - 1
                            'reseten der rücklinks
                            PanelVoVs.Controls(VDMMdl.actVoVView.ReportTables(g).Links(d).DestinationTable).Controls.Item(3).Controls.Item(VDMMdl.actVoVView.ReportTables(g).Links(d).DestinationField).BackColor = Color.Transparent

                        Next
                        VDMMdl.actVoVView.VDMSourceTables.Remove(VDMMdl.actVoVView.ReportTables(g))
                    Else
                        ' Otherwise links targeting the table are removed, and every source table
                        ' left with zero links is dropped, including ones that were already empty;
                        ' backward loops keep RemoveAt indices valid.
                        For c = VDMMdl.actVoVView.VDMSourceTables.Count - 1 To 0 Step -1
                            For d = VDMMdl.actVoVView.VDMSourceTables(c).Links.Count - 1 To 0 Step -1
                                If VDMMdl.actVoVView.VDMSourceTables(c).Links(d).DestinationTable = actpanel.Name Then
                                    VDMMdl.actVoVView.VDMSourceTables(c).Links.RemoveAt(d)
                                End If
                            Next
                            'LeerTabellen werden automatisch gelöscht
                            If VDMMdl.actVoVView.VDMSourceTables(c).Links.Count = 0 Then
                                VDMMdl.actVoVView.VDMSourceTables.RemoveAt(c)
                            End If
                        Next
                    End If
                    ' Erst Herkunfts-, dann Untersuchungsmaterialliste bereinigen
                    VDMMdl.actVoVView.SourceTables.Remove(VDMMdl.actVoVView.ReportTables(g).TableAlias)
                    ' The alias key is read from ReportTables(g) above, so the SourceTables entry
                    ' must go before this RemoveAt.
                    VDMMdl.actVoVView.ReportTables.RemoveAt(g)
                    ' VoV-Jobs entfernen und View-Einstellungen löschen
                    Exit For
                End If
            Next

            ' Removes the VoV job of the same name and clears the settings grid that may still
            ' show it.
            For g = 0 To VDMMdl.actVoVView.VoVJobs.Count - 1
                If actpanel.Name = VDMMdl.actVoVView.VoVJobs(g).ViewName Then
                    VDMMdl.actVoVView.VoVJobs.RemoveAt(g)
                    PropertyGridView.SelectedObject = Nothing
                    Exit For
                End If
            Next

            ' Disposing the control also removes it from its parent's Controls collection.
            actpanel.Dispose()
            PanelVoVs.Invalidate()

            ' Runs only after all model lists reflect the deletion.
            VDMMdl.Update_Report_Definition()

        Catch ex As Exception
            ' Failures are written to the error log with code 3095 instead of being shown.
            Call SaveErrorLog(UserName, VDMMdl.actView.View.ViewName, "Beim VoV Tabellen löschen ist ein Fehler aufgetreten. Bitte informieren Sie sich den Konfiguration-Logs. Fehlermeldung: " + ex.Message, False, VTypeMessages.Fehler, , 3095, VDMMdl.actConfig.ReturnConnection(VDMMdl.actConfig.SelectedConnection))
        End Try


    End Sub

    ''' <summary>
    ''' Same deletion as DeleteVoVTable on actView.View and PanelLinking, plus removal of the
    ''' table's MDSLinkedFields entries; here highlight resets are wrapped in empty Try blocks, so a
    ''' missing control does not stop the deletion.
    ''' </summary>
    Private Sub DeleteMDSTable()
        Try
            'Alle Links löschen
            For j = 0 To VDMMdl.actView.View.ReportTables.Count - 1
                'Linkverzeichnis erstellen Neu
                Dim linklist As New List(Of ReportField)
                'Zu löschende Filter feststellen'

                If VDMMdl.actView.View.ReportTables(j).TableAlias = actpanel.Name Then
                    ' Builds the bare table name: e.g. TableName "/ABC/TAB" with prefix "/ABC"
                    ' gives "/TAB", then "TAB" after the leading slash is dropped. Replace removes
                    ' every occurrence of the prefix, not only a leading one.
                    For g = 0 To VDMMdl.actView.View.MDSLinkedFields.Count - 1
                        Dim daname = ""
                        If VDMMdl.actView.View.ReportTables(j).TablePrefix <> "" Then
                            daname = VDMMdl.actView.View.ReportTables(j).TableName.Replace(VDMMdl.actView.View.ReportTables(j).TablePrefix, "")
                        Else
                            daname = VDMMdl.actView.View.ReportTables(j).TableName
                        End If
                        If daname.StartsWith("/") = True Then
                            daname = daname.Substring(1, daname.Length - 1)
                        End If

                        ' An entry matches only when both table name and connection agree. Matches
                        ' are collected first because removing inside this loop would shift
                        ' entries, while the For bound was fixed at entry.
                        If VDMMdl.actView.View.MDSLinkedFields(g).Table = daname AndAlso VDMMdl.actView.View.MDSLinkedFields(g).Connection = VDMMdl.actView.View.ReportTables(j).Connection Then
                            'Ab in die Liste legen
                            linklist.Add(VDMMdl.actView.View.MDSLinkedFields(g))
                        End If
                    Next
                End If

                'Löschen der gesammelten Felder
                For w = 0 To linklist.Count - 1
                    ' Removed by item, not by index, so earlier removals do not disturb later
                    ' ones.
                    VDMMdl.actView.View.MDSLinkedFields.Remove(linklist(w))
                Next
            Next


            'Alle VDM + MDTunterlinks löschen
            For j = 0 To VDMMdl.actView.View.VDMSourceTables.Count - 1
                'Links löschen
                For I = VDMMdl.actView.View.VDMSourceTables(j).Links.Count - 1 To 0 Step -1
                    If VDMMdl.actView.View.VDMSourceTables(j).Links(I).DestinationTable = actpanel.Name Then
                        ' A missing panel or field control is ignored so the link itself is still
                        ' removed.
                        Try
                            PanelLinking.Controls(VDMMdl.actView.View.VDMSourceTables(j).Links(I).SourceTable).Controls.Item(3).Controls.Item(VDMMdl.actView.View.VDMSourceTables(j).Links(I).SourceField).BackColor = Color.Transparent
                        Catch ex As Exception
                        End Try
                        VDMMdl.actView.View.VDMSourceTables(j).Links.RemoveAt(I)
                    End If
                Next
            Next

            'Tabelle löschen 
            For g = 0 To VDMMdl.actView.View.ReportTables.Count - 1
                If actpanel.Name = VDMMdl.actView.View.ReportTables(g).TableAlias Then

                    'Erst Verknüpfungen Löschen
                    If VDMMdl.actView.View.VDMSourceTables.Contains(VDMMdl.actView.View.ReportTables(g)) Then

                        For d = 0 To VDMMdl.actView.View.ReportTables(g).Links.Count - 1
                            'reseten der rücklinks
                            Try
                                PanelLinking.Controls(VDMMdl.actView.View.ReportTables(g).Links(d).DestinationTable).Controls.Item(3).Controls.Item(VDMMdl.actView.View.ReportTables(g).Links(d).DestinationField).BackColor = Color.Transparent
                            Catch ex As Exception
                            End Try
                        Next
                        VDMMdl.actView.View.VDMSourceTables.Remove(VDMMdl.actView.View.ReportTables(g))
                    Else
                        For c = VDMMdl.actView.View.VDMSourceTables.Count - 1 To 0 Step -1
                            For d = VDMMdl.actView.View.VDMSourceTables(c).Links.Count - 1 To 0 Step -1
                                If VDMMdl.actView.View.VDMSourceTables(c).Links(d).DestinationTable = actpanel.Name Then
                                    VDMMdl.actView.View.VDMSourceTables(c).Links.RemoveAt(d)
                                End If
                            Next
                            'LeerTabellen werden automatisch gelöscht
                            If VDMMdl.actView.View.VDMSourceTables(c).Links.Count = 0 Then
                                VDMMdl.actView.View.VDMSourceTables.RemoveAt(c)
                            End If
                        Next
                    End If
                    ' Erst Herkunfts-, dann Untersuchungsmaterialliste bereinigen
                    VDMMdl.actView.View.SourceTables.Remove(VDMMdl.actView.View.ReportTables(g).TableAlias)
                    VDMMdl.actView.View.ReportTables.RemoveAt(g)
                    Exit For
                End If
            Next

            actpanel.Dispose()
            PanelLinking.Invalidate()
            ' Called only after the panel is gone and the model lists are updated.
            VDMMdl.Update_Report_Definition()

        Catch ex As Exception
            ' Logged with code 3096.
            Call SaveErrorLog(UserName, VDMMdl.actView.View.ViewName, "Beim VoV Tabellen löschen ist ein Fehler aufgetreten. Bitte informieren Sie sich den Konfiguration-Logs. Fehlermeldung: " + ex.Message, False, VTypeMessages.Fehler, , 3096, VDMMdl.actConfig.ReturnConnection(VDMMdl.actConfig.SelectedConnection))
        End Try
    End Sub
End Class
End Namespace
