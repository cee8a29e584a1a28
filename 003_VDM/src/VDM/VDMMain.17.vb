' Manages the report-field list on the main form: drag reordering, editing, and adding custom
' functions. Mouse down records the pressed item, mouse move starts a drag that carries the item's
' index as text, and drag-over selects the item under the cursor and refreshes the preview.
' Double-click and the right-click menu send an item to custom-function or report-field editing,
' depending on whether its text starts with the function prefix. Custom functions are entered
' through a CustomFunctionInput dialog. New ones become list text or a new ReportField of the
' current view, and edits are written back into the matching ReportField and saved. Option Compare
' Text makes the = and <> string comparisons in this file ignore case.
Option Compare Text

Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Runtime.InteropServices
Imports DevExpress.Export
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.API.Native
Imports NAudio.Wave
Imports Newtonsoft.Json
Imports VDM.INIConfig

Namespace VDM
Partial Public Class VDMMain

    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Press location in list client coordinates; MouseMove measures drag distance from it.
    ''' </summary>
    Private mouseDownPoint As Point
    ''' <summary>
    ''' Text of the pressed item, or empty when the press hit no item, which keeps MouseMove from
    ''' starting a drag.
    ''' </summary>
    Private sourseValue As String
    ''' <summary>
    ''' True only when the last press landed on an item; double-click editing depends on it.
    ''' </summary>
    Private ListMove As Boolean
    ''' <summary>
    ''' Set by a double-click that follows a press on no item.
    ''' </summary>
    Private bFirstMove As Boolean

    Private Sub lstReportFields_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lstReportFields.DragEnter
        Dim source, index As Integer

        Try
            ' The payload is the index string sent by MouseMove; non-numeric text throws here, the
            ' catch swallows it, and Effect stays at its default so the drop is refused.
            source = CInt(e.Data.GetData(DataFormats.Text))


            '' Get the location of the ListBox, and make it client coordinates.
            Dim pt As New Point(e.X, e.Y)
            pt = lstReportFields.PointToClient(pt)

            '' Get the index where you’ll drop the item.
            index = lstReportFields.IndexFromPoint(pt)

            e.Effect = DragDropEffects.Move
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lstReportFields_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lstReportFields.DragOver
        Dim source, index As Integer
        Dim strSource As String

        Try
            ' Payloads without text leave Effect unchanged, so the cursor shows no drop.
            If e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Move

                source = CInt(e.Data.GetData(DataFormats.Text))

                '' Get the location of the ListBox, and make it client coordinates.
                Dim pt As New Point(e.X, e.Y)
                pt = lstReportFields.PointToClient(pt)

                '' Get the index where you’ll drop the item.
                index = lstReportFields.IndexFromPoint(pt)

                ' IndexFromPoint returns -1 below the last item, leaving the selection alone. Over
                ' an item, every DragOver event reselects it and refreshes the preview, so this
                ' runs repeatedly while the mouse moves.
                If index <> -1 Then
                    lstReportFields.SetSelected(index, True)
                    RefreshReportingPreview()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lstReportFields_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lstReportFields.MouseDoubleClick
        Dim response As DialogResult
        Dim sStr As String

        Try
            ' ListMove and the selection were both set by MouseDown, so SelectedItem here is the
            ' item under the double-click.
            If ListMove = True Then
                Dim pt As New Point(e.Location)
                Dim index As Integer = lstReportFields.IndexFromPoint(pt)

                If index >= 0 Then
                    sStr = Me.lstReportFields.SelectedItem.ToString()
                    If sStr.StartsWith(gcDBFUNCTIONBEGIN) Then
                        ' Custom function '
                        EditCustomFunction()
                    Else
                        EditReportField()
                    End If

                End If
            Else
                bFirstMove = True
            End If
        Catch ex As Exception
            ' Any failure while editing, such as a missing selection or a malformed field, is
            ' reported against the current view's name.
            clsUtil.ShowWarning(String.Format("It looks like invalid data.  The only way this can be fixed is by recreating your layout.  Report: {0}" & vbCrLf & vbCrLf & "{1}", gViewInfo.View.ViewName, ex.Message), "Database", MessageBoxIcon.Error, gcConnections.ReturnConnection(gcConnections.SelectedConnection))
        End Try
    End Sub

    Private Sub ParseCustomFunction(ByVal cfStr As String)
        Dim cf As String = ""
        Dim cfColName As String = ""
        Dim dlg As New CustomFunctionInput
        Dim ary() As String

        'Evaluate Custom function
        dlg.Header = "Custom Function"

        ' Element 0 is the function text, and element 1 (present only when the separator occurs)
        ' is the column name shown in the dialog.
        ary = Split(cfStr, gcDBFIELDSEPARATOR)
        dlg.InputText = ary(0)
        If ary.Count > 1 Then
            dlg.ColumnName = ary(1)
        End If
        dlg.btnOkay.Text = "OK"
        Dim res As DialogResult = dlg.ShowDialog
        cf = dlg.CustomFunction
        cfColName = dlg.ColumnName
        ' "Okay" and an empty selection both add the function when the dialog returned non-empty
        ' text; "Remove" adds nothing.
        Select Case dlg.Selection
            Case "Okay"
                If cf <> "" Then
                    AddCustomFunctionToList(cf, cfColName)
                    Call RefreshReportingPreview()
                    gbFieldsChanged = False
                End If
            Case "Remove"
                Exit Sub
            ' With no selection the dialog was closed without a choice and gave no function, so
            ' nothing is added.
            Case ""
                If cf <> "" Then
                    Dim parms As String = ""
                    If ary.Count > 1 Then
                        parms = ary(1)
                    End If
                    AddCustomFunctionToList(cf, cfColName)
                    Call RefreshReportingPreview()
                    gbFieldsChanged = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns the text before the first separator found, checking the field separator first and
    ''' then the spaced " + ", " &amp; " and " - " forms in that order. A string containing both the
    ''' field separator and " + " is split at the field separator. Returns an empty string when none
    ''' occurs.
    ''' </summary>
    Private Function SeparateColumnNameFromcfStr(ByVal cfStr As String) As String
        If cfStr.Contains(gcDBFIELDSEPARATOR) Then
            Dim ary() As String = Split(cfStr, gcDBFIELDSEPARATOR)
            Return ary(0)
        ElseIf cfStr.Contains(gcDBFIELDSEPARATORSPACE & "+" & gcDBFIELDSEPARATORSPACE) Then
            Dim ary() As String = Split(cfStr, gcDBFIELDSEPARATORSPACE & "+" & gcDBFIELDSEPARATORSPACE)
            Return ary(0)
        ElseIf cfStr.Contains(gcDBFIELDSEPARATORSPACE & "&" & gcDBFIELDSEPARATORSPACE) Then
            Dim ary() As String = Split(cfStr, gcDBFIELDSEPARATORSPACE & "&" & gcDBFIELDSEPARATORSPACE)
            Return ary(0)
        ElseIf cfStr.Contains(gcDBFIELDSEPARATORSPACE & "-" & gcDBFIELDSEPARATORSPACE) Then
            Dim ary() As String = Split(cfStr, gcDBFIELDSEPARATORSPACE & "-" & gcDBFIELDSEPARATORSPACE)
            Return ary(0)
        Else
            Return ""
        End If
    End Function

    Private Sub EditCustomFunction()
        Dim response As DialogResult
        Dim s() As String, s1, s2, str As String
        Dim dlg As New CustomFunctionInput

        'Evaluate Custom function
        dlg.Header = "Custom Function"

        'find the datafield from the list
        Dim currentView As ViewInfo = gViewInfo.ReturnView

        ' The profile box lists every database only when there is more than one and the view's
        ' security allows multiple databases; otherwise it holds just the selected connection.
        ' Either way, the selected connection is preselected.
        Dim con As List(Of String) = ReturnMultipleDatabases()
        If (con.Count > 1) AndAlso gcCurrentViewSecurity.MultipleDatabase = True Then

            Dim i As Integer
            For i = 0 To con.Count - 1
                dlg.cmbProfiles.Properties.Items.Add(con(i))
            Next
        Else
            dlg.cmbProfiles.Properties.Items.Add(gcConnections.SelectedConnection)
        End If

        dlg.cmbProfiles.EditValue = gcConnections.SelectedConnection
        ' Finds the first report field whose Value equals the selected item's text. If none
        ' matches, no dialog is shown and nothing changes.
        For i As Integer = 0 To currentView.ReportFields.Count - 1
            s1 = currentView.ReportFields(i).Value()
            s2 = lstReportFields.SelectedItem.ToString
            If s1 = s2 Then
                dlg.InputText = currentView.ReportFields(i).CustomFunction
                dlg.ColumnName = currentView.ReportFields(i).Field
                dlg.btnOkay.Text = "OK"
                response = dlg.ShowDialog
                Dim cfValue As New CustomFunctionEntry

                cfValue.DBFunction = dlg.CustomFunction
                cfValue.Name = dlg.ColumnName
                cfValue.AlternateName = gcCUSTOMCOLUMNNAME & dlg.CustomFunction
                cfValue.FullName = gcCUSTOMCOLUMNNAME & dlg.CustomFunction & gcDBFIELDSEPARATOR & dlg.ColumnName

                Select Case dlg.Selection
                    Case "Okay"
                        ' Writes the dialog's values back into the field, then resets the list
                        ' item's Value and Description from the field's Value so the item text
                        ' keeps matching this loop's comparison on later edits.
                        currentView.ReportFields(i).Field = dlg.ColumnName
                        currentView.ReportFields(i).CustomFunction = dlg.CustomFunction
                        currentView.ReportFields(i).Connection = CStr(dlg.cmbProfiles.EditValue)
                        CType(lstReportFields.SelectedItem, DevExpress.XtraEditors.Controls.ImageListBoxItem).Value = currentView.ReportFields(i).Value
                        CType(lstReportFields.SelectedItem, DevExpress.XtraEditors.Controls.ImageListBoxItem).Description = currentView.ReportFields(i).Value

                        SaveViewChanges(currentView, False)
                        gbFieldsChanged = False
                    Case "Remove"
                        ' Choosing Remove here passes the item on to the ordinary report-field
                        ' editor.
                        EditReportField()
                        gbFieldsChanged = False
                End Select
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matches entries by Name, removes the first list item whose text equals the entry's FullName,
    ''' then drops the entry. Removing inside the loop is possible only because Exit For follows at
    ''' once, so only the first entry with that name goes.
    ''' </summary>
    Private Sub RemoveFromDictionary(ByVal cfr As CustomFunctionEntry)
        For i As Integer = 0 To mcCFList.Count - 1
            If cfr.Name = mcCFList(i).Name Then
                Dim oliItem As Object
                For j As Integer = 0 To lstReportFields.Items.Count - 1
                    oliItem = lstReportFields.Items(j)
                    If oliItem.ToString = cfr.FullName Then
                        lstReportFields.Items.RemoveAt(j)
                        Exit For
                    End If
                Next j
                mcCFList.Remove(mcCFList(i))
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a new, empty entry instead of Nothing when no Name matches, so callers must test the
    ''' returned entry's fields rather than check for null.
    ''' </summary>
    Private Function FindInDictionary(ByVal cfr As String) As CustomFunctionEntry
        For i As Integer = 0 To mcCFList.Count - 1
            If cfr = mcCFList(i).Name Then
                Return mcCFList(i)
            End If
        Next
        Return New CustomFunctionEntry
    End Function

    Private Sub lstReportFields_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lstReportFields.MouseDown
        mouseDownPoint = e.Location

        ' Selecting the pressed item here is what later handlers rely on when they read
        ' SelectedItem.
        Dim index As Integer = lstReportFields.IndexFromPoint(e.Location)
        If index <> -1 Then
            lstReportFields.SelectedIndex = index
            sourseValue = lstReportFields.SelectedItem.ToString()
            ListMove = True
        Else
            sourseValue = ""
            ListMove = False
        End If
    End Sub

    Private Sub lstReportFields_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lstReportFields.MouseMove
        Dim iDiffX As Integer
        Dim iDiffY As Integer

        If e.Button = MouseButtons.Left Then
            If sourseValue <> "" Then
                iDiffX = e.X - mouseDownPoint.X
                iDiffY = e.Y - mouseDownPoint.Y

                ' A one-pixel threshold means any movement with the left button down starts a
                ' drag. DoDragDrop blocks until the drop ends and sends the index as a string,
                ' which DragEnter and DragOver read back with CInt.
                If Math.Abs(iDiffX) >= 1 OrElse Math.Abs(iDiffY) >= 1 Then
                    Dim index As Integer = lstReportFields.IndexFromPoint(e.Location)
                    If index <> -1 Then
                        Dim selectedSourse As String = index.ToString
                        Dim sdd As DragDropEffects = lstReportFields.DoDragDrop(selectedSourse, DragDropEffects.Move)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub lstReportFields_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lstReportFields.MouseUp
        Dim listbox1 As ImageListBoxControl

        Try
            ' The menu always offers Remove, then one edit entry chosen by the item prefix. If
            ' nothing is selected, SelectedItem is Nothing, the exception is swallowed, and no
            ' menu appears.
            If e.Button = MouseButtons.Right Then
                listbox1 = CType(sender, DevExpress.XtraEditors.ImageListBoxControl)
                Dim menu As New ContextMenuStrip
                Dim conditions As ToolStripItem = _
                    menu.Items.Add("Remove", Nothing, _
                    AddressOf RemoveConditions)
                menu.Items.Add( _
                        New ToolStripSeparator)
                If Me.lstReportFields.SelectedItem.ToString.StartsWith(gcDBFUNCTIONBEGIN) Then
                    Dim cf As ToolStripItem = _
                    menu.Items.Add( _
                        "Edit Custom Function", Nothing, _
                        AddressOf EditCustomFunctionSub)
                Else
                    Dim re As ToolStripItem = _
                    menu.Items.Add( _
                        "Edit Report Field", Nothing, _
                        AddressOf EditReportFieldSub)

                End If
                ' MousePosition is in screen coordinates; converting it to list client coordinates
                ' makes Show open the menu at the cursor.
                Dim origin As Point = _
                    DirectCast(listbox1, Control).PointToClient(Control.MousePosition)
                menu.Show(
                    lstReportFields, origin.X, origin.Y)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the dialog with no profile list and adds the result as list text only when the
    ''' function text is non-empty.
    ''' </summary>
    Private Sub AddReportField_Click()
        Dim response As DialogResult
        Dim cf, cfColName As String
        cf = ""
        cfColName = ""
        Dim dlg As New CustomFunctionInput
        dlg.Header = "Custom Function"

        response = dlg.ShowDialog
        cf = dlg.CustomFunction
        cfColName = dlg.ColumnName
        If cf <> "" Then
            AddCustomFunctionToList(cf, cfColName)
            Call RefreshReportingPreview()
            gbFieldsChanged = False
        End If
    End Sub

    ''' <summary>
    ''' List text is the custom prefix plus the function, with the field separator and column name
    ''' appended only when a column name is given. The same format is what the prefix checks and
    ''' FullName comparisons elsewhere match against.
    ''' </summary>
    Private Sub AddCustomFunctionToList(ByVal inStr As String, ByVal ColName As String)
        Dim i As Integer
        If ColName = "" Then
            i = lstReportFields.Items.Add(gcCUSTOMCOLUMNNAME & inStr)
        Else
            i = lstReportFields.Items.Add(gcCUSTOMCOLUMNNAME & inStr & gcDBFIELDSEPARATOR & ColName)
        End If

    End Sub

    ''' <summary>
    ''' Unlike AddCustomFunctionToList, this adds a real ReportField to the current view. It is
    ''' gated on the column name rather than the function text, so a named column with an empty
    ''' function is still added.
    ''' </summary>
    Private Sub AddReportFieldFunction()
        Dim response As DialogResult
        Dim CustColName As String, cf As String, parms As String, cfColName As String
        cf = ""
        cfColName = ""
        parms = ""
        CustColName = ""
        Dim dlg As New CustomFunctionInput
        dlg.Header = "Custom Function"

        Dim con As List(Of String) = ReturnMultipleDatabases()
        If (con.Count > 1) AndAlso gcCurrentViewSecurity.MultipleDatabase = True Then

            Dim i As Integer
            For i = 0 To con.Count - 1
                dlg.cmbProfiles.Properties.Items.Add(con(i))
            Next
        Else
            dlg.cmbProfiles.Properties.Items.Add(gcConnections.SelectedConnection)
        End If

        dlg.cmbProfiles.EditValue = gcConnections.SelectedConnection
        response = dlg.ShowDialog
        'If found, then add all information to a reportfield, like update
        If dlg.ColumnName <> "" Then
            Dim rf As ViewInfo = gViewInfo.ReturnView
            Dim rptf As New ReportField
            rptf.Field = dlg.ColumnName
            rptf.Table = gcDataFields
            rptf.CustomFunction = dlg.CustomFunction
            ' A connection is stored only in the multi-database case; otherwise the empty string
            ' is kept.
            If con.Count > 1 AndAlso gcCurrentViewSecurity.MultipleDatabase = True Then
                rptf.Connection = CStr(dlg.cmbProfiles.EditValue)
            Else
                rptf.Connection = ""
            End If
            rptf.Type = "Custom Function"
            rf.ReportFields.Add(rptf)
            ' The field joins the view's ReportFields before InsertToList receives the view, so
            ' the view already contains the field when it is inserted into the list.
            rptf.InsertToList(True, rf)
            gbFieldsChanged = False
        End If
    End Sub
End Class
End Namespace
