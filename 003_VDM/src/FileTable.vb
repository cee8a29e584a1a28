Option Compare Text

#Region " Imports "

Imports System.ComponentModel
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports Newtonsoft.Json
#End Region
''' <summary>
''' Holds the settings for importing one data source together with the table it produces and its
''' column structure. The TypeDescriptionProvider attribute makes component-model consumers such as
''' a property grid obtain this type's descriptors from the named provider type. The Category,
''' DisplayName, Description, Browsable and Editor attributes on the properties decide where and how
''' each setting is shown and edited there.
''' </summary>
<System.ComponentModel.TypeDescriptionProvider(GetType(FileTableTypeDescriptionProvider))>
Public Class FileTable

#Region " Private Variables "

    ''' <summary>
    ''' Path of the single source file. GetSourceFiles falls back to it for any FileSelection other
    ''' than Multi or Directory, the JSON import reads it for Single selections, and the append
    ''' import reads it whatever FileSelection holds.
    ''' </summary>
    Private m_Location As String
    ''' <summary>
    ''' Field separator for delimited files. ReadRows turns the word Tab, in any letter case, into a
    ''' tab character and passes any other text through unchanged as the delimiter; an empty value
    ''' while Delimited is set makes ReadRows throw before any row is read.
    ''' </summary>
    Private m_Delimiter As String
    Private m_Type As String
    Private m_IncludeHeaders As Boolean
    ''' <summary>
    ''' The table each import builds. CreateTable and CreateJSONTable add columns to whatever
    ''' instance is held here instead of creating their own, so the import methods assign a new
    ''' DataTable before each call, and the search paths may later replace it with a filtered copy.
    ''' </summary>
    Private m_Table As DataTable
    Private m_Name As String
    Private m_RefreshOnViewSearch As Boolean
    ''' <summary>
    ''' Column structure with one row per target column, read by position: item 0 is the column
    ''' name, item 1 the SQL datatype text such as Varchar(50), and item 2, for fixed-width files,
    ''' the field width. When it has rows the imports take their columns from it instead of from the
    ''' file, and AddedFieldIndex uses its row numbers as column positions.
    ''' </summary>
    Private m_StructuredTable As DataTable
    Private m_AddImportDate As Boolean
    Private m_AddFileName As Boolean
    Private m_FieldsEnclosedInQuotes As Boolean
    ''' <summary>
    ''' One entry per column, holding the longest value length seen. The parameterless
    ''' ImportFileToTable resets it, the first CreateTable overload appends an entry per column it
    ''' builds and raises the entries row by row, GetRecommendedStructure replaces it wholesale, and
    ''' template imports receive it as an argument.
    ''' </summary>
    Private m_MaxColLength As New List(Of Integer)
    ''' <summary>
    ''' Selects the parser mode in ReadRows: True splits each line on Delimiter, False cuts
    ''' fixed-width fields whose widths come from item 2 of the structure rows.
    ''' </summary>
    Private m_Delimited As Boolean
    ''' <summary>
    ''' Any non-empty value sends both ImportFileToTable overloads to
    ''' TemplateProcessing.ProcessTemplates instead of the parsing in this class.
    ''' </summary>
    Private m_Templates As String = ""
    Private m_Template As Boolean
    ''' <summary>
    ''' Compared against Single, Multi and Directory in the import methods and in GetSourceFiles. It
    ''' starts as Single, so a new instance reads Location until another value is chosen.
    ''' </summary>
    Private m_FileSelection As String = "Single"
    ''' <summary>
    ''' Paths used when FileSelection is Multi; GetSourceFiles drops null and whitespace entries and
    ''' keeps the rest in array order, duplicates included.
    ''' </summary>
    Private m_Locations As String()
    ''' <summary>
    ''' Folder whose files are imported when FileSelection is Directory. DirectoryInfo.GetFiles is
    ''' called with no pattern, so every file directly in it is read, whatever its extension, and
    ''' subfolders are not searched.
    ''' </summary>
    Private m_Directory As String
    Private m_TemplateType As String
    Private m_JSONType As String
    Private m_JSONAWSCommand As String
    ''' <summary>
    ''' When True, a Single selection is imported through CreateJSONTable instead of the text
    ''' parser; the Multi and Directory branches do not read it.
    ''' </summary>
    Private m_JSONFile As Boolean
    ''' <summary>
    ''' Names the list of the deserialized export that becomes rows: UserDetailList, GroupDetailList
    ''' or RoleDetailList. Any other value adds no rows, so the table keeps only the columns taken
    ''' from the structure.
    ''' </summary>
    Private m_JSONSelection As String

#End Region

