' Handles the main form's cube drill-through, its command-table files and a few ribbon buttons
' that add text database files. A double-click on a pivot cell reads the cell's column and row
' field values and maps date captions to member keys by walking the connection's column and row
' group trees recursively. It then sends a DRILLTHROUGH query and puts the result in the
' drill-down grid. Command tables are .vdmct text files in a per-connection folder: create, edit,
' rename, describe and delete each act on that file and then refresh the tree through
' PopulateTables.UpdateCommandTables. GlobalVars.CmdTable is shared state, and the create, edit
' and description handlers each replace it with a new CommandTable before filling it. Text
' comparisons with = and Select Case in this file ignore case.
Option Compare Text

Imports System.IO
Imports VDM.CustomDXWizard
Imports VDM.DecisionPoints
Imports System.Text.RegularExpressions
Imports VDMRules.FunctionValidator
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports VDM.PublishScheduling
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports VDM.CustomDXControls

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Gets the following values for this specific member
    ''' </summary>
    ''' <param name="Values"></param>
    ''' <param name="Level"></param>
    ''' <param name="members"></param>
    ''' <param name="Value"></param>
    ''' <param name="GroupLevel"></param>
    ''' <returns></returns>
    Private Function ReturnDateMemberValueColumns(ByVal Values As List(Of String), ByVal Level As Integer, ByVal members As List(Of ColGroup), ByVal Value As String, ByVal GroupLevel As Integer) As String

        ' At Level 0 the member list belongs to the clicked field itself, so a date value is
        ' swapped for its member key. A member caption that is not a date ends the search at once
        ' and returns Value unchanged, and so does finding no date match. Example: captions
        ' "1/1/2020" and "1/2/2020" with Value "1/2/2020" return the second member's MKey.
        If Level = 0 Then

            For j = 0 To members.Count - 1

                If ReturnMDXDatatype(members(j).Caption) = "Date" Then

                    Dim MemberCaption As Date = members(j).Caption

                    ' Comparing a Date with the String Value converts Value to a date, so the
                    ' match is by date, not by text.
                    If MemberCaption = Value Then

                        Return members(j).MKey

                    End If

                Else

                    Return Value

                End If

            Next

        Else

            'The group level is the level of the uppermost member being examined (leftmost member)

            If GroupLevel > 0 Then

                ' Below the top group the value's position is not tracked, so every entry in
                ' Values is tried against every member. A date member matches only a value that
                ' also parses as a date and is equal as a date. Other members match on caption
                ' text, ignoring case. The first match descends one level.
                For Z = 0 To Values.Count - 1

                    For j = 0 To members.Count - 1

                        If ReturnMDXDatatype(members(j).Caption) = "Date" Then

                            Dim MemberCaption As Date = members(j).Caption

                            If ReturnMDXDatatype(Values(Z)) = "Date" Then

                                Dim ValueCaption As Date = Values(Z)

                                If MemberCaption = ValueCaption Then

                                    ' Each step down lowers Level by one and raises GroupLevel by
                                    ' one, so deeper calls with Level above 0 take this scan-all
                                    ' branch. Level reaching 0 ends the walk.
                                    Return ReturnDateMemberValueColumns(Values, Level - 1, members(j).ColValues, Value, GroupLevel + 1)

                                End If

                            End If

                        Else

                            If members(j).Caption = Values(Z) Then

                                Return ReturnDateMemberValueColumns(Values, Level - 1, members(j).ColValues, Value, GroupLevel + 1)

                            End If

                        End If

                    Next

                Next

            Else

                ' GroupLevel 0 is reached when the caller passes i - 1 for the second field, so
                ' the member is matched against Values(0), the leftmost field's value. Example:
                ' Values {"1/1/2020", "North"} at Level 1 finds the top member captioned
                ' "1/1/2020" here. It then searches that member's ColValues at Level 0 for
                ' "North", and a non-date caption there returns "North" unchanged.
                For j = 0 To members.Count - 1

                    If ReturnMDXDatatype(members(j).Caption) = "Date" Then

                        Dim MemberCaption As Date = members(j).Caption
                        Dim ValueCaption As Date = Values(GroupLevel)

                        If MemberCaption = ValueCaption Then

                            Return ReturnDateMemberValueColumns(Values, Level - 1, members(j).ColValues, Value, GroupLevel + 1)

                        End If

                    Else

                        If members(j).Caption = Values(GroupLevel) Then

                            Return ReturnDateMemberValueColumns(Values, Level - 1, members(j).ColValues, Value, GroupLevel + 1)

                        End If

                    End If

                Next

            End If

            ' No member at this level matched, so the caller's value goes into the query as
            ' displayed.
            Return Value

        End If

        Return Value

    End Function

    ''' <summary>
    ''' Gets the following values for this specific member for the rows groupings
    ''' </summary>
    ''' <param name="Values"></param>
    ''' <param name="Level"></param>
    ''' <param name="members"></param>
    ''' <param name="Value"></param>
    ''' <param name="GroupLevel"></param>
    ''' <returns></returns>
    Private Function ReturnDateMemberValueRows(ByVal Values As List(Of String), ByVal Level As Integer, ByVal members As List(Of RowGroup), ByVal Value As String, ByVal GroupLevel As Integer) As String

        ' Same walk as ReturnDateMemberValueColumns, over RowGroup nodes and their RowValues
        ' children, with the same branches and results case for case.
        If Level = 0 Then

            For j = 0 To members.Count - 1

                If ReturnMDXDatatype(members(j).Caption) = "Date" Then

                    Dim MemberCaption As Date = members(j).Caption

                    If MemberCaption = Value Then

                        Return members(j).MKey

                    End If

                Else

                    Return Value

                End If

            Next

        Else

            'The group level is the level of the uppermost member being examined (leftmost member)

            If GroupLevel > 0 Then

                For Z = 0 To Values.Count - 1

                    For j = 0 To members.Count - 1

                        If ReturnMDXDatatype(members(j).Caption) = "Date" Then

                            Dim MemberCaption As Date = members(j).Caption

                            If ReturnMDXDatatype(Values(Z)) = "Date" Then

                                Dim ValueCaption As Date = Values(Z)

                                If MemberCaption = ValueCaption Then

                                    Return ReturnDateMemberValueRows(Values, Level - 1, members(j).RowValues, Value, GroupLevel + 1)

                                End If

                            End If

                        Else

                            If members(j).Caption = Values(Z) Then

                                Return ReturnDateMemberValueRows(Values, Level - 1, members(j).RowValues, Value, GroupLevel + 1)

                            End If

                        End If

                    Next

                Next

            Else

                For j = 0 To members.Count - 1

                    If ReturnMDXDatatype(members(j).Caption) = "Date" Then

                        Dim MemberCaption As Date = members(j).Caption
                        Dim ValueCaption As Date = Values(GroupLevel)

                        If MemberCaption = ValueCaption Then

                            Return ReturnDateMemberValueRows(Values, Level - 1, members(j).RowValues, Value, GroupLevel + 1)

                        End If

                    Else

                        If members(j).Caption = Values(GroupLevel) Then

                            Return ReturnDateMemberValueRows(Values, Level - 1, members(j).RowValues, Value, GroupLevel + 1)

                        End If

                    End If

                Next

            End If

            Return Value

        End If

        Return Value

    End Function

    ''' <summary>
    ''' The system tries to assign an item a datatype
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    Private Function ReturnMDXDatatype(ByVal Value As String) As String

        ' Date is tried before Decimal, so a string that parses as both is reported as "Date".
        ' Both parses use the current culture. Any exception falls through to "String", so the
        ' result is one of the three names.
        Try

            Dim ConvertedDateValue As Date
            Dim ConvertedDecimalValue As Decimal

            If Date.TryParse(Value, ConvertedDateValue) Then

                Return "Date"

            ElseIf Decimal.TryParse(Value, ConvertedDecimalValue) Then

                Return "Decimal"

            End If


        Catch ex As Exception

        End Try

        Return "String"

    End Function

    ''' <summary>
    ''' Adds a Fixed Width Text DB File to the profile
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub BtnAddDatabaseFileFixedWidth_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddDatabaseFileFixedWidth.ItemClick

        ' Fixed-width files pass an empty second argument, while the template buttons pass the
        ' template's name.
        AddTextDBFile("Fixed Width", "")

    End Sub

    ''' <summary>
    ''' Adds a Template Text DB File to the profile
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub BtnAddDatabaseFileTextTemplate_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddDatabaseFileTextTemplate.ItemClick

        ' Same path as the fixed-width button, added as a "Template" file, with the second
        ' argument naming which template.
        AddTextDBFile("Template", "OBDAVIO")

    End Sub

    ''' <summary>
    ''' Builds an MDX DRILLTHROUGH query for the double-clicked pivot cell and shows the returned
    ''' rows in the drill-down grid.
    ''' </summary>
    Private Sub PivotCubePreview_CellDoubleClick(sender As Object, e As DevExpress.XtraPivotGrid.PivotCellEventArgs) Handles PivotCubePreview.CellDoubleClick

        ' Any failure, from a missing group tree node to a failed query, is reported to the user
        ' and leaves the previous drill-down result on screen.
        Try

            ' Connection and view come from global state, so the query runs against the selected
            ' connection and the current view's cube.
            Dim MDXConnection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
            Dim MDXView As ViewInfo = GlobalVars.RunInfo.ReturnView
            Dim ColsFields As DevExpress.XtraPivotGrid.PivotGridField() = e.GetColumnFields
            Dim ColValues As New List(Of String)
            Dim ColNames As New List(Of String)
            Dim ColGroupValues As New List(Of String)

            Dim RowFields As DevExpress.XtraPivotGrid.PivotGridField() = e.GetRowFields
            Dim RowValues As New List(Of String)
            Dim RowNames As New List(Of String)

            ' For each column field, ColNames gets the value shown at the clicked column and
            ' ColGroupValues gets the name that prefixes that field's member in the filter, read
            ' from the column-group tree. Both lists stay index-aligned.
            For i = 0 To ColsFields.Count - 1

                ColNames.Add(PivotCubePreview.GetFieldValue(ColsFields(i), e.ColumnIndex))
                ColGroupValues.Add(ReturnColGroupValue(i, TLColumnGroups.Nodes(0)))


            Next

            ' The row lists are named the other way round: RowValues holds the cell's row field
            ' values and RowNames holds the names from the row-group tree.
            For i = 0 To RowFields.Count - 1

                RowValues.Add(PivotCubePreview.GetFieldValue(RowFields(i), e.RowIndex))
                RowNames.Add(ReturnColGroupValue(i, TLRowGroups.Nodes(0)))


            Next

            'FILTER ( {[Category].[Category Name].&[1112] ,[Category].[Category Name].&[1113], [Category].[Category Name].&[1114]}, [Territory].[Territory].&[N/A])"
            Dim Columns As String = ""

            ' Each column value is translated at its own depth, with Level i and GroupLevel i - 1.
            ' Field 0 is looked up among the top-level groups, and deeper fields are reached by
            ' walking down through the values to their left. ColNames is then replaced by the
            ' translated list.
            For i = 0 To ColGroupValues.Count - 1

                ColValues.Add(ReturnDateMemberValueColumns(ColNames, i, MDXConnection.DSColGroups, ColNames(i), i - 1))

            Next

            ColNames = ColValues

            ' Joins "name.&[key]" pairs with commas, with none after the last. Example: names
            ' [Category].[Category Name] and [Territory].[Territory] with keys Bikes and Central
            ' give "[Category].[Category Name].&[Bikes],[Territory].[Territory].&[Central]".
            For z = 0 To ColGroupValues.Count - 1

                If z = ColGroupValues.Count - 1 Then

                    Columns &= ColGroupValues(z) & ".&[" & ColNames(z) & "]"

                Else

                    Columns &= ColGroupValues(z) & ".&[" & ColNames(z) & "],"

                End If

            Next

            ' Two or more members are wrapped in parentheses after "%FILTER", and a single member
            ' follows it bare. With no column fields, Columns stays empty and drops out of the
            ' query.
            If ColGroupValues.Count > 1 Then

                Columns = "%FILTER (" & Columns & ")"

            ElseIf ColGroupValues.Count > 0 Then

                Columns = "%FILTER " & Columns

            End If

            Dim Rows As String = ""

            ' Row filters are built in one pass, translating each row value by the same depth rule
            ' as the columns (Level z, GroupLevel z - 1).
            For z = 0 To RowNames.Count - 1

                If z = RowNames.Count - 1 Then

                    Rows &= RowNames(z) & ".&[" & ReturnDateMemberValueRows(RowValues, z, MDXConnection.DSRowGroup, RowValues(z), z - 1) & "]"

                Else

                    Rows &= RowNames(z) & ".&[" & ReturnDateMemberValueRows(RowValues, z, MDXConnection.DSRowGroup, RowValues(z), z - 1) & "],"

                End If

            Next

            ' Same wrapping as the columns, plus a leading space to separate it from the column
            ' filter. One row field gives " %FILTER [Territory].[Territory].&[Central]".
            If RowNames.Count > 1 Then

                Rows = " %FILTER (" & Rows & ")"

            ElseIf RowNames.Count > 0 Then

                Rows = " %FILTER " & Rows

            End If

            'DRILLTHROUGH SELECT FROM (SELECT ([Measures].[Qty Sold]) ON COLUMNS, NON EMPTY ([Category].[Category Name].children * [Territory].[Territory].children) ON ROWS FROM [Financial Backup])  FILTER (%FILTER ([Category].[Category Name].&[Water Bottles - 30 oz.] , [Territory].[Territory].&[Central]))
            Dim CMDText As String = "DRILLTHROUGH SELECT FROM [" & MDXView.MDXCube & "] " & Columns & Rows
            ' The query text is logged before execution, so it is recorded even when DrillDown
            ' then throws.
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Drill through query sent: " & CMDText, False, "", "Info", 19741, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            ' Row values go into the filter through the same date-to-key translation as the
            ' columns.
            Dim DTDrillDown As DataTable = MDXConnection.DrillDown(CMDText)
            ' The grid binds to the returned table, and the splitter moves to half the container's
            ' height so the pivot and the results share the space.
            GridControlDeepSeeDrillDown.DataSource = DTDrillDown
            GridControlDeepSeeDrillDown.Visible = True
            SplitContainerDrillDown.SplitterPosition = SplitContainerDrillDown.Height / 2
            PrepBadges()

        Catch ex As Exception

            DevExpress.XtraEditors.XtraMessageBox.Show("Error with drill through: " & ex.Message, "Error")

        End Try

    End Sub

    ''' <summary>
    ''' Updates the Null Value Text property for reports that are set to cells with no values or record in the database
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TxtNullValueText_TextChanged(sender As System.Object, e As System.EventArgs) Handles TxtNullValueText.TextChanged

        ' Every text change writes the whole box text to the current view's NullValueText. Any
        ' exception is ignored, and the box keeps what was typed.
        Try

            GlobalVars.RunInfo.ReturnView.NullValueText = TxtNullValueText.Text

        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnFACSTemplate_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnFACSTemplate.ItemClick

        AddTextDBFile("Template", "FACS")

    End Sub

    Private Sub BtnCustomTemplate_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnCustomTemplate.ItemClick

        AddTextDBFile("Template", "CUSTOM")

    End Sub

    Private Sub BtnDownloadTemplates_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs)


        ' Success and failure of GlobalVars.DownloadTemplates each end in a message box.
        Try

            GlobalVars.DownloadTemplates()

            DevExpress.XtraEditors.XtraMessageBox.Show("Template Files downloaded.", "Success")

        Catch ex As Exception

            DevExpress.XtraEditors.XtraMessageBox.Show("Error Downloading Templates: " & ex.Message, "Error")

        End Try

    End Sub

    Private Sub BtnAddCommandTable_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddCommandTable.ItemClick

        ' The input box is set up here and handed to CreateCT, which reuses it for retries.
        Dim TblInputBox = New VDMInputBox
        TblInputBox.InputQuestion = "Enter name of the Command Table"
        TblInputBox.InputType = "Command Table Name"
        CreateCT(TblInputBox)

    End Sub

    Private Sub CreateCT(ByVal InptBox As VDMInputBox)

        ' Empty input and a cancel both end without creating anything.
        InptBox.ShowDialog()

        If InptBox.InputValue <> "" Then

            If InptBox.Canceled = False Then

                ' The name later becomes the .vdmct file name and may hold only ASCII letters,
                ' digits and underscores. "My Table" fails because of the space.
                Dim regex As Regex = New Regex("^[a-zA-Z0-9_]*$")

                If regex.IsMatch(InptBox.InputValue) = False Then

                    InptBox.InputQuestion = "Invalid Table Name/Character"
                    ' The same box is shown again with a warning question, repeating until the
                    ' name is valid, the entry is empty or the box is cancelled. Each retry adds a
                    ' nested call.
                    CreateCT(InptBox)

                Else

                    ' GlobalVars.CmdTable is replaced with a fresh form, dropping any table left
                    ' from earlier. The modal dialog blocks until it closes, and only then is the
                    ' tree under NodeClicked refreshed.
                    GlobalVars.CmdTable = New CommandTable
                    GlobalVars.CmdTable.TableName = InptBox.InputValue
                    GlobalVars.CmdTable.ShowDialog()

                    PopulateTables.UpdateCommandTables(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked)

                End If

            End If

        End If

    End Sub

    Private Sub BtnEditCommandTable_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnEditCommandTable.ItemClick

        Try


            ' Resetform becomes True only when the form may be cleared: no unsaved view changes, a
            ' No answer, or a Yes whose save was not cancelled. Any other response leaves it
            ' False, and nothing opens.
            Dim Resetform As Boolean = False

            If GlobalVars.ViewChangesMade Then

                Dim Response As Windows.Forms.DialogResult = ShowSaveChangesPrompt(False)

                If Response = Windows.Forms.DialogResult.Cancel Then

                    Exit Sub

                ElseIf Response = Windows.Forms.DialogResult.Yes Then

                    ' Saving runs through the save button's click handler.
                    ' GlobalVars.SaveFileDialogCanceled shows whether the user backed out of the
                    ' save dialog, in which case the handler stops without resetting.
                    iSave.PerformClick()

                    If GlobalVars.SaveFileDialogCanceled Then

                        Exit Sub

                    End If

                    ResetFormAll("report_form_reset")

                    Resetform = True

                ElseIf Response = Windows.Forms.DialogResult.No Then

                    ResetFormAll("report_form_reset")

                    Resetform = True

                End If

            Else

                ResetFormAll("report_form_reset")

                Resetform = True

            End If

            If Resetform Then

                GlobalVars.CmdTable = New CommandTable
                ' The clicked node's first column holds the table name, which may carry an
                ' "@CommandTable." prefix. The prefix is stripped only when building the file
                ' path.
                GlobalVars.CmdTable.TableName = NodeClicked.GetValue(0)

                Dim TableDetailsLines() As String = File.ReadAllLines(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & GlobalVars.CmdTable.TableName.Replace("@CommandTable.", "") & ".vdmct")
                Dim ListOfValues As New List(Of CommandValue)

                For i = 0 To TableDetailsLines.Count - 1

                    ' Each line starts with "!!", so splitting "!!Description!!Monthly totals"
                    ' gives {"", "Description", "Monthly totals"}: index 1 is the tag and index 2
                    ' the payload. A line without "!!" has no index 1 and throws. Tags match
                    ' without regard to case, and unknown tags are skipped.
                    Dim CommadDetails() As String = Split(TableDetailsLines(i), "!!")

                    Select Case CommadDetails(1)

                        Case "CommandField"
                            ' A field holds five "||"-separated parts: name, description, field
                            ' name, data type and end character. A line with fewer parts throws,
                            ' and the outer Try abandons the load with a message.
                            Dim ValueDEtail As String() = Split(CommadDetails(2), "||")

                            Dim Value As New CommandValue

                            Value.Name = ValueDEtail(0)
                            Value.Description = ValueDEtail(1)
                            Value.FieldName = ValueDEtail(2)
                            Value.DataType = ValueDEtail(3)
                            Value.FieldEndCharacter = ValueDEtail(4)
                            GlobalVars.CmdTable.Values.Add(Value)
                            GlobalVars.CmdTable.LstValues.Items.Add(Value.Name)

                            ' The rich editor is initialized from a field's FieldName only when
                            ' that CommandField is the first line of the file. If the file starts
                            ' with another tag, this never runs.
                            If i = 0 Then

                                GlobalVars.CmdTable.InitializeRichedit(Value.FieldName)

                            End If

                        Case "CommandString"
                            ' "<br/>" markers turn back into line breaks, undoing the encoding
                            ' used when the file is written.
                            GlobalVars.CmdTable.TxtCommandText.Text = CommadDetails(2).Replace("<br/>", vbNewLine)

                        Case "ReplaceFieldNames"
                            ' The text "True" or "False" is converted to Boolean on assignment.
                            ' The box is enabled only for "True" and otherwise keeps the form's
                            ' own enabled state.
                            GlobalVars.CmdTable.ChkReplaceFieldNames.Checked = CommadDetails(2)

                            If CommadDetails(2) = "True" Then

                                GlobalVars.CmdTable.ChkReplaceFieldNames.Enabled = True

                            End If

                        Case "Description"
                            GlobalVars.CmdTable.Desc = CommadDetails(2)

                    End Select

                Next

                ' Once the modal editor closes, the tree under the clicked node's parent is
                ' refreshed.
                GlobalVars.CmdTable.ShowDialog()

                PopulateTables.UpdateCommandTables(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked.ParentNode)
            End If

        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show("Error opening command table: " & ex.Message, "Error")
        End Try

    End Sub

    Private Sub BtnDeleteCommandTable_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteCommandTable.ItemClick

        ' Only Yes deletes; No and Cancel leave the file in place.
        Dim Result As DialogResult = ShowDevExpressYesNoCancelPrompt("Are you sure you'd like to delete the command table: " & NodeClicked.GetValue(0) & "?", "Delete", MessageBoxIcon.Warning)

        If Result = Windows.Forms.DialogResult.Yes Then

            Try

                ' The connection folder comes from the clicked node's grandparent rather than the
                ' selected connection, and the same name picks the connection for the refresh.
                ' File.Delete does not throw when the file is already gone.
                File.Delete(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & NodeClicked.ParentNode.ParentNode.GetValue(0) & "\" & NodeClicked.GetValue(0) & ".vdmct")

                PopulateTables.UpdateCommandTables(GlobalVars.AppConnections.ReturnConnection(NodeClicked.ParentNode.ParentNode.GetValue(0)), NodeClicked.ParentNode)

            Catch ex As Exception
                DevExpress.XtraEditors.XtraMessageBox.Show("Error deleting command table: " & ex.Message, "Error")
            End Try


        End If

    End Sub

    Private Sub BtnRenameCommandTable_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnRenameCommandTable.ItemClick

        Dim TblInputBox = New VDMInputBox
        TblInputBox.InputQuestion = "Enter name of the Command Table"
        TblInputBox.InputType = "Command Table: " & NodeClicked.GetValue(0)
        RenameCT(TblInputBox)

    End Sub

    Private Sub RenameCT(ByVal InptBox As VDMInputBox)

        ' Same entry loop as CreateCT: empty or cancelled input does nothing, and a name with
        ' other characters shows the box again with a warning.
        InptBox.ShowDialog()

        If InptBox.InputValue <> "" Then

            If InptBox.Canceled = False Then

                Dim regex As Regex = New Regex("^[a-zA-Z0-9_]*$")

                If regex.IsMatch(InptBox.InputValue) = False Then

                    InptBox.InputQuestion = "Invalid Table Name/Character"
                    RenameCT(InptBox)

                Else

                    ' Rename moves the clicked table's .vdmct file to the new name inside the
                    ' selected connection's folder, using the node's name exactly as shown for the
                    ' old path.
                    Try

                        ' Any error from Rename is shown to the user, and the tree refreshes either way.
                        Rename(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & NodeClicked.GetValue(0) & ".vdmct", GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & InptBox.InputValue & ".vdmct")

                    Catch ex As Exception

                        DevExpress.XtraEditors.XtraMessageBox.Show("Error renaming Command Table: " & ex.Message, "Error")

                    End Try

                    PopulateTables.UpdateCommandTables(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked.ParentNode)

                End If
            End If

        End If

    End Sub

    Private Sub BtnEditCommandTableDescription_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnEditCommandTableDescription.ItemClick

        ' Rewrites a command table's file with a new description and keeps its fields, command
        ' text and replace flag. Any error in this handler is dropped without a message.
        Try

            Dim DescInptBox As New VDMInputBox

            DescInptBox.InputQuestion = "Enter a Description for the command table: " & NodeClicked.GetValue(0) & "."
            DescInptBox.InputType = "Description"

            ' An empty entry is accepted as long as the box is not cancelled, and it writes an
            ' empty description.
            DescInptBox.ShowDialog()

            If DescInptBox.Canceled = False Then

                ' The fresh CommandTable form is filled but never shown; it only carries the
                ' parsed fields, command text and check state to the writer. The old Description
                ' line is not read back, because this Select Case has no Description case.
                GlobalVars.CmdTable = New CommandTable
                GlobalVars.CmdTable.TableName = NodeClicked.GetValue(0)

                Dim TableDetailsLines() As String = File.ReadAllLines(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & GlobalVars.CmdTable.TableName.Replace("@CommandTable.", "") & ".vdmct")
                Dim ListOfValues As New List(Of CommandValue)

                For i = 0 To TableDetailsLines.Count - 1

                    Dim CommadDetails() As String = Split(TableDetailsLines(i), "!!")

                    Select Case CommadDetails(1)

                        Case "CommandField"
                            Dim ValueDEtail As String() = Split(CommadDetails(2), "||")

                            Dim Value As New CommandValue

                            Value.Name = ValueDEtail(0)
                            Value.Description = ValueDEtail(1)
                            Value.FieldName = ValueDEtail(2)
                            Value.DataType = ValueDEtail(3)
                            Value.FieldEndCharacter = ValueDEtail(4)
                            GlobalVars.CmdTable.Values.Add(Value)
                            GlobalVars.CmdTable.LstValues.Items.Add(Value.Name)

                            If i = 0 Then

                                GlobalVars.CmdTable.InitializeRichedit(Value.FieldName)

                            End If

                        Case "CommandString"
                            GlobalVars.CmdTable.TxtCommandText.Text = CommadDetails(2).Replace("<br/>", vbNewLine)

                        Case "ReplaceFieldNames"
                            GlobalVars.CmdTable.ChkReplaceFieldNames.Checked = CommadDetails(2)

                            If CommadDetails(2) = "True" Then

                                GlobalVars.CmdTable.ChkReplaceFieldNames.Enabled = True

                            End If

                    End Select

                Next

                ' A StreamWriter opened on a path overwrites the file. Lines are written in a
                ' fixed order: one CommandField line per value, then ReplaceFieldNames,
                ' Description and CommandString. Checked is written as "True" or "False", which
                ' the reader compares against.
                Dim writer As New StreamWriter(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & GlobalVars.CmdTable.TableName & ".vdmct")

                For Each Value As CommandValue In GlobalVars.CmdTable.Values

                    writer.Write("!!CommandField!!" & Value.Name & "||" & Value.Description & "||" & Value.FieldName & "||" & Value.DataType & "||" & Value.FieldEndCharacter & vbNewLine)

                Next

                writer.Write("!!ReplaceFieldNames!!" & GlobalVars.CmdTable.ChkReplaceFieldNames.Checked & vbNewLine)
                writer.Write("!!Description!!" & DescInptBox.InputValue & vbNewLine)
                ' The command text passes through
                ' AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters, and its line breaks
                ' become "<br/>" so the whole command stays on one line of the file.
                writer.Write("!!CommandString!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(GlobalVars.CmdTable.TxtCommandText.Text).Replace(vbNewLine, "<br/>") & vbNewLine)

                writer.Close()

                PopulateTables.UpdateCommandTables(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), NodeClicked.ParentNode)

            End If


        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnDeleteDatabase_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteDatabase.ItemClick

        ' Only Yes removes the profile file ProfilesDirectory + "Connections\" + name + ".vdmcp"
        ' and then the node from tvFiles.
        Dim Result As DialogResult = ShowDevExpressYesNoCancelPrompt("Are you sure you'd like to delete the connection: " & NodeClicked.GetValue(0) & "?", "Delete", MessageBoxIcon.Warning)

        If Result = Windows.Forms.DialogResult.Yes Then

            File.Delete(GlobalVars.VDMSettings.ProfilesDirectory & "Connections\" & NodeClicked.GetValue(0) & ".vdmcp")
            tvFiles.Nodes.Remove(NodeClicked)

        End If

    End Sub

    Private Sub BtnLoadSelection_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnLoadSelection.ItemClick

        ' The dialog starts from the current selection, and nothing changes unless it reports
        ' Loaded.
        Dim SelDlg As New LoadSelection
        SelDlg.Connections = GlobalVars.AppConnections.LoadSelected
        SelDlg.ShowDialog()
        If SelDlg.Loaded Then
            GlobalVars.AppConnections.LoadSelected = SelDlg.Connections
            ' Switches the form into multi-database mode. Favorite tables and the DeepSee pivot
            ' and field tree are turned off, the report field list and the linking and FSGS items
            ' are enabled, and all three connection-status labels are hidden.
            GlobalVars.AppConnections.LoadSelection = True
            GlobalVars.UseFavoriteTables = False
            GlobalVars.AppConnections.DeepSeeEngaged = False
            lstReportFields.Visible = True
            nbiLinking.Enabled = True
            nbiFSGS.Enabled = True
            SplitContainerDeepSee.Visible = False
            TLMDXFields.Visible = False
            GlobalVars.VDMSettings.MultipleDatabase = True
            lblConnected.Visibility = BarItemVisibility.Never
            lblConnecting.Visibility = BarItemVisibility.Never
            lblDisconnected.Visibility = BarItemVisibility.Never
            ' Connections and the three table trees are emptied before
            ' PrepareToPopulateTablesAndFields, so the rebuild starts from empty trees.
            GlobalVars.AppConnections.Clear()
            tvFiles.Nodes.Clear()
            tvAdvQueryFiles.Nodes.Clear()
            tvAdvQueryFields.Nodes.Clear()
            PrepareToPopulateTablesAndFields()
            l.SelectedPage = homeRibbonPage
            RibbonPageGroupTablesAndFields.Visible = False
            Me.Text = GetFormText(GlobalVars.RunInfo.ReturnView.ViewName)
            GlobalVars.AppConnections.DeepSeeEngaged = False
            TLMDXFields.Nodes.Clear()
            HideButtons()
        End If

    End Sub
End Class
