' Removes a selected field-to-field link from either the linking panel or the design panel, and
' handles the filter and reverse-order buttons above each table's field list. Both removal
' routines take the link and its owning table from the shared LA and SourceTable fields. They
' clear the two field highlights, drop the link, remove the table from the view once it has no
' links, purge the link from the selected connection's historical links, then clear both fields
' and repaint. The filter and reverse handlers find their list and sibling button by fixed child
' positions under the button's parent, and each updates the other's icon.
Option Compare Text

Imports C = System.Configuration
Imports U2.Data.Client
Imports InterSystems.Data.IRISClient
Imports Oracle.ManagedDataAccess.Client
Imports System.Web.Services.Description
Imports DevExpress.Utils.Frames
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraPivotGrid.Localization
Imports DevExpress.Office.History
Imports DevExpress.XtraPrinting
Imports System.ServiceProcess
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraEditors
Imports DevExpress.XtraDataLayout
Imports System.Data.Sql
Imports System.Configuration
Imports System.Drawing.Text
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports DevExpress.XtraCharts

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Table that owns LA's link; both removal routines need it set beforehand and reset it to
    ''' Nothing afterwards.
    ''' </summary>
    Private SourceTable As VDMTable
    ''' <summary>
    ''' If this is Nothing, the first LA member access throws, and the Catch block only logs the
    ''' error.
    ''' </summary>
    Private LA As VDMTableLink

    Private Sub RemoveLinkClick()

        Try

            ' Table panels and field controls are looked up by the link's stored keys; on the
            ' linking panel the field list is child 3 of each table panel.
            PanelLinking.Controls(LA.SourceTable).Controls(3).Controls(LA.SourceField).BackColor = Color.Transparent
            PanelLinking.Controls(LA.DestinationTable).Controls(3).Controls(LA.DestinationField).BackColor = Color.Transparent

            Dim rs = SourceTable.Links.Remove(LA)

            ' Once a table has no links left, it is taken out of the view's source tables.
            If SourceTable.Links.Count = 0 Then
                LinkingEditor.View.VDMSourceTables.Remove(SourceTable)
            End If

            If ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection).HistoricalLinks.Contains(LA) Then
                Dim rs2 = ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection).HistoricalLinks.Remove(LA)
            End If

            ' After both fields are cleared, a repeated call without a new selection fails at the
            ' first lookup and is only logged.
            SourceTable = Nothing
            LA = Nothing

            PanelLinking.Invalidate()

        Catch ex As Exception
            ' Code 3097 separates this routine's failures from ClearDesignLink's 3098.
            WriteErrorLog(GeneralErrorPath, LinkingEditor.View.ViewName, VDMLogMessages.VDMLoanwordFoundin & ex.Message, False, VDMLogStatus.VDMFail, VDMLoadedLanguages.VDMStandard, 3097, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try

    End Sub

    ''' <summary>
    ''' Same removal for the design panel PanelVoVs: the field list is child 1, DesignView owns the
    ''' table list, and orphaned fields are cleaned up at the end.
    ''' </summary>
    Private Sub ClearDesignLink()

        Try


            PanelVoVs.Controls(LA.SourceTable).Controls(1).Controls(LA.SourceField).BackColor = Color.Transparent
            PanelVoVs.Controls(LA.DestinationTable).Controls(1).Controls(LA.DestinationField).BackColor = Color.Transparent

            SourceTable.Links.Remove(LA)

            If SourceTable.Links.Count = 0 Then
                DesignView.VDMSourceTables.Remove(SourceTable)
            End If


            If ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection).HistoricalLinks.Contains(LA) Then
                Dim rs2 = ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection).HistoricalLinks.Remove(LA)
            End If

            SourceTable = Nothing
            LA = Nothing

            PanelVoVs.Invalidate()
            ' Runs only after the link and any emptied table are gone, so it sees the updated
            ' links.
            CleanupOrphanedFieldsOnOneFile()

        Catch ex As Exception
            WriteErrorLog(GeneralErrorPath, LinkingEditor.View.ViewName, VDMLogMessages.VDMLoanwordFoundin & ex.Message, False, VDMLogStatus.VDMFail, VDMLoadedLanguages.VDMStandard, 3098, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' Sets the filter on the field list, which is child 3 of the button's parent.
    ''' </summary>
    Private Sub Linkaddfilterbtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim IB As New VDMInputBox
        IB.InputQuestion = VDMStrings.VDMKeyword
        IB.InputType = VDMStrings.VDMTextBox_1
        Dim rs = IB.ShowDialog
        ' A returned value replaces the filter, and an empty string clears it, which shows icon 0.
        If IB.InputValue IsNot Nothing Then
            DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(3), ListBox).Filter = IB.InputValue
            DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(3), ListBox).UpdateItems()
            PanelLinking.Invalidate()
            If IB.InputValue = "" Then
                DirectCast(sender, SimpleButton).ImageOptions.SvgImage = SVGCollection(0)
            Else
                DirectCast(sender, SimpleButton).ImageOptions.SvgImage = SVGCollection(1)
            End If
        Else
            ' With no value returned, the filter is kept, the list is refreshed, and the icon
            ' shows the filtered state.
            DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(3), ListBox).UpdateItems()
            DirectCast(sender, SimpleButton).ImageOptions.SvgImage = SVGCollection(1)
        End If
        ' Child 0 is the reverse button, and image 9 means normal order, matching the UpdateItems
        ' call above that omits True.
        DirectCast(sender.Parent.Controls(0), SimpleButton).ImageOptions.ImageIndex = 9
    End Sub

    Private Sub Linkrevfilterbtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Image 9 means normal order and 39 means reversed; UpdateItems(True) builds the reversed
        ' list.
        If DirectCast(sender, SimpleButton).ImageOptions.ImageIndex = 9 Then
            DirectCast(sender, SimpleButton).ImageOptions.ImageIndex = 39
            DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(3), ListBox).UpdateItems(True)
        Else
            DirectCast(sender, SimpleButton).ImageOptions.ImageIndex = 9
            DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(3), ListBox).UpdateItems()
        End If
        PanelLinking.Invalidate()
        ' Reversing keeps the list's Filter value, so the filter button's icon follows it: image 0
        ' when empty, else image 1.
        If DirectCast(DirectCast(sender, SimpleButton).Parent.Controls(3), ListBox).Filter = "" Then
            DirectCast(sender.Parent.Controls(1), SimpleButton).ImageOptions.SvgImage = SVGCollection(0)
        Else
            DirectCast(sender.Parent.Controls(1), SimpleButton).ImageOptions.SvgImage = SVGCollection(1)
        End If

    End Sub

End Class
End Namespace
