Option Compare Text

Imports DevExpress.XtraVerticalGrid.Events
Imports DevExpress.XtraRichEdit.Services
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.Office.ModelMappings
Imports DevExpress.Office.Utils
Imports DevExpress.Office

Namespace VDM
''' <summary>
''' Dialog that edits one saved command. Values and LstValues are parallel lists, so a list box
''' index is always the index of the same CommandValue.
''' </summary>
Public Class CommandTable
    'Collection of command values
    Public Values As New List(Of CommandValue)
    'Collection of original values in case the user cancels the operation
    Public OriginalList As New List(Of CommandValue)
    'Table Name
    Public TableName As String = ""

    ''' <summary>
    ''' Written to the file as the Description Title line when OK is clicked.
    ''' </summary>
    Public Desc As String = ""


    ''' <summary>
    ''' Highlighting is set up once here with no word; selecting a value sets it up again with that
    ''' value's word.
    ''' </summary>
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Call InitializeRichedit()

    End Sub

    ''' <summary>
    ''' Word is the text the highlight service marks. Any failure here is swallowed, so the editor
    ''' can be left only partly configured.
    ''' </summary>
    Public Sub InitializeRichedit(Optional ByVal Word As String = "")

        Try

            Dim syntaxService As New CustomSyntaxHighlightService(Me.TxtCommandText.Document, Word)
            TxtCommandText.ActiveViewType = RichEditViewType.Simple
            Dim tt = Me.TxtCommandText.ReplaceService(Of ISyntaxHighlightService)(syntaxService)
            ' A very wide page keeps long query lines from wrapping.
            Me.TxtCommandText.Document.Sections(0).Page.Width = Utils.Units.InchesToDocumentsF(9999)

            Me.TxtCommandText.Document.DefaultCharacterProperties.FontName = "Bahnschrift"
            ' The 80-unit left padding leaves room for the line numbers.
            Me.TxtCommandText.Views.SimpleView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)
            Me.TxtCommandText.Views.DraftView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)
            'Add line numbers for easier editing
            Me.TxtCommandText.Document.Sections(0).LineNumbering.RestartType = DevExpress.XtraRichEdit.API.Native.LineNumberingRestart.Continuous
            Me.TxtCommandText.Document.Sections(0).LineNumbering.Start = 1
            Me.TxtCommandText.Document.Sections(0).LineNumbering.CountBy = 1
            Me.TxtCommandText.Document.Sections(0).LineNumbering.Distance = 0.1F
            'Hide the formatting features
            Me.TxtCommandText.Options.DocumentCapabilities.ParagraphFormatting = DocumentCapability.Hidden
            Me.TxtCommandText.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Hidden
            Me.TxtCommandText.Options.DocumentCapabilities.Numbering.Bulleted = DocumentCapability.Hidden
            Me.TxtCommandText.Options.DocumentCapabilities.Numbering.Simple = DocumentCapability.Hidden
            Me.TxtCommandText.Options.DocumentCapabilities.Numbering.MultiLevel = DocumentCapability.Hidden
            Me.TxtCommandText.Options.DocumentCapabilities.Comments = DocumentCapability.Hidden
            Me.TxtCommandText.Options.DocumentCapabilities.Bookmarks = DocumentCapability.Hidden
            Me.TxtCommandText.Options.DocumentCapabilities.InlinePictures = DocumentCapability.Disabled

        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click

        ' When the add button is clicked, add a new item to the list box.
        '************************************************************************************************

        Values.Add(New CommandValue With {.Name = "New Value", .Description = ""})
        ' The list box item is added at the same position as the new value, which keeps both lists
        ' parallel.
        Dim strIndex As Integer = LstValues.Items.Add("New Value")

    End Sub

    Private Sub BtnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRemove.Click

        ' When the Remove button is clicked, if an item is selected, remove it.
        '************************************************************************************************

        Try

            If Not LstValues.SelectedIndex < 0 Then

                ' Values is updated first because removing the list box item changes
                ' SelectedIndex.
                Values.RemoveAt(Me.LstValues.SelectedIndex)

                ' Remove the selected item at the indicated location:
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)

            End If

        Catch ex As Exception

        End Try


    End Sub

    Private Sub BtnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnUp.Click
        ' When the Up button is clicked, if an item is selected, move it up.
        '************************************************************************************************

        Try

            If LstValues.SelectedIndex > 0 Then    ' LstValues.SelectedIndex<=0 implies the first item or no item is selected.

                ' All reads of SelectedIndex happen before the list box item is removed. For
                ' example, selection 3 moves the value to index 2 in both lists and reselects 2.
                Dim ItemToMove As CommandValue = Values.Item(LstValues.SelectedIndex)

                Dim strIndex As Integer = LstValues.SelectedIndex - 1

                Values.RemoveAt(LstValues.SelectedIndex)

                Values.Insert(strIndex, ItemToMove)

                Dim tmpStr As Object = LstValues.Items(LstValues.SelectedIndex)

                ' Call the RemoveAt method to remove the selected item.
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)

                ' Insert the selected item at the indicated location.
                LstValues.Items.Insert(strIndex, tmpStr)

                ' Reselect the selected item.
                LstValues.SelectedIndex = strIndex
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDown.Click

        ' When the Down button is clicked, if an item is selected, move it down.
        '************************************************************************************************

        Try

            ' The last item cannot move down. With 5 items, only indexes 0 to 3 move.
            If LstValues.SelectedIndex < LstValues.Items.Count - 1 Then

                Dim ItemToMove As CommandValue = Values.Item(LstValues.SelectedIndex)

                Dim strIndex As Integer = LstValues.SelectedIndex + 1

                Values.RemoveAt(LstValues.SelectedIndex)

                Values.Insert(strIndex, ItemToMove)

                ' Define a variable to temporarily store the item to move.
                Dim tmpStr As Object = LstValues.Items(LstValues.SelectedIndex)

                ' Call the RemoveAt method to remove the selected item.
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)

                ' Insert the selected item at the indicated location.
                LstValues.Items.Insert(strIndex, tmpStr)

                ' Reselect the selected item.
                LstValues.SelectedIndex = strIndex

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click

        If Not System.IO.Directory.Exists(MyPaths.CommandTablesDirectory & "\" & MySchemas.SelectedConnection) Then System.IO.Directory.CreateDirectory(MyPaths.CommandTablesDirectory & "\" & MySchemas.SelectedConnection)
        ' The path is CommandTablesDirectory\connection/TableName.xml. An existing file with that
        ' name is overwritten.
        Dim wrt As New System.IO.StreamWriter(MyPaths.CommandTablesDirectory & "\" & MySchemas.SelectedConnection & "/" & Me.TableName & ".xml")
        For Each element As CommandValue In Values
            ' Writes one line per value, in list order. The attributes are Name, Description,
            ' FieldName, DataType and FieldEndCharacter, and reordering them changes the file
            ' layout.
            wrt.Write("<CommandValue Name=""" & element.Name & """ """ & element.Description & """ """ & element.FieldName & """ """ & element.DataType & """ """ & element.FieldEndCharacter & vbCrLf)
        Next
        wrt.Write("<Replacement ReplaceText=""" & Me.ChkReplaceFieldNames.Checked & vbCrLf)
        wrt.Write("<Description Title=""" & Me.Desc & vbCrLf)
        ' Line breaks become &#10; so the whole script stays on this one line of the file.
        wrt.Write("<Script CommandText=""" & Me.TxtCommandText.Text.Replace(vbCrLf, "&#10;") & vbCrLf)
        wrt.Close()

        Me.Close()

    End Sub

    ''' <summary>
    ''' BtnCancel's DialogResult closes the form. This only puts the saved list back into Values.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click

        'Close without changing anything
        Me.Values = OriginalList

    End Sub

    Private Sub LstValues_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LstValues.SelectedIndexChanged

        'Update the command list and property grid when the selected command value changes
        '****************************************************************************************

        Try

            If Not LstValues.SelectedIndex < 0 Then

                ' The value is refreshed for the current checkbox state before the grid shows it.
                Values.Item(LstValues.SelectedIndex).Update(ChkReplaceFieldNames.Checked)

                ' Clearing the object and rows makes the grid rebuild its rows for the newly
                ' selected value.
                PropertyGridCommandFields.SelectedObject = Nothing

                PropertyGridCommandFields.Rows.Clear()

                PropertyGridCommandFields.SelectedObject = Values.Item(LstValues.SelectedIndex)

                ' Resetting the text makes the document highlight again.
                Dim StrText As String = TxtCommandText.Text
                TxtCommandText.Document.Text = ""
                TxtCommandText.Document.Text = StrText

                If ChkReplaceFieldNames.Checked = True Then
                    ' The word highlighted is FieldName when replacement is on, otherwise Name.
                    Call InitializeRichedit(Values.Item(LstValues.SelectedIndex).FieldName)
                Else
                    Call InitializeRichedit(Values.Item(LstValues.SelectedIndex).Name)
                End If

                TxtCommandText.Refresh()
                TxtCommandText.ForceSyntaxHighlight()

                TxtCommandText.Invalidate()
                TxtCommandText.Update()

                TxtCommandText.Text = TxtCommandText.Text
                TxtCommandText.Document.BeginUpdate()
                TxtCommandText.Document.EndUpdate()

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub PropertyGridCommandFields_CellValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridCommandFields.CellValueChanged

        'Update the command list and listbox when the gridcontrol values change
        '************************************************************************************************

        Try

            If Not LstValues.SelectedIndex < 0 Then

                'Update the command tables
                PropertyGridCommandFields.SelectedObject = Nothing

                PropertyGridCommandFields.Rows.Clear()

                ' The grid is rebound so rows reflect the edited value before the list box caption
                ' is updated from its Name.
                PropertyGridCommandFields.SelectedObject = Values.Item(LstValues.SelectedIndex)

                'Change the name in the listboxcontrols
                Me.LstValues.Items.Item(LstValues.SelectedIndex) = Values.Item(LstValues.SelectedIndex).Name

                Dim tmpItem As CommandValue = Values.Item(LstValues.SelectedIndex)

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub frmCommandTable_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Despite its name, this handles the Import Code button.
    ''' </summary>
    Private Sub ImportFields_Click(sender As Object, e As EventArgs) Handles BtnImportQuery.Click

        'If the form is already set up for VoV we don't need to import fields
        If Not MySearch.IsVoV Then

            ' Only runs when the search is not VoV. It asks before clearing every value and the
            ' script.
            Dim VDM As New VDMYesNoCancel
            'Answer the question
            VDM.LabelControl1.Text = "Please confirm that you want to delete all the fields.  It also resets the codes."
            VDM.YesNoType = "YesNo"
            VDM.btnYes.Text = "Yes"
            VDM.btnNo.Text = "No"

            Dim cmp = VDM.ShowDialog()

            Select Case VDM.Response
                Case "Yes"


                    'Need to create the collection from IRIS as an example and delete everything upon a click
                    Me.LstValues.Items.Clear()

                    Me.Values = New System.Collections.Generic.List(Of CommandValue)

                    Me.TxtCommandText.Text = ""
                    ' The flags are set before the statement is created and the search starts.
                    DoNotPurge = True
                    DoNotPurgeST = True

                    My.Forms.VDMMain.SetAndCreateStatement()

                    My.Forms.VDMMain.VDMInitiateSearch()
                    ' Checking the box raises CheckedChanged, which disables Import Fields.
                    ChkReplaceFieldNames.Checked = True
                    Me.ChkReplaceFieldNames.Enabled = True

                Case "No"

                Case "Cancel"


            End Select

        Else
        End If


    End Sub

    ''' <summary>
    ''' Keeps the selected value and the grid in step with the checkbox. Import Fields is enabled
    ''' only while the box is unchecked.
    ''' </summary>
    Private Sub ChkReplaceFieldNames_CheckedChanged(sender As Object, e As EventArgs) Handles ChkReplaceFieldNames.CheckedChanged

        Try

            If Not LstValues.SelectedIndex = -1 Then

                Values.Item(LstValues.SelectedIndex).Update(ChkReplaceFieldNames.Checked)

                PropertyGridCommandFields.SelectedObject = Nothing

                PropertyGridCommandFields.Rows.Clear()

                PropertyGridCommandFields.SelectedObject = Values.Item(LstValues.SelectedIndex)

            End If

            If ChkReplaceFieldNames.Checked = True Then
                Me.BtnImportFields.Enabled = False
            Else
                Me.BtnImportFields.Enabled = True
            End If


        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnImportFields_Click(sender As Object, e As EventArgs) Handles BtnImportFields.Click


        'Add new values into the collection
        'The scripturing for generating the types and names can be put into the schema to run automatically

        'Must have a query entered into to work

        If Me.TxtCommandText.Text.Length > 6 Then
            ' The list and Values are both emptied together, so they stay parallel before the
            ' search fills them.
            ResetForm = True
            Me.LstValues.Items.Clear()

            Me.Values = New System.Collections.Generic.List(Of VDM.CommandValue)

            Call My.Forms.VDMMain.ResetForm()

            Dim tmpSchema As ConnectionSchema = MySchemas.ReturnConnection(MySchemas.SelectedConnection)
            ' The first six characters are replaced with "SELECT". The length check above
            ' guarantees there is text after them. For example, "select a, b FROM t" becomes
            ' "SELECT a, b FROM t".
            My.Forms.VDMMain.AdvancedSearchString = "SELECT " & Me.TxtCommandText.Text.Substring(6)
            My.Forms.VDMMain.VDMInitiateSearch()

        End If


    End Sub

End Class
End Namespace
