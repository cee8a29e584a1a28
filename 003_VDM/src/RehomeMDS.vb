' Lets the user pick a source and target connection, then rewrites every .vdm file in the default
' view folder that has tables on the source. Each file is loaded, its matching report and source
' tables are repointed, and the file is saved back and counted. The global current-file and
' loaded-view values change during this work and are restored in Finally.
Imports System.IO

''' <summary>
''' Change View Connections: moves the saved views of the views folder from one connection to
''' another by rewriting the connection of each of their tables.
''' </summary>
Public Class RehomeMDS
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Editable, so the source can be typed as a name that is no longer in the configured list,
    ''' letting views on a removed connection be moved.
    ''' </summary>
    Private ReadOnly cmbFrom As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDown}
    ''' <summary>
    ''' A fixed list, so the target is always one of the configured connections.
    ''' </summary>
    Private ReadOnly cmbTo As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly btnChange As New Button With {.Text = "Change View Connections", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Change View Connections"
        Size = New Size(420, 170)
        StartPosition = FormStartPosition.CenterParent
        ' Docked controls are laid out from the last one added, so this reverse order shows the
        ' From label and box above the To label and box.
        Controls.Add(cmbTo)
        Controls.Add(New Label With {.Text = "To connection", .Dock = DockStyle.Top})
        Controls.Add(cmbFrom)
        Controls.Add(New Label With {.Text = "From connection", .Dock = DockStyle.Top})
        Controls.Add(btnChange)
        For Each connection In GlobalVars.AppConnections.Connections
            cmbFrom.Items.Add(connection.ConnectionName)
            cmbTo.Items.Add(connection.ConnectionName)
        Next
        AddHandler btnChange.Click, Sub() ChangeViewConnections()
    End Sub

    Private Sub ChangeViewConnections()
        Dim fromName = cmbFrom.Text.Trim()
        Dim toName = Convert.ToString(cmbTo.SelectedItem)
        ' Blank names, or a source equal to the target when compared ignoring case, end the call
        ' with no message; a missing folder does the same below.
        If fromName = "" OrElse String.IsNullOrWhiteSpace(toName) OrElse String.Equals(fromName, toName, StringComparison.OrdinalIgnoreCase) Then Return
        Dim folder = GlobalVars.VDMSettings.DefaultViewDirectory
        If Not Directory.Exists(folder) Then Return
        Dim changedViews = 0
        ' Loading and saving point the globals at each file in turn; they are put back afterwards.
        Dim previousFileName = GlobalVars.CQVFileName
        Dim previousLoadedView = GlobalVars.LoadedView
        Try
            For Each viewFile In Directory.GetFiles(folder, "*.vdm")
                Try
                    Dim view = CustomView.LoadView(viewFile, False)
                    Dim tables = view.ReportTables.Concat(view.VDMSourceTables).Where(Function(table) String.Equals(table.Connection, fromName, StringComparison.OrdinalIgnoreCase)).ToList()
                    ' Views with no matching table are neither saved nor counted.
                    If tables.Count = 0 Then Continue For
                    tables.ForEach(Sub(table) table.Connection = toName)
                    GlobalVars.CQVFileName = viewFile
                    CustomView.SaveCustomQuery(view, True)
                    changedViews += 1
                Catch ex As Exception
                    ' A file that fails to load or save is logged and skipped; the loop goes on
                    ' and the count leaves it out.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, viewFile, "Error changing the view connection. " & ex.Message, False, "RehomeMDS", "Error", 11480, GlobalVars.AppConnections.ReturnConnection(toName), Nothing)
                End Try
            Next
        Finally
            GlobalVars.CQVFileName = previousFileName
            GlobalVars.LoadedView = previousLoadedView
        End Try
        DevExpress.XtraEditors.XtraMessageBox.Show(Me, $"{changedViews} view(s) moved from {fromName} to {toName}.", Text)
    End Sub
End Class