#Region " Properties "

    ''' <summary>
    ''' Browsable(False) keeps this out of the property grid, so only code sets it; it decides
    ''' whether a Single import goes through CreateJSONTable.
    ''' </summary>
    <Browsable(False)>
    Public Property JSONFile As Boolean
        Get
            Return m_JSONFile
        End Get
        Set(value As Boolean)
            m_JSONFile = value
        End Set
    End Property

    ''' <summary>
    ''' CreateJSONTable builds rows only when this equals AWS and JSONAWSCommand equals
    ''' GetAccountAuthorizationDetails_V2, both compared without regard to case. The converter named
    ''' in the attribute is what the property grid uses to convert and list values for this entry.
    ''' </summary>
    <CategoryAttribute("JSON"), DisplayNameAttribute("Type"), Browsable(True)>
    <TypeConverter(GetType(GlobalVars.JSONTypes))>
    Public Property JSONType As String
        Get
            Return m_JSONType
        End Get
        Set(value As String)
            m_JSONType = value
        End Set
    End Property

    ''' <summary>
    ''' The second half of the gate in CreateJSONTable; with any command other than
    ''' GetAccountAuthorizationDetails_V2 the JSON import deserializes the file but adds no rows.
    ''' </summary>
    <CategoryAttribute("AWS"), DisplayNameAttribute("Command"), Browsable(True)>
    <TypeConverter(GetType(GlobalVars.JSONAWSCommands))>
    Public Property JSONAWSCommand As String
        Get
            Return m_JSONAWSCommand
        End Get
        Set(value As String)
            m_JSONAWSCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid; set from code to pick which list of the export CreateJSONTable
    ''' flattens into rows.
    ''' </summary>
    <Browsable(False)>
    Public Property JSONSelection As String
        Get
            Return m_JSONSelection
        End Get
        Set(value As String)
            m_JSONSelection = value
        End Set
    End Property

    <Browsable(False)>
    Public Property TemplateType As String
        Get
            Return m_TemplateType
        End Get
        Set(value As String)
            m_TemplateType = value
        End Set
    End Property

    ''' <summary>
    ''' FileNameEditor gives this entry a file-open dialog in the property grid. The chosen path
    ''' feeds Single imports, the JSON import and the append import.
    ''' </summary>
    <CategoryAttribute("File Options"), DisplayNameAttribute("File"), Browsable(True), Editor(GetType(System.Windows.Forms.Design.FileNameEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Property Location() As String
        Get
            Return m_Location
        End Get
        Set(ByVal Value As String)
            m_Location = Value
        End Set
    End Property

    ''' <summary>
    ''' Edited in the grid through the FileNamesEditor type named in the attribute. GetSourceFiles
    ''' reads it for Multi selections, and template imports receive it as an argument.
    ''' </summary>
    <CategoryAttribute("File Options"), DisplayNameAttribute("Files"), Browsable(True), Editor(GetType(FileNamesEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Property Locations As String()
        Get
            Return m_Locations
        End Get
        Set(value As String())
            m_Locations = value
        End Set
    End Property

    ''' <summary>
    ''' Edited through the FolderSelectionEditor type named in the attribute; both import overloads
    ''' and GetSourceFiles list this folder's files when FileSelection is Directory.
    ''' </summary>
    <CategoryAttribute("File Options"), DisplayNameAttribute("File Directory"), Browsable(True), Editor(GetType(FolderSelectionEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Property Directory As String
        Get
            Return m_Directory
        End Get
        Set(value As String)
            m_Directory = value
        End Set
    End Property

    ''' <summary>
    ''' The converter named in the attribute supplies this entry's value handling in the grid; the
    ''' code matches the value case-insensitively against Single, Multi and Directory.
    ''' </summary>
    <CategoryAttribute("File Options"), DisplayNameAttribute("File Selection"), TypeConverter(GetType(GlobalVars.FileSelection))>
    Property FileSelection As String
        Get
            Return m_FileSelection
        End Get
        Set(value As String)
            m_FileSelection = value
        End Set
    End Property

    <Browsable(False)>
    Property Template As Boolean
        Get
            Return m_Template
        End Get
        Set(value As Boolean)
            m_Template = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid; ReadRows throws when this is True and Delimiter is empty, and reads
    ''' fixed-width fields when it is False.
    ''' </summary>
    <Browsable(False)>
    Property Delimited As Boolean
        Get
            Return m_Delimited
        End Get
        Set(value As Boolean)
            m_Delimited = value
        End Set
    End Property

    ''' <summary>
    ''' Setting any non-empty text here routes imports through template processing; the empty
    ''' default keeps the parsing in this class.
    ''' </summary>
    <TypeConverter(GetType(GlobalVars.OBDAVIOReports)), Browsable(False)>
    Property Templates() As String
        Get
            Return m_Templates
        End Get
        Set(ByVal Value As String)
            m_Templates = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the list object itself, not a copy, so a caller holding it sees later updates from
    ''' CreateTable until an import assigns a new list to the field.
    ''' </summary>
    <Browsable(False)>
    Property MaxColLength As List(Of Integer)
        Get
            Return m_MaxColLength
        End Get
        Set(value As List(Of Integer))
            m_MaxColLength = value
        End Set
    End Property

    ''' <summary>
    ''' Shown in the grid under File Options; the parsing code in this class does not read it, since
    ''' ReadRows configures TextFieldParser only with the field type, delimiters and widths.
    ''' </summary>
    <CategoryAttribute("File Options"), DisplayNameAttribute("Fields Enclosed In Quotes"), Browsable(True)>
    Property FieldsEnclosedInQuotes() As Boolean
        Get
            Return m_FieldsEnclosedInQuotes
        End Get
        Set(ByVal Value As Boolean)
            m_FieldsEnclosedInQuotes = Value
        End Set
    End Property

    ''' <summary>
    ''' When on, each imported row gets DateTime.Now in the column named DBFImportDate, found by
    ''' AddedFieldIndex or a structure-row scan. ReadRows and ValidateStructuredImport also leave
    ''' that column out of the file's field layout because its value never comes from the file.
    ''' </summary>
    <CategoryAttribute("Table Options"), DisplayNameAttribute("Add Import Date"), Description("Adds a datetime column to the SQL database that stores the date and time the file was imported.")>
    Property AddImportDate() As Boolean
        Get
            Return m_AddImportDate
        End Get
        Set(ByVal Value As Boolean)
            m_AddImportDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Same mechanism for the source path, stored in the column named DBFFileName, which is
    ''' likewise left out of the fixed widths and of validation.
    ''' </summary>
    <CategoryAttribute("Table Options"), DisplayNameAttribute("Add File Name"), Description("Adds a string column to the SQL database that stores the filename of the file that was imported.")>
    Property AddFileName() As Boolean
        Get
            Return m_AddFileName
        End Get
        Set(ByVal Value As Boolean)
            m_AddFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid; holds the name, datatype and width rows described on its field, and
    ''' template imports replace it with the structure they return.
    ''' </summary>
    <Browsable(False)>
    Property StructuredTable() As DataTable
        Get
            Return m_StructuredTable
        End Get
        Set(ByVal Value As DataTable)
            m_StructuredTable = Value
        End Set
    End Property

    <CategoryAttribute("Search Options"), Browsable(True), Description("If enabled, any view using this file will be refreshed before the view is searched."), DisplayNameAttribute("Refresh on View Search")>
    Property RefreshOnViewSearch() As Boolean
        Get
            Return m_RefreshOnViewSearch
        End Get
        Set(ByVal Value As Boolean)
            m_RefreshOnViewSearch = Value
        End Set
    End Property

    <CategoryAttribute("Table Options"), Description("Name of the table in the SQL database."), Browsable(True)>
    Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    <Browsable(False)>
    Property Type() As String
        Get
            Return m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property

    ''' <summary>
    ''' ReadRows compares this against the word Tab ignoring case, so tab, Tab and TAB all select a
    ''' tab character; anything else is used as typed.
    ''' </summary>
    <CategoryAttribute("File Options"), Browsable(True), Description("The value in which to parse the text file.  For example: comma would be ',' (without the quotes).  For a tab, use the word tab.")>
    Property Delimiter() As String
        Get
            Return m_Delimiter
        End Get
        Set(ByVal Value As String)
            m_Delimiter = Value
        End Set
    End Property

    ''' <summary>
    ''' Treats the first parsed row of each file as a header: the imports start data at index 1,
    ''' CreateTable names columns from each file's own header, and GetRecommendedStructure names
    ''' them from the first file's header.
    ''' </summary>
    <CategoryAttribute("File Options"), DisplayNameAttribute("Include Headers"), Description("Enable this option if headers are present inside of the file."), Browsable(True)>
    Property IncludeHeaders() As Boolean
        Get
            Return m_IncludeHeaders
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeHeaders = Value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid; read this after an import to get the rows, since every import path
    ''' leaves its result here.
    ''' </summary>
    <Browsable(False)>
    Property Table() As DataTable
        Get
            Return m_Table
        End Get
        Set(ByVal Value As DataTable)
            m_Table = Value
        End Set
    End Property
#End Region

#Region " Other Functions "

    ''' <summary>
    ''' Adds columns and rows to m_Table from the parsed lines of one file. Lines(0) fixes the
    ''' column count and, with IncludeHeaders, the names; starter is 1 to skip that header row or 0.
    ''' With a structure table the columns are its names without types, which DataColumn defaults to
    ''' String; otherwise types come from InferCreateTableDatatypes. Failures are caught here,
    ''' written to DataFileToTableError with the count of rows already added, and logged, leaving
    ''' m_Table partly filled.
    ''' </summary>
    Private Sub CreateTable(Lines As List(Of String()), starter As Integer, Location As String)
        ' Counts data rows added so far, so the error text shows how far the import got: a failure
        ' on the third data row reports 2.
        Dim c As Integer = 0
        Try
            ' Lines(0) throws on an empty file because the list has no items; the Catch below
            ' turns that into the import error message.
            Dim ColCount As Integer = Lines(0).Count
            Dim sel As String()
            Dim headerrow As String() = Lines.Item(0)
            ' Structure branch: one untyped column per structure row in row order, with a zero
            ' length entry per column so m_MaxColLength stays index-aligned with the columns.
            If m_StructuredTable IsNot Nothing AndAlso m_StructuredTable.Rows.Count > 0 Then
                For i As Integer = 0 To m_StructuredTable.Rows.Count - 1
                    m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0)))
                    m_MaxColLength.Add(0)
                Next
            Else
                ' Scans every data row from starter, not just the first, so one text value
                ' anywhere in a column makes the whole column String.
                Dim inferredTypes As List(Of String) = InferCreateTableDatatypes(Lines, starter, ColCount)
                'Create table.
                For j As Integer = 0 To ColCount - 1
                    Dim dtype As String = inferredTypes(j)
                    Dim colname As String = ""
                    m_MaxColLength.Add(0)

                    '********************************************************************************************************
                    'Set column name if headers included in file.
                    If m_IncludeHeaders Then
                        ' Removes every character that is not a word character, backslash or
                        ' hyphen, so a header of Unit Price ($) becomes UnitPrice and Order-Id
                        ' keeps its hyphen. Two headers that end up equal make Columns.Add throw,
                        ' which the Catch below records.
                        colname = Regex.Replace(headerrow(j), "[^\w\\-]", "")
                    Else
                        ' Without headers, columns are numbered from zero: Column_0, Column_1 and
                        ' so on.
                        colname = "Column_" & j
                    End If
                    ' Date becomes a DateTime column, Decimal and String become String columns,
                    ' and Bit a Boolean column. InferCreateTableDatatypes returns only Decimal,
                    ' Date or String, so numeric columns are stored as text here.
                    Select Case dtype
                        Case = "Date"
                            m_Table.Columns.Add(New DataColumn(colname, GetType(DateTime)))
                        Case = "Decimal"
                            m_Table.Columns.Add(New DataColumn(colname, GetType(String)))
                        Case = "String"
                            m_Table.Columns.Add(New DataColumn(colname, GetType(String)))
                        Case = "Bit"
                            m_Table.Columns.Add(New DataColumn(colname, GetType(Boolean)))
                    End Select
                Next
            End If

            ' Starts at starter so the header row, when present, is not imported as data.
            For k As Integer = starter To Lines.Count - 1
                sel = Lines.Item(k)
                Dim RowIRead As DataRow
                RowIRead = m_Table.NewRow()

                'Check for any empty values in row and set them to null.
                For l As Integer = 0 To sel.Count - 1
                    ' Empty fields become Nothing so ItemArray leaves those cells at their DBNull
                    ' default; an empty string could not be stored in a DateTime column.
                    If sel(l).ToString = "" Then
                        sel(l) = Nothing
                    End If
                    If sel(l) IsNot Nothing Then
                        ' Keeps the longest value per column position; for values abc and abcdef
                        ' the entry ends at 6. A row with more fields than entries makes the
                        ' indexer throw, which the Catch records.
                        If sel(l).ToString.Length > m_MaxColLength(l) Then
                            m_MaxColLength(l) = sel(l).ToString.Length
                        End If
                    Else
                        ' An empty field raises the entry to at least 10, so a column holding only
                        ' blanks reports 10 instead of 0.
                        m_MaxColLength(l) = Math.Max(m_MaxColLength(l), 10)
                    End If
                Next

                ' Values go in by position: fewer fields than columns leave the trailing cells
                ' DBNull, while more fields than columns make the assignment throw.
                RowIRead.ItemArray = sel

                'Add filename if selected.
                If m_AddFileName Then
                    ' The added column is found by name; a result of -1 means neither the
                    ' structure nor the table has it, and the write is skipped.
                    Dim loc As Integer = AddedFieldIndex("DBFFileName")
                    If loc >= 0 Then RowIRead(loc) = Location
                End If

                'Add import date if selected.
                If m_AddImportDate Then
                    Dim loc As Integer = AddedFieldIndex("DBFImportDate")
                    ' Stamped per row, so rows of one long file can carry slightly different
                    ' times.
                    If loc >= 0 Then RowIRead(loc) = DateTime.Now
                End If
                m_Table.Rows.Add(RowIRead)
                c = c + 1
            Next
        Catch ex As Exception
            ' DataFileToTableError keeps only the latest failure, because each call overwrites it.
            GlobalVars.DataFileToTableError = "Error importing file: " & Location & ".  Import failed on line: " & c & ". " & ex.Message
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error importing file: " & Location & ".  Import failed on line: " & c & ". " & ex.Message, False, "CreateTable", "Error", 50910, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    Private Sub CreateTable(Lines As List(Of String()), starter As Integer, Location As String, ImportForSearch As Boolean)
        Dim a As Integer = 0
        ' The current view from RunInfo; its ReportFields decide which expression columns are
        ' added, which columns survive the trim and the final column order.
        Dim ViewInf As ViewInfo = RunInfo.View
        ' Expressions holds the added @EX column names and ExpressionLocs the report-field index
        ' each should end at; the two lists are filled together and stay parallel.
        Dim Expressions As New List(Of String)
        Dim ExpressionLocs As New List(Of Integer)

        Try
            Dim ColCount As Integer = Lines(0).Count
            Dim sel As String()
            'Get any column headers.
            Dim headerrow As String() = Lines.Item(0)

            If m_StructuredTable IsNot Nothing AndAlso m_StructuredTable.Rows.Count > 0 Then
                For i As Integer = 0 To m_StructuredTable.Rows.Count - 1
                    ' Split on the opening parenthesis keeps the base name, so Varchar(50) is
                    ' looked up as Varchar; types that match none of the listed categories fall
                    ' back to String.
                    Select Case SmartFilteringProcessing.MSSQLDatatype(Split(m_StructuredTable.Rows(i)(1), "(")(0))
                        Case = GlobalVars.DatatypesInVDM.String
                            'Create table from structured table.
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(String)))
                        Case = GlobalVars.DatatypesInVDM.DateTime
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(DateTime)))
                        Case = GlobalVars.DatatypesInVDM.Integer
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(Integer)))
                        Case = GlobalVars.DatatypesInVDM.DateString
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(DateTime)))
                        Case = GlobalVars.DatatypesInVDM.Decimal
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(Decimal)))
                        Case Else
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(String)))
                    End Select
                Next

                ' Each Expression field gets an untyped column named @EX plus the field name, for
                ' example @EXMargin for a field named Margin. These come after the structure
                ' columns, so the file's fields fill only the leading columns.
                For i As Integer = 0 To ViewInf.ReportFields.Count - 1
                    If ViewInf.ReportFields.Item(i).Type = "Expression" Then
                        m_Table.Columns.Add(New DataColumn("@EX" & ViewInf.ReportFields.Item(i).Field))
                        Expressions.Add("@EX" & ViewInf.ReportFields.Item(i).Field)
                        ExpressionLocs.Add(i)
                    End If
                Next

            Else
                For j As Integer = 0 To ColCount - 1
                    ' Types come from the first data row alone, so a column whose first value is
                    ' numeric becomes Decimal even when later rows hold text, and such a later
                    ' value makes the row assignment throw. A file holding only a header row has
                    ' no Lines(starter), and the lookup throws.
                    Dim dtype As String = ReturnDatatype(Lines.Item(starter)(j))
                    Dim colname As String = ""
                    '********************************************************************************************************
                    'Set column name if headers included in file.
                    If m_IncludeHeaders Then
                        ' Headers are used as written here, with none of the character stripping
                        ' the first overload applies.
                        colname = headerrow(j)
                    Else
                        colname = "Column_" & j
                    End If
                    ' Unlike the first overload, Decimal values get a Decimal column here, so
                    ' numeric filters and sorts compare numbers rather than text.
                    Select Case dtype
                        Case = "Date"
                            m_Table.Columns.Add(New DataColumn(colname, GetType(DateTime)))
                        Case = "Decimal"
                            m_Table.Columns.Add(New DataColumn(colname, GetType(Decimal)))
                        Case = "String"
                            m_Table.Columns.Add(New DataColumn(colname, GetType(String)))
                        Case = "Bit"
                            m_Table.Columns.Add(New DataColumn(colname, GetType(Boolean)))
                    End Select
                Next

            End If

            ' Makes each column accept DBNull, which the Nothing values set for empty fields below
            ' rely on.
            For i As Integer = 0 To m_Table.Columns.Count - 1
                m_Table.Columns.Item(i).AllowDBNull = True
            Next

            For i As Integer = starter To Lines.Count - 1
                sel = Lines.Item(i)
                Dim RowIRead As DataRow
                RowIRead = m_Table.NewRow()

                'Check for any empty values in row and set them to null.
                For u As Integer = 0 To sel.Count - 1
                    ' Empty fields become Nothing so the typed cells stay DBNull instead of
                    ' receiving an empty string they could not convert.
                    If sel(u).ToString = "" Then
                        sel(u) = Nothing
                    End If
                Next

                ' Positional assignment: file fields fill the structure or inferred columns, and
                ' the @EX columns after them are set separately below.
                RowIRead.ItemArray = sel

                'Add filename if selected.
                If m_AddFileName Then
                    Dim loc As Integer = AddedFieldIndex("DBFFileName")
                    If loc >= 0 Then RowIRead(loc) = Location
                End If

                'Add import date if selected.
                If m_AddImportDate Then
                    Dim loc As Integer = AddedFieldIndex("DBFImportDate")
                    If loc >= 0 Then RowIRead(loc) = DateTime.Now
                End If

                ' Each expression column receives its own name as the cell value, for example
                ' @EXMargin; the inner loop finds its index by a case-insensitive name match.
                For u As Integer = 0 To Expressions.Count - 1
                    For j As Integer = 0 To m_Table.Columns.Count - 1
                        If m_Table.Columns.Item(j).ColumnName = Expressions(u) Then
                            RowIRead(j) = Expressions(u)
                            Exit For
                        End If
                    Next
                Next

                m_Table.Rows.Add(RowIRead)
                a = a + 1
            Next

            Dim results As New DataSet

            ' Filtering and sorting have their own Try, so a bad filter or sort expression is only
            ' logged and the unfiltered table is kept. ToTable returns a new table holding the
            ' view's rows in sort order, which replaces m_Table.
            Try
                DVDetails = New DataView(m_Table)
                DVDetails.RowFilter = ExpressionFilterStatement
                DVDetails.Sort = GlobalVars.ClientSideSortStatement
                m_Table = DVDetails.ToTable()
            Catch ex As Exception
                WriteLog(ProcessID, "", "Error applying filter: " & ExpressionFilterStatement & ". " & ex.Message, False, "CreateTable", "Error", 50654, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End Try

            ' Collects columns that match no report field: an Expression field matches only its
            ' @EX column, while any other field matches the column with its exact name.
            Dim diff As New List(Of String)
            For Each column As DataColumn In m_Table.Columns
                Dim text As Boolean = False
                For u As Integer = 0 To ViewInf.ReportFields.Count - 1
                    If ViewInf.ReportFields.Item(u).Type = "Expression" Then
                        ' A non-matching expression column name moves on to the next report field
                        ' instead of ending the search.
                        If column.ColumnName <> "@EX" & ViewInf.ReportFields.Item(u).Field Then
                            Continue For
                        End If
                        text = True
                        Exit For
                    Else
                        If column.ColumnName = ViewInf.ReportFields.Item(u).Field Then
                            text = True
                            Exit For
                        End If
                    End If
                Next
                If text = False Then
                    diff.Add(column.ColumnName)
                End If
                text = False
            Next

            ' Columns are removed in a separate pass because removing them inside the For Each
            ' over Columns would change the collection while it is being enumerated.
            For u As Integer = 0 To diff.Count - 1
                m_Table.Columns.Remove(diff(u))
            Next

            ' Expression columns are placed first, then the other fields. With report fields Name,
            ' Margin (Expression) and Total, and columns Name, Total and @EXMargin, moving
            ' @EXMargin to 1 gives Name, @EXMargin, Total, and the later moves of Name to 0 and
            ' Total to 2 leave that order.
            For i As Integer = 0 To Expressions.Count - 1
                m_Table.Columns.Item(Expressions(i)).SetOrdinal(ExpressionLocs(i))
            Next
            For u As Integer = 0 To ViewInf.ReportFields.Count - 1
                If ViewInf.ReportFields.Item(u).Type <> "Expression" Then
                    ' A report field with no matching column makes Columns.Item return Nothing, so
                    ' SetOrdinal throws and the outer Catch records the failure.
                    m_Table.Columns.Item(ViewInf.ReportFields.Item(u).Field).SetOrdinal(u)
                End If
            Next

        Catch ex As Exception
            ' Uses the row counter from the fill loop, so a failure during filtering or reordering
            ' reports the full row count.
            GlobalVars.DataFileToTableError = "Error importing file: " & Location & ".  Import failed on line: " & a & ". " & ex.Message
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error importing file: " & Location & ".  Import failed on line: " & a & ". " & ex.Message, False, "CreateTable", "Error", 50510, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' The column of an added field (DBFFileName, DBFImportDate): its row in the structure table,
    ''' or its column in the table when there is no structure; -1 when it has neither.
    ''' </summary>
    Private Function AddedFieldIndex(ByVal name As String) As Integer
        ' With no structure table the column is looked up by name in m_Table, which returns -1
        ' when absent. With one, the row number is returned, because structure columns are created
        ' in row order; an empty structure table gives -1.
        If m_StructuredTable Is Nothing Then Return m_Table.Columns.IndexOf(name)
        For i As Integer = 0 To m_StructuredTable.Rows.Count - 1
            ' Row(0) is an Object, so this is a late-bound comparison that still follows Option
            ' Compare Text: dbffilename matches DBFFileName.
            If m_StructuredTable.Rows(i)(0) = name Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Resolves FileSelection to a list of paths for the streaming analysis and validation and for
    ''' the Multi branches of the imports. The result is empty when nothing usable is set, and
    ''' callers throw on an empty list; a missing Directory folder makes GetFiles throw to the
    ''' caller.
    ''' </summary>
    Private Function GetSourceFiles() As List(Of String)
        Dim Files As New List(Of String)

        Select Case m_FileSelection
            Case = "Multi"
                If m_Locations IsNot Nothing Then
                    For Each sourceFile As String In m_Locations
                        If Not String.IsNullOrWhiteSpace(sourceFile) Then Files.Add(sourceFile)
                    Next
                End If
            Case = "Directory"
                If Not String.IsNullOrWhiteSpace(m_Directory) Then
                    ' Takes every file in the folder with no filter and no guaranteed order, so
                    ' the order of sources in the result follows what GetFiles returns.
                    For Each sourceFile As FileInfo In New DirectoryInfo(m_Directory).GetFiles()
                        Files.Add(sourceFile.FullName)
                    Next
                End If
            ' Single and any unrecognized value both fall through to Location, so an unknown
            ' FileSelection still analyses one file.
            Case Else
                If Not String.IsNullOrWhiteSpace(m_Location) Then Files.Add(m_Location)
        End Select

        Return Files
    End Function

    ''' <summary>
    ''' Lazy reader: the file is opened only when enumeration starts, and the Using block closes it
    ''' when enumeration finishes or the caller's For Each exits early. Rows are yielded one at a
    ''' time, so the analysis and validation methods never hold a whole file in memory.
    ''' </summary>
    Private Iterator Function ReadRows(File As String) As IEnumerable(Of String())
        ' Nothing assigned to an Integer is 0, so the count starts at zero.
        Dim Count As Integer = Nothing

        Using parser As New TextFieldParser(File)
            ' Because this is an iterator, the check runs on the first MoveNext rather than when
            ' ReadRows is called, so the exception surfaces inside the caller's loop and its
            ' Catch.
            If m_Delimited AndAlso String.IsNullOrEmpty(m_Delimiter) Then
                Throw New InvalidOperationException("A delimiter is required for delimited database files.")
            End If

            If m_Delimited Then
                ' Any casing of the word Tab becomes vbTab; every other delimiter, including
                ' multi-character text, is passed to the parser as is.
                Dim delims As String = If(m_Delimiter.Equals("Tab", StringComparison.OrdinalIgnoreCase), vbTab, m_Delimiter)
                parser.TextFieldType = FieldType.Delimited
                parser.Delimiters = {delims}
            Else
                parser.TextFieldType = FieldType.FixedWidth

                ' Fixed-width layouts take their widths from item 2 of each structure row.
                ' DBFFileName and DBFImportDate are skipped when their options are on because they
                ' are filled by the import, not read from the file: rows Id width 5, Name width 20
                ' and DBFFileName with AddFileName on give widths 5 and 20.
                If m_StructuredTable IsNot Nothing Then
                    Dim widths As New List(Of Integer)

                    For Each row As DataRow In m_StructuredTable.Rows
                        Dim columnName As String = row(0).ToString()
                        Dim isMetadataColumn As Boolean = m_AddFileName AndAlso _
                                                   columnName.Equals("DBFFileName", StringComparison.OrdinalIgnoreCase)
                        isMetadataColumn = isMetadataColumn OrElse (m_AddImportDate AndAlso _
                                                                         columnName.Equals("DBFImportDate", StringComparison.OrdinalIgnoreCase))

                        ' CType throws when item 2 is DBNull or not numeric, which stops the read
                        ' before any row is yielded.
                        If Not isMetadataColumn Then widths.Add(CType(row(2), Integer))
                    Next

                    parser.SetFieldWidths(widths.ToArray())
                End If
            End If

            ' Each ReadFields call returns the fields of the next record, and Count tracks how
            ' many were yielded.
            Do Until parser.EndOfData
                Count += 1

                Dim fileLine As String() = parser.ReadFields()
                Yield fileLine

            Loop

            ' Logged only after the last row, so an enumeration that stops early or fails leaves
            ' no count entry.
            WriteLog(ProcessID, "", "Reading File: " & File & " Count: " & Count, False, "ReadRows", "Info", 50210, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            Return
        End Using

    End Function

    ''' <summary>
    ''' Loads the whole file into a list because CreateTable and the append import need Lines(0),
    ''' Lines(starter) and the row count before filling the table.
    ''' </summary>
    Private Function GetLines(File As String) As List(Of String())
        Return ReadRows(File).ToList()
    End Function

    ''' <summary>
    ''' Per-column type states for inference. Empty means no non-blank value has been seen yet; the
    ''' merge rules compare members explicitly, so the declared order carries no meaning.
    ''' </summary>
    Private Enum InferredDatabaseFileType
        Empty
        BooleanValue
        IntegerValue
        LongValue
        DecimalValue
        DateValue
        StringValue
    End Enum

    ''' <summary>
    ''' Running statistics for one column during GetRecommendedStructure. The minimum starts at
    ''' Long.MaxValue and the maximum at Long.MinValue so the first parsed value replaces both.
    ''' </summary>
    Private Class DatabaseFileColumnAnalysis
        Public Property InferredType As InferredDatabaseFileType = InferredDatabaseFileType.Empty
        Public Property MaxLength As Integer
        Public Property MinimumInteger As Long = Long.MaxValue
        Public Property MaximumInteger As Long = Long.MinValue
        Public Property MaximumIntegerDigits As Integer
        Public Property MaximumScale As Integer
    End Class

    ''' <summary>
    ''' Checks run from narrowest to widest, so the order matters: True is Boolean, 1 is Integer
    ''' rather than Boolean because Boolean.TryParse accepts only True or False, 5000000000 is Long,
    ''' 3.5 is Decimal, and text that parses as none of these but as a date is Date. Parsing uses
    ''' the current culture, so separators depend on the machine's settings.
    ''' </summary>
    Private Function ClassifyDatabaseFileValue(Value As String) As InferredDatabaseFileType
        If String.IsNullOrWhiteSpace(Value) Then Return InferredDatabaseFileType.Empty
        If Boolean.TryParse(Value, Nothing) Then Return InferredDatabaseFileType.BooleanValue
        If Integer.TryParse(Value, Nothing) Then Return InferredDatabaseFileType.IntegerValue
        If Long.TryParse(Value, Nothing) Then Return InferredDatabaseFileType.LongValue
        If Decimal.TryParse(Value, Nothing) Then Return InferredDatabaseFileType.DecimalValue
        If Date.TryParse(Value, Nothing) Then Return InferredDatabaseFileType.DateValue

        Return InferredDatabaseFileType.StringValue
    End Function

    ''' <summary>
    ''' Combines a column's current type with the next value's type. Empty yields to the other side,
    ''' equal types stay, String absorbs everything, mixed numbers widen (Integer and Long give
    ''' Long, either with Decimal gives Decimal), and any other mix such as Boolean with Integer or
    ''' Date with Decimal becomes String. The result is the same whichever argument comes first.
    ''' </summary>
    Private Function MergeInferredDatabaseFileTypes(CurrentType As InferredDatabaseFileType, NewType As InferredDatabaseFileType) As InferredDatabaseFileType
        If NewType = InferredDatabaseFileType.Empty Then Return CurrentType
        If CurrentType = InferredDatabaseFileType.Empty Then Return NewType
        If CurrentType = NewType Then Return CurrentType
        If CurrentType = InferredDatabaseFileType.StringValue OrElse NewType = InferredDatabaseFileType.StringValue Then Return InferredDatabaseFileType.StringValue

        Dim CurrentIsNumeric As Boolean = CurrentType = InferredDatabaseFileType.IntegerValue OrElse
                                          CurrentType = InferredDatabaseFileType.LongValue OrElse
                                          CurrentType = InferredDatabaseFileType.DecimalValue
        Dim NewIsNumeric As Boolean = NewType = InferredDatabaseFileType.IntegerValue OrElse
                                      NewType = InferredDatabaseFileType.LongValue OrElse
                                      NewType = InferredDatabaseFileType.DecimalValue

        If CurrentIsNumeric AndAlso NewIsNumeric Then
            If CurrentType = InferredDatabaseFileType.DecimalValue OrElse NewType = InferredDatabaseFileType.DecimalValue Then
                Return InferredDatabaseFileType.DecimalValue
            End If

            If CurrentType = InferredDatabaseFileType.LongValue OrElse NewType = InferredDatabaseFileType.LongValue Then
                Return InferredDatabaseFileType.LongValue
            End If

            Return InferredDatabaseFileType.IntegerValue
        End If

        Return InferredDatabaseFileType.StringValue
    End Function

    ''' <summary>
    ''' Folds every data row's values into one type per column using the merge rules, then reduces
    ''' the result to the three names CreateTable understands.
    ''' </summary>
    Private Function InferCreateTableDatatypes(Lines As List(Of String()), Starter As Integer, ColumnCount As Integer) As List(Of String)
        Dim InferredTypes As New List(Of InferredDatabaseFileType)
        For i As Integer = 0 To ColumnCount - 1
            ' Every column starts Empty, so a column whose values are all blank ends as String.
            InferredTypes.Add(InferredDatabaseFileType.Empty)
        Next

        For RowIndex As Integer = Starter To Lines.Count - 1
            Dim CurrentLine As String() = Lines(RowIndex)

            ' Rows shorter than the column count update only the columns they have, and fields
            ' beyond the count are ignored.
            For ColIndex As Integer = 0 To Math.Min(CurrentLine.Length, ColumnCount) - 1
                InferredTypes(ColIndex) = MergeInferredDatabaseFileTypes(InferredTypes(ColIndex),
                                                                         ClassifyDatabaseFileValue(CurrentLine(ColIndex)))
            Next
        Next

        Dim ReturnTypes As New List(Of String)
        For Each InferredType As InferredDatabaseFileType In InferredTypes
            Select Case InferredType
                ' All numeric kinds collapse to Decimal and Boolean falls to String with Empty, so
                ' this never returns Bit.
                Case InferredDatabaseFileType.IntegerValue,
                     InferredDatabaseFileType.LongValue,
                     InferredDatabaseFileType.DecimalValue
                    ReturnTypes.Add("Decimal")
                Case InferredDatabaseFileType.DateValue
                    ReturnTypes.Add("Date")
                Case Else
                    ReturnTypes.Add("String")
            End Select
        Next

        Return ReturnTypes
    End Function

    ''' <summary>
    ''' Updates integer range and decimal digit counts for one numeric value. The range is tracked
    ''' only when the text parses as Long; digit counts come from the invariant-culture text of the
    ''' absolute value, so the split on a period works whatever the current culture uses.
    ''' </summary>
    Private Sub UpdateNumericAnalysis(Analysis As DatabaseFileColumnAnalysis,
                                      Value As String)
        Dim IntegerValue As Long
        If Long.TryParse(Value, IntegerValue) Then
            Analysis.MinimumInteger = Math.Min(Analysis.MinimumInteger, IntegerValue)
            Analysis.MaximumInteger = Math.Max(Analysis.MaximumInteger, IntegerValue)
        End If

        Dim DecimalValue As Decimal
        If Decimal.TryParse(Value, DecimalValue) Then
            ' Decimal keeps trailing zeros, so -123.450 becomes 123.450: three integer digits and
            ' a scale of 3.
            Dim CleanValue As String = Math.Abs(DecimalValue).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Dim DecimalIndex As Integer = CleanValue.IndexOf("."c)
            Dim IntegerDigits As Integer = If(DecimalIndex >= 0, DecimalIndex, CleanValue.Length)
            Dim ScaleDigits As Integer = If(DecimalIndex >= 0, CleanValue.Length - DecimalIndex - 1, 0)

            ' At least one integer digit is recorded, so a value of 0.5 counts one integer digit
            ' and a scale of 1.
            Analysis.MaximumIntegerDigits = Math.Max(Analysis.MaximumIntegerDigits, Math.Max(1, IntegerDigits))
            Analysis.MaximumScale = Math.Max(Analysis.MaximumScale, ScaleDigits)
        End If
    End Sub

    ''' <summary>
    ''' Turns a column's statistics into a SQL datatype name; the rows GetRecommendedStructure
    ''' builds carry this text as their datatype.
    ''' </summary>
    Private Function GetRecommendedDatatype(Analysis As DatabaseFileColumnAnalysis) As String
        Select Case Analysis.InferredType
            Case InferredDatabaseFileType.BooleanValue
                Return "Bit"
            Case InferredDatabaseFileType.IntegerValue,
                 InferredDatabaseFileType.LongValue
                ' The narrowest band that holds both bounds wins: values from 0 to 200 give
                ' TinyInt, -5 to 300 gives SmallInt, and anything past the Int range gives BigInt.
                If Analysis.MinimumInteger >= 0 AndAlso Analysis.MaximumInteger <= 255 Then Return "TinyInt"
                If Analysis.MinimumInteger >= -32768 AndAlso Analysis.MaximumInteger <= 32767 Then Return "SmallInt"
                If Analysis.MinimumInteger >= -2147483648 AndAlso Analysis.MaximumInteger <= 2147483647 Then Return "Int"
                Return "BigInt"
            Case InferredDatabaseFileType.DecimalValue
                ' Precision is the widest integer part plus the widest scale, capped at 38: with
                ' 123.450 and 7.25 the maximums are 3 and 3, so the result is Decimal(6, 3).
                Dim Precision As Integer = Math.Max(1, Analysis.MaximumIntegerDigits + Analysis.MaximumScale)
                Return "Decimal(" & Math.Min(38, Precision) & ", " & Analysis.MaximumScale & ")"
            Case InferredDatabaseFileType.DateValue
                Return "DateTime"
            Case Else
                ' Text longer than 8000 characters becomes Varchar(MAX); this branch also receives
                ' Empty columns, whose length is taken from their blank values.
                If Analysis.MaxLength > 8000 Then Return "Varchar(MAX)"

                ' Lengths are rounded up to a multiple of ten with a floor of ten: 23 gives
                ' Varchar(30), and 0 gives Varchar(10).
                Dim Length As Integer = Math.Max(10, CInt(Math.Ceiling(Analysis.MaxLength / 10) * 10))
                Return "Varchar(" & Length & ")"
        End Select
    End Function

    ''' <summary>
    ''' Streams every source file once and returns a structure table with Column Name and Datatype
    ''' columns, one row per file column. The first row read fixes the column names and count, and
    ''' every later row of every file must have that count. On any failure the error is logged and
    ''' stored in DataFileToTableError, and the returned table has its two columns but no rows,
    ''' since rows are added only after all files have been read.
    ''' </summary>
    Public Function GetRecommendedStructure() As DataTable
        DataFileToTableError = ""
        Dim [Structure] As New DataTable()
        [Structure].Columns.Add("Column Name")
        [Structure].Columns.Add("Datatype")

        Try
            Dim Files As List(Of String) = GetSourceFiles()
            ' Throwing into the method's own Catch turns a missing source into the standard error
            ' message and an empty structure.
            If Files.Count = 0 Then Throw New InvalidOperationException("No source file was selected.")

            Dim ColumnNames As String() = Nothing
            Dim Analyses As List(Of DatabaseFileColumnAnalysis) = Nothing
            Dim UsedColumnNames As HashSet(Of String) = Nothing

            For Each CurrentFile As String In Files
                Dim SourceRowCount As Integer = 0

                For Each CurrentRow As String() In ReadRows(CurrentFile)
                    SourceRowCount += 1

                    ' Runs once, on the first row of the first file that has any rows; the names
                    ' and analysis slots created here serve all later files.
                    If ColumnNames Is Nothing Then
                        Dim ColumnCount As Integer = CurrentRow.Length
                        ColumnNames = New String(ColumnCount - 1) {}
                        Analyses = New List(Of DatabaseFileColumnAnalysis)()
                        UsedColumnNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                        For ColumnIndex As Integer = 0 To ColumnCount - 1
                            Dim ColumnName As String

                            If m_IncludeHeaders Then
                                ' Same stripping as the first CreateTable overload: characters
                                ' other than word characters, backslash and hyphen are removed.
                                ColumnName = Regex.Replace(CurrentRow(ColumnIndex), "[^\w\\-]", "")
                            Else
                                ColumnName = "Column_" & ColumnIndex
                            End If

                            ' A header that strips down to nothing falls back to its positional
                            ' name, so a header of $ in the third column becomes Column_2.
                            If String.IsNullOrWhiteSpace(ColumnName) Then ColumnName = "Column_" & ColumnIndex

                            Dim UniqueColumnName As String = ColumnName
                            Dim Suffix As Integer = 2
                            ' The set ignores case, so clashing names get numbered suffixes:
                            ' Total, total and TOTAL become Total, total_2 and TOTAL_3.
                            While Not UsedColumnNames.Add(ColumnName)
                                ColumnName = UniqueColumnName & "_" & Suffix
                                Suffix += 1
                            End While

                            ColumnNames(ColumnIndex) = ColumnName
                            Analyses.Add(New DatabaseFileColumnAnalysis())
                        Next
                    End If

                    ' The first row of each file is a header when IncludeHeaders is on; only its
                    ' field count is checked before it is skipped, and for the first file it has
                    ' already supplied the names.
                    If m_IncludeHeaders AndAlso SourceRowCount = 1 Then
                        If CurrentRow.Length <> Analyses.Count Then
                            Throw New InvalidDataException("File " & CurrentFile & " has " & CurrentRow.Length & " header fields; expected " & Analyses.Count & ".")
                        End If

                        Continue For
                    End If

                    ' A row with a different field count stops the whole analysis; the message
                    ' names the file and its one-based row number as parsed.
                    If CurrentRow.Length <> Analyses.Count Then
                        Throw New InvalidDataException("File " & CurrentFile & " has " & CurrentRow.Length & " fields on row " & SourceRowCount & "; expected " & Analyses.Count & ".")
                    End If

                    For ColumnIndex As Integer = 0 To CurrentRow.Length - 1
                        Dim Value As String = CurrentRow(ColumnIndex)
                        ' Lengths are taken from every data value, blanks included; If guards
                        ' against a Nothing field.
                        Analyses(ColumnIndex).MaxLength = Math.Max(Analyses(ColumnIndex).MaxLength, If(Value, "").Length)

                        Dim ValueType As InferredDatabaseFileType = ClassifyDatabaseFileValue(Value)
                        Analyses(ColumnIndex).InferredType = MergeInferredDatabaseFileTypes(Analyses(ColumnIndex).InferredType,
                                                                               ValueType)

                        ' Only numeric values feed the range and digit statistics, so text in a
                        ' column that ends as String does not disturb them.
                        If ValueType = InferredDatabaseFileType.IntegerValue OrElse
                           ValueType = InferredDatabaseFileType.LongValue OrElse
                           ValueType = InferredDatabaseFileType.DecimalValue Then
                            UpdateNumericAnalysis(Analyses(ColumnIndex), Value)
                        End If
                    Next
                Next
            Next

            ' Set only when every source file yielded no rows at all.
            If ColumnNames Is Nothing Then Throw New InvalidDataException("The selected source file does not contain any rows.")

            ' Replaces the length list with the raw maximums, without the minimum of 10 that the
            ' first CreateTable overload applies to blank fields.
            m_MaxColLength = Analyses.Select(Function(Column) Column.MaxLength).ToList()

            For ColumnIndex As Integer = 0 To ColumnNames.Length - 1
                Dim Row As DataRow = [Structure].NewRow()
                Row(0) = ColumnNames(ColumnIndex)
                Row(1) = GetRecommendedDatatype(Analyses(ColumnIndex))
                [Structure].Rows.Add(Row)
            Next
        Catch ex As Exception
            DataFileToTableError = "Error analyzing database file. " & ex.Message
            WriteLog(ProcessID, "", DataFileToTableError, False, "GetRecommendedStructure", "Error", 51921, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

        Return [Structure]
    End Function

    ''' <summary>
    ''' Checks one text value against one SQL datatype and returns an empty string when it fits, or
    ''' a message fragment that the caller appends after the quoted value. Blank values always pass,
    ''' and the base name before any parenthesis is compared in upper case, so varchar(20) is
    ''' handled as VARCHAR with the original text kept for messages.
    ''' </summary>
    Private Function ValidateDatabaseFileValue(Value As String, Datatype As String) As String
        If String.IsNullOrWhiteSpace(Value) Then Return ""
        If String.IsNullOrWhiteSpace(Datatype) Then Return "does not have a datatype"

        Dim CleanDatatype As String = Datatype.Trim().ToUpperInvariant()
        Dim BaseDatatype As String = CleanDatatype.Split(
             New Char() {"("c}, StringSplitOptions.None)(0).Trim()

        Select Case BaseDatatype
            Case "VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "TEXT", "STRING", "MEMO"
                ' The limit is the number in parentheses: a 25-character value against Varchar(20)
                ' returns contains 25 characters but Varchar(20) allows 20. Varchar(MAX) has no
                ' digits, so no length limit applies.
                Dim LengthMatch As Match = Regex.Match(CleanDatatype, "\(\s*(\d+)\s*\)")
                Dim MaxLength As Integer

                If LengthMatch.Success AndAlso
                   Integer.TryParse(LengthMatch.Groups(1).Value, MaxLength) AndAlso
                   Value.Length > MaxLength Then
                    Return "contains " & Value.Length & " characters but " & Datatype & " allows " & MaxLength
                End If

                Return ""

            Case "BIT", "BOOLEAN"
                Dim BitValue As Boolean
                Dim NumericValue As Integer
                ' Accepts True or False in any case, or the integers 0 and 1; 2 and yes fail.
                If Boolean.TryParse(Value, BitValue) OrElse
                   (Integer.TryParse(Value, NumericValue) AndAlso (NumericValue = 0 OrElse NumericValue = 1)) Then
                    Return ""
                End If
                Return "is not a valid Bit value"

            Case "TINYINT"
                Dim TinyIntValue As Byte
                ' Byte parsing enforces the 0 to 255 range that TinyInt allows, so -1 and 256 both
                ' fail.
                If Byte.TryParse(Value, TinyIntValue) Then Return ""
                Return "is not a valid TinyInt value"

            Case "SMALLINT"
                Dim SmallIntValue As Int16
                If Int16.TryParse(Value, SmallIntValue) Then Return ""
                Return "is not a valid SmallInt value"

            Case "INT", "INTEGER"
                Dim IntegerValue As Integer
                If Integer.TryParse(Value, IntegerValue) Then Return ""
                Return "is not a valid Int value"

            Case "BIGINT"
                Dim BigIntValue As Long
                If Long.TryParse(Value, BigIntValue) Then Return ""
                Return "is not a valid BigInt value"

            Case "DECIMAL", "NUMERIC", "MONEY", "CURRENCY", "NUMBER"
                Dim DecimalValue As Decimal
                ' Parsing uses the current culture; a value that fails gets a message naming the
                ' upper-cased base type, for example is not a valid NUMERIC value.
                If Not Decimal.TryParse(Value, DecimalValue) Then Return "is not a valid " & BaseDatatype & " value"

                Dim PrecisionMatch As Match = Regex.Match(
                        CleanDatatype, "\(\s*(\d+)\s*,\s*(\d+)\s*\)")
                ' Only a type with both precision and scale is checked further; Decimal or
                ' Decimal(10) accepts any parseable value.
                If PrecisionMatch.Success Then
                    Dim Precision As Integer = Integer.Parse(
                            PrecisionMatch.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture)
                    Dim Scale As Integer = Integer.Parse(
                            PrecisionMatch.Groups(2).Value, System.Globalization.CultureInfo.InvariantCulture)
                    Dim ValueParts As String() = Math.Abs(DecimalValue).ToString(
                            System.Globalization.CultureInfo.InvariantCulture).Split(New Char() {"."c}, StringSplitOptions.None)
                    ' Leading zeros are not digits and a bare fraction counts one integer digit:
                    ' -0.125 gives parts 0 and 125, so one integer digit and three fraction
                    ' digits.
                    Dim IntegerDigits As Integer = ValueParts(0).TrimStart("0"c).Length
                    If IntegerDigits = 0 Then IntegerDigits = 1
                    ' Trailing zeros in the fraction are ignored, so 1.500 counts one fraction
                    ' digit and fits Decimal(4, 1).
                    Dim FractionDigits As Integer = If(ValueParts.Length > 1, ValueParts(1).TrimEnd("0"c).Length, 0)

                    ' The integer part may use precision minus scale digits: 1234.5 has four
                    ' integer digits and does not fit Decimal(6, 3), which allows three.
                    If IntegerDigits > Precision - Scale OrElse FractionDigits > Scale Then
                        Return "does not fit " & Datatype
                    End If
                End If

                Return ""

            ' DOUBLE PRECISION contains no parenthesis, so the whole upper-cased text reaches this
            ' case intact.
            Case "FLOAT", "DOUBLE", "DOUBLE PRECISION"
                Dim DoubleValue As Double
                If Double.TryParse(Value, DoubleValue) Then Return ""
                Return "is not a valid " & BaseDatatype & " value"

            Case "REAL"
                Dim RealValue As Single
                If Single.TryParse(Value, RealValue) Then Return ""
                Return "is not a valid Real value"

            ' Every listed date and time type is checked with the same culture-dependent
            ' Date.TryParse; no range particular to each type is applied.
            Case "DATE", "DATETIME", "DATETIME2", "SMALLDATETIME", "TIME"
                Dim DateValue As Date
                If Date.TryParse(Value, DateValue) Then Return ""
                Return "is not a valid " & BaseDatatype & " value"

            ' Any other type, such as XML, is reported as unsupported rather than accepted.
            Case Else
                Return "uses unsupported datatype " & Datatype
        End Select
    End Function

    ''' <summary>
    ''' Checks every row of every source file against the structure and returns True only when
    ''' nothing is wrong. Configuration problems such as a missing structure, a blank or repeated
    ''' field name or no source file are thrown into the method's own Catch, which logs them and
    ''' returns False. Data problems are counted; up to 20 are described in DataFileToTableError,
    ''' followed by a line giving how many more were found.
    ''' </summary>
    Public Function ValidateStructuredImport() As Boolean
        DataFileToTableError = ""

        Try
            If m_StructuredTable Is Nothing OrElse m_StructuredTable.Rows.Count = 0 Then
                Throw New InvalidOperationException("No field structure is available to validate.")
            End If

            Dim Fields As New List(Of DataRow)
            Dim FieldNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Builds the expected field list in structure order, leaving out the added DBFFileName
            ' and DBFImportDate fields when their options are on, so file field i is checked
            ' against the i-th remaining structure row.
            For Each FieldRow As DataRow In m_StructuredTable.Rows
                Dim FieldName As String = FieldRow(0).ToString()
                Dim IsMetadata As Boolean = m_AddFileName AndAlso
                                            FieldName.Equals("DBFFileName", StringComparison.OrdinalIgnoreCase)
                IsMetadata = IsMetadata OrElse (m_AddImportDate AndAlso
                                                FieldName.Equals("DBFImportDate", StringComparison.OrdinalIgnoreCase))

                If Not IsMetadata Then
                    If String.IsNullOrWhiteSpace(FieldName) Then
                        Throw New InvalidDataException("The field structure contains a blank field name.")
                    End If

                    ' The set ignores case, so ID and id count as a duplicate name.
                    If Not FieldNames.Add(FieldName) Then
                        Throw New InvalidDataException("The field structure contains duplicate field name " & FieldName & ".")
                    End If

                    Fields.Add(FieldRow)
                End If
            Next

            Dim Files As List(Of String) = GetSourceFiles()
            If Files.Count = 0 Then Throw New InvalidOperationException("No source file was selected.")

            Dim Errors As New List(Of String)
            Dim ErrorCount As Integer = 0

            For Each CurrentFile As String In Files
                Dim SourceRowCount As Integer = 0

                For Each CurrentRow As String() In ReadRows(CurrentFile)
                    SourceRowCount += 1
                    ' The row number counts every parsed row, header included, so messages point
                    ' at the row's position in the file as parsed.
                    Dim DataRowNumber As Integer = SourceRowCount

                    ' A header row is checked only for its field count, never for its values'
                    ' types.
                    If m_IncludeHeaders AndAlso SourceRowCount = 1 Then
                        If CurrentRow.Length <> Fields.Count Then
                            ErrorCount += 1
                            If Errors.Count < 20 Then
                                Errors.Add(CurrentFile & " row 1: found " & CurrentRow.Length & " fields; expected " & Fields.Count)
                            End If
                        End If

                        Continue For
                    End If

                    ' A field-count mismatch is counted but does not stop the value checks for the
                    ' same row.
                    If CurrentRow.Length <> Fields.Count Then
                        ErrorCount += 1
                        If Errors.Count < 20 Then
                            Errors.Add(CurrentFile & " row " & DataRowNumber & ": found " & CurrentRow.Length & " fields; expected " & Fields.Count)
                        End If
                    End If

                    ' Only fields present in both the row and the structure are checked, so a
                    ' short row yields its count error plus checks of the fields it has.
                    For FieldIndex As Integer = 0 To Math.Min(CurrentRow.Length, Fields.Count) - 1
                        Dim FieldRow As DataRow = Fields(FieldIndex)
                        Dim FieldName As String = FieldRow(0).ToString()
                        Dim ExpectedDatatype As String = FieldRow(1).ToString()
                        Dim ValidationError As String = ValidateDatabaseFileValue(
                                CurrentRow(FieldIndex), ExpectedDatatype)

                        If ValidationError <> "" Then
                            ErrorCount += 1
                            If Errors.Count < 20 Then
                                ' Long values are cut to 77 characters plus an ellipsis, 80 in
                                ' all, to keep each error line readable.
                                Dim DisplayValue As String = If(CurrentRow(FieldIndex), "")
                                If DisplayValue.Length > 80 Then
                                    DisplayValue = DisplayValue.Substring(0, 77) & "..."
                                End If

                                Errors.Add(CurrentFile & " row " & DataRowNumber & ", field " & FieldName & ": '" & DisplayValue & "' " & ValidationError)
                            End If
                        End If
                    Next
                Next

                ' A file with no rows at all counts as one error.
                If SourceRowCount = 0 Then
                    ErrorCount += 1
                    If Errors.Count < 20 Then Errors.Add(CurrentFile & ": the file is empty")
                End If
            Next

            If ErrorCount > 0 Then
                DataFileToTableError = "Import validation found " & ErrorCount & " error(s). " &
                                       String.Join(Environment.NewLine, Errors)

                ' With 35 errors found, the first 20 are listed and a final line reads 15
                ' additional error(s) were not displayed.
                If ErrorCount > Errors.Count Then
                    DataFileToTableError &= Environment.NewLine & (ErrorCount - Errors.Count) &
                                            " additional error(s) were not displayed."
                End If

                Return False
            End If

            Return True

        Catch ex As Exception
            DataFileToTableError = "Error validating database file. " & ex.Message
            WriteLog(ProcessID, "", DataFileToTableError, False, "ValidateStructuredImport", "Error", 51922,
                     AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds Table for a plain import. A non-empty Templates value hands the work to
    ''' TemplateProcessing, whose first returned table becomes Table and second becomes the
    ''' structure. Otherwise each source file is parsed by the first CreateTable overload, or by
    ''' CreateJSONTable without search processing for a Single JSON source, and Multi or Directory
    ''' results are combined into one table.
    ''' </summary>
    Public Sub ImportFileToTable()

        Try
            If m_Templates <> "" Then
                WriteLog(ProcessID, "", "Template used: " & m_Templates, False, "GetLines", "Info", 50211, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                Dim Tables As List(Of DataTable) = TemplateProcessing.ProcessTemplates(m_Templates, m_MaxColLength,
                                                                                       m_IncludeHeaders, m_FileSelection,
                                                                                       m_Location, m_Locations, m_Directory,
                                                                                       m_Delimited, m_Delimiter,
                                                                                       m_StructuredTable, m_AddFileName,
                                                                                       m_AddImportDate)
                m_Table = Tables(0)
                m_StructuredTable = Tables(1)
            Else
                ' Started fresh so the lengths reflect only this import; CreateTable appends one
                ' entry per column for each file it reads.
                m_MaxColLength = New List(Of Integer)
                Dim starter As Integer = 0
                ' starter is the index of the first data row: 1 skips each file's header row, 0
                ' imports every row.
                If m_IncludeHeaders Then
                    starter = 1
                End If
                Select Case m_FileSelection
                    Case = "Single"
                        m_Table = New DataTable
                        If m_JSONFile Then
                            ' OnSearch is False, so the JSON rows are kept without the view's
                            ' filtering and column trimming.
                            CreateJSONTable(m_Location, False)
                        Else
                            CreateTable(GetLines(m_Location), starter, m_Location)
                        End If
                    Case = "Multi"
                        Dim mainTable As New DataTable
                        Dim tempTable As New DataTable
                        Dim sourceFiles As List(Of String) = GetSourceFiles()
                        If sourceFiles.Count = 0 Then Throw New InvalidOperationException("No source file was selected.")
                        ' Each file is built in a fresh m_Table, the first copied as the base and
                        ' the rest merged in. Merge with no primary key appends rows and matches
                        ' columns by name, adding columns that only a later file has. CreateTable
                        ' handles its own errors, so a failing file contributes whatever rows it
                        ' added and the loop goes on.
                        For i As Integer = 0 To sourceFiles.Count - 1
                            m_Table = New DataTable
                            If i = 0 Then
                                CreateTable(GetLines(sourceFiles(i)), starter, sourceFiles(i))
                                mainTable = m_Table.Copy
                            Else
                                CreateTable(GetLines(sourceFiles(i)), starter, sourceFiles(i))
                                mainTable.Merge(m_Table)
                            End If
                        Next
                        m_Table = mainTable.Copy
                    Case = "Directory"
                        m_Table = New DataTable
                        ' Reads the folder directly rather than through GetSourceFiles; an empty
                        ' folder leaves Table as an empty DataTable with no columns.
                        Dim di As New DirectoryInfo(m_Directory)
                        Dim aryFi As FileInfo() = di.GetFiles()
                        Dim fi As FileInfo
                        Dim mainTable As New DataTable
                        Dim tempTable As New DataTable
                        Dim c As Integer = 0
                        For Each fi In aryFi
                            m_Table = New DataTable
                            If c = 0 Then
                                CreateTable(GetLines(fi.FullName), starter, fi.FullName)
                                mainTable = m_Table.Copy
                            Else
                                CreateTable(GetLines(fi.FullName), starter, fi.FullName)
                                mainTable.Merge(m_Table)
                            End If
                            c += 1
                        Next
                        m_Table = mainTable.Copy
                End Select
            End If
        Catch ex As Exception
            ' Catches failures outside CreateTable, such as an empty source list or a missing
            ' folder, and reports them against Location.
            DataFileToTableError = "Error importing file: " & Location & "." & ex.Message
            WriteLog(ProcessID, "", "Error importing file: " & Location & "." & ex.Message, False, "ImportFileToTable", "Error", 51910, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the given table with Column Name and Datatype columns and a fixed row list for the
    ''' named AWS list, returning the same table. The row order matches the positions
    ''' CreateJSONTable writes, so the table can serve as the structure for a JSON import. An
    ''' unrecognized name returns the table unchanged, and a table that already has these columns
    ''' makes Columns.Add throw.
    ''' </summary>
    Public Function AWSStructure(Command As String, Table As DataTable) As DataTable
        Select Case Command
            ' Nine user columns; GroupList is position 5 and Tags position 8, the indexes the user
            ' branches of CreateJSONTable fill.
            Case = "UserDetailList"
                Table.Columns.Add("Column Name")
                Table.Columns.Add("Datatype")
                Dim RowIRead As DataRow
                RowIRead = Table.NewRow()
                RowIRead(0) = "Path"
                RowIRead(1) = "Varchar(500)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "UserName"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "UserId"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "Arn"
                RowIRead(1) = "Varchar(100)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "CreateDate"
                RowIRead(1) = "DateTime"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "GroupList"
                RowIRead(1) = "Varchar(100)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "PolicyName"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "PolicyArn"
                RowIRead(1) = "Varchar(500)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "Tags"
                RowIRead(1) = "Varchar(500)"
                Table.Rows.Add(RowIRead)
            ' Seven group columns; PolicyArn at 5 and PolicyName at 6 receive the attached
            ' policy's values in CreateJSONTable.
            Case = "GroupDetailList"
                Table.Columns.Add("Column Name")
                Table.Columns.Add("Datatype")
                Dim RowIRead As DataRow
                RowIRead = Table.NewRow()
                RowIRead(0) = "Arn"
                RowIRead(1) = "Varchar(500)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "CreateDate"
                RowIRead(1) = "DateTime"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "GroupID"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "GroupName"
                RowIRead(1) = "Varchar(100)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "Path"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "PolicyArn"
                RowIRead(1) = "Varchar(500)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "PolicyName"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
            ' Twenty role columns. CreateJSONTable writes positions 0 to 15 and 18 and 19 from the
            ' export, InstanceProfileList at 9 receives an empty string, and
            ' AttachedManagedPolicies and Tags at 16 and 17 are left unset.
            Case = "RoleDetailList"
                Table.Columns.Add("Column Name")
                Table.Columns.Add("Datatype")
                Dim RowIRead As DataRow
                RowIRead = Table.NewRow()
                RowIRead(0) = "Path"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "RoleName"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "RoleID"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "Arn"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "CreateDate"
                RowIRead(1) = "DateTime"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "AssumeRolePolicyVersion"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "AssumeRolePolicyStatementEffect"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "AssumeRolePolicyStatementPrincipalService"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "AssumeRolePolicyStatementAction"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "InstanceProfileList"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "RolePolicyName"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "RolePolicyPolicyVersion"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "RolePolicyPolicyStatementSID"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "RolePolicyPolicyStatementEffect"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "RolePolicyPolicyStatementAction"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "RolePolicyPolicyStatementResource"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "AttachedManagedPolicies"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "Tags"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "RoleLastUsedDate"
                RowIRead(1) = "DateTime"
                Table.Rows.Add(RowIRead)
                RowIRead = Table.NewRow()
                RowIRead(0) = "RoleLastUsedRegion"
                RowIRead(1) = "Varchar(300)"
                Table.Rows.Add(RowIRead)

        End Select
        Return Table
    End Function

    Private Sub CreateJSONTable(Location As String, OnSearch As Boolean)
        Dim a As Integer = 0
        ' The current view supplies the expression fields added as columns and, for searches, the
        ' fields kept and their order.
        Dim ViewInf As ViewInfo = RunInfo.ReturnView
        Dim Expressions As New List(Of String)
        Dim ExpressionLocs As New List(Of Integer)

        Try
            Dim x As JSONDBFiles.GetAccountAuthorizationDetails
            ' The whole file is read and deserialized at once, so the entire export is held in
            ' memory; malformed JSON throws into the Catch at the end.
            x = JsonConvert.DeserializeObject(Of JSONDBFiles.GetAccountAuthorizationDetails)(File.ReadAllText(m_Location))

            ' Same datatype mapping as the search CreateTable overload: the base type name before
            ' the parenthesis picks DateTime, Integer, Decimal or String columns.
            If m_StructuredTable IsNot Nothing AndAlso m_StructuredTable.Rows.Count > 0 Then
                For i As Integer = 0 To m_StructuredTable.Rows.Count - 1
                    Select Case SmartFilteringProcessing.MSSQLDatatype(Split(m_StructuredTable.Rows(i)(1), "(")(0))
                        Case = GlobalVars.DatatypesInVDM.String
                            'Create table from structured table.
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(String)))
                        Case = GlobalVars.DatatypesInVDM.DateTime
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(DateTime)))
                        Case = GlobalVars.DatatypesInVDM.Integer
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(Integer)))
                        Case = GlobalVars.DatatypesInVDM.DateString
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(DateTime)))
                        Case = GlobalVars.DatatypesInVDM.Decimal
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(Decimal)))
                        Case Else
                            m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0), GetType(String)))
                    End Select
                Next

                ' Expression columns are appended after the structure columns, so the positional
                ' writes below fill only structure columns.
                For i As Integer = 0 To ViewInf.ReportFields.Count - 1
                    If ViewInf.ReportFields.Item(i).Type = "Expression" Then
                        m_Table.Columns.Add(New DataColumn("@EX" & ViewInf.ReportFields.Item(i).Field))
                        Expressions.Add("@EX" & ViewInf.ReportFields.Item(i).Field)
                        ExpressionLocs.Add(i)
                    End If
                Next
            End If

            For i As Integer = 0 To m_Table.Columns.Count - 1
                m_Table.Columns.Item(i).AllowDBNull = True
            Next

            ' Both values are compared without regard to case; any other pair leaves the table
            ' with columns and no rows.
            If m_JSONType = "AWS" AndAlso m_JSONAWSCommand = "GetAccountAuthorizationDetails_V2" Then
                Select Case m_JSONSelection
                    Case = "UserDetailList"
                        For Each item In x.UserDetailList
                            ' Users nest attached policies, then groups, then tags. Each level
                            ' whose list is empty collapses to a single pass, so one row is
                            ' produced per combination of the non-empty lists and the columns of
                            ' empty lists stay DBNull: 2 policies, 3 groups and no tags give 6
                            ' rows with Tags empty.
                            If item.AttachedManagedPolicies.Count > 0 Then
                                For Each policy In item.AttachedManagedPolicies
                                    If item.GroupList.Count > 0 Then
                                        For Each list In item.GroupList
                                            If item.Tags.Count > 0 Then
                                                For Each tag In item.Tags
                                                    ' Full combination: one row per policy, group and
                                                    ' tag, with all nine user columns filled in
                                                    ' AWSStructure's order.
                                                    Dim RowIRead As DataRow
                                                    RowIRead = m_Table.NewRow()
                                                    RowIRead(0) = item.Path
                                                    RowIRead(1) = item.UserName
                                                    RowIRead(2) = item.UserId
                                                    RowIRead(3) = item.Arn
                                                    RowIRead(4) = item.CreateDate
                                                    RowIRead(5) = list
                                                    RowIRead(6) = policy.PolicyName
                                                    RowIRead(7) = policy.PolicyArn
                                                    RowIRead(8) = tag

                                                    'Add filename if selected.
                                                    If m_AddFileName Then
                                                        ' Scans the structure rows for DBFFileName; the row
                                                        ' number is the column position because structure
                                                        ' columns were added in row order. Each row-building
                                                        ' branch below repeats this lookup, and the import
                                                        ' date lookup that follows it, for its own row.
                                                        Dim loc As Integer = 0
                                                        Dim dt As DataTable = m_StructuredTable

                                                        For i As Integer = 0 To dt.Rows.Count - 1
                                                            If dt.Rows(i)(0) = "DBFFileName" Then
                                                                loc = i
                                                                Exit For
                                                            End If
                                                        Next
                                                        RowIRead(loc) = m_Location
                                                    End If

                                                    'Add import date if selected.
                                                    If m_AddImportDate Then
                                                        Dim loc As Integer = 0
                                                        Dim dt As DataTable = m_StructuredTable
                                                        For i As Integer = 0 To dt.Rows.Count - 1
                                                            If dt.Rows(i)(0) = "DBFImportDate" Then
                                                                loc = i
                                                                Exit For
                                                            End If
                                                        Next
                                                        RowIRead(loc) = DateTime.Now
                                                    End If

                                                    ' Each expression column receives its own name as
                                                    ' its value, the same convention the search
                                                    ' CreateTable overload uses.
                                                    For i As Integer = 0 To Expressions.Count - 1
                                                        For j As Integer = 0 To m_Table.Columns.Count - 1
                                                            If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                                RowIRead(j) = Expressions(i)
                                                                Exit For
                                                            End If
                                                        Next
                                                    Next

                                                    m_Table.Rows.Add(RowIRead)
                                                Next
                                            Else
                                                ' Policy and group with no tags: one row per
                                                ' policy-group pair, with the Tags column at 8 left
                                                ' DBNull.
                                                Dim RowIRead As DataRow
                                                RowIRead = m_Table.NewRow()
                                                RowIRead(0) = item.Path
                                                RowIRead(1) = item.UserName
                                                RowIRead(2) = item.UserId
                                                RowIRead(3) = item.Arn
                                                RowIRead(4) = item.CreateDate
                                                RowIRead(5) = list
                                                RowIRead(6) = policy.PolicyName
                                                RowIRead(7) = policy.PolicyArn

                                                'Add filename if selected.
                                                If m_AddFileName Then
                                                    Dim loc As Integer = 0
                                                    Dim dt As DataTable = m_StructuredTable
                                                    For i As Integer = 0 To dt.Rows.Count - 1
                                                        If dt.Rows(i)(0) = "DBFFileName" Then
                                                            loc = i
                                                            Exit For
                                                        End If
                                                    Next
                                                    RowIRead(loc) = Location
                                                End If

                                                'Add import date if selected.
                                                If m_AddImportDate Then
                                                    Dim loc As Integer = 0
                                                    Dim dt As DataTable = m_StructuredTable
                                                    For i As Integer = 0 To dt.Rows.Count - 1
                                                        If dt.Rows(i)(0) = "DBFImportDate" Then
                                                            loc = i
                                                            Exit For
                                                        End If
                                                    Next
                                                    RowIRead(loc) = DateTime.Now
                                                End If
                                                For i As Integer = 0 To Expressions.Count - 1
                                                    For j As Integer = 0 To m_Table.Columns.Count - 1
                                                        If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                            RowIRead(j) = Expressions(i)
                                                            Exit For
                                                        End If
                                                    Next
                                                Next
                                                m_Table.Rows.Add(RowIRead)
                                            End If
                                        Next
                                    Else
                                        ' No groups: rows come from policies and tags alone, and
                                        ' the GroupList column at 5 is never written.
                                        If item.Tags.Count > 0 Then
                                            For Each tag In item.Tags
                                                ' One row per policy and tag pair, with GroupList
                                                ' empty.
                                                Dim RowIRead As DataRow
                                                RowIRead = m_Table.NewRow()
                                                RowIRead(0) = item.Path
                                                RowIRead(1) = item.UserName
                                                RowIRead(2) = item.UserId
                                                RowIRead(3) = item.Arn
                                                RowIRead(4) = item.CreateDate
                                                RowIRead(6) = policy.PolicyName
                                                RowIRead(7) = policy.PolicyArn
                                                RowIRead(8) = tag

                                                'Add filename if selected.
                                                If m_AddFileName Then
                                                    Dim loc As Integer = 0
                                                    Dim dt As DataTable = m_StructuredTable
                                                    For i As Integer = 0 To dt.Rows.Count - 1
                                                        If dt.Rows(i)(0) = "DBFFileName" Then
                                                            loc = i
                                                            Exit For
                                                        End If
                                                    Next
                                                    RowIRead(loc) = Location
                                                End If

                                                'Add import date if selected.
                                                If m_AddImportDate Then
                                                    Dim loc As Integer = 0
                                                    Dim dt As DataTable = m_StructuredTable
                                                    For i As Integer = 0 To dt.Rows.Count - 1
                                                        If dt.Rows(i)(0) = "DBFImportDate" Then
                                                            loc = i
                                                            Exit For
                                                        End If
                                                    Next
                                                    RowIRead(loc) = DateTime.Now
                                                End If
                                                For i As Integer = 0 To Expressions.Count - 1
                                                    For j As Integer = 0 To m_Table.Columns.Count - 1
                                                        If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                            RowIRead(j) = Expressions(i)
                                                            Exit For
                                                        End If
                                                    Next
                                                Next
                                                m_Table.Rows.Add(RowIRead)
                                            Next
                                        Else
                                            ' Policies only: one row per attached policy, with
                                            ' GroupList and Tags left DBNull.
                                            Dim RowIRead As DataRow
                                            RowIRead = m_Table.NewRow()
                                            RowIRead(0) = item.Path
                                            RowIRead(1) = item.UserName
                                            RowIRead(2) = item.UserId
                                            RowIRead(3) = item.Arn
                                            RowIRead(4) = item.CreateDate
                                            RowIRead(6) = policy.PolicyName
                                            RowIRead(7) = policy.PolicyArn

                                            'Add filename if selected.
                                            If m_AddFileName Then
                                                Dim loc As Integer = 0
                                                Dim dt As DataTable = m_StructuredTable
                                                For i As Integer = 0 To dt.Rows.Count - 1
                                                    If dt.Rows(i)(0) = "DBFFileName" Then
                                                        loc = i
                                                        Exit For
                                                    End If
                                                Next
                                                RowIRead(loc) = Location
                                            End If

                                            'Add import date if selected.
                                            If m_AddImportDate Then
                                                Dim loc As Integer = 0
                                                Dim dt As DataTable = m_StructuredTable
                                                For i As Integer = 0 To dt.Rows.Count - 1
                                                    If dt.Rows(i)(0) = "DBFImportDate" Then
                                                        loc = i
                                                        Exit For
                                                    End If
                                                Next
                                                RowIRead(loc) = DateTime.Now
                                            End If
                                            For i As Integer = 0 To Expressions.Count - 1
                                                For j As Integer = 0 To m_Table.Columns.Count - 1
                                                    If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                        RowIRead(j) = Expressions(i)
                                                        Exit For
                                                    End If
                                                Next
                                            Next
                                            m_Table.Rows.Add(RowIRead)
                                        End If
                                    End If
                                Next
                            Else
                                ' No attached policies: groups and tags drive the rows, and
                                ' PolicyName and PolicyArn at 6 and 7 stay DBNull.
                                If item.GroupList.Count > 0 Then
                                    For Each list In item.GroupList
                                        If item.Tags.Count > 0 Then
                                            For Each tag In item.Tags
                                                ' One row per group and tag pair, without policy
                                                ' values.
                                                Dim RowIRead As DataRow
                                                RowIRead = m_Table.NewRow()
                                                RowIRead(0) = item.Path
                                                RowIRead(1) = item.UserName
                                                RowIRead(2) = item.UserId
                                                RowIRead(3) = item.Arn
                                                RowIRead(4) = item.CreateDate
                                                RowIRead(5) = list
                                                RowIRead(8) = tag

                                                'Add filename if selected.
                                                If m_AddFileName Then
                                                    Dim loc As Integer = 0
                                                    Dim dt As DataTable = m_StructuredTable
                                                    For i As Integer = 0 To dt.Rows.Count - 1
                                                        If dt.Rows(i)(0) = "DBFFileName" Then
                                                            loc = i
                                                            Exit For
                                                        End If
                                                    Next
                                                    RowIRead(loc) = Location
                                                End If

                                                'Add import date if selected.
                                                If m_AddImportDate Then
                                                    Dim loc As Integer = 0
                                                    Dim dt As DataTable = m_StructuredTable
                                                    For i As Integer = 0 To dt.Rows.Count - 1
                                                        If dt.Rows(i)(0) = "DBFImportDate" Then
                                                            loc = i
                                                            Exit For
                                                        End If
                                                    Next
                                                    RowIRead(loc) = DateTime.Now
                                                End If
                                                For i As Integer = 0 To Expressions.Count - 1
                                                    For j As Integer = 0 To m_Table.Columns.Count - 1
                                                        If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                            RowIRead(j) = Expressions(i)
                                                            Exit For
                                                        End If
                                                    Next
                                                Next
                                                m_Table.Rows.Add(RowIRead)
                                            Next
                                        Else
                                            ' Groups only: one row per group, with the policy and
                                            ' tag columns empty.
                                            Dim RowIRead As DataRow
                                            RowIRead = m_Table.NewRow()
                                            RowIRead(0) = item.Path
                                            RowIRead(1) = item.UserName
                                            RowIRead(2) = item.UserId
                                            RowIRead(3) = item.Arn
                                            RowIRead(4) = item.CreateDate
                                            RowIRead(5) = list

                                            'Add filename if selected.
                                            If m_AddFileName Then
                                                Dim loc As Integer = 0
                                                Dim dt As DataTable = m_StructuredTable
                                                For i As Integer = 0 To dt.Rows.Count - 1
                                                    If dt.Rows(i)(0) = "DBFFileName" Then
                                                        loc = i
                                                        Exit For
                                                    End If
                                                Next
                                                RowIRead(loc) = Location
                                            End If

                                            'Add import date if selected.
                                            If m_AddImportDate Then
                                                Dim loc As Integer = 0
                                                Dim dt As DataTable = m_StructuredTable
                                                For i As Integer = 0 To dt.Rows.Count - 1
                                                    If dt.Rows(i)(0) = "DBFImportDate" Then
                                                        loc = i
                                                        Exit For
                                                    End If
                                                Next
                                                RowIRead(loc) = DateTime.Now
                                            End If
                                            For i As Integer = 0 To Expressions.Count - 1
                                                For j As Integer = 0 To m_Table.Columns.Count - 1
                                                    If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                        RowIRead(j) = Expressions(i)
                                                        Exit For
                                                    End If
                                                Next
                                            Next
                                            m_Table.Rows.Add(RowIRead)
                                        End If
                                    Next
                                Else
                                    If item.Tags.Count > 0 Then
                                        For Each tag In item.Tags
                                            ' Tags only: one row per tag, with group and policy
                                            ' columns empty.
                                            Dim RowIRead As DataRow
                                            RowIRead = m_Table.NewRow()
                                            RowIRead(0) = item.Path
                                            RowIRead(1) = item.UserName
                                            RowIRead(2) = item.UserId
                                            RowIRead(3) = item.Arn
                                            RowIRead(4) = item.CreateDate
                                            RowIRead(8) = tag

                                            'Add filename if selected.
                                            If m_AddFileName Then
                                                Dim loc As Integer = 0
                                                Dim dt As DataTable = m_StructuredTable
                                                For i As Integer = 0 To dt.Rows.Count - 1
                                                    If dt.Rows(i)(0) = "DBFFileName" Then
                                                        loc = i
                                                        Exit For
                                                    End If
                                                Next
                                                RowIRead(loc) = Location
                                            End If

                                            'Add import date if selected.
                                            If m_AddImportDate Then
                                                Dim loc As Integer = 0
                                                Dim dt As DataTable = m_StructuredTable
                                                For i As Integer = 0 To dt.Rows.Count - 1
                                                    If dt.Rows(i)(0) = "DBFImportDate" Then
                                                        loc = i
                                                        Exit For
                                                    End If
                                                Next
                                                RowIRead(loc) = DateTime.Now
                                            End If
                                            For i As Integer = 0 To Expressions.Count - 1
                                                For j As Integer = 0 To m_Table.Columns.Count - 1
                                                    If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                        RowIRead(j) = Expressions(i)
                                                        Exit For
                                                    End If
                                                Next
                                            Next
                                            m_Table.Rows.Add(RowIRead)
                                        Next
                                    Else
                                        ' A user with no policies, groups or tags still produces
                                        ' one row holding just the identity columns 0 to 4.
                                        Dim RowIRead As DataRow
                                        RowIRead = m_Table.NewRow()
                                        RowIRead(0) = item.Path
                                        RowIRead(1) = item.UserName
                                        RowIRead(2) = item.UserId
                                        RowIRead(3) = item.Arn
                                        RowIRead(4) = item.CreateDate

                                        'Add filename if selected.
                                        If m_AddFileName Then
                                            Dim loc As Integer = 0
                                            Dim dt As DataTable = m_StructuredTable
                                            For i As Integer = 0 To dt.Rows.Count - 1
                                                If dt.Rows(i)(0) = "DBFFileName" Then
                                                    loc = i
                                                    Exit For
                                                End If
                                            Next
                                            RowIRead(loc) = Location
                                        End If

                                        'Add import date if selected.
                                        If m_AddImportDate Then
                                            Dim loc As Integer = 0
                                            Dim dt As DataTable = m_StructuredTable
                                            For i As Integer = 0 To dt.Rows.Count - 1
                                                If dt.Rows(i)(0) = "DBFImportDate" Then
                                                    loc = i
                                                    Exit For
                                                End If
                                            Next
                                            RowIRead(loc) = DateTime.Now
                                        End If
                                        For i As Integer = 0 To Expressions.Count - 1
                                            For j As Integer = 0 To m_Table.Columns.Count - 1
                                                If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                    RowIRead(j) = Expressions(i)
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                        m_Table.Rows.Add(RowIRead)
                                    End If
                                End If
                            End If
                        Next
                    Case = "GroupDetailList"
                        For Each item In x.GroupDetailList
                            ' Groups: rows are the product of AttachedManagedPolicies and
                            ' GroupPolicyList, and no column takes a value from the
                            ' GroupPolicyList entry, so 2 attached and 3 inline policies give 6
                            ' rows with each attached policy repeated three times.
                            If item.AttachedManagedPolicies.Count > 0 Then
                                If item.GroupPolicyList.Count > 0 Then
                                    For Each policy In item.AttachedManagedPolicies
                                        For Each list In item.GroupPolicyList
                                            Dim RowIRead As DataRow
                                            RowIRead = m_Table.NewRow()
                                            RowIRead(0) = item.Arn
                                            RowIRead(1) = item.CreateDate
                                            RowIRead(2) = item.GroupId
                                            RowIRead(3) = item.GroupName
                                            RowIRead(4) = item.Path
                                            RowIRead(5) = policy.PolicyArn
                                            RowIRead(6) = policy.PolicyName

                                            'Add filename if selected.
                                            If m_AddFileName Then
                                                Dim loc As Integer = 0
                                                Dim dt As DataTable = m_StructuredTable
                                                For i As Integer = 0 To dt.Rows.Count - 1
                                                    If dt.Rows(i)(0) = "DBFFileName" Then
                                                        loc = i
                                                        Exit For
                                                    End If
                                                Next
                                                RowIRead(loc) = Location
                                            End If

                                            'Add import date if selected.
                                            If m_AddImportDate Then
                                                Dim loc As Integer = 0
                                                Dim dt As DataTable = m_StructuredTable
                                                For i As Integer = 0 To dt.Rows.Count - 1
                                                    If dt.Rows(i)(0) = "DBFImportDate" Then
                                                        loc = i
                                                        Exit For
                                                    End If
                                                Next
                                                RowIRead(loc) = DateTime.Now
                                            End If
                                            For i As Integer = 0 To Expressions.Count - 1
                                                For j As Integer = 0 To m_Table.Columns.Count - 1
                                                    If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                        RowIRead(j) = Expressions(i)
                                                        Exit For
                                                    End If
                                                Next
                                            Next
                                            m_Table.Rows.Add(RowIRead)
                                        Next
                                    Next
                                Else
                                    ' Attached policies with no inline list: one row per attached
                                    ' policy.
                                    For Each policy In item.AttachedManagedPolicies
                                        Dim RowIRead As DataRow
                                        RowIRead = m_Table.NewRow()
                                        RowIRead(0) = item.Arn
                                        RowIRead(1) = item.CreateDate
                                        RowIRead(2) = item.GroupId
                                        RowIRead(3) = item.GroupName
                                        RowIRead(4) = item.Path
                                        RowIRead(5) = policy.PolicyArn
                                        RowIRead(6) = policy.PolicyName

                                        'Add filename if selected.
                                        If m_AddFileName Then
                                            Dim loc As Integer = 0
                                            Dim dt As DataTable = m_StructuredTable
                                            For i As Integer = 0 To dt.Rows.Count - 1
                                                If dt.Rows(i)(0) = "DBFFileName" Then
                                                    loc = i
                                                    Exit For
                                                End If
                                            Next
                                            RowIRead(loc) = Location
                                        End If

                                        'Add import date if selected.
                                        If m_AddImportDate Then
                                            Dim loc As Integer = 0
                                            Dim dt As DataTable = m_StructuredTable
                                            For i As Integer = 0 To dt.Rows.Count - 1
                                                If dt.Rows(i)(0) = "DBFImportDate" Then
                                                    loc = i
                                                    Exit For
                                                End If
                                            Next
                                            RowIRead(loc) = DateTime.Now
                                        End If
                                        For i As Integer = 0 To Expressions.Count - 1
                                            For j As Integer = 0 To m_Table.Columns.Count - 1
                                                If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                    RowIRead(j) = Expressions(i)
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                        m_Table.Rows.Add(RowIRead)
                                    Next
                                End If
                            Else
                                ' Inline list with no attached policies: one row per inline entry,
                                ' with PolicyArn and PolicyName at 5 and 6 empty.
                                If item.GroupPolicyList.Count > 0 Then
                                    For Each list In item.GroupPolicyList
                                        Dim RowIRead As DataRow
                                        RowIRead = m_Table.NewRow()
                                        RowIRead(0) = item.Arn
                                        RowIRead(1) = item.CreateDate
                                        RowIRead(2) = item.GroupId
                                        RowIRead(3) = item.GroupName
                                        RowIRead(4) = item.Path


                                        'Add filename if selected.
                                        If m_AddFileName Then
                                            Dim loc As Integer = 0
                                            Dim dt As DataTable = m_StructuredTable
                                            For i As Integer = 0 To dt.Rows.Count - 1
                                                If dt.Rows(i)(0) = "DBFFileName" Then
                                                    loc = i
                                                    Exit For
                                                End If
                                            Next
                                            RowIRead(loc) = Location
                                        End If

                                        'Add import date if selected.
                                        If m_AddImportDate Then
                                            Dim loc As Integer = 0
                                            Dim dt As DataTable = m_StructuredTable
                                            For i As Integer = 0 To dt.Rows.Count - 1
                                                If dt.Rows(i)(0) = "DBFImportDate" Then
                                                    loc = i
                                                    Exit For
                                                End If
                                            Next
                                            RowIRead(loc) = DateTime.Now
                                        End If
                                        For i As Integer = 0 To Expressions.Count - 1
                                            For j As Integer = 0 To m_Table.Columns.Count - 1
                                                If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                    RowIRead(j) = Expressions(i)
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                        m_Table.Rows.Add(RowIRead)
                                    Next
                                Else
                                    ' A group with neither list still produces one row of its five
                                    ' identity columns.
                                    Dim RowIRead As DataRow
                                    RowIRead = m_Table.NewRow()
                                    RowIRead(0) = item.Arn
                                    RowIRead(1) = item.CreateDate
                                    RowIRead(2) = item.GroupId
                                    RowIRead(3) = item.GroupName
                                    RowIRead(4) = item.Path

                                    'Add filename if selected.
                                    If m_AddFileName Then
                                        Dim loc As Integer = 0
                                        Dim dt As DataTable = m_StructuredTable
                                        For i As Integer = 0 To dt.Rows.Count - 1
                                            If dt.Rows(i)(0) = "DBFFileName" Then
                                                loc = i
                                                Exit For
                                            End If
                                        Next
                                        RowIRead(loc) = Location
                                    End If

                                    'Add import date if selected.
                                    If m_AddImportDate Then
                                        Dim loc As Integer = 0
                                        Dim dt As DataTable = m_StructuredTable
                                        For i As Integer = 0 To dt.Rows.Count - 1
                                            If dt.Rows(i)(0) = "DBFImportDate" Then
                                                loc = i
                                                Exit For
                                            End If
                                        Next
                                        RowIRead(loc) = DateTime.Now
                                    End If
                                    For i As Integer = 0 To Expressions.Count - 1
                                        For j As Integer = 0 To m_Table.Columns.Count - 1
                                            If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                RowIRead(j) = Expressions(i)
                                                Exit For
                                            End If
                                        Next
                                    Next
                                    m_Table.Rows.Add(RowIRead)
                                End If
                            End If
                        Next
                    Case = "RoleDetailList"
                        For Each item In x.RoleDetailList
                                ' Roles nest inline policies (RolePolicyList), their statements
                                ' and each statement's actions. Only the first
                                ' AssumeRolePolicyDocument statement fills columns 6 to 8,
                                ' InstanceProfileList at 9 is written as an empty string rather
                                ' than DBNull, and RoleLastUsed fills 18 and 19 in every row.
                                If item.RolePolicyList.Count > 0 Then
                                    For Each policy In item.RolePolicyList
                                        If policy.PolicyDocument.Statement.Count > 0 Then
                                            For Each state In policy.PolicyDocument.Statement
                                                If state.Action.Count > 0 Then
                                                    For Each action In state.Action
                                                        ' One row per inline policy, statement and action,
                                                        ' with the action at column 14.
                                                        Dim RowIRead As DataRow
                                                        RowIRead = m_Table.NewRow()
                                                        RowIRead(0) = item.Path
                                                        RowIRead(1) = item.RoleName
                                                        RowIRead(2) = item.RoleId
                                                        RowIRead(3) = item.Arn
                                                        RowIRead(4) = item.CreateDate
                                                        RowIRead(5) = item.AssumeRolePolicyDocument.Version
                                                        ' Columns 6 to 8 are filled only when the trust
                                                        ' policy has a statement; otherwise they stay
                                                        ' DBNull.
                                                        If item.AssumeRolePolicyDocument.Statement.Count > 0 Then
                                                            RowIRead(6) = item.AssumeRolePolicyDocument.Statement(0).Effect
                                                            RowIRead(7) = item.AssumeRolePolicyDocument.Statement(0).Principal.Service
                                                            RowIRead(8) = item.AssumeRolePolicyDocument.Statement(0).Action
                                                        End If
                                                        RowIRead(9) = ""
                                                        RowIRead(10) = policy.PolicyName
                                                        RowIRead(11) = policy.PolicyDocument.Version
                                                        RowIRead(12) = state.Sid
                                                        RowIRead(13) = state.Effect
                                                        RowIRead(14) = action
                                                        RowIRead(15) = state.Resource
                                                        RowIRead(18) = item.RoleLastUsed.LastUsedDate
                                                        RowIRead(19) = item.RoleLastUsed.Region

                                                        'Add filename if selected.
                                                        If m_AddFileName Then
                                                            Dim loc As Integer = 0
                                                            Dim dt As DataTable = m_StructuredTable
                                                            For i As Integer = 0 To dt.Rows.Count - 1
                                                                If dt.Rows(i)(0) = "DBFFileName" Then
                                                                    loc = i
                                                                    Exit For
                                                                End If
                                                            Next
                                                            RowIRead(loc) = Location
                                                        End If

                                                        'Add import date if selected.
                                                        If m_AddImportDate Then
                                                            Dim loc As Integer = 0
                                                            Dim dt As DataTable = m_StructuredTable
                                                            For i As Integer = 0 To dt.Rows.Count - 1
                                                                If dt.Rows(i)(0) = "DBFImportDate" Then
                                                                    loc = i
                                                                    Exit For
                                                                End If
                                                            Next
                                                            RowIRead(loc) = DateTime.Now
                                                        End If
                                                        For i As Integer = 0 To Expressions.Count - 1
                                                            For j As Integer = 0 To m_Table.Columns.Count - 1
                                                                If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                                    RowIRead(j) = Expressions(i)
                                                                    Exit For
                                                                End If
                                                            Next
                                                        Next
                                                        m_Table.Rows.Add(RowIRead)
                                                    Next
                                                Else
                                                    ' A statement with no actions still gives one row,
                                                    ' with the action column at 14 left DBNull.
                                                    Dim RowIRead As DataRow
                                                    RowIRead = m_Table.NewRow()
                                                    RowIRead(0) = item.Path
                                                    RowIRead(1) = item.RoleName
                                                    RowIRead(2) = item.RoleId
                                                    RowIRead(3) = item.Arn
                                                    RowIRead(4) = item.CreateDate
                                                    RowIRead(5) = item.AssumeRolePolicyDocument.Version
                                                    If item.AssumeRolePolicyDocument.Statement.Count > 0 Then
                                                        RowIRead(6) = item.AssumeRolePolicyDocument.Statement(0).Effect
                                                        RowIRead(7) = item.AssumeRolePolicyDocument.Statement(0).Principal.Service
                                                        RowIRead(8) = item.AssumeRolePolicyDocument.Statement(0).Action
                                                    End If
                                                    RowIRead(9) = ""
                                                    RowIRead(10) = policy.PolicyName
                                                    RowIRead(11) = policy.PolicyDocument.Version
                                                    RowIRead(12) = state.Sid
                                                    RowIRead(13) = state.Effect
                                                    RowIRead(15) = state.Resource
                                                    RowIRead(18) = item.RoleLastUsed.LastUsedDate
                                                    RowIRead(19) = item.RoleLastUsed.Region

                                                    'Add filename if selected.
                                                    If m_AddFileName Then
                                                        Dim loc As Integer = 0
                                                        Dim dt As DataTable = m_StructuredTable
                                                        For i As Integer = 0 To dt.Rows.Count - 1
                                                            If dt.Rows(i)(0) = "DBFFileName" Then
                                                                loc = i
                                                                Exit For
                                                            End If
                                                        Next
                                                        RowIRead(loc) = Location
                                                    End If

                                                    'Add import date if selected.
                                                    If m_AddImportDate Then
                                                        Dim loc As Integer = 0
                                                        Dim dt As DataTable = m_StructuredTable
                                                        For i As Integer = 0 To dt.Rows.Count - 1
                                                            If dt.Rows(i)(0) = "DBFImportDate" Then
                                                                loc = i
                                                                Exit For
                                                            End If
                                                        Next
                                                        RowIRead(loc) = DateTime.Now
                                                    End If
                                                    For i As Integer = 0 To Expressions.Count - 1
                                                        For j As Integer = 0 To m_Table.Columns.Count - 1
                                                            If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                                RowIRead(j) = Expressions(i)
                                                                Exit For
                                                            End If
                                                        Next
                                                    Next
                                                    m_Table.Rows.Add(RowIRead)
                                                End If
                                            Next
                                        Else
                                            ' An inline policy with no statements gives one row,
                                            ' with the statement columns 12 to 15 left DBNull and
                                            ' no expression values written.
                                            Dim RowIRead As DataRow
                                            RowIRead = m_Table.NewRow()
                                            RowIRead(0) = item.Path
                                            RowIRead(1) = item.RoleName
                                            RowIRead(2) = item.RoleId
                                            RowIRead(3) = item.Arn
                                            RowIRead(4) = item.CreateDate
                                            RowIRead(5) = item.AssumeRolePolicyDocument.Version
                                            If item.AssumeRolePolicyDocument.Statement.Count > 0 Then
                                                RowIRead(6) = item.AssumeRolePolicyDocument.Statement(0).Effect
                                                RowIRead(7) = item.AssumeRolePolicyDocument.Statement(0).Principal.Service
                                                RowIRead(8) = item.AssumeRolePolicyDocument.Statement(0).Action
                                            End If
                                            RowIRead(9) = ""
                                            RowIRead(10) = policy.PolicyName
                                            RowIRead(11) = policy.PolicyDocument.Version
                                            RowIRead(18) = item.RoleLastUsed.LastUsedDate
                                            RowIRead(19) = item.RoleLastUsed.Region

                                            'Add filename if selected.
                                            If m_AddFileName Then
                                                Dim loc As Integer = 0
                                                Dim dt As DataTable = m_StructuredTable
                                                For i As Integer = 0 To dt.Rows.Count - 1
                                                    If dt.Rows(i)(0) = "DBFFileName" Then
                                                        loc = i
                                                        Exit For
                                                    End If
                                                Next
                                                RowIRead(loc) = Location
                                            End If

                                            'Add import date if selected.
                                            If m_AddImportDate Then
                                                Dim loc As Integer = 0
                                                Dim dt As DataTable = m_StructuredTable
                                                For i As Integer = 0 To dt.Rows.Count - 1
                                                    If dt.Rows(i)(0) = "DBFImportDate" Then
                                                        loc = i
                                                        Exit For
                                                    End If
                                                Next
                                                RowIRead(loc) = DateTime.Now
                                            End If
                                            m_Table.Rows.Add(RowIRead)
                                        End If
                                    Next
                                Else
                                    ' A role with no inline policies gives one row carrying only
                                    ' its identity, trust policy and last-used values.
                                    Dim RowIRead As DataRow
                                    RowIRead = m_Table.NewRow()
                                    RowIRead(0) = item.Path
                                    RowIRead(1) = item.RoleName
                                    RowIRead(2) = item.RoleId
                                    RowIRead(3) = item.Arn
                                    RowIRead(4) = item.CreateDate
                                    RowIRead(5) = item.AssumeRolePolicyDocument.Version
                                    If item.AssumeRolePolicyDocument.Statement.Count > 0 Then
                                        RowIRead(6) = item.AssumeRolePolicyDocument.Statement(0).Effect
                                        RowIRead(7) = item.AssumeRolePolicyDocument.Statement(0).Principal.Service
                                        RowIRead(8) = item.AssumeRolePolicyDocument.Statement(0).Action
                                    End If
                                    RowIRead(9) = ""

                                    RowIRead(18) = item.RoleLastUsed.LastUsedDate
                                    RowIRead(19) = item.RoleLastUsed.Region

                                    'Add filename if selected.
                                    If m_AddFileName Then
                                        ' This branch finds the added columns through
                                        ' AddedFieldIndex, which returns -1 and skips the write
                                        ' when the name is absent.
                                        Dim loc As Integer = AddedFieldIndex("DBFFileName")
                                        If loc >= 0 Then RowIRead(loc) = Location
                                    End If

                                    'Add import date if selected.
                                    If m_AddImportDate Then
                                        Dim loc As Integer = AddedFieldIndex("DBFImportDate")
                                        If loc >= 0 Then RowIRead(loc) = DateTime.Now
                                    End If
                                    For i As Integer = 0 To Expressions.Count - 1
                                        For j As Integer = 0 To m_Table.Columns.Count - 1
                                            If m_Table.Columns.Item(j).ColumnName = Expressions(i) Then
                                                RowIRead(j) = Expressions(i)
                                                Exit For
                                            End If
                                        Next
                                    Next
                                    m_Table.Rows.Add(RowIRead)
                                End If
                        Next
                End Select
            End If

            Dim results As New DataSet

            ' Only search imports filter, sort, trim and reorder; the plain import keeps every
            ' structure column and row.
            If OnSearch Then
                Try
                    ' A bad filter or sort is only logged, and the unfiltered table is kept.
                    DVDetails = New DataView(m_Table)
                    DVDetails.RowFilter = ExpressionFilterStatement
                    DVDetails.Sort = GlobalVars.ClientSideSortStatement
                    m_Table = DVDetails.ToTable()
                Catch ex As Exception
                    WriteLog(ProcessID, "", "Error applying filter: " & ExpressionFilterStatement & ". " & ex.Message, False, "CreateTable", "Error", 50654, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End Try

                ' Marks columns that match no report field, with Expression fields matched through
                ' their @EX column names.
                Dim diff As New List(Of String)
                For Each column As DataColumn In m_Table.Columns
                    Dim text As Boolean = False
                    For i As Integer = 0 To ViewInf.ReportFields.Count - 1
                        If ViewInf.ReportFields.Item(i).Type = "Expression" Then
                            If column.ColumnName <> "@EX" & ViewInf.ReportFields.Item(i).Field Then
                                Continue For
                            End If
                            text = True
                            Exit For
                        Else
                            If column.ColumnName = ViewInf.ReportFields.Item(i).Field Then
                                text = True
                                Exit For
                            End If
                        End If
                    Next
                    If text = False Then
                        diff.Add(column.ColumnName)
                    End If
                    text = False
                Next

                ' Removed after the scan because changing Columns inside the For Each over it
                ' would break the enumeration.
                For i As Integer = 0 To diff.Count - 1
                    m_Table.Columns.Remove(diff.Item(i))
                Next

                ' Expression columns are placed at their report-field positions first, then the
                ' other fields, giving the view's column order.
                For i As Integer = 0 To Expressions.Count - 1
                    m_Table.Columns.Item(Expressions(i)).SetOrdinal(ExpressionLocs(i))
                Next
                For i As Integer = 0 To ViewInf.ReportFields.Count - 1
                    If ViewInf.ReportFields.Item(i).Type <> "Expression" Then
                        m_Table.Columns.Item(ViewInf.ReportFields.Item(i).Field).SetOrdinal(i)
                    End If
                Next
            End If

        Catch ex As Exception
            GlobalVars.DataFileToTableError = "Error importing file: " & Location & ".  Import failed on line: " & a & ". " & ex.Message
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error importing file: " & Location & ".  Import failed on line: " & a & ". " & ex.Message, False, "CreateTable", "Error", 50510, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Search import: the same source handling as the parameterless overload, but through the
    ''' search CreateTable overload and CreateJSONTable with OnSearch True, so the result is
    ''' filtered, sorted and shaped to the current view. It does not reset the length list, which
    ''' these search paths do not use. Afterwards a copy of Table is stored on the selected
    ''' connection's DataFileInfo when both exist.
    ''' </summary>
    Public Sub ImportFileToTable(ImportForSearch As Boolean, Optional AddUsage As Boolean = False)

        Try
            If m_Templates <> "" Then
                WriteLog(ProcessID, "", "Template used: " & m_Templates, False, "GetLines", "Info", 50211, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                Dim Tables As List(Of DataTable) = TemplateProcessing.ProcessTemplates(m_Templates, m_MaxColLength,
                                                                                       m_IncludeHeaders, m_FileSelection,
                                                                                       m_Location, m_Locations, m_Directory,
                                                                                       m_Delimited, m_Delimiter,
                                                                                       m_StructuredTable, m_AddFileName,
                                                                                       m_AddImportDate)
                m_Table = Tables(0)
                m_StructuredTable = Tables(1)
            Else
                ' Assigned before the template check is passed, so even a FileSelection that
                ' matches no branch leaves Table empty rather than holding the previous import.
                m_Table = New DataTable
                Dim starter As Integer = 0
                If m_IncludeHeaders Then
                    starter = 1
                End If
                Select Case m_FileSelection
                    Case = "Single"
                        m_Table = New DataTable
                        If m_JSONFile Then
                            CreateJSONTable(m_Location, True)
                        Else
                            CreateTable(GetLines(m_Location), starter, m_Location, True)
                        End If
                    Case = "Multi"
                        Dim mainTable As New DataTable
                        Dim tempTable As New DataTable
                        Dim sourceFiles As List(Of String) = GetSourceFiles()
                        If sourceFiles.Count = 0 Then Throw New InvalidOperationException("No source file was selected.")
                        ' Files are built and merged as in the plain import; the merge matches
                        ' columns by name, and the per-file trimming leaves every file with the
                        ' view's columns.
                        For i As Integer = 0 To sourceFiles.Count - 1
                            m_Table = New DataTable
                            If i = 0 Then
                                CreateTable(GetLines(sourceFiles(i)), starter, sourceFiles(i), True)
                                mainTable = m_Table.Copy
                            Else
                                CreateTable(GetLines(sourceFiles(i)), starter, sourceFiles(i), True)
                                mainTable.Merge(m_Table)
                            End If
                        Next
                        m_Table = mainTable.Copy
                    Case = "Directory"
                        m_Table = New DataTable
                        Dim di As New DirectoryInfo(m_Directory)
                        Dim aryFi As FileInfo() = di.GetFiles()
                        Dim fi As FileInfo
                        Dim mainTable As New DataTable
                        Dim tempTable As New DataTable
                        Dim c As Integer = 0
                        For Each fi In aryFi
                            m_Table = New DataTable
                            If c = 0 Then
                                CreateTable(GetLines(fi.FullName), starter, fi.FullName, True)
                                mainTable = m_Table.Copy
                            Else
                                CreateTable(GetLines(fi.FullName), starter, fi.FullName, True)
                                mainTable.Merge(m_Table)
                            End If
                            c += 1
                        Next
                        m_Table = mainTable.Copy
                End Select
            End If

            ' Stores a copy, so later changes to Table do not alter the connection's table, and
            ' the lookup is repeated so either part being Nothing skips the store.
            If AppConnections.ReturnConnection(AppConnections.SelectedConnection) IsNot Nothing Then
                If AppConnections.ReturnConnection(AppConnections.SelectedConnection).DataFileInfo IsNot Nothing Then
                    AppConnections.ReturnConnection(AppConnections.SelectedConnection).DataFileInfo.Table = m_Table.Copy()
                End If
            End If
        Catch ex As Exception
            ' Reports failures outside the CreateTable calls against Location, as the plain import
            ' does.
            DataFileToTableError = "Error importing file: " & Location & "." & ex.Message
            WriteLog(ProcessID, "", "Error importing file: " & Location & "." & ex.Message, False, "ImportFileToTable", "Error", 51920, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Loads only the Location file into a table of text columns, ignoring FileSelection, JSON mode
    ''' and templates. Header names are used as written, the structure supplies untyped names, empty
    ''' fields stay empty strings, and no lengths are recorded. Failures are logged with the count
    ''' of rows added but, unlike the other imports, not written to DataFileToTableError.
    ''' </summary>
    Public Sub ImportFileToTableForAppend()
        Dim c As Integer = 0
        Try
            m_Table = New DataTable
            Dim Lines As List(Of String())
            Dim starter As Integer = 0
            If m_IncludeHeaders Then
                starter = 1
            End If

            ' The whole file is loaded first; an empty file makes Lines.First throw, which the
            ' Catch logs.
            Lines = GetLines(m_Location)
            Dim numColumns As Integer = Lines.First.Length
            'Get any column headers.
            Dim headerrow As String() = Lines.Item(0)

            ' Structure columns are created without a type, so every value is held as text.
            If m_StructuredTable IsNot Nothing AndAlso m_StructuredTable.Rows.Count > 0 Then
                For i As Integer = 0 To m_StructuredTable.Rows.Count - 1
                    'Create table from structured table.
                    m_Table.Columns.Add(New DataColumn(m_StructuredTable.Rows(i)(0)))
                Next
            Else
                For i As Integer = 0 To numColumns - 1
                    Dim colname As String = ""
                    '********************************************************************************************************
                    'Set column name if headers included in file.
                    If m_IncludeHeaders Then
                        colname = headerrow(i)
                    Else
                        colname = "Column_" & i
                    End If
                    m_Table.Columns.Add(New DataColumn(colname, GetType(String)))
                Next
            End If


            For h As Integer = starter To Lines.Count - 1
                Dim sel As String() = Lines.Item(h)
                Dim RowIRead As DataRow
                RowIRead = m_Table.NewRow()

                ' Positional assignment: more fields than columns throws, and fewer leave the
                ' trailing cells DBNull.
                RowIRead.ItemArray = sel

                'Add filename if selected.
                If m_AddFileName Then
                    ' Same added-column lookup as CreateTable: -1 skips the write, and the value
                    ' written is always the Location path.
                    Dim location As Integer = AddedFieldIndex("DBFFileName")
                    If location >= 0 Then RowIRead(location) = m_Location
                End If

                'Add import date if selected.
                If m_AddImportDate Then
                    Dim location As Integer = AddedFieldIndex("DBFImportDate")
                    If location >= 0 Then RowIRead(location) = DateTime.Now
                End If

                m_Table.Rows.Add(RowIRead)
                c = c + 1
            Next
        Catch ex As Exception
            WriteLog(ProcessID, "", "Error importing file: " & m_Location & ".  Import failed on line: " & c & ". " & ex.Message, False, "ImportFileToTable", "Error", 50110, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Classifies one sample value for the search CreateTable overload: anything Decimal.TryParse
    ''' accepts, such as 12 or 3.5, is Decimal, then text Date.TryParse accepts is Date, and
    ''' everything else, blanks included, is String. Both parses use the current culture, and this
    ''' never returns Bit.
    ''' </summary>
    Private Function ReturnDatatype(Value As String) As String
        Try
            Dim result As Decimal
            If Decimal.TryParse(Value, result) Then
                Return "Decimal"
            End If
            Dim resultDate As Date
            If Date.TryParse(Value, resultDate) Then
                Return "Date"
            End If
        Catch ex As Exception
        End Try
        Return "String"
    End Function
#End Region

End Class
