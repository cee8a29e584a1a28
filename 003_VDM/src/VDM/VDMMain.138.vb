' Adds a chosen database table to the active view designer. It checks the selected connection,
' builds a table object, registers it in the left-hand tree and the view's table lists, and draws
' it in the linking panel. It then copies each of the table's fields into the given view info as
' report fields. SelectTable is an Async Sub, so callers cannot await it, and the InThread flag on
' the connections module stays raised while it works.
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ' -----------------------------------------------------------------------------------------------
    ' SECCION: FUNCIONES PARA AUTOMATIZAR LA CREACION DE TABLAS, RELACIONES E INCLUIR 
    '          CAMPOS EN EL ARBOL DE LA IZQUIERDA
    ' -----------------------------------------------------------------------------------------------
    Private Async Sub SelectTable(TableName As String, Optional bAddToTreeList As Object = Nothing, Optional [Alias] As String = "", Optional TableInit As ViewInfo = Nothing, Optional bFirstTable As Boolean = Nothing)
        ' The flag is raised before the awaited connection check and lowered at the end, so other
        ' code can see that a table load is running.
        ConnectionsRepModule.InThread = True

        ' The log bar is shown only when the progress bar is hidden and no threaded process is
        ' already running.
        If ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never And Not ModProcessForThread Then
            ModCRM.BrowseLogBar(MDIMain.ActiveVDM.View, True, False)
        End If

        ' Loading continues only when this check returns False; otherwise the else branch just
        ' logs the connection name.
        Dim bConnectionAlive As Boolean = Await CheckConnectionInUseAsync(MDIMain.ConnectionsRepModule.ReturnConnection(MDIMain.ConnectionsRepModule.SelectedConnection), 5, CltXlateStr(392281), False)
        Dim cnConn As ConnectionSchema = MDIMain.ConnectionsRepModule.ReturnConnection(MDIMain.ConnectionsRepModule.SelectedConnection)

        If Not bConnectionAlive Then
            Dim NewTable As New VDMTable
            NewTable.TableName = TableName
            If MDIMain.ToolsRepModule.MultipleDatabase Then
                NewTable.Connection = MDIMain.ConnectionsRepModule.SelectedConnection
            End If

            Me.LoadTable(NewTable)

            ' Tree registration, list additions and drawing happen only the first time; a table
            ' already in the tree goes straight to the field copy.
            If Not Me.IsTableInTree(NewTable) Then
                Me.AddTableToTree(NewTable)
                MDIMain.ActiveVDM.View.ReportTables.Add(NewTable)
                MDIMain.ActiveVDM.View.SourceTables.Add(NewTable.TableAlias)
                ' The connection is set here even when MultipleDatabase is off.
                NewTable.Connection = MDIMain.ConnectionsRepModule.SelectedConnection
                ModCRM.PopulateNodes(MDIMain.ActiveVDM.View, NewTable.TableName, NewTable.TableAlias, NewTable.TablePrefix, MDIMain.ConnectionsRepModule.SelectedConnection)

                Me.CreateTable(MDIMain.ActiveVDM.View, NewTable.TableAlias, True)
                Me.PanelLinking.Invalidate()
            End If

            ' The tree entry is looked up again because it holds the loaded field list, whether it
            ' was just added or already present.
            Dim RepTable As VDMTable = Me.FindTableInTree(TableInit, TableName)

            For z = 0 To RepTable.Fields.Count - 1
                Try
                    Dim Field As New ReportField
                    Field.Field = RepTable.Fields.Item(z).FieldName
                    ' The table name is stored without its schema prefix and the translated
                    ' separator that follows it.
                    Field.Table = RepTable.TableName.Replace(RepTable.TablePrefix & CltXlateStr(16185), "")
                    Field.Schema = RepTable.TablePrefix
                    Field.Type = CltXlateStr(19382)
                    Field.Connection = MDIMain.ConnectionsRepModule.SelectedConnection
                    TableInit.ReportFields.Add(Field)
                    Field.InsertToList(True, TableInit)
                Catch ex As Exception
                    ' A failing field is logged and the loaded tables are unloaded, but the loop
                    ' goes on with the next field.
                    MDIMain.AddTextToLog(MDIMain.LogApplication, MDIMain.ActiveVDM.View.ViewName, CltXlateStr(479802) & ex.Message, False, "", CltXlateStr(1749), 29839, cnConn)
                    UnLoadTables()
                End Try
            Next
            ' Item locking is cleared only on this path; the logging branch leaves it unchanged.
            MDIMain.LockTableItems = False

        Else
            MDIMain.AddTextToLog(MDIMain.LogApplication, MDIMain.ActiveVDM.View.ViewName, CltXlateStr(161041) & cnConn.ConnectionName & CltXlateStr(264168), False, "", CltXlateStr(15591), 19639, cnConn)
        End If
        MDIMain.ConnectionsRepModule.InThread = False
    End Sub

End Class
End Namespace
