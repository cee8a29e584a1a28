' Edits a command table: a list of fields (each a CommandValue) plus a SQL command text, which it
' saves to a .vdmct file. Values and LstValues.Items are kept in parallel, so index i in one must
' always be the same field in the other, and every add, remove and move updates both. Selecting a
' list item wraps the matching CommandValue in a property-grid model and reconfigures the SQL
' editor around that field. Imports clear the form, set flags and hand off to VDMMain to run a
' search, while a timer selects the first field once the list has filled.
Imports System.ComponentModel
Imports DevExpress.XtraEditors

Public Class CommandTable
    ' Command field collection and table metadata for the editor form.
    Public Values As New List(Of CommandValue)
    ''' <summary>
    ''' BtnCancel assigns this reference to Values; nothing in this form fills it.
    ''' </summary>
    Public OriginalList As New List(Of CommandValue)
    ''' <summary>
    ''' Used as the file name, without extension, when saving.
    ''' </summary>
    Public TableName As String = ""
    Public Desc As String = ""
    ''' <summary>
    ''' Ticks every 200 milliseconds once started by BtnImportFields; its handler decides when to
    ''' stop.
    ''' </summary>
    Private ReadOnly importSelectionTimer As New Timer With {.Interval = 200}

    ''' <summary>
    ''' Passing Me as owner ties the warning prompt to this form; the caller treats anything but Yes
    ''' as a cancel.
    ''' </summary>
    Private Function ShowDevExpressYesNoCancelPrompt(ByVal message As String, ByVal caption As String) As DialogResult
        Return DevExpress.XtraEditors.XtraMessageBox.Show(Me, message, caption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
    End Function

#Region "PropertyGrid Models"
    ''' <summary>
    ''' Each model holds the selected CommandValue and passes every get and set straight through, so
    ''' a grid edit changes the entry in Values at once with no separate commit. The Description
    ''' attributes supply the grid's help text.
    ''' </summary>
    Private MustInherit Class CommandValuePropertyGridModel
        Protected ReadOnly Source As CommandValue

        Protected Sub New(ByVal sourceValue As CommandValue)
            Me.Source = sourceValue
        End Sub

        <Description("The name of the field when the command table is returned.")>
        Public Property Name As String
            Get
                Return Source.Name
            End Get
            Set(ByVal value As String)
                Source.Name = value
            End Set
        End Property

        <Description("The datatype of the field returned.")>
        <TypeConverter(GetType(GlobalVars.ParameterDataType))>
        Public Property DataType As String
            Get
                Return Source.DataType
            End Get
            Set(ByVal value As String)
                Source.DataType = value
            End Set
        End Property

        <Description("The description for the selected value.")>
        Public Property Description As String
            Get
                Return Source.Description
            End Get
            Set(ByVal value As String)
                Source.Description = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds nothing, so the grid shows only Name, DataType and Description; used while
    ''' ChkReplaceFieldNames is unchecked.
    ''' </summary>
    Private Class CommandValuePropertyGridModelBasic
        Inherits CommandValuePropertyGridModel

        Public Sub New(ByVal sourceValue As CommandValue)
            MyBase.New(sourceValue)
        End Sub
    End Class

    ''' <summary>
    ''' Adds FieldName and FieldEndCharacter, the two values that only matter when field names are
    ''' replaced in the command text.
    ''' </summary>
    Private Class CommandValuePropertyGridModelDetailed
        Inherits CommandValuePropertyGridModel

        Public Sub New(ByVal sourceValue As CommandValue)
            MyBase.New(sourceValue)
        End Sub

        <Description("The name of the field inside of the command text (this property will be looked for to add 'As Name' in the command string).")>
        Public Property FieldName As String
            Get
                Return Source.FieldName
            End Get
            Set(ByVal value As String)
                Source.FieldName = value
            End Set
        End Property

        <Description("The first character after the Field Name. This is required as this is the character that will be used once the 'As Name' statement is added.")>
        Public Property FieldEndCharacter As String
            Get
                Return Source.FieldEndCharacter
            End Get
            Set(ByVal value As String)
                Source.FieldEndCharacter = value
            End Set
        End Property
    End Class
#End Region

    ''' <summary>
    ''' Word is the selected field's Name or FieldName, chosen by RefreshSelectedCommandField.
    ''' Exceptions are swallowed so a configuration failure leaves the editor usable.
    ''' </summary>
    Public Sub InitializeRichedit(ByVal Word As String)
        Try
            ' Reuse the shared SQL style configuration so the command editor stays consistent.
            SqlRichEditEditorConfigurator.ConfigureSqlEditor(TxtCommandText, Word, False, True, True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The editor is first configured with an empty word because no field is selected yet; the
    ''' timer handler is attached once here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        InitializeRichedit("")
        AddHandler importSelectionTimer.Tick, AddressOf ImportSelectionTimer_Tick
    End Sub

    ''' <summary>
    ''' The index is checked against both collections because they are meant to match; out of range
    ''' clears the grid. If the index is already selected, assigning it again would not raise
    ''' SelectedIndexChanged, so the refresh is called directly. Example: index 0 selected and
    ''' SelectCommandField(0) refreshes without changing the selection.
    ''' </summary>
    Public Sub SelectCommandField(ByVal index As Integer)
        If index < 0 OrElse index >= Values.Count OrElse index >= LstValues.Items.Count Then
            PropertyGridCommandFields.SelectedObject = Nothing
            PropertyGridCommandFields.Rows.Clear()
            Exit Sub
        End If

        If LstValues.SelectedIndex <> index Then
            LstValues.SelectedIndex = index
        Else
            RefreshSelectedCommandField()
        End If
    End Sub

    ''' <summary>
    ''' A fresh model is built on every call, so the checkbox state at that moment decides which
    ''' properties the grid shows.
    ''' </summary>
    Private Sub RefreshSelectedCommandField()
        If LstValues.SelectedIndex < 0 OrElse LstValues.SelectedIndex >= Values.Count Then
            PropertyGridCommandFields.SelectedObject = Nothing
            PropertyGridCommandFields.Rows.Clear()
            Exit Sub
        End If

        Dim selectedCommandValue = Values(LstValues.SelectedIndex)
        Dim propertySource As Object
        If ChkReplaceFieldNames.Checked Then
            propertySource = New CommandValuePropertyGridModelDetailed(selectedCommandValue)
        Else
            propertySource = New CommandValuePropertyGridModelBasic(selectedCommandValue)
        End If

        ' The old object and rows are cleared before the new model is assigned, so rows from the
        ' other model type do not linger; RetrieveFields then rebuilds the rows from the new
        ' object.
        PropertyGridCommandFields.SelectedObject = Nothing
        PropertyGridCommandFields.Rows.Clear()
        PropertyGridCommandFields.SelectedObject = propertySource
        PropertyGridCommandFields.RetrieveFields()
        PropertyGridCommandFields.ExpandAllRows()
        PropertyGridCommandFields.Refresh()
        ' The text is saved, blanked and written back around the reconfiguration so the editor
        ' processes it again with the new settings.
        Dim CommandString = TxtCommandText.Text
        TxtCommandText.Document.Text = ""

        TxtCommandText.Document.Text = CommandString

        ' Detailed mode keys the editor on FieldName, the text inside the command; basic mode keys
        ' it on the returned Name.
        If ChkReplaceFieldNames.Checked Then
            InitializeRichedit(selectedCommandValue.FieldName)
        Else
            InitializeRichedit(selectedCommandValue.Name)
        End If

        TxtCommandText.Refresh()
        TxtCommandText.ForceSyntaxHighlight()
        TxtCommandText.Invalidate()
        TxtCommandText.Update()

        ' Force syntax highlighting update by resetting the text
        TxtCommandText.Text = TxtCommandText.Text
        TxtCommandText.Document.BeginUpdate()
        TxtCommandText.Document.EndUpdate()
    End Sub

    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' The same name goes into both lists so their indices stay aligned; the new entry is not
        ' selected.
        Values.Add(New CommandValue With {.Name = "Value", .Description = ""})
        LstValues.Items.Add("Value")
    End Sub

    Private Sub BtnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRemove.Click
        Try
            If LstValues.SelectedIndex >= 0 Then
                ' Values is removed first, while SelectedIndex still points at the entry to
                ' delete, and the list item at that same index follows.
                Values.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnUp.Click
        Try
            ' Greater than zero keeps the top entry in place. Example: index 2 moves to 1 in both
            ' lists and the selection follows it, which refreshes the grid.
            If LstValues.SelectedIndex > 0 Then
                Dim val = Values(LstValues.SelectedIndex)
                Dim newIndex = LstValues.SelectedIndex - 1
                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(newIndex, val)
                ' The list item is read before it is removed so it can be reinserted at the new
                ' index.
                Dim tmp = LstValues.Items(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(newIndex, tmp)
                LstValues.SelectedIndex = newIndex
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDown.Click
        Try
            ' The last entry cannot move down. Example: with 3 items, index 1 moves to 2.
            If LstValues.SelectedIndex < LstValues.Items.Count - 1 Then
                Dim val = Values(LstValues.SelectedIndex)
                Dim newIndex = LstValues.SelectedIndex + 1
                Values.RemoveAt(LstValues.SelectedIndex)
                Values.Insert(newIndex, val)
                Dim tmp = LstValues.Items(LstValues.SelectedIndex)
                LstValues.Items.RemoveAt(LstValues.SelectedIndex)
                LstValues.Items.Insert(newIndex, tmp)
                LstValues.SelectedIndex = newIndex
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnOkay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOkay.Click
        ' Tables are stored in one folder per selected connection under "Command Tables", created
        ' on first save.
        If Not IO.Directory.Exists(VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection) Then
            IO.Directory.CreateDirectory(VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection)
        End If

        ' StreamWriter with a path overwrites any existing file of that name.
        Dim tw As New IO.StreamWriter(VDMSettings.CommandTablesDirectory & "Command Tables\" & AppConnections.SelectedConnection & "\" & TableName & ".vdmct")
        For Each v In Values
            ' One line per field, in list order, with five parts split by "||": Name, Description,
            ' FieldName, DataType, FieldEndCharacter. Example:
            ' "!!CommandField!!Total||Sum||t.amt||Decimal||," for a field with those values.
            tw.Write("!!CommandField!!" & v.Name & "||" & v.Description & "||" & v.FieldName & "||" & v.DataType & "||" & v.FieldEndCharacter & vbNewLine)
        Next
        ' The Boolean is written as its text, "True" or "False".
        tw.Write("!!ReplaceFieldNames!!" & ChkReplaceFieldNames.Checked & vbNewLine)
        tw.Write("!!Description!!" & Desc & vbNewLine)
        ' Line breaks become "<br/>" so the whole command stays on one line of the file.
        tw.Write("!!CommandString!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(TxtCommandText.Text).Replace(vbNewLine, "<br/>") & vbNewLine)
        tw.Close()

        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' Only Values is reassigned; the list, the editor and the form stay as they are.
        Values = OriginalList
    End Sub

    Private Sub LstValues_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LstValues.SelectedIndexChanged
        Try
            RefreshSelectedCommandField()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The model has already written the edit into Values, so the list caption is updated from Name
    ''' and the grid is rebuilt.
    ''' </summary>
    Private Sub PropertyGridCommandFields_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridCommandFields.CellValueChanged
        Try
            If LstValues.SelectedIndex >= 0 Then
                LstValues.Items(LstValues.SelectedIndex) = Values(LstValues.SelectedIndex).Name
                RefreshSelectedCommandField()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Selects the first field when the form opens with entries already loaded in both collections.
    ''' </summary>
    Private Sub CommandTable_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If LstValues.Items.Count > 0 AndAlso Values.Count > 0 Then
            SelectCommandField(0)
        End If
    End Sub

    ''' <summary>
    ''' Repeats the check each time the form is activated, covering entries that arrive after Load.
    ''' </summary>
    Private Sub CommandTable_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        If LstValues.SelectedIndex = -1 AndAlso LstValues.Items.Count > 0 AndAlso Values.Count > 0 Then
            SelectCommandField(0)
        End If
    End Sub

    ''' <summary>
    ''' Stops once a selection exists or the list is empty; it keeps ticking only while the list has
    ''' items but Values is still empty.
    ''' </summary>
    Private Sub ImportSelectionTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If LstValues.SelectedIndex = -1 AndAlso LstValues.Items.Count > 0 AndAlso Values.Count > 0 Then
            importSelectionTimer.Stop()
            SelectCommandField(0)
        ElseIf LstValues.SelectedIndex >= 0 OrElse LstValues.Items.Count = 0 Then
            importSelectionTimer.Stop()
        End If
    End Sub

    Private Sub BtnImportQuery_Click(sender As Object, e As EventArgs) Handles BtnImportQuery.Click
        ' When RunInfo.IsVoV is True the click does nothing.
        If RunInfo.IsVoV = False Then
            Select Case ShowDevExpressYesNoCancelPrompt("Importing will clear the form, would you like to continue?", "Import View")
                Case Windows.Forms.DialogResult.Yes
                    ' The form is cleared before the flags are set and VDMMain is asked to build
                    ' the statement and run the search.
                    LstValues.Items.Clear()
                    Values = New List(Of CommandValue)
                    TxtCommandText.Text = ""

                    ImportSQLQuery = True
                    ViewSQLQuery = True
                    VDMMain.SetAndCreateStatement()
                    VDMMain.VDMInitiateSearch()
                    ' Checking the box raises CheckedChanged when the value changes, which
                    ' disables BtnImportFields and shows the detailed model.
                    ChkReplaceFieldNames.Checked = True
                    ChkReplaceFieldNames.Enabled = True
                Case Windows.Forms.DialogResult.Cancel
                    Exit Sub
                Case Else
                    Exit Sub
            End Select
        End If


    End Sub

    ''' <summary>
    ''' The refresh swaps the grid model for the new mode; importing fields is only allowed while
    ''' field names are not replaced.
    ''' </summary>
    Private Sub ChkReplaceFieldNames_CheckedChanged(sender As Object, e As EventArgs) Handles ChkReplaceFieldNames.CheckedChanged
        Try
            If LstValues.SelectedIndex <> -1 Then
                RefreshSelectedCommandField()
            End If
            If ChkReplaceFieldNames.Checked Then
                BtnImportFields.Enabled = False
            Else
                BtnImportFields.Enabled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnImportFields_Click(sender As Object, e As EventArgs) Handles BtnImportFields.Click
        ' Reverse-engineer field output configuration from an existing command.
        If TxtCommandText.Text.Length > 6 Then
            ImportCommandFields = True
            LstValues.Items.Clear()
            Values = New List(Of CommandValue)
            PropertyGridCommandFields.SelectedObject = Nothing
            PropertyGridCommandFields.Rows.Clear()

            VDMMain.ResetForm()

            AppConnections.ReturnConnection(AppConnections.SelectedConnection)
            VDMMain.AdvancedSearchString = "SELECT " & TxtCommandText.Text.Substring(6)
            ' The timer is started before the search so it can select the first field once the
            ' results have filled the list.
            importSelectionTimer.Start()
            VDMMain.VDMInitiateSearch()

        End If
    End Sub
End Class
