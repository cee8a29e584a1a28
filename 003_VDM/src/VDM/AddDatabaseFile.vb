' A dialog for describing an import file (delimited, fixed-width, template or JSON) through a
' property grid bound to DBFile, and for building DBFile.StructuredTable, a table whose rows give
' each column's name and a type name from this form's own list. Load chooses which editor to show
' from DBFile's flags. The Test button and SimpleButton1 import the file and derive a type for
' each column through GetSqlType and then ColumnDatatypeConvert. Finish copies the edited grid
' back, appends the optional file-name and import-date marker rows, strips names and closes.
' Option Compare Text makes every string comparison and Select Case here case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports DevExpress.XtraSplashScreen

Namespace VDM
Public Class AddDatabaseFile
  ''' <summary>
  ''' The object shown in the property grid and read or filled by every handler; Load reads its
  ''' flags, so any values it carries in must be set before the form loads.
  ''' </summary>
  Public DBFile As FileTable = New FileTable
  Public Edit As Boolean
  ''' <summary>
  ''' Stays True unless BtnFinish_Click completes, so any other way of closing the form leaves it
  ''' True.
  ''' </summary>
  Public ClosedEarly As Boolean = True
  ''' <summary>
  ''' Set once the grid holds an editable structure; Finish and Test then copy the grid's rows back
  ''' instead of deriving types from the imported file again.
  ''' </summary>
  Public CustomizedTable As Boolean = False

  Private Function ShowProgressPanel() As IOverlaySplashScreenHandle
    Dim SplashHandle As IOverlaySplashScreenHandle = SplashScreenManager.ShowOverlayForm(Me)
    Return SplashHandle
  End Function

  ''' <summary>
  ''' Accepts Nothing so the Finally in SimpleButton1_Click can call it even when showing the
  ''' overlay failed.
  ''' </summary>
  Private Sub CloseProgressPanel(ByVal SplashHandle As IOverlaySplashScreenHandle)
    If SplashHandle IsNot Nothing Then
      SplashScreenManager.CloseOverlayForm(SplashHandle)
    End If
  End Sub

  Private Sub AddDatabaseFile_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    If DBFile.Delimiter = "" Then
      DBFile.Delimiter = ","
    End If
    PropertyGridDatabaseFile.SelectedObject = DBFile
    ' Assigning the property to itself runs its setter again with the current value.
    DBFile.FileSelection = DBFile.FileSelection
    If DBFile.Template = True Then
      SimpleButton1.Visible = False
      If Not DBFile.StructuredTable Is Nothing Then
        GridControl1.Visible = False
        Dim TemplateFiles As List(Of String) = Tools.AvailableTemplates(DBFile.TemplateType)
        For Each TemplateName As String In TemplateFiles

          LstChkTemplateReports.Items.Add(TemplateName)
        Next
        ' Checks only the first item equal to DBFile.Templates, ignoring case, so a previously
        ' chosen template shows as selected.
        For I As Integer = 0 To LstChkTemplateReports.Items.Count - 1
          If LstChkTemplateReports.Items(I).Value = DBFile.Templates Then
            LstChkTemplateReports.Items(I).CheckState = CheckState.Checked
            Exit For
          End If
        Next
        LstChkTemplateReports.Visible = True
        DBFile.RefreshOnViewSearch = True
      Else
        GridControl1.Visible = False
        Dim TemplateFiles As List(Of String) = Tools.AvailableTemplates(DBFile.TemplateType)
        For Each TemplateName As String In TemplateFiles
          Dim Temp = LstChkTemplateReports.Items.Add(TemplateName)
        Next
        LstChkTemplateReports.Visible = True
        DBFile.RefreshOnViewSearch = True
        CustomizedTable = True
      End If
    ElseIf DBFile.JSONFile = True Then
      GridControl1.Visible = False
      LstChkTemplateReports.Visible = True


    ElseIf DBFile.Delimited = True Then
      If Not DBFile.StructuredTable Is Nothing Then
        ' The marker rows are removed so the user never edits them; Finish and Test add them again
        ' from AddFileName and AddImportDate. Each loop exits right after its Remove, so the
        ' enumeration never continues over a changed collection.
        For Each Row As DataRow In DBFile.StructuredTable.Rows
          If Row(0) = "Add_File_Name_Column" Then
            DBFile.StructuredTable.Rows.Remove(Row)
            Exit For
          End If
        Next
        For Each Row As DataRow In DBFile.StructuredTable.Rows
          If Row(0) = "Add_Import_Date" Then
            DBFile.StructuredTable.Rows.Remove(Row)
            Exit For
          End If
        Next


        GridControl1.DataSource = DBFile.StructuredTable
        ' This editor limits the hDataType column to these type names, with a blank entry first.
        Dim RepoCmb As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
        RepoCmb.Items.Add("")
        Dim tam = RepoCmb.Items.Add("varchar")
        RepoCmb.Items.Add("numeric")
        Dim tdec = RepoCmb.Items.Add("decimal")
        Dim tint = RepoCmb.Items.Add("integer")
        RepoCmb.Items.Add("mvdate")
        Dim tdate = RepoCmb.Items.Add("date")
        Dim ttime = RepoCmb.Items.Add("time")
        Dim ttimestamp = RepoCmb.Items.Add("timestamp")
        Dim tmoney = RepoCmb.Items.Add("money")
        For Each c As DevExpress.XtraGrid.Columns.GridColumn In GridView1.Columns
          If c.Name = "hDataType" Then
            c.ColumnEdit = RepoCmb
          End If
        Next
        CustomizedTable = True
      End If
    ElseIf DBFile.Delimited = False Then
      SimpleButton1.Visible = False
      If Not DBFile.StructuredTable Is Nothing Then
      Else

        ' A fixed-width structure has three columns: field name, type and field length.
        DBFile.StructuredTable = New DataTable
        DBFile.StructuredTable.Columns.Add("Field_1")
        Dim coldatatype = DBFile.StructuredTable.Columns.Add("File_Type")
        Dim coldatatypelength = DBFile.StructuredTable.Columns.Add("Field_Length")

        GridControl1.DataSource = DBFile.StructuredTable
        Dim RepoCmb As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
        Dim tblank = RepoCmb.Items.Add("")
        RepoCmb.Items.Add("varchar")
        Dim tnum = RepoCmb.Items.Add("numeric")
        Dim tdec = RepoCmb.Items.Add("decimal")
        RepoCmb.Items.Add("integer")
        RepoCmb.Items.Add("mvdate")
        RepoCmb.Items.Add("date")
        Dim ttime = RepoCmb.Items.Add("time")
        Dim ttimestamp = RepoCmb.Items.Add("timestamp")
        RepoCmb.Items.Add("money")
        For Each c As DevExpress.XtraGrid.Columns.GridColumn In GridView1.Columns
          If c.Name = "hDataType" Then
            c.ColumnEdit = RepoCmb
          End If
        Next

        ' The Up button adds a row and the Down button removes the focused row; both are handled
        ' in MyButtonClick.
        Dim frp As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
        AddHandler frp.ButtonClick, AddressOf MyButtonClick
        Dim btnAdd As New DevExpress.XtraEditors.Controls.EditorButton()
        btnAdd.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Up
        Dim btnRemove As New DevExpress.XtraEditors.Controls.EditorButton()
        btnRemove.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Down
        frp.Buttons.Clear()
        frp.Buttons.Add(btnAdd)
        Dim bKeyIcon = frp.Buttons.Add(btnRemove)

        For Each c As DevExpress.XtraGrid.Columns.GridColumn In GridView1.Columns
          If c.Name = "hFieldType" Then
            c.ColumnEdit = frp
            c.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowForFocusedCell
          End If
        Next

        ' Starts the structure with one 20-character varchar field named Field_1.
        Dim rowmax As DataRow = DBFile.StructuredTable.NewRow
        rowmax(0) = "Field_1"
        rowmax(1) = "varchar"
        rowmax(2) = "20"
        DBFile.StructuredTable.Rows.Add(rowmax)
        CustomizedTable = True

      End If
    End If
  End Sub

  Private Sub BtnFinish_Click(sender As Object, e As EventArgs) Handles BtnFinish.Click
    Try

      ' Because the error string is set just before the check, the label always shows it in red
      ' and the form stays open.
      If DBFile.Name = "" Then

        ErrorCheck.ErrorString = "Insert New Name"
        If Not ErrorCheck.ErrorString = "" Then
          LabelControl1.ForeColor = Color.Red
          LabelControl1.Text = ErrorCheck.ErrorString
        Else
          LabelControl1.Text = "File Imported successfully"
          LabelControl1.ForeColor = Color.Green

        End If

      Else

        If DBFile.JSONFile = True Then

        Else

          ' The cast needs the grid's data source to be a DataView. ToTable copies the rows as the
          ' view shows them, so later edits in the grid do not reach StructuredTable.
          If CustomizedTable = True AndAlso GridView1.DataSource IsNot Nothing Then

            DBFile.StructuredTable = New DataTable
            Dim Dv As DataView = GridView1.DataSource
            DBFile.StructuredTable = Dv.ToTable

            ' Markers go after the user's columns; Load strips them again if the form is opened
            ' with this structure.
            If DBFile.AddFileName = True Then
              Dim rowFilename As DataRow = DBFile.StructuredTable.NewRow
              rowFilename(0) = "Add_File_Name_Column"
              rowFilename(1) = "FileName"



              DBFile.StructuredTable.Rows.Add(rowFilename)

            End If
            If DBFile.AddImportDate = True Then
              Dim rowImportDate As DataRow = DBFile.StructuredTable.NewRow
              rowImportDate(0) = "Add_Import_Date"
              rowImportDate(1) = "date"

              DBFile.StructuredTable.Rows.Add(rowImportDate)
            End If

          ElseIf DBFile.Template = True Then
            ' StructuredTable must be set once ImportFileToTable returns, since the marker rows
            ' are added to it next.
            DBFile.ImportFileToTable()
            If DBFile.AddFileName = True Then
              Dim rowFilename As DataRow = DBFile.StructuredTable.NewRow
              rowFilename(0) = "Add_File_Name_Column"
              rowFilename(1) = "FileName"

              DBFile.StructuredTable.Rows.Add(rowFilename)
            End If

            If DBFile.AddImportDate = True Then
              Dim rowImportDate As DataRow = DBFile.StructuredTable.NewRow
              rowImportDate(0) = "Add_Import_Date"
              rowImportDate(1) = "date"

              DBFile.StructuredTable.Rows.Add(rowImportDate)
            End If
          Else


            ' Builds one row per imported column. For example, a DateTime column gives
            ' DbType.DateTime, then SqlDbType.DateTime, whose name "DateTime" becomes "mvdate".
            Dim TempTable As New DataTable
            Dim Colname = TempTable.Columns.Add("Field_1")
            TempTable.Columns.Add("File_Type")

            DBFile.ImportFileToTable()
            For Each MyColumn As DataColumn In DBFile.Table.Columns
              Dim TempRow As DataRow = TempTable.NewRow
              Dim SqlType As SqlDbType = GetSqlType(MyColumn.DataType)
              TempRow(0) = MyColumn.ColumnName
              TempRow(1) = ColumnDatatypeConvert(SqlType.ToString)
              TempTable.Rows.Add(TempRow)

            Next
            DBFile.StructuredTable = TempTable

          End If
        End If

        ' Strips every character other than ASCII letters and digits from each column name and the
        ' file name, e.g. "Flow Rate (m3/s)" becomes "FlowRatem3s", while the marker rows
        ' "Add_File_Name_Column" and "Add_Import_Date" are kept as they are. This runs after the
        ' empty-name check above.
        For Each Row As DataRow In DBFile.StructuredTable.Rows
          If Row.Item(0) <> "Add_File_Name_Column" AndAlso Row.Item(0) <> "Add_Import_Date" Then
            Row.Item(0) = Regex.Replace(Row.Item(0), "[^a-zA-Z0-9]", "")
          End If
        Next
        DBFile.Name = Regex.Replace(DBFile.Name, "[^a-zA-Z0-9]", "")
        ' Only this path clears ClosedEarly, and it does so before closing.
        ClosedEarly = False
        Close()
      End If


    Catch ex As Exception
      ' Any failure shows its message and keeps the dialog open for another try.
      LabelControl1.ForeColor = Color.Red
      LabelControl1.Text = ex.Message
    End Try
  End Sub
  ''' <summary>
  ''' Uses SqlParameter's own mapping: the .NET type name, for example "Decimal", is parsed into a
  ''' DbType member by the enum's TypeConverter, and SqlDbType is then read back from the parameter.
  ''' Both branches convert type.Name. If parsing fails, the parameter keeps its default type.
  ''' </summary>
  Private Function GetSqlType(ByVal type As System.Type) As SqlDbType

    Dim p As SqlParameter = New SqlParameter()
    ' Create a type converter for the DbType enumeration.
    Dim tc As TypeConverter = TypeDescriptor.GetConverter(p.DbType)

    ' Convert the class name of the input type to a DbType.
    If (tc.CanConvertFrom(type)) Then
      p.DbType = tc.ConvertFrom(type.Name)
    Else
      ' Try to convert the class name anyway.
      ' If this fails then we have a type that we cannot
      ' handle.
      Try
        ' The exception is swallowed, so the DbType stays as it was.
        p.DbType = tc.ConvertFrom(type.Name)
      Catch ex As Exception
      End Try
    End If

    Return p.SqlDbType

  End Function
  ''' <summary>
  ''' Converts a SqlDbType name into this form's type list. Only Int32 and DateTime are renamed. The
  ''' other listed names come back unchanged in their original case. Anything else, such as
  ''' "NVarChar" from a String column, becomes "varchar".
  ''' </summary>
  Private Function ColumnDatatypeConvert(type As String) As String
    'varchar, numeric , decimal, integer, money, date, time, timestamp
    Select Case type.ToUpper
      Case "VARCHAR"
        Return type

      Case "STRING"
        Return type

      Case "INT32"
        Return "integer"

      Case "INT16"
        Return type

      Case "DATETIME"
        Return "mvdate"

      Case "OBJECT"
        Return type

      Case "SINGLE"
        Return type

      Case "BOOLEAN"
        Return type

      Case "DATETIMEOFFSET"
        Return type

      Case "CHAR"
        Return type

      Case Else
        Return "varchar"

    End Select
  End Function

  Private Sub MyButtonClick(ByVal Sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)

    ' Check which button was clicked.
    Dim ClickedButton As DevExpress.XtraEditors.Controls.EditorButton = e.Button
    Select Case ClickedButton.Kind

      Case DevExpress.XtraEditors.Controls.ButtonPredefines.Up

        Dim rowmax As DataRow = DBFile.StructuredTable.NewRow
        ' The name comes from the current row count: with three rows the new field is Field_4.
        ' After a middle row is deleted, this can repeat an existing name, for example Field_1 and
        ' Field_3 followed by a new Field_3.
        rowmax(0) = "Field_" & DBFile.StructuredTable.Rows.Count + 1
        rowmax(1) = "varchar"
        rowmax(2) = "20"
        DBFile.StructuredTable.Rows.Add(rowmax)


      Case DevExpress.XtraEditors.Controls.ButtonPredefines.Down
        Dim CurrRowIndex As Integer
        ' Converts the grid's row handle into the index in the bound table, so a sorted or
        ' filtered view still removes the matching DataRow.
        CurrRowIndex = Me.GridView1.GetDataSourceRowIndex(Me.GridView1.FocusedRowHandle)
        DBFile.StructuredTable.Rows.RemoveAt(CurrRowIndex)

    End Select

  End Sub

  Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
    Dim Splash As IOverlaySplashScreenHandle = Nothing
    Try
      Splash = ShowProgressPanel()
      Try

        ' Cleared so the import starts from the file rather than from the structure already built.
        DBFile.StructuredTable = Nothing
        DBFile.ImportFileToTable()
        Dim TempTable As New DataTable
        Dim Colname = TempTable.Columns.Add("Field_1")
        Dim coldatatype = TempTable.Columns.Add("File_Type")

        ' Counter tracks the column position, because For Each supplies no index; it lines each
        ' column up with the same entry in MaxColLength.
        Dim Counter As Integer = 0
        For Each MyColumn As DataColumn In DBFile.Table.Columns
          Dim TempRow As DataRow = TempTable.NewRow
          Dim SqlType As SqlDbType = GetSqlType(MyColumn.DataType)
          TempRow(0) = MyColumn.ColumnName
          TempRow(1) = ColumnDatatypeConvert(SqlType.ToString)


          If TempRow(1) = "varchar" Then
            If Counter <= DBFile.MaxColLength.Count - 1 Then
              ' Rounds the widest value up to a multiple of 10: 23 gives Ceiling(2.3)*10 = 30, so
              ' "varchar(30)", while 40 stays 40. Columns past the end of MaxColLength stay plain
              ' "varchar".
              TempRow(1) = TempRow(1).ToString.Replace("varchar", "varchar" & "(" & CStr(Math.Ceiling(DBFile.MaxColLength(Counter) / 10) * 10) & ")")
            End If
          End If
          TempTable.Rows.Add(TempRow)
          Counter += 1
        Next

        ' Replaces whatever the grid showed; setting CustomizedTable below makes Finish copy this
        ' derived structure back.
        GridControl1.DataSource = TempTable

        Dim RepoCmb As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox
        Dim tam = RepoCmb.Items.Add("")
        RepoCmb.Items.Add("varchar")
        RepoCmb.Items.Add("numeric")
        Dim tdec = RepoCmb.Items.Add("decimal")
        RepoCmb.Items.Add("integer")
        Dim tmvdate = RepoCmb.Items.Add("mvdate")
        RepoCmb.Items.Add("date")
        Dim ttime = RepoCmb.Items.Add("time")
        RepoCmb.Items.Add("timestamp")
        RepoCmb.Items.Add("money")

        For Each c As DevExpress.XtraGrid.Columns.GridColumn In GridView1.Columns
          If c.Name = "hDataType" Then
            c.ColumnEdit = RepoCmb
          End If
        Next
        CustomizedTable = True
      Catch f As Exception
        LabelControl1.ForeColor = Color.Red
        LabelControl1.Text = f.Message
      End Try
    Finally
      CloseProgressPanel(Splash)
    End Try

  End Sub
  Private Sub BtnTest_Click(sender As Object, e As EventArgs) Handles BtnTest.Click
    Try
      ' Cleared first, so the label reports only errors raised during this test.
      ErrorCheck.ErrorString = ""
      If DBFile.JSONFile = True Then
        Dim AWS = (DBFile.JSONType)
        ' Only AQUARIUS Web Services with the Locations command builds a structure here; any other
        ' JSON settings leave StructuredTable as it was.
        Select Case AWS
          Case "AQUARIUS Web Services"
            Select Case DBFile.JSONAWSCommand
              Case "Locations"
                DBFile.StructuredTable = DBFile.AWSStructure(DBFile.JSONSelection, New DataTable)
                If DBFile.AddFileName = True Then
                  Dim rowFilename As DataRow = DBFile.StructuredTable.NewRow
                  rowFilename(0) = "Add_File_Name_Column"
                  rowFilename(1) = "FileName"


                  DBFile.StructuredTable.Rows.Add(rowFilename)
                End If
                If DBFile.AddImportDate = True Then
                  Dim rowImportDate As DataRow = DBFile.StructuredTable.NewRow
                  rowImportDate(0) = "Add_Import_Date"
                  rowImportDate(1) = "date"

                  DBFile.StructuredTable.Rows.Add(rowImportDate)
                End If

            End Select

        End Select
      Else
        If CustomizedTable = True Then
          DBFile.StructuredTable = New DataTable
          ' When Template is True, StructuredTable stays the new empty table created just above
          ' while the test import runs.
          If DBFile.Template = False Then
            Dim dv As DataView = GridView1.DataSource
            DBFile.StructuredTable = dv.ToTable
            If DBFile.AddFileName = True Then
              Dim rowFilename As DataRow = DBFile.StructuredTable.NewRow
              rowFilename(0) = "Add_File_Name_Column"
              rowFilename(1) = "FileName"


              DBFile.StructuredTable.Rows.Add(rowFilename)
            End If
            If DBFile.AddImportDate = True Then
              Dim rowImportDate As DataRow = DBFile.StructuredTable.NewRow
              rowImportDate(0) = "Add_Import_Date"
              rowImportDate(1) = "date"

              DBFile.StructuredTable.Rows.Add(rowImportDate)
            End If
          End If

        Else

          Dim TempTable As New DataTable
          Dim Colname = TempTable.Columns.Add("Field_1")
          Dim coldatatype = TempTable.Columns.Add("File_Type")

          DBFile.ImportFileToTable()
          For Each MyColumn As DataColumn In DBFile.Table.Columns
            Dim TempRow As DataRow = TempTable.NewRow
            Dim SqlType As SqlDbType = GetSqlType(MyColumn.DataType)
            TempRow(0) = MyColumn.ColumnName
            TempRow(1) = ColumnDatatypeConvert(SqlType.ToString)
            TempTable.Rows.Add(TempRow)

          Next
          DBFile.StructuredTable = TempTable

        End If
      End If
      ' Runs the test import on the structure prepared above; the outcome is read from
      ' ErrorCheck.ErrorString on the next lines, not from an exception.
      DBFile.ImportFileToTable(True, False)

      ' The grid shows the resulting structure only when a template has been chosen.
      If Not DBFile.Templates = "" Then
        GridControl1.DataSource = DBFile.StructuredTable

      End If
      If Not ErrorCheck.ErrorString = "" Then
        LabelControl1.ForeColor = Color.Red
        LabelControl1.Text = ErrorCheck.ErrorString

        Exit Sub
      Else
        LabelControl1.Text = "File Imported successfully"
        LabelControl1.ForeColor = Color.Green


      End If

    Catch ex As Exception
      LabelControl1.ForeColor = Color.Red
      LabelControl1.Text = ex.Message
    End Try

  End Sub
  Private Sub LstChkTemplateReports_ItemCheck(sender As Object, e As DevExpress.XtraEditors.Controls.ItemCheckEventArgs) Handles LstChkTemplateReports.ItemCheck
    Try
      ' Runs for both checking and unchecking, so the clicked item is stored either way. Errors
      ' are ignored.
      If DBFile.Type = "JSON" Then
        Select Case DBFile.JSONType
          Case "AQUARIUS Web Services"
            DBFile.JSONSelection = LstChkTemplateReports.Items(e.Index).Value

        End Select
      Else
        DBFile.Templates = LstChkTemplateReports.Items(e.Index).Value 'Gather the template file selection
        DBFile.Name = DBFile.Templates ' the saved file uses the same name as the template
      End If


    Catch ex As Exception

    End Try

  End Sub

  Private Sub PropertyGridDatabaseFile_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridDatabaseFile.CellValueChanged
    ' Clearing and rebinding makes the property grid rebuild its rows from DBFile after one of
    ' these values changes.
    If e.Row.Name = "Flat_File" Then

      PropertyGridDatabaseFile.SelectedObject = Nothing
      PropertyGridDatabaseFile.Rows.Clear()
      PropertyGridDatabaseFile.SelectedObject = DBFile
    ElseIf e.Row.Name = "Template_Type" Then
      PropertyGridDatabaseFile.SelectedObject = Nothing
      PropertyGridDatabaseFile.Rows.Clear()
      PropertyGridDatabaseFile.SelectedObject = DBFile

      ' When the command is Locations, the list is filled with the four AQUARIUS report names; any
      ' other command leaves it empty.
      LstChkTemplateReports.Items.Clear()
      Select Case DBFile.JSONAWSCommand
        Case "Locations"
          Dim Loc = LstChkTemplateReports.Items.Add("Locations")
          LstChkTemplateReports.Items.Add("TimeSeries")
          LstChkTemplateReports.Items.Add("TimeSeriesDescriptions")
          Dim Tag = LstChkTemplateReports.Items.Add("Sublocation_Attributes")
      End Select

    ElseIf e.Row.Name = "JSON_AWS_Command" Then

      PropertyGridDatabaseFile.SelectedObject = Nothing
      PropertyGridDatabaseFile.Rows.Clear()
      PropertyGridDatabaseFile.SelectedObject = DBFile
    End If
  End Sub
End Class
End Namespace
