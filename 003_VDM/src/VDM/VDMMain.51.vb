' Turns a drag of one field label onto another into a link between two tables of the view being
' edited. A mouse-down handler stores the dragged label in ControlToDrag and starts the drag. Once
' ControlTarget also holds the drop label, one of five DragDropon methods runs, each building a
' VDMTableLink of a different type. Each method finds both tables from the labels' grandparent
' control names, registers the source table in the view, appends the link to that table and
' repaints PanelLinking. Three of them also record both fields as ReportField entries in
' MDSLinkedFields when several databases are in use, and every failure goes to HandleError.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports DevExpress.DocumentView
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.API.Native
Imports Newtonsoft.Json
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Label where the drag started. It is set by Label11_MouseDown_1 and read by every DragDropon
    ''' method: its Name becomes the link's source field and its grandparent's Name selects the
    ''' source table.
    ''' </summary>
    Dim ControlToDrag As Control
    ''' <summary>
    ''' Label the drag was dropped on. It must be set before a DragDropon method runs, and it plays
    ''' the destination role the same way ControlToDrag plays the source role.
    ''' </summary>
    Dim ControlTarget As Control

    ''' <summary>
    ''' Adds a link whose Type is the self-link resource string and, in multi-database mode, records
    ''' the two fields for reporting. On failure it only logs through HandleError; unlike the other
    ''' four methods it shows no message box and does not repaint.
    ''' </summary>
    Private Sub DragDropon44_DragDrop()
        Try
            Dim sourceTable As VDMTable
            Dim destinationTable As VDMTable

            ' Tables are found by the name of the label's grandparent control, so labels must stay
            ' nested two levels below a control named after the table. If the lookup gives
            ' Nothing, reading TableAlias below throws and the Catch handles it.
            sourceTable = ReturnVDMTable(vwBase.View, ControlToDrag.Parent.Parent.Name)
            destinationTable = ReturnVDMTable(vwBase.View, ControlTarget.Parent.Parent.Name)
            ' The link refers to tables by alias and to fields by the labels' Name, so renaming a
            ' label control changes the stored field name.
            Dim vdmLink As New VDMTableLink With {.SourceTable = sourceTable.TableAlias, .DestinationTable = destinationTable.TableAlias, .SourceField = ControlToDrag.Name, .DestinationField = ControlTarget.Name, .Type = My.Resources.STR_XTRA_VDMMAIN_TXT_SELF_LINK}
            ' Keeps VDMSourceTables free of a second entry for the same table, as judged by the
            ' list's Contains. The link itself is added with no such check, so dropping the same
            ' pair twice stores two links.
            If Not vwBase.View.VDMSourceTables.Contains(sourceTable) Then
                vwBase.View.VDMSourceTables.Add(sourceTable)
            End If

            sourceTable.Links.Add(vdmLink)
            ' Requests a repaint of PanelLinking now that the source table's link list has
            ' changed.
            PanelLinking.Invalidate()
            ' The reporting entries are built only when the environment flag is set and
            ' MultipleDatabases returns at least two names. With one name or none, only the link
            ' is stored.
            If cEnvironment.MultipleDatabase Then
                Dim d As List(Of String) = MultipleDatabases()
                If d.Count > 1 Then
                    Dim RepSource As New ReportField
                    Dim RepDestination As New ReportField
                    RepSource.Field = ControlToDrag.Name
                    ' Schema keeps the whole prefix, while Table below gets the name with that
                    ' prefix removed.
                    RepSource.Schema = sourceTable.TablePrefix
                    ' Example: prefix "dbo" and TableName "dbo.Orders" give ".Orders" here, and
                    ' the next line trims it to "Orders". Only a leading prefix is removed; a
                    ' TableName that does not start with it is kept whole. With an empty prefix the full TableName is
                    ' kept.
                    If sourceTable.TablePrefix <> "" AndAlso sourceTable.TableName.StartsWith(sourceTable.TablePrefix, StringComparison.Ordinal) Then RepSource.Table = sourceTable.TableName.Substring(sourceTable.TablePrefix.Length) Else RepSource.Table = sourceTable.TableName
                    ' Removes just one leading dot, so ".Orders" becomes "Orders" and "..Orders"
                    ' becomes ".Orders". This also runs when no prefix was removed above.
                    If RepSource.Table.StartsWith(".") Then RepSource.Table = RepSource.Table.Substring(1, RepSource.Table.Length - 1)
                    RepSource.Connection = sourceTable.Connection
                    RepDestination.Field = ControlTarget.Name
                    RepDestination.Schema = destinationTable.TablePrefix
                    If destinationTable.TablePrefix <> "" AndAlso destinationTable.TableName.StartsWith(destinationTable.TablePrefix, StringComparison.Ordinal) Then RepDestination.Table = destinationTable.TableName.Substring(destinationTable.TablePrefix.Length) Else RepDestination.Table = destinationTable.TableName
                    If RepDestination.Table.StartsWith(".") Then RepDestination.Table = RepDestination.Table.Substring(1, RepDestination.Table.Length - 1)
                    RepDestination.Connection = destinationTable.Connection
                    ' Both entries get the self-link report type, and this value is the same
                    ' whatever link type the method created.
                    RepSource.Type = My.Resources.STR_XTRA_VDMMAIN_TXT_SELF_LINK_REP
                    RepDestination.Type = My.Resources.STR_XTRA_VDMMAIN_TXT_SELF_LINK_REP
                    ' Each field is added only if MDSLinkedFields does not already contain it, as
                    ' judged by Contains, so a field registered by an earlier link is not added
                    ' again.
                    If Not vwBase.View.MDSLinkedFields.Contains(RepSource) Then vwBase.View.MDSLinkedFields.Add(RepSource)
                    If Not vwBase.View.MDSLinkedFields.Contains(RepDestination) Then vwBase.View.MDSLinkedFields.Add(RepDestination)
                End If
            End If

        Catch ex As Exception
            ' Logs the exception message with the view name and the selected connection. Each of
            ' the five methods passes a different number here, which tells their log entries
            ' apart. Anything added before the failure, such as the link, stays in place.
            HandleError(ConfigurationFileName, vwBase.View.ViewName, My.Resources.STR_XTRA_MESSAGEBOX_MSG_UNHANDLED & ex.Message, False, Me.Name, My.Resources.STR_XTRA_SHOWDIALOG_MAIN_MODULE, 3090, cConnections.ReturnConnection(cConnections.SelectedConnection))
        End Try

    End Sub
    ''' <summary>
    ''' Same steps as DragDropon44, but the link's Type is the not-in-link resource string while its
    ''' reporting entries still use the self-link report type. On failure it logs, shows the message
    ''' in an XtraMessageBox and repaints PanelLinking.
    ''' </summary>
    Private Sub DragDropon424_DragDrop()
        Try
            Dim sourceTable As VDMTable
            Dim destinationTable As VDMTable

            sourceTable = ReturnVDMTable(vwBase.View, ControlToDrag.Parent.Parent.Name)
            destinationTable = ReturnVDMTable(vwBase.View, ControlTarget.Parent.Parent.Name)
            Dim vdmLink As New VDMTableLink With {.SourceTable = sourceTable.TableAlias, .DestinationTable = destinationTable.TableAlias, .SourceField = ControlToDrag.Name, .DestinationField = ControlTarget.Name, .Type = My.Resources.STR_XTRA_VDMMAIN_TXT_NOT_IN_LINK}
            If Not vwBase.View.VDMSourceTables.Contains(sourceTable) Then
                vwBase.View.VDMSourceTables.Add(sourceTable)
            End If

            sourceTable.Links.Add(vdmLink)
            PanelLinking.Invalidate()
            If cEnvironment.MultipleDatabase Then
                Dim d As List(Of String) = MultipleDatabases()
                If d.Count > 1 Then
                    Dim RepSource As New ReportField
                    Dim RepDestination As New ReportField
                    RepSource.Field = ControlToDrag.Name
                    RepSource.Schema = sourceTable.TablePrefix
                    If sourceTable.TablePrefix <> "" AndAlso sourceTable.TableName.StartsWith(sourceTable.TablePrefix, StringComparison.Ordinal) Then RepSource.Table = sourceTable.TableName.Substring(sourceTable.TablePrefix.Length) Else RepSource.Table = sourceTable.TableName
                    If RepSource.Table.StartsWith(".") Then RepSource.Table = RepSource.Table.Substring(1, RepSource.Table.Length - 1)
                    RepSource.Connection = sourceTable.Connection
                    RepDestination.Field = ControlTarget.Name
                    RepDestination.Schema = destinationTable.TablePrefix
                    If destinationTable.TablePrefix <> "" AndAlso destinationTable.TableName.StartsWith(destinationTable.TablePrefix, StringComparison.Ordinal) Then RepDestination.Table = destinationTable.TableName.Substring(destinationTable.TablePrefix.Length) Else RepDestination.Table = destinationTable.TableName
                    If RepDestination.Table.StartsWith(".") Then RepDestination.Table = RepDestination.Table.Substring(1, RepDestination.Table.Length - 1)
                    RepDestination.Connection = destinationTable.Connection
                    RepSource.Type = My.Resources.STR_XTRA_VDMMAIN_TXT_SELF_LINK_REP
                    RepDestination.Type = My.Resources.STR_XTRA_VDMMAIN_TXT_SELF_LINK_REP
                    If Not vwBase.View.MDSLinkedFields.Contains(RepSource) Then vwBase.View.MDSLinkedFields.Add(RepSource)
                    If Not vwBase.View.MDSLinkedFields.Contains(RepDestination) Then vwBase.View.MDSLinkedFields.Add(RepDestination)
                End If
            End If

        Catch ex As Exception
            HandleError(ConfigurationFileName, vwBase.View.ViewName, My.Resources.STR_XTRA_MESSAGEBOX_MSG_UNHANDLED & ex.Message, False, Me.Name, My.Resources.STR_XTRA_SHOWDIALOG_MAIN_MODULE, 3091, cConnections.ReturnConnection(cConnections.SelectedConnection))
            ' Shows the user the same message text that was passed to the log, with a caption
            ' taken from resources.
            Dim r As DialogResult = XtraMessageBox.Show(My.Resources.STR_XTRA_MESSAGEBOX_MSG_UNHANDLED & ex.Message, My.Resources.STR_XTRA_MESSAGEBOX_CAPTION_CHECK_ERROR_LOG)
            ' Repaints so that any link added before the exception is still drawn.
            PanelLinking.Invalidate()

        End Try

    End Sub
    ''' <summary>
    ''' Same steps as DragDropon424, with the link's Type set to the found-link resource string. The
    ''' reporting entries again use the self-link report type.
    ''' </summary>
    Private Sub DragDropon426_DragDrop()
        Try
            Dim sourceTable As VDMTable
            Dim destinationTable As VDMTable

            sourceTable = ReturnVDMTable(vwBase.View, ControlToDrag.Parent.Parent.Name)
            destinationTable = ReturnVDMTable(vwBase.View, ControlTarget.Parent.Parent.Name)
            Dim vdmLink As New VDMTableLink With {.SourceTable = sourceTable.TableAlias, .DestinationTable = destinationTable.TableAlias, .SourceField = ControlToDrag.Name, .DestinationField = ControlTarget.Name, .Type = My.Resources.STR_XTRA_VDMMAIN_TXT_FOUND_LINK}
            If Not vwBase.View.VDMSourceTables.Contains(sourceTable) Then
                vwBase.View.VDMSourceTables.Add(sourceTable)
            End If

            sourceTable.Links.Add(vdmLink)
            PanelLinking.Invalidate()
            If cEnvironment.MultipleDatabase Then
                Dim d As List(Of String) = MultipleDatabases()
                If d.Count > 1 Then
                    Dim RepSource As New ReportField
                    Dim RepDestination As New ReportField
                    RepSource.Field = ControlToDrag.Name
                    RepSource.Schema = sourceTable.TablePrefix
                    If sourceTable.TablePrefix <> "" AndAlso sourceTable.TableName.StartsWith(sourceTable.TablePrefix, StringComparison.Ordinal) Then RepSource.Table = sourceTable.TableName.Substring(sourceTable.TablePrefix.Length) Else RepSource.Table = sourceTable.TableName
                    If RepSource.Table.StartsWith(".") Then RepSource.Table = RepSource.Table.Substring(1, RepSource.Table.Length - 1)
                    RepSource.Connection = sourceTable.Connection
                    RepDestination.Field = ControlTarget.Name
                    RepDestination.Schema = destinationTable.TablePrefix
                    If destinationTable.TablePrefix <> "" AndAlso destinationTable.TableName.StartsWith(destinationTable.TablePrefix, StringComparison.Ordinal) Then RepDestination.Table = destinationTable.TableName.Substring(destinationTable.TablePrefix.Length) Else RepDestination.Table = destinationTable.TableName
                    If RepDestination.Table.StartsWith(".") Then RepDestination.Table = RepDestination.Table.Substring(1, RepDestination.Table.Length - 1)
                    RepDestination.Connection = destinationTable.Connection
                    RepSource.Type = My.Resources.STR_XTRA_VDMMAIN_TXT_SELF_LINK_REP
                    RepDestination.Type = My.Resources.STR_XTRA_VDMMAIN_TXT_SELF_LINK_REP
                    If Not vwBase.View.MDSLinkedFields.Contains(RepSource) Then vwBase.View.MDSLinkedFields.Add(RepSource)
                    If Not vwBase.View.MDSLinkedFields.Contains(RepDestination) Then vwBase.View.MDSLinkedFields.Add(RepDestination)
                End If
            End If

        Catch ex As Exception
            HandleError(ConfigurationFileName, vwBase.View.ViewName, My.Resources.STR_XTRA_MESSAGEBOX_MSG_UNHANDLED & ex.Message, False, Me.Name, My.Resources.STR_XTRA_SHOWDIALOG_MAIN_MODULE, 3092, cConnections.ReturnConnection(cConnections.SelectedConnection))
            Dim r As DialogResult = XtraMessageBox.Show(My.Resources.STR_XTRA_MESSAGEBOX_MSG_UNHANDLED & ex.Message, My.Resources.STR_XTRA_MESSAGEBOX_CAPTION_CHECK_ERROR_LOG)
            PanelLinking.Invalidate()

        End Try

    End Sub

    ''' <summary>
    ''' Builds a link with the exists-link resource string as Type. Unlike the three methods above,
    ''' it never writes to MDSLinkedFields, even when several databases are in use.
    ''' </summary>
    Private Sub DragDropon428_DragDrop()
        Try
            Dim sourceTable As VDMTable
            Dim destinationTable As VDMTable

            sourceTable = ReturnVDMTable(vwBase.View, ControlToDrag.Parent.Parent.Name)
            destinationTable = ReturnVDMTable(vwBase.View, ControlTarget.Parent.Parent.Name)
            Dim vdmLink As New VDMTableLink With {.SourceTable = sourceTable.TableAlias, .DestinationTable = destinationTable.TableAlias, .SourceField = ControlToDrag.Name, .DestinationField = ControlTarget.Name, .Type = My.Resources.STR_XTRA_VDMMAIN_TXT_EXISTS_LINK}
            ' Same duplicate guard on VDMSourceTables as in the other methods, written as a
            ' single-line If.
            If Not vwBase.View.VDMSourceTables.Contains(sourceTable) Then vwBase.View.VDMSourceTables.Add(sourceTable)

            sourceTable.Links.Add(vdmLink)
            PanelLinking.Invalidate()
        Catch ex As Exception
            HandleError(ConfigurationFileName, vwBase.View.ViewName, My.Resources.STR_XTRA_MESSAGEBOX_MSG_UNHANDLED & ex.Message, False, Me.Name, My.Resources.STR_XTRA_SHOWDIALOG_MAIN_MODULE, 3093, cConnections.ReturnConnection(cConnections.SelectedConnection))

            XtraMessageBox.Show(My.Resources.STR_XTRA_MESSAGEBOX_MSG_UNHANDLED & ex.Message, My.Resources.STR_XTRA_MESSAGEBOX_CAPTION_CHECK_ERROR_LOG)
            PanelLinking.Invalidate()

        End Try

    End Sub
    ''' <summary>
    ''' Same as DragDropon428 but with the not-exists-link Type; it also skips the multi-database
    ''' reporting entries.
    ''' </summary>
    Private Sub DragDropon429_DragDrop()
        Try
            Dim sourceTable As VDMTable
            Dim destinationTable As VDMTable

            sourceTable = ReturnVDMTable(vwBase.View, ControlToDrag.Parent.Parent.Name)
            destinationTable = ReturnVDMTable(vwBase.View, ControlTarget.Parent.Parent.Name)
            Dim vdmLink As New VDMTableLink With {.SourceTable = sourceTable.TableAlias, .DestinationTable = destinationTable.TableAlias, .SourceField = ControlToDrag.Name, .DestinationField = ControlTarget.Name, .Type = My.Resources.STR_XTRA_VDMMAIN_TXT_NOT_EXISTS_LINK}
            If Not vwBase.View.VDMSourceTables.Contains(sourceTable) Then
                vwBase.View.VDMSourceTables.Add(sourceTable)
            End If

            sourceTable.Links.Add(vdmLink)
            PanelLinking.Invalidate()

        Catch ex As Exception
            HandleError(ConfigurationFileName, vwBase.View.ViewName, My.Resources.STR_XTRA_MESSAGEBOX_MSG_UNHANDLED & ex.Message, False, Me.Name, My.Resources.STR_XTRA_SHOWDIALOG_MAIN_MODULE, 3094, cConnections.ReturnConnection(cConnections.SelectedConnection))
            Dim r As DialogResult = XtraMessageBox.Show(My.Resources.STR_XTRA_MESSAGEBOX_MSG_UNHANDLED & ex.Message, My.Resources.STR_XTRA_MESSAGEBOX_CAPTION_CHECK_ERROR_LOG)
            PanelLinking.Invalidate()

        End Try

    End Sub



    ''' <summary>
    ''' Allows a drop only when the drag data holds a LabelControl, as it does when
    ''' Label11_MouseDown starts a drag from a label. For any other data Effect is not set here, so
    ''' this handler does not accept the drop.
    ''' </summary>
    Private Sub Label11_DragEnter(sender As DevExpress.XtraEditors.LabelControl, e As DragEventArgs)
        If e.Data.GetDataPresent(GetType(DevExpress.XtraEditors.LabelControl)) Then e.Effect = DragDropEffects.All
    End Sub

    ''' <summary>
    ''' Records the pressed label as the drag source for the DragDropon methods. Because sender is
    ''' assigned to a LabelControl variable, a sender of another type raises an InvalidCastException
    ''' here.
    ''' </summary>
    Private Sub Label11_MouseDown_1(sender As Object, e As MouseEventArgs)

        Dim a As DevExpress.XtraEditors.LabelControl

        a = sender
        ControlToDrag = a

    End Sub
    ''' <summary>
    ''' Starts a drag only when the parent's MouseIsDown flag is set, and passes sender itself as
    ''' the drag data. DoDragDrop returns only when the drag ends, so the flag is cleared after the
    ''' drop. A later mouse-down therefore starts no drag until the flag is set again. The parent
    ''' must be of the ListBox type that exposes MouseIsDown, or the assignment to myList fails.
    ''' </summary>
    Private Sub Label11_MouseDown(sender As Object, e As MouseEventArgs)
        Dim myList As ListBox
        myList = sender.Parent
        If myList.MouseIsDown Then
            DoDragDrop(sender, DragDropEffects.All)
            myList.MouseIsDown = False
        End If
    End Sub
End Class
End Namespace
