' Holds the settings for one import source (a single delimited or fixed-width text file, a list of
' such files, every file in a folder, or one JSON file) and reads it into a DataTable. The public
' entry points are the two ImportFileToTable overloads and ImportFileToTableForAppend. They read
' text through ReadFileRecords or File.ReadAllLines, or JSON through ImportJSONFile.
' ImportRecordsToTable or ImportJSONFile then builds columns, either from the optional structure
' table or by guessing types from the first data record, and fills m_Table, which later imports
' replace. Several setters flip other properties' Browsable flags through reflection, so a
' property grid lists only the options that apply. Option Compare Text makes every = and Select
' Case string test here case-insensitive, and import errors are logged rather than rethrown, so a
' failed import leaves an empty or partly filled table.
Option Compare Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Reflection
Imports Newtonsoft.Json

Namespace VDM
''' <summary>
''' Its properties double as the state the import methods read: those methods use the backing fields
''' directly rather than taking arguments. So Delimited, Delimiter, IncludeHeaders, the structure
''' and the location fields must be set before an import is called. Results are left in Table,
''' StructuredTable and MaxColLength.
''' </summary>
Public Class FileTable
    Private m_Location As String
    ''' <summary>
    ''' Holds either a literal delimiter or the resource word for tab. The readers overwrite it with
    ''' a real tab character the first time they see the word.
    ''' </summary>
    Private m_Delimiter As String
    Private m_Type As String
    Private m_IncludeHeaders As Boolean
    ''' <summary>
    ''' Import paths assign a new DataTable here rather than clearing the existing one, so a
    ''' reference taken before an import keeps the earlier data.
    ''' </summary>
    Private m_Table As DataTable
    Private m_Name As String
    Private m_RefreshOnViewSearch As Boolean
    ''' <summary>
    ''' Optional column layout. Each row describes one output column in order: the name is in column
    ''' 0, a type string is in column 1, and for fixed-width files an integer width is in column 2.
    ''' In the search and JSON paths, the part of the type string before the first
    ''' My.Resources.DelimString picks the .NET type. When the table has rows it replaces type
    ''' guessing, and row positions double as column positions.
    ''' </summary>
    Private m_StruturedTable As DataTable
    Private m_AddImportDate As Boolean
    Private m_AddFileName As Boolean
    Private m_FiedsEnclosed As Boolean
    ''' <summary>
    ''' Holds one slot per table column with the longest value length seen in that column by the
    ''' non-search ImportRecordsToTable. A column containing an empty cell never drops below 10.
    ''' </summary>
    Private m_MaxColLength As New List(Of Integer)
    ''' <summary>
    ''' Chooses between delimited and fixed-width parsing in ReadFileRecords. Together with
    ''' m_Template it also drives the Browsable flags written by the Template and Delimited setters.
    ''' </summary>
    Private m_Delimited As Boolean
    ''' <summary>
    ''' An empty value means no template. VB string comparison also treats Nothing as equal to an
    ''' empty string. Any other value sends both ImportFileToTable overloads to
    ''' TemplateImport.ImportTemplateFiles instead of the local readers.
    ''' </summary>
    Private m_Templates As String = ""
    Private m_Template As Boolean
    ''' <summary>
    ''' The field initializer does not run the FileSelection setter, so the starting Browsable flags
    ''' come from the attributes. Those show Location and hide Locations and Directory, which
    ''' already matches a single-file selection.
    ''' </summary>
    Private m_FileSelection As String = My.Resources.SingleFile
    ''' <summary>
    ''' Used only by the multiple-files selection. Entries that are blank or whitespace are skipped
    ''' during import.
    ''' </summary>
    Private m_Locations As String()
    Private m_Directory As String
    Private m_TemplateType As String
    ''' <summary>
    ''' The three JSON selectors are matched in nested Select Case blocks in ImportJSONFile: type,
    ''' then command, then selection. A combination that matches none of them adds no rows.
    ''' </summary>
    Private m_JSONType As String
    Private m_JSONAWSCommand As String
    Private m_JSON As Boolean
    Private m_JSONSelection As String
    ''' <summary>
    ''' Returns or sets if the import file is a JSON file.
    ''' </summary>
    <Browsable(False)>
    Public Property JSONFile As Boolean
        Get
            ' When true, a single-file import goes to ImportJSONFile instead of ReadFileRecords.
            ' The multiple-file and directory paths do not read this flag.
            Return m_JSON
        End Get
        Set(value As Boolean)
            m_JSON = value
        End Set
    End Property
    ''' <summary>
    ''' This option determines what fields to display for a file.
    ''' </summary>
    ''' <returns></returns>
    <DisplayName("Type"), Browsable(False), TypeConverter(GetType(Globals.JSONTypes)), CategoryAttribute("JSON")>
    Public Property JSONType() As String
        Get
            Return m_JSONType
        End Get
        Set(value As String)
            m_JSONType = value
            ' The descriptor is looked up on the type, not on this instance, so the
            ' BrowsableAttribute object changed below belongs to the type's shared metadata. The
            ' change therefore affects how a property grid lists JSONSelection for any FileTable.
            ' If no property has the name held in My.Resources.JSONSelection, the indexer returns
            ' Nothing and the next line throws.
            Dim bvx As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.JSONSelection)
            Dim bvxAttributes As BrowsableAttribute = CType(bvx.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            ' BrowsableAttribute exposes no setter, so its non-public instance field, named by
            ' My.Resources.browsable, is fetched by reflection and written directly. If GetField
            ' finds no such field it returns Nothing, and the SetValue call below throws
            ' NullReferenceException.
            Dim isBrowsable As FieldInfo = bvxAttributes.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            ' Only a value matching My.Resources.AWS makes JSONSelection visible, and the match is
            ' case-insensitive under Option Compare Text. Every other value hides it again, so
            ' switching back and forth toggles the property each time.
            Select Case m_JSONType
                Case My.Resources.AWS
                    isBrowsable.SetValue(bvxAttributes, True)
                Case Else
                    isBrowsable.SetValue(bvxAttributes, False)
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets if the import file is from AWS and the command to use.
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False), TypeConverter(GetType(Globals.JSONAWSCommands)), CategoryAttribute("AWS"), DisplayName("Command")>
    Public Property JSONAWSCommand() As String
        Get
            ' Read only by ImportJSONFile. There the sole command branch is
            ' My.Resources.IAM_ListUsers, and the user, group and role selections all sit inside
            ' that one branch.
            Return m_JSONAWSCommand
        End Get
        Set(value As String)
            m_JSONAWSCommand = value
        End Set
    End Property
    ''' <summary>
    ''' This option determines what fields to display for a file.
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)>
    Public Property JSONSelection() As String
        Get
            ' Picks which list of the deserialized template becomes rows. It is matched against
            ' the ListUsers_User, ListGroups_Group and ListRoles_Role resources, the same
            ' resources that name the cases in AWSStructure, so one value both shapes the
            ' structure and drives the filling code.
            Return m_JSONSelection
        End Get
        Set(value As String)
            m_JSONSelection = value
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets the template type to be viewed
    ''' </summary>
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
    ''' The full path of the import file.
    ''' </summary>
    <DisplayName("File"), Editor(GetType(System.Windows.Forms.Design.FileNameEditor), GetType(System.Drawing.Design.UITypeEditor)), Browsable(True), CategoryAttribute("File Options")>
    Public Property Location() As String
        Get
            ' This single path is used by the single-file selection and by
            ' ImportFileToTableForAppend. The catch blocks of both ImportFileToTable overloads
            ' also put it in their error message, whatever the selection.
            Return m_Location
        End Get
        Set(value As String)
            m_Location = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the locations of the import files.
    ''' </summary>
    ''' <returns></returns>
    <Editor(GetType(FileNamesEditor), GetType(System.Drawing.Design.UITypeEditor)), Browsable(False), CategoryAttribute("File Options"), DisplayName("Files")>
    Public Property Locations() As String()
        Get
            Return m_Locations
        End Get
        Set(value As String())
            m_Locations = value
        End Set
    End Property
    ''' <summary>
    ''' The directory of files to import.
    ''' </summary>
    <Browsable(False), Editor(GetType(FolderSelectionEditor), GetType(System.Drawing.Design.UITypeEditor)), CategoryAttribute("File Options"), DisplayName("File Directory")>
    Public Property Directory() As String
        Get
            ' For the directory selection, every file directly inside this folder is imported.
            ' Subfolders are not searched, because GetFiles is called without a search option.
            Return m_Directory
        End Get
        Set(value As String)
            m_Directory = value
        End Set
    End Property
    ''' <summary>
    ''' The selection if one or more files is being imported.
    ''' </summary>
    ''' <returns></returns>
    <DisplayName("File Selection"), TypeConverter(GetType(Globals.FileSelection)), CategoryAttribute("File Options")>
    Public Property FileSelection As String
        Get
            Return m_FileSelection
        End Get
        Set(value As String)
            m_FileSelection = value
            ' Descriptors for Location, Locations and Directory are looked up by their resource
            ' names. As in the JSONType setter, the Browsable field being written is shared by the
            ' type, and a missing property or field makes the later SetValue calls throw.
            Dim bvx As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.Location)
            Dim bvxAttributes As BrowsableAttribute = CType(bvx.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable As FieldInfo = bvxAttributes.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim bvx2 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.Locations)
            Dim bvxAttributes2 As BrowsableAttribute = CType(bvx2.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable2 As FieldInfo = bvxAttributes2.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim bvx3 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.Directory)
            Dim bvxAttributes3 As BrowsableAttribute = CType(bvx3.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable3 As FieldInfo = bvxAttributes3.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            ' Each recognised selection shows exactly one of Location, Locations and Directory.
            ' For example, MultipleFiles sets the three flags to False, True and False, so only
            ' the Files editor appears. A value matching none of the three cases leaves all three
            ' flags as they were.
            Select Case m_FileSelection
                Case My.Resources.SingleFile
                    isBrowsable.SetValue(bvxAttributes, True)
                    isBrowsable2.SetValue(bvxAttributes2, False)
                    isBrowsable3.SetValue(bvxAttributes3, False)
                Case My.Resources.MultipleFiles
                    isBrowsable.SetValue(bvxAttributes, False)
                    isBrowsable2.SetValue(bvxAttributes2, True)
                    isBrowsable3.SetValue(bvxAttributes3, False)

                Case My.Resources.Directory
                    isBrowsable.SetValue(bvxAttributes, False)
                    isBrowsable2.SetValue(bvxAttributes2, False)
                    isBrowsable3.SetValue(bvxAttributes3, True)
            End Select
        End Set
    End Property
    ''' <summary>
    ''' If the file is being used as a template or not.
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)>
    Public Property Template As Boolean
        Get
            Return m_Template
        End Get
        Set(value As Boolean)
            m_Template = value
            ' The Template and Delimited setters run the same block below, which recomputes all
            ' five flags from both m_Template and m_Delimited. Whichever setter runs last
            ' therefore leaves the grid consistent with both fields, whatever order they are
            ' assigned in.
            Dim bvx As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.Delimited)
            Dim bvxAttributes As BrowsableAttribute = CType(bvx.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable As FieldInfo = bvxAttributes.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim bvx2 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.IncludeHeaders)
            Dim bvxAttributes2 As BrowsableAttribute = CType(bvx2.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable2 As FieldInfo = bvxAttributes2.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim bvx3 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.FieldsEnclosedInQuotes)
            Dim bvxAttributes3 As BrowsableAttribute = CType(bvx3.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable3 As FieldInfo = bvxAttributes3.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim bvx5 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.Template_Option)
            Dim bvxAttributes5 As BrowsableAttribute = CType(bvx5.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable5 As FieldInfo = bvxAttributes5.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim bvx4 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.Template_Delimiter)
            Dim bvxAttributes4 As BrowsableAttribute = CType(bvx4.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable4 As FieldInfo = bvxAttributes4.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            ' A template hides the Delimited, IncludeHeaders, FieldsEnclosedInQuotes and
            ' Template_Option properties, and a non-template shows all four again.
            If m_Template Then
                isBrowsable3.SetValue(bvxAttributes3, False)
                isBrowsable2.SetValue(bvxAttributes2, False)
                isBrowsable.SetValue(bvxAttributes, False)
                isBrowsable5.SetValue(bvxAttributes5, False)
            Else
                isBrowsable3.SetValue(bvxAttributes3, True)
                isBrowsable2.SetValue(bvxAttributes2, True)
                isBrowsable.SetValue(bvxAttributes, True)
                isBrowsable5.SetValue(bvxAttributes5, True)
            End If

            ' The Template_Delimiter property is shown exactly when the file is delimited,
            ' independent of the template flag. For example, Template True with m_Delimited True
            ' hides four properties but still shows the template delimiter.
            If Not m_Delimited Then
                isBrowsable4.SetValue(bvxAttributes4, False)
            Else
                isBrowsable4.SetValue(bvxAttributes4, True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' If the file is delimited or not.
    ''' </summary>
    <Browsable(False)>
    Public Property Delimited() As Boolean
        Get
            Return m_Delimited
        End Get
        Set(value As Boolean)
            m_Delimited = value

            ' The same five-flag computation as in the Template setter, so the visible set depends
            ' only on the final values of m_Template and m_Delimited.
            Dim bvx As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.Delimited)
            Dim bvxAttributes As BrowsableAttribute = CType(bvx.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable As FieldInfo = bvxAttributes.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim bvx2 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.IncludeHeaders)
            Dim bvxAttributes2 As BrowsableAttribute = CType(bvx2.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable2 As FieldInfo = bvxAttributes2.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim bvx3 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.FieldsEnclosedInQuotes)
            Dim bvxAttributes3 As BrowsableAttribute = CType(bvx3.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable3 As FieldInfo = bvxAttributes3.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim bvx5 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.Template_Option)
            Dim bvxAttributes5 As BrowsableAttribute = CType(bvx5.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable5 As FieldInfo = bvxAttributes5.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim bvx4 As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.Template_Delimiter)
            Dim bvxAttributes4 As BrowsableAttribute = CType(bvx4.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable4 As FieldInfo = bvxAttributes4.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)
            If m_Template Then
                isBrowsable3.SetValue(bvxAttributes3, False)
                isBrowsable2.SetValue(bvxAttributes2, False)
                isBrowsable.SetValue(bvxAttributes, False)
                isBrowsable5.SetValue(bvxAttributes5, False)
            Else
                isBrowsable3.SetValue(bvxAttributes3, True)
                isBrowsable2.SetValue(bvxAttributes2, True)
                isBrowsable.SetValue(bvxAttributes, True)
                isBrowsable5.SetValue(bvxAttributes5, True)
            End If

            If Not m_Delimited Then
                isBrowsable4.SetValue(bvxAttributes4, False)
            Else
                isBrowsable4.SetValue(bvxAttributes4, True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets the template file(s)
    ''' </summary>
    <Browsable(False), TypeConverter(GetType(Globals.OBDAVIOReports))>
    Public Property Templates As String
        Get
            ' The value is passed unchanged as the first argument of
            ' TemplateImport.ImportTemplateFiles.
            Return m_Templates
        End Get
        Set(value As String)
            m_Templates = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the max column length for all columns in the table.  This is used when using a template
    ''' to find out the max width for the columns.
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)>
    Public Property MaxColLength() As List(Of Integer)
        Get
            ' Filled by the non-search ImportRecordsToTable and also handed to
            ' TemplateImport.ImportTemplateFiles. The getter returns the live list, so changes a
            ' caller makes persist until a non-template call to ImportFileToTable() replaces the
            ' list.
            Return m_MaxColLength
        End Get
        Set(value As List(Of Integer))
            m_MaxColLength = value
        End Set
    End Property
    ''' <summary>
    ''' If the fields are enclosed in quotes or not.
    ''' </summary>
    ''' <returns></returns>
    <Browsable(True), CategoryAttribute("File Options"), DisplayName("Fields Enclosed In Quotes")>
    Public Property FieldsEnclosedInQuotes() As Boolean
        Get
            Return m_FiedsEnclosed
        End Get
        Set(value As Boolean)
            m_FiedsEnclosed = value
        End Set
    End Property
    ''' <summary>
    ''' If the file should add the import date to the database.
    ''' </summary>
    ''' <returns></returns>
    <DisplayName("Add Import Date"), Description("Adds a datetime column to the SQL database that stores the date and time the file was imported."), CategoryAttribute("Table Options")>
    Public Property AddImportDate() As Boolean
        Get
            ' When true, each imported row gets DateTime.Now in the column found by
            ' AddedFieldIndex(My.Resources.ImportDate), or in the JSON path by a scan of the
            ' structure rows. Nothing here creates that column, so it must already come from the
            ' structure or the file.
            Return m_AddImportDate
        End Get
        Set(value As Boolean)
            m_AddImportDate = value
        End Set
    End Property
    ''' <summary>
    ''' If the file should add the import file name to the database.
    ''' </summary>
    ''' <returns></returns>
    <CategoryAttribute("Table Options"), DisplayName("Add File Name"), Description("Adds a string column to the SQL database that stores the filename of the file that was imported.")>
    Public Property AddFileName() As Boolean
        Get
            ' When true, each row gets the full path of the file it came from: Location, the
            ' current Locations entry or FileInfo.FullName. The column is located the same way as
            ' the import-date column and must likewise already exist.
            Return m_AddFileName
        End Get
        Set(value As Boolean)
            m_AddFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the structured table.
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)>
    Public Property StructuredTable() As DataTable
        Get
            ' ImportFileToTable replaces this with the second table returned by a template import,
            ' so afterwards it reflects the template's layout rather than the one set beforehand.
            Return m_StruturedTable
        End Get
        Set(value As DataTable)
            m_StruturedTable = value
        End Set
    End Property
    ''' <summary>
    ''' If enabled, any view using the file will be refreshed before being searched.
    ''' </summary>
    ''' <returns></returns>
    <DescriptionAttribute("If enabled, any view using this file will be refreshed before the view is searched."), Browsable(True), CategoryAttribute("Search Options"), DisplayName("Refresh on View Search")>
    Public Property RefreshOnViewSearch() As Boolean
        Get
            Return m_RefreshOnViewSearch
        End Get
        Set(value As Boolean)
            m_RefreshOnViewSearch = value
        End Set
    End Property
    ''' <summary>
    ''' The name of the table in the SQL database.
    ''' </summary>
    ''' <returns></returns>
    <Browsable(True), CategoryAttribute("Table Options"), DescriptionAttribute("Name of the table in the SQL database.")>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property
    ''' <summary>
    ''' The file type.
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)>
    Public Property Type() As String
        Get
            Return m_Type
        End Get
        Set(value As String)
            m_Type = value

            ' Shows the Delimiter property only when Type matches My.Resources.DelimitedType,
            ' editing the type-wide BrowsableAttribute like the other setters. Type does not
            ' change m_Delimited, so the parsing mode in ReadFileRecords still follows the
            ' Delimited property.
            Dim bvx As PropertyDescriptor = TypeDescriptor.GetProperties(Me.GetType())(My.Resources.Delimiter)
            Dim bvxAttributes As BrowsableAttribute = CType(bvx.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
            Dim isBrowsable As FieldInfo = bvxAttributes.GetType().GetField(My.Resources.browsable, BindingFlags.Instance Or BindingFlags.NonPublic)

            Select Case m_Type
                Case My.Resources.DelimitedType
                    isBrowsable.SetValue(bvxAttributes, True)
                Case Else
                    isBrowsable.SetValue(bvxAttributes, False)
            End Select
        End Set
    End Property
    ''' <summary>
    ''' The delimiter of the text file that is parsed.  For example, commas, tabs, etc.
    ''' </summary>
    ''' <returns></returns>
    <DescriptionAttribute("The value in which to parse the text file.  For example: comma would be ',' (without the quotes).  For a tab, use the word tab."), CategoryAttribute("File Options"), Browsable(True)>
    Public Property Delimiter() As String
        Get
            ' Either resource spelling of the tab word is accepted. ReadFileRecords and
            ' ImportFileToTableForAppend then overwrite this field with a real tab, so reading the
            ' property afterwards returns the tab character itself.
            Return m_Delimiter
        End Get
        Set(value As String)
            m_Delimiter = value
        End Set
    End Property
    ''' <summary>
    ''' The headers inside of the file.
    ''' </summary>
    ''' <returns></returns>
    <DisplayName("Include Headers"), Browsable(True), DescriptionAttribute("Enable this option if headers are present inside of the file."), CategoryAttribute("File Options")>
    Public Property IncludeHeaders() As Boolean
        Get
            ' In the readers here, true means record 0 is taken as the header and data starts at
            ' index 1. Type guessing then uses the first data record, not the header text.
            Return m_IncludeHeaders
        End Get
        Set(value As Boolean)
            m_IncludeHeaders = value
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets the file table.
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)>
    Public Property Table() As DataTable
        Get
            ' Holds the result of the most recent import. Imports assign a new object rather than
            ' clearing this one.
            Return m_Table
        End Get
        Set(value As DataTable)
            m_Table = value
        End Set
    End Property
    ''' <summary>
    ''' Function that will import the records of a file and put them into a table.
    ''' </summary>
    ''' <param name="records"></param>
    ''' <param name="startRow"></param>
    ''' <param name="fileName"></param>
    Private Sub ImportRecordsToTable(records As List(Of String()), startRow As Integer, fileName As String)
        ' Builds columns and then rows in m_Table, which the caller must have set to an empty
        ' DataTable. Columns come from the structure table when it has rows; otherwise they come
        ' from the first data record, typed by ReturnDataType and named from the header record or
        ' the Column resource plus an index. Rows are filled positionally, and the longest value
        ' per column goes into m_MaxColLength. Any exception ends the loop, but rows already added
        ' stay, and recordCount in the logged message says how many.
        Dim recordCount As Integer = 0
        Try

            ' The column count is taken from record 0, which is the header row when there is one.
            ' An empty record list throws here and lands in the catch with recordCount 0.
            Dim fieldCount As Integer = records(0).Count
            ' With headers, startRow is 1, so types are guessed from the first data row rather
            ' than the header text. A file holding only a header row throws here, because
            ' records(1) does not exist.
            Dim firstRecord As String() = records(startRow)
            Dim headerRecord As String() = records(0)

            ' A structure with zero rows counts as no structure here. AddedFieldIndex still treats
            ' it as present, since it only checks for Nothing, so in that case it returns -1 and
            ' no file name or import date is written.
            If m_StruturedTable IsNot Nothing AndAlso m_StruturedTable.Rows.Count > 0 Then
                For ii = 0 To m_StruturedTable.Rows.Count - 1
                    ' Columns created from a name alone are typed String, so structure-driven
                    ' imports keep every value as text. One length slot is added per column to
                    ' keep m_MaxColLength index-aligned with the table.
                    m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0)))
                    m_MaxColLength.Add(0)
                Next
            Else
                For b = 0 To fieldCount - 1
                    ' Each column's type comes only from the matching field of the first data
                    ' record. For example, if that field is 125 the column becomes Decimal, and a
                    ' later row holding n/a in that position fails conversion in the ItemArray
                    ' assignment, which ends the import at that row.
                    Dim dataType As String = ReturnDataType(firstRecord(b))
                    Dim columnName As String = ""
                    m_MaxColLength.Add(0)
                    If m_IncludeHeaders Then
                        ' All whitespace runs are removed from header names, so a header reading
                        ' Unit Price becomes UnitPrice. The search overload keeps header names
                        ' exactly as written.
                        columnName = Regex.Replace(headerRecord(b), "\s+", "")
                    Else
                        ' Without headers, names are the Column resource followed by the
                        ' zero-based index; index 2, for example, gives that resource with 2
                        ' appended.
                        columnName = My.Resources.Column & b
                    End If
                    ' A column is added only when the returned type matches one of these four
                    ' resources. The Boolean case is the only way a Boolean column is created.
                    Select Case dataType
                        Case My.Resources.DateType
                            m_Table.Columns.Add(New DataColumn(columnName, GetType(Date)))
                        Case My.Resources.DecimalType
                            m_Table.Columns.Add(New DataColumn(columnName, GetType(Decimal)))
                        Case My.Resources.StringType
                            m_Table.Columns.Add(New DataColumn(columnName, GetType(String)))
                        Case My.Resources.BoolType
                            m_Table.Columns.Add(New DataColumn(columnName, GetType(Boolean)))
                    End Select
                Next
            End If

            ' Each record must have no more fields than the table has columns. A longer record
            ' makes m_MaxColLength(ba) or the ItemArray assignment throw, which stops the import
            ' there. A shorter record leaves its trailing columns at their default value.
            For i As Integer = startRow To records.Count - 1
                Dim fields As String() = records(i)
                Dim row As DataRow = m_Table.NewRow()
                For ba = 0 To fields.Count - 1
                    ' Empty strings become Nothing so that typed columns receive a missing value
                    ' instead of failing to convert an empty string to Decimal or Date. Because
                    ' the array is the list's own element, the records list sees the change too.
                    If fields(ba).ToString = "" Then fields(ba) = Nothing

                    ' Tracks the longest text per column, with 10 as the floor for any column that
                    ' has an empty cell. For one column over three rows holding abc, an empty cell
                    ' and abcdefghijkl, the slot goes 3, then Max(3, 10) = 10, then 12.
                    If fields(ba) IsNot Nothing Then
                        If fields(ba).ToString.Length > m_MaxColLength(ba) Then m_MaxColLength(ba) = fields(ba).ToString.Length
                    Else
                        m_MaxColLength(ba) = Math.Max(m_MaxColLength(ba), 10)
                    End If
                Next
                ' ItemArray converts each string to its column's type. A Nothing entry leaves that
                ' column at its default value, which is DBNull for these columns.
                row.ItemArray = fields

                If m_AddFileName Then
                    ' Structure rows must be in table column order: the matching row's index is used as the
                    ' column index.
                    Dim fileNameIndex As Integer = AddedFieldIndex(My.Resources.ColumnName)
                    ' A negative index means no matching column was found, and the row stays as
                    ' the file gave it. Otherwise the path overwrites whatever the file had in
                    ' that position, because this assignment runs after ItemArray.
                    If fileNameIndex >= 0 Then row(fileNameIndex) = fileName
                End If

                If m_AddImportDate Then
                    Dim importDateIndex As Integer = AddedFieldIndex(My.Resources.ImportDate)
                    ' Each row gets its own DateTime.Now, so rows from one import can carry
                    ' slightly different times.
                    If importDateIndex >= 0 Then row(importDateIndex) = DateTime.Now
                End If

                m_Table.Rows.Add(row)
                recordCount += 1
            Next

        Catch ex As Exception
            ' Failures are recorded in Globals.LastErrorMessage and logged, but not rethrown. The
            ' caller continues with whatever rows were added before the failure, including merging
            ' them with other files.
            Globals.LastErrorMessage = My.Resources.ERROR & vbCrLf & fileName & My.Resources.Record & recordCount & My.Resources.ColonSpace & ex.Message
            Globals.CreateException(Globals.GeneralErrorType, "", My.Resources.ERROR & vbCrLf & fileName & My.Resources.Record & recordCount & My.Resources.ColonSpace & ex.Message, False, My.Resources.FileTableImport, My.Resources.System, 50910, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Function that will import the records of a file into a table shaped for the current view.
    ''' </summary>
    ''' <param name="records"></param>
    ''' <param name="startRow"></param>
    ''' <param name="fileName"></param>
    ''' <param name="forSearch"></param>
    Private Sub ImportRecordsToTable(records As List(Of String()), startRow As Integer, fileName As String, forSearch As Boolean)
        ' Builds the same columns and rows as the other overload, but shaped for the current view
        ' from Globals.ViewManager.View. Structure columns get real .NET types, and each formula
        ' report field gets one extra text column. The filled table is then filtered and sorted by
        ' the global search settings, trimmed to the view's report fields and reordered to match
        ' them. It does not touch m_MaxColLength and likewise expects m_Table to be a fresh empty
        ' table.
        Dim recordCount As Integer = 0
        Dim view As ViewInfo = Globals.ViewManager.View
        Dim formulaColumns As List(Of String) = New List(Of String)
        Dim formulaPositions As List(Of Integer) = New List(Of Integer)


        Try
            ' The same preconditions as the other overload apply: records must hold at least
            ' startRow + 1 entries, or the indexing throws into the catch with recordCount 0.
            Dim fieldCount As Integer = records(0).Count
            Dim firstRecord As String() = records(startRow)
            Dim headerRecord As String() = records(0)

            If m_StruturedTable IsNot Nothing AndAlso m_StruturedTable.Rows.Count > 0 Then
                For ii = 0 To m_StruturedTable.Rows.Count - 1
                    ' Only the text before the first My.Resources.DelimString in the type cell
                    ' picks the column type; the rest of the cell is ignored here.
                    Dim columnType As String() = Split(m_StruturedTable.Rows(ii)(1), My.Resources.DelimString)

                    ' ReturnTypeCode codes 1, 2, 3, 6 and 26 map to String, Date, Integer, Date
                    ' and Decimal, and any other code falls back to String. Every value later
                    ' assigned through ItemArray must convert to the chosen type, or that row ends
                    ' the import.
                    Select Case DataTypes.ReturnTypeCode(columnType(0))
                        Case 1
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(String)))
                        Case 2
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(Date)))
                        Case 3
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(Integer)))
                        Case 6
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(Date)))
                        Case 26
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(Decimal)))
                        Case Else
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(String)))
                    End Select
                Next
                ' Formula report fields have no source data. Each one gets an extra untyped column
                ' named with the ColFormula resource plus the field name, and its index in
                ' ReportFields is kept for the reordering at the end. These columns are created
                ' only when a structure exists.
                For ii = 0 To view.ReportFields.Count - 1
                    If view.ReportFields(ii).Type = My.Resources.Formula Then
                        m_Table.Columns.Add(New DataColumn(My.Resources.ColFormula & view.ReportFields(ii).Field))
                        formulaColumns.Add(My.Resources.ColFormula & view.ReportFields(ii).Field)
                        formulaPositions.Add(ii)
                    End If
                Next
            Else
                ' Without a structure, types are guessed from the first data record as in the
                ' other overload, but header names keep their whitespace and no lengths are
                ' tracked.
                For b = 0 To fieldCount - 1
                    Dim dataType As String = ReturnDataType(firstRecord(b))
                    Dim columnName As String = ""
                    If m_IncludeHeaders Then
                        columnName = headerRecord(b)
                    Else
                        columnName = My.Resources.Column & b
                    End If
                    Select Case dataType
                        Case My.Resources.DateType
                            m_Table.Columns.Add(New DataColumn(columnName, GetType(Date)))
                        Case My.Resources.DecimalType
                            m_Table.Columns.Add(New DataColumn(columnName, GetType(Decimal)))
                        Case My.Resources.StringType
                            m_Table.Columns.Add(New DataColumn(columnName, GetType(String)))
                        Case My.Resources.BoolType
                            m_Table.Columns.Add(New DataColumn(columnName, GetType(Boolean)))
                    End Select
                Next
            End If

            ' Marks every column, formula ones included, as nullable so that rows with empty or
            ' missing fields can be added.
            For ba = 0 To m_Table.Columns.Count - 1
                m_Table.Columns(ba).AllowDBNull = True
            Next

            For i As Integer = startRow To records.Count - 1
                Dim fields As String() = records(i)


                Dim row As DataRow = m_Table.NewRow()
                For ba = 0 To fields.Count - 1
                    ' Empty fields become Nothing, as in the other overload, so typed columns get
                    ' a missing value instead of a conversion error.
                    If fields(ba).ToString = "" Then fields(ba) = Nothing
                Next
                row.ItemArray = fields

                ' Without a structure, the file-name and import-date columns are looked up by
                ' name among the table's columns; if there is none, nothing is written.
                If m_AddFileName = True Then
                    Dim fileNameIndex As Integer = AddedFieldIndex(My.Resources.ColumnName)
                    If fileNameIndex >= 0 Then row.Item(fileNameIndex) = fileName
                End If

                If m_AddImportDate Then
                    Dim importDateIndex As Integer = AddedFieldIndex(My.Resources.ImportDate)
                    If importDateIndex >= 0 Then row.Item(importDateIndex) = DateTime.Now
                End If

                ' Each formula column is found by name and given its own column name as the cell
                ' value, so every row carries the same text in that column. A formula column
                ' always exists here, because both lists were filled together.
                For ii = 0 To formulaColumns.Count - 1
                    Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                    For ll = 0 To lastColumn
                        If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                            row.Item(ll) = formulaColumns(ii)
                            Exit For
                        End If
                    Next
                Next

                m_Table.Rows.Add(row)
                recordCount += 1
            Next
            ' The search filter and sort are applied after all rows are in. ToTable copies only
            ' the rows that pass the filter, in sort order, into a new table that replaces
            ' m_Table, while Globals.FilteredView keeps a view over the unfiltered table. If
            ' setting RowFilter or Sort throws, FilteredView keeps its previous value, the error
            ' is logged, and the unfiltered table goes on to the trimming below.
            Try
                Globals.FilteredView = New DataView(m_Table) With {.RowFilter = Globals.SearchFilter, .Sort = Globals.SearchSort}
                m_Table = Globals.FilteredView.ToTable
            Catch ex As Exception
                Globals.CreateException(Globals.GeneralErrorType, "", My.Resources.Error1 & Globals.SearchFilter & My.Resources.ColonSpace & ex.Message, False, My.Resources.FileTableImport, My.Resources.System, 50654, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
            End Try

            ' Names to drop are gathered first and removed afterwards, because removing from
            ' Columns inside this For Each would break the enumeration. A column survives only if
            ' its name equals a report field, or the ColFormula name of a formula field; the
            ' comparison is case-insensitive under Option Compare Text.
            Dim columnsToRemove As New List(Of String)
            For Each column As DataColumn In m_Table.Columns
                Dim keepColumn As Boolean = False
                For ii = 0 To view.ReportFields.Count - 1
                    If view.ReportFields(ii).Type = My.Resources.Formula Then
                        If column.ColumnName = My.Resources.ColFormula & view.ReportFields(ii).Field Then
                            keepColumn = True
                            Exit For
                        End If
                    Else
                        If column.ColumnName = view.ReportFields(ii).Field Then
                            keepColumn = True
                            Exit For
                        End If
                    End If
                Next
                If keepColumn = False Then
                    columnsToRemove.Add(column.ColumnName)
                End If
                keepColumn = False
            Next

            For i = 0 To columnsToRemove.Count - 1
                m_Table.Columns.Remove(columnsToRemove(i))
            Next

            ' Formula columns move first, then each ordinary field goes to its report index, which
            ' yields report order. Take report fields A, F (formula), B and surviving columns B,
            ' A, FF, where FF is F's formula column. Moving FF to 1 gives B, FF, A; moving A to 0
            ' gives A, B, FF; moving B to 2 gives A, FF, B, which matches the report.
            For ii = 0 To formulaColumns.Count - 1
                m_Table.Columns(formulaColumns(ii)).SetOrdinal(formulaPositions(ii))
            Next

            ' Every non-formula report field must name a column of the table. Columns(name)
            ' returns Nothing for an unknown name and SetOrdinal then throws, ending in the catch
            ' below after the rows are already loaded.
            For ii = 0 To view.ReportFields.Count - 1
                If view.ReportFields(ii).Type <> My.Resources.Formula Then
                    m_Table.Columns(view.ReportFields(ii).Field).SetOrdinal(ii)
                End If
            Next

        Catch ex As Exception
            ' A failure in the filtering, trimming or reordering after the loop also lands here.
            ' The reported record number is then the full count of rows added.
            Globals.LastErrorMessage = My.Resources.ERROR & vbCrLf & fileName & My.Resources.Record & recordCount & My.Resources.ColonSpace & ex.Message
            Globals.CreateException(Globals.GeneralErrorType, "", My.Resources.ERROR & vbCrLf & fileName & My.Resources.Record & recordCount & My.Resources.ColonSpace & ex.Message, False, My.Resources.FileTableImport, My.Resources.System, 50510, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' The column of an added field (the ColumnName or ImportDate resource): its row in the
    ''' structure table, or its column in the table when there is no structure; -1 when it has
    ''' neither.
    ''' </summary>
    Private Function AddedFieldIndex(ByVal name As String) As Integer
        ' Without a structure, the column collection is searched by name, and IndexOf returns -1
        ' when no column has that name.
        If m_StruturedTable Is Nothing Then Return m_Table.Columns.IndexOf(name)
        ' With a structure, the row position is returned and callers use it as a column position.
        ' This holds because structure columns are added in row order and formula columns are
        ' appended after them. The = test is case-insensitive, so a structure row named with
        ' different casing still matches.
        For i As Integer = 0 To m_StruturedTable.Rows.Count - 1
            If m_StruturedTable.Rows(i)(0) = name Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Function that will return the records of a delimited or fixed width file.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    Private Function ReadFileRecords(path As String) As List(Of String())
        ' Reads the whole file into memory as one string array per line, with TextFieldParser in
        ' delimited or fixed-width mode according to m_Delimited. Every record is kept, including
        ' a header line, and callers skip the header through startRow. The Using block disposes
        ' the parser even though Return sits inside it.
        Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(path)
        If m_Delimited Then
            ' A delimiter given as the tab word, in either resource spelling and any case, is
            ' replaced in the field by a real tab, so later reads skip this conversion. Or
            ' evaluates both sides, so m_Delimiter must not be Nothing when Delimited is set.
            If m_Delimiter = My.Resources.Tab Or m_Delimiter.ToUpper = My.Resources.TabUpper Then m_Delimiter = "" & vbTab & ""
            parser.TextFieldType = FileIO.FieldType.Delimited
            ' Only this one delimiter string is used, and TextFieldParser matches it as a whole. A
            ' two-character delimiter such as two pipes is therefore matched only as a pair,
            ' unlike the single-character split in ImportFileToTableForAppend.
            parser.Delimiters = New String() {m_Delimiter}
        Else
            ' Fixed-width parsing takes its widths from column 2 of each structure row, in row
            ' order. CInt throws if a width cell is not numeric, and without a structure no widths
            ' are set here.
            parser.TextFieldType = FileIO.FieldType.FixedWidth
            If Not m_StruturedTable Is Nothing Then
                Dim fieldWidths As New List(Of Integer)
                For Each dataRow As DataRow In m_StruturedTable.Rows

                    fieldWidths.Add(CInt(dataRow.Item(2)))
                Next

                parser.SetFieldWidths(fieldWidths.ToArray)
            End If
        End If
        Dim records As New List(Of String())
        ' ReadFields is called until EndOfData. A line the parser cannot split raises
        ' MalformedLineException, which is not caught here and propagates to the calling import's
        ' catch, ending that whole import.
        Do Until parser.EndOfData
            records.Add(parser.ReadFields())
        Loop
        ' Logs the path and the record count as an information entry. The count includes the
        ' header line when there is one.
        Globals.CreateException(Globals.GeneralErrorType, "", My.Resources.ReadingFile1 & path & My.Resources.ReadingFile2 & records.Count, False, My.Resources.FileTableRead, My.Resources.Information, 50210, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
        Return records
        End Using
    End Function
    ''' <summary>
    ''' Function that will import a file and put it into a table.
    ''' </summary>
    Public Sub ImportFileToTable()
        ' Entry point for a plain import. A non-empty template setting hands everything to
        ' TemplateImport. Otherwise the selected source is read file by file through
        ' ReadFileRecords and the non-search ImportRecordsToTable, or through ImportJSONFile for a
        ' single JSON file, and several files are merged into one table.
        Try

            If m_Templates <> "" Then
                Globals.CreateException(Globals.GeneralErrorType, "", " " & m_Templates, False, My.Resources.FileTableRead, My.Resources.Information, 50211, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
                ' All settings are passed along and two tables are expected back: the data at
                ' index 0 and its structure at index 1. A list with fewer than two tables throws
                ' and is logged below. m_MaxColLength is passed without the reset made in the
                ' other branch.
                Dim templateTables As List(Of DataTable) = TemplateImport.ImportTemplateFiles(m_Templates, m_MaxColLength, m_IncludeHeaders, m_FileSelection, m_Location, m_Locations,
                                                                                           m_Directory, m_Delimited, m_Delimiter, m_StruturedTable,
                                                                                           m_AddFileName, m_AddImportDate)
                m_Table = templateTables.Item(0)
                m_StruturedTable = templateTables.Item(1)
            Else
                ' A fresh list is needed because ImportRecordsToTable appends one slot per column.
                ' Without the reset, a second import would keep updating the first import's slots.
                ' With several files the list gains one set of slots per file, while the row loop
                ' updates the leading slots by position, so lengths from all files accumulate
                ' there.
                m_MaxColLength = New List(Of Integer)
                Dim startRow As Integer = 0
                If m_IncludeHeaders Then
                    startRow = 1
                End If

                Dim selection As String = m_FileSelection
                Select Case selection
                    Case My.Resources.SingleFile
                        ' Each source needs an empty table, because the row builders add their
                        ' columns to m_Table and expect none to be present.
                        m_Table = New DataTable
                        If m_JSON Then
                            ImportJSONFile(m_Location, False)
                        Else
                            ImportRecordsToTable(ReadFileRecords(m_Location), startRow, m_Location)
                        End If
                    ' Each file is read into its own fresh table and then folded into mergedTable.
                    ' Merge matches columns by name and adds any that are missing, so files with
                    ' different headers produce the union of their columns, and rows are appended
                    ' because these tables have no primary key. Two files whose same-named column
                    ' got different guessed types make Merge throw, which ends the whole import in
                    ' the catch.
                    Case My.Resources.MultipleFiles
                        Dim mergedTable As New DataTable
                        For i = 0 To m_Locations.Count - 1
                            If String.IsNullOrWhiteSpace(m_Locations(i)) Then Continue For
                            m_Table = New DataTable
                            ' i = 0 means the array position, not the first file actually read. If
                            ' the first entry is blank, the next file is merged into the empty
                            ' starting table, and Merge handles that by adding its columns.
                            If i = 0 Then
                                ImportRecordsToTable(ReadFileRecords(m_Locations(i)), startRow, m_Locations(i))
                                mergedTable = m_Table.Copy
                            Else
                                ImportRecordsToTable(ReadFileRecords(m_Locations(i)), startRow, m_Locations(i))
                                mergedTable.Merge(m_Table)
                            End If
                        Next
                        m_Table = mergedTable.Copy
                    Case My.Resources.Directory
                        m_Table = New DataTable()
                        ' Every file in the folder is parsed with the same delimiter, header and
                        ' structure settings, in the order GetFiles returns them, which is not
                        ' guaranteed. A read failure in ReadFileRecords ends the whole import,
                        ' whereas a failure inside ImportRecordsToTable is caught there and the
                        ' partial table is still merged.
                        Dim folder As New DirectoryInfo(m_Directory)
                        Dim files As FileInfo() = folder.GetFiles()
                        Dim mergedTable As New DataTable
                        Dim i As Integer = 0
                        For Each fileInfo As FileInfo In files
                            m_Table = New DataTable
                            If i = 0 Then
                                ImportRecordsToTable(ReadFileRecords(fileInfo.FullName), startRow, fileInfo.FullName)
                                mergedTable = m_Table.Copy
                            Else
                                ImportRecordsToTable(ReadFileRecords(fileInfo.FullName), startRow, fileInfo.FullName)
                                mergedTable.Merge(m_Table)
                            End If
                            i += 1
                        Next
                        m_Table = mergedTable.Copy
                End Select
            End If
        Catch ex As Exception
            ' The message names Location even when several files or a folder were selected.
            Globals.LastErrorMessage = My.Resources.ERROR & vbCrLf & Location & My.Resources.ErrorSeparator & ex.Message
            Globals.CreateException(Globals.GeneralErrorType, "", My.Resources.ERROR & vbCrLf & Location & My.Resources.ErrorSeparator & ex.Message, False, My.Resources.FileTableImportFile, My.Resources.System, 51910, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Returns the structure of the table for an AWS command.
    ''' </summary>
    Public Function AWSStructure(Command As String, ByVal Table As DataTable) As DataTable
        ' Fills the given table with one row per output column for the chosen IAM listing: column
        ' 0 holds the name resource and column 1 the type resource. The table must not already
        ' have these two columns, or Columns.Add throws DuplicateNameException. ImportJSONFile
        ' writes values by position, so the row order here fixes where each field lands. The
        ' caller's table object is modified and returned, and an unrecognised command returns it
        ' unchanged.
        Select Case Command
            Case My.Resources.ListUsers_User
                ' Users: nine rows at positions 0 to 8, matching row(0) to row(8) in the user
                ' branch of ImportJSONFile: path, user name, id, arn, create date, group, policy
                ' name, policy arn and tag.
                Table.Columns.Add(My.Resources.Name)
                Table.Columns.Add(My.Resources.Type)
                Dim structureRow As DataRow = Table.NewRow
                structureRow(0) = My.Resources.Path
                structureRow(1) = My.Resources.T_Integer
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.UserName
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.UserId
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.Arn
                structureRow(1) = My.Resources.T_LongString
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.CreateDate
                structureRow(1) = My.Resources.T_Date
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.Group
                structureRow(1) = My.Resources.T_LongString
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.PolicyName
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.PolicyArn
                structureRow(1) = My.Resources.T_Integer
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.Tags
                structureRow(1) = My.Resources.T_Integer
                Table.Rows.Add(structureRow)
            Case My.Resources.ListGroups_Group
                ' Groups: seven rows at positions 0 to 6, matching row(0) to row(6) in the group
                ' branch. The order is arn, create date, id, name and path, then policy arn before
                ' policy name, and the filling code follows the same order.
                Table.Columns.Add(My.Resources.Name)
                Table.Columns.Add(My.Resources.Type)
                Dim structureRow As DataRow = Table.NewRow
                structureRow(0) = My.Resources.Arn
                structureRow(1) = My.Resources.T_Integer
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.CreateDate
                structureRow(1) = My.Resources.T_Date
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.GroupId
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.GroupName
                structureRow(1) = My.Resources.T_LongString
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.Path
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.PolicyArn
                structureRow(1) = My.Resources.T_Integer
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.PolicyName
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
            Case My.Resources.ListRoles_Role
                ' Roles: twenty rows at positions 0 to 19. ImportJSONFile writes at most positions
                ' 0 to 15, 18 and 19, and sets position 9 to an empty string. It never writes
                ' positions 16 and 17, so those stay empty in every role row.
                Table.Columns.Add(My.Resources.Name)
                Table.Columns.Add(My.Resources.Type)
                Dim structureRow As DataRow = Table.NewRow
                structureRow(0) = My.Resources.Path
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.RoleName
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.RoleId
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.Arn
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.CreateDate
                structureRow(1) = My.Resources.T_Date
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.AssumeRoleVersion
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.AssumeRoleEffect
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.AssumeRoleService
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.AssumeRoleAction
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.Role_Field9
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.RolePolicyName
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.RolePolicyVersion
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.StatementSid
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.StatementEffect
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.StatementAction
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.StatementResource
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.Role_Field16
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.Tags
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.LastUsedDate
                structureRow(1) = My.Resources.T_Date
                Table.Rows.Add(structureRow)
                structureRow = Table.NewRow
                structureRow(0) = My.Resources.Region
                structureRow(1) = My.Resources.T_String
                Table.Rows.Add(structureRow)
        End Select
        Return Table
    End Function
    ''' <summary>
    ''' Method that will import a JSON file into a specific data structure.
    ''' </summary>
    ''' <param name="fileName">The file to import and parse.</param>
    ''' <param name="forSearch">If the table is shaped for a view search.</param>
    Private Sub ImportJSONFile(fileName As String, forSearch As Boolean)
        ' Reads one JSON file with Json.NET into the IAMJson template type and flattens the chosen
        ' list into rows of m_Table. Columns are built only from m_StruturedTable, typed through
        ' ReturnTypeCode and followed by formula columns for the view. A structure such as the one
        ' AWSStructure produces must therefore be set first; without one, the first row(0)
        ' assignment throws. When forSearch is true, the result is filtered, trimmed and reordered
        ' as in the search overload of ImportRecordsToTable.
        Dim recordCount As Integer = 0
        ' The view comes from Globals.ViewManager.ReturnView(), whereas the search overload of
        ' ImportRecordsToTable reads Globals.ViewManager.View.
        Dim view As ViewInfo = Globals.ViewManager.ReturnView()
        Dim formulaColumns As List(Of String) = New List(Of String)
        Dim formulaPositions As List(Of Integer) = New List(Of Integer)
        Try
            ' The whole file is read into memory and deserialized in one call. Malformed JSON or a
            ' value that does not fit the target type throws from JsonConvert, which ends in the
            ' catch below with an empty table.
            Dim iamTemplate As IAMJson.JSON_IAM_Template = JsonConvert.DeserializeObject(Of IAMJson.JSON_IAM_Template)(File.ReadAllText(fileName))
            ' The same type mapping as the search overload of ImportRecordsToTable: ReturnTypeCode
            ' of the text before the first DelimString picks each column's type, with String as
            ' the fallback.
            If Not m_StruturedTable Is Nothing AndAlso m_StruturedTable.Rows.Count > 0 Then
                For ii = 0 To m_StruturedTable.Rows.Count - 1
                    Dim columnType As String() = Split(m_StruturedTable.Rows(ii)(1), My.Resources.DelimString)

                    Select Case DataTypes.ReturnTypeCode(columnType(0))
                        Case 1
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(String)))
                        Case 2
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(Date)))
                        Case 3
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(Integer)))
                        Case 6
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(Date)))
                        Case 26
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(Decimal)))
                        Case Else
                            m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(ii)(0), GetType(String)))
                    End Select
                Next

                ' Formula columns are appended after all structure columns, so structure row
                ' positions still equal column positions for the fixed indexes written below.
                For ii = 0 To view.ReportFields.Count - 1
                    If view.ReportFields(ii).Type = My.Resources.Formula Then
                        m_Table.Columns.Add(New DataColumn(My.Resources.ColFormula & view.ReportFields(ii).Field))
                        formulaColumns.Add(My.Resources.ColFormula & view.ReportFields(ii).Field)
                        formulaPositions.Add(ii)
                    End If
                Next
            End If

            For Each column As DataColumn In m_Table.Columns
                column.AllowDBNull = True
            Next


            ' The three nested Select Case blocks are matched case-insensitively. Only the users,
            ' groups and roles selections under the IAM_ListUsers command produce rows; any other
            ' combination leaves the table with columns but no rows.
            Select Case m_JSONType
                Case My.Resources.AWS
                    Select Case m_JSONAWSCommand
                        Case My.Resources.IAM_ListUsers
                            Select Case m_JSONSelection
                                Case My.Resources.ListUsers_User
                                    ' Each user becomes the cross product of its attached
                                    ' policies, groups and tags, with an empty list counting as
                                    ' one blank slot, so a user yields Max(1, P) × Max(1, G) ×
                                    ' Max(1, T) rows. For example, 2 policies, 3 groups and no
                                    ' tags give 6 rows with the tag cell empty. Each list is read
                                    ' through Count, so a list that deserialized as Nothing throws
                                    ' and ends the import.
                                    For Each user As IAMJson.IAM_User In iamTemplate.UserDetailList
                                        If user.AttachedManagedPolicies.Count > 0 Then
                                            For Each policy As IAMJson.IAM_AttachedPolicy In user.AttachedManagedPolicies
                                                If user.GroupList.Count > 0 Then
                                                    For Each groupName As String In user.GroupList
                                                        If user.Tags.Count > 0 Then
                                                            For Each tag As String In user.Tags
                                                                ' Positions 0 to 8 follow the user rows of
                                                                ' AWSStructure. Each value is converted to the type
                                                                ' the structure gave that column, so a value that
                                                                ' does not convert throws and ends the import.
                                                                Dim row As DataRow = m_Table.NewRow
                                                                row(0) = user.Path
                                                                row(1) = user.UserName
                                                                row(2) = user.UserId
                                                                row(3) = user.Arn
                                                                row(4) = user.CreateDate
                                                                row(5) = groupName
                                                                row(6) = policy.PolicyName
                                                                row(7) = policy.PolicyArn
                                                                row(8) = tag

                                                                ' This lookup scans the structure rows for the
                                                                ' ColumnName resource. When none matches,
                                                                ' fileNameIndex stays 0 and the file name is written
                                                                ' into column 0, whereas AddedFieldIndex yields -1
                                                                ' and writes nothing. The import-date lookup below
                                                                ' behaves the same way, as do all copies of these
                                                                ' two blocks in the user and group branches.
                                                                If m_AddFileName Then
                                                                    Dim fileNameIndex As Integer = 0
                                                                    For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                        If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                            fileNameIndex = bb
                                                                            Exit For
                                                                        End If
                                                                    Next
                                                                    row(fileNameIndex) = fileName
                                                                End If

                                                                If m_AddImportDate Then
                                                                    Dim importDateIndex As Integer = 0
                                                                    For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                        If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                            importDateIndex = bb
                                                                            Exit For
                                                                        End If
                                                                    Next
                                                                    row(importDateIndex) = DateTime.Now
                                                                End If

                                                                ' Formula cells get their own column name as text,
                                                                ' as in ImportRecordsToTable. This block follows
                                                                ' every row built in the user and group branches.
                                                                For ii = 0 To formulaColumns.Count - 1
                                                                    Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                                    For ll = 0 To lastColumn
                                                                        If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                            row(ll) = formulaColumns(ii)
                                                                            Exit For
                                                                        End If
                                                                    Next
                                                                Next

                                                                m_Table.Rows.Add(row)
                                                            Next
                                                        Else
                                                            ' No tags: one row per policy and group, with
                                                            ' position 8 left empty.
                                                            Dim row As DataRow = m_Table.NewRow
                                                            row(0) = user.Path
                                                            row(1) = user.UserName
                                                            row(2) = user.UserId
                                                            row(3) = user.Arn
                                                            row(4) = user.CreateDate
                                                            row(5) = groupName
                                                            row(6) = policy.PolicyName
                                                            row(7) = policy.PolicyArn

                                                            If m_AddFileName Then
                                                                Dim fileNameIndex As Integer = 0
                                                                For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                    If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                        fileNameIndex = bb
                                                                        Exit For
                                                                    End If
                                                                Next
                                                                row(fileNameIndex) = fileName
                                                            End If

                                                            If m_AddImportDate Then
                                                                Dim importDateIndex As Integer = 0
                                                                For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                    If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                        importDateIndex = bb
                                                                        Exit For
                                                                    End If
                                                                Next
                                                                row(importDateIndex) = DateTime.Now
                                                            End If

                                                            For ii = 0 To formulaColumns.Count - 1
                                                                Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                                For ll = 0 To lastColumn
                                                                    If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                        row(ll) = formulaColumns(ii)
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            Next

                                                            m_Table.Rows.Add(row)
                                                        End If
                                                    Next
                                                Else
                                                    ' No groups: position 5 stays empty. There is one
                                                    ' row per tag, or a single row when there are no
                                                    ' tags.
                                                    If user.Tags.Count > 0 Then
                                                        For Each tag As String In user.Tags
                                                            Dim row As DataRow = m_Table.NewRow
                                                            row(0) = user.Path
                                                            row(1) = user.UserName
                                                            row(2) = user.UserId
                                                            row(3) = user.Arn
                                                            row(4) = user.CreateDate
                                                            row(6) = policy.PolicyName
                                                            row(7) = policy.PolicyArn
                                                            row(8) = tag

                                                            If m_AddFileName Then
                                                                Dim fileNameIndex As Integer = 0
                                                                For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                    If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                        fileNameIndex = bb
                                                                        Exit For
                                                                    End If
                                                                Next
                                                                row(fileNameIndex) = fileName
                                                            End If

                                                            If m_AddImportDate Then
                                                                Dim importDateIndex As Integer = 0
                                                                For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                    If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                        importDateIndex = bb
                                                                        Exit For
                                                                    End If
                                                                Next
                                                                row(importDateIndex) = DateTime.Now
                                                            End If

                                                            For ii = 0 To formulaColumns.Count - 1
                                                                Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                                For ll = 0 To lastColumn
                                                                    If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                        row(ll) = formulaColumns(ii)
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            Next

                                                            m_Table.Rows.Add(row)
                                                        Next
                                                    Else
                                                        Dim row As DataRow = m_Table.NewRow
                                                        row(0) = user.Path
                                                        row(1) = user.UserName
                                                        row(2) = user.UserId
                                                        row(3) = user.Arn
                                                        row(4) = user.CreateDate
                                                        row(6) = policy.PolicyName
                                                        row(7) = policy.PolicyArn

                                                        If m_AddFileName Then
                                                            Dim fileNameIndex As Integer = 0
                                                            For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                    fileNameIndex = bb
                                                                    Exit For
                                                                End If
                                                            Next
                                                            row(fileNameIndex) = fileName
                                                        End If

                                                        If m_AddImportDate Then
                                                            Dim importDateIndex As Integer = 0
                                                            For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                    importDateIndex = bb
                                                                    Exit For
                                                                End If
                                                            Next
                                                            row(importDateIndex) = DateTime.Now
                                                        End If

                                                        For ii = 0 To formulaColumns.Count - 1
                                                            Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                            For ll = 0 To lastColumn
                                                                If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                    row(ll) = formulaColumns(ii)
                                                                    Exit For
                                                                End If
                                                            Next
                                                        Next

                                                        m_Table.Rows.Add(row)
                                                    End If
                                                End If
                                            Next
                                        Else
                                            ' No attached policies: positions 6 and 7 stay empty,
                                            ' and rows are formed from groups and tags alone.
                                            If user.GroupList.Count > 0 Then
                                                For Each groupName As String In user.GroupList
                                                    If user.Tags.Count > 0 Then
                                                        For Each tag As String In user.Tags
                                                            Dim row As DataRow = m_Table.NewRow
                                                            row(0) = user.Path
                                                            row(1) = user.UserName
                                                            row(2) = user.UserId
                                                            row(3) = user.Arn
                                                            row(4) = user.CreateDate
                                                            row(5) = groupName
                                                            row(8) = tag

                                                            If m_AddFileName Then
                                                                Dim fileNameIndex As Integer = 0
                                                                For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                    If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                        fileNameIndex = bb
                                                                        Exit For
                                                                    End If
                                                                Next
                                                                row(fileNameIndex) = fileName
                                                            End If

                                                            If m_AddImportDate Then
                                                                Dim importDateIndex As Integer = 0
                                                                For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                    If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                        importDateIndex = bb
                                                                        Exit For
                                                                    End If
                                                                Next
                                                                row(importDateIndex) = DateTime.Now
                                                            End If

                                                            For ii = 0 To formulaColumns.Count - 1
                                                                Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                                For ll = 0 To lastColumn
                                                                    If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                        row(ll) = formulaColumns(ii)
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            Next

                                                            m_Table.Rows.Add(row)
                                                        Next
                                                    Else
                                                        Dim row As DataRow = m_Table.NewRow
                                                        row(0) = user.Path
                                                        row(1) = user.UserName
                                                        row(2) = user.UserId
                                                        row(3) = user.Arn
                                                        row(4) = user.CreateDate
                                                        row(5) = groupName

                                                        If m_AddFileName Then
                                                            Dim fileNameIndex As Integer = 0
                                                            For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                    fileNameIndex = bb
                                                                    Exit For
                                                                End If
                                                            Next
                                                            row(fileNameIndex) = fileName
                                                        End If

                                                        If m_AddImportDate Then
                                                            Dim importDateIndex As Integer = 0
                                                            For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                    importDateIndex = bb
                                                                    Exit For
                                                                End If
                                                            Next
                                                            row(importDateIndex) = DateTime.Now
                                                        End If

                                                        For ii = 0 To formulaColumns.Count - 1
                                                            Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                            For ll = 0 To lastColumn
                                                                If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                    row(ll) = formulaColumns(ii)
                                                                    Exit For
                                                                End If
                                                            Next
                                                        Next

                                                        m_Table.Rows.Add(row)
                                                    End If
                                                Next
                                            Else
                                                If user.Tags.Count > 0 Then
                                                    For Each tag As String In user.Tags
                                                        Dim row As DataRow = m_Table.NewRow
                                                        row(0) = user.Path
                                                        row(1) = user.UserName
                                                        row(2) = user.UserId
                                                        row(3) = user.Arn
                                                        row(4) = user.CreateDate
                                                        row(8) = tag

                                                        If m_AddFileName Then
                                                            Dim fileNameIndex As Integer = 0
                                                            For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                    fileNameIndex = bb
                                                                    Exit For
                                                                End If
                                                            Next
                                                            row(fileNameIndex) = fileName
                                                        End If

                                                        If m_AddImportDate Then
                                                            Dim importDateIndex As Integer = 0
                                                            For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                    importDateIndex = bb
                                                                    Exit For
                                                                End If
                                                            Next
                                                            row(importDateIndex) = DateTime.Now
                                                        End If

                                                        For ii = 0 To formulaColumns.Count - 1
                                                            Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                            For ll = 0 To lastColumn
                                                                If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                    row(ll) = formulaColumns(ii)
                                                                    Exit For
                                                                End If
                                                            Next
                                                        Next

                                                        m_Table.Rows.Add(row)
                                                    Next
                                                Else
                                                    ' A user with no policies, groups or tags still
                                                    ' produces one row, holding only the five identity
                                                    ' cells.
                                                    Dim row As DataRow = m_Table.NewRow
                                                    row(0) = user.Path
                                                    row(1) = user.UserName
                                                    row(2) = user.UserId
                                                    row(3) = user.Arn
                                                    row(4) = user.CreateDate

                                                    If m_AddFileName Then
                                                        Dim fileNameIndex As Integer = 0
                                                        For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                            If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                fileNameIndex = bb
                                                                Exit For
                                                            End If
                                                        Next
                                                        row(fileNameIndex) = fileName
                                                    End If

                                                    If m_AddImportDate Then
                                                        Dim importDateIndex As Integer = 0
                                                        For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                            If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                importDateIndex = bb
                                                                Exit For
                                                            End If
                                                        Next
                                                        row(importDateIndex) = DateTime.Now
                                                    End If

                                                    For ii = 0 To formulaColumns.Count - 1
                                                        Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                        For ll = 0 To lastColumn
                                                            If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                row(ll) = formulaColumns(ii)
                                                                Exit For
                                                            End If
                                                        Next
                                                    Next

                                                    m_Table.Rows.Add(row)
                                                End If
                                            End If
                                        End If
                                    Next
                                Case My.Resources.ListGroups_Group
                                    ' Each group yields Max(1, P) × Max(1, GP) rows, where P
                                    ' counts attached policies and GP counts GroupPolicyList
                                    ' entries. The entries themselves are not written, so they
                                    ' only repeat rows. For example, 2 attached policies and 3
                                    ' entries give 6 rows, each policy's row appearing 3 times.
                                    ' With neither list, a group gives a single row with positions
                                    ' 5 and 6 empty.
                                    For Each iamGroup As IAMJson.IAM_Group In iamTemplate.GroupDetailList
                                        If iamGroup.AttachedManagedPolicies.Count > 0 Then
                                            If iamGroup.GroupPolicyList.Count > 0 Then
                                                For Each policy As IAMJson.IAM_AttachedPolicy In iamGroup.AttachedManagedPolicies
                                                    For Each groupPolicy As Object In iamGroup.GroupPolicyList

                                                        Dim row As DataRow = m_Table.NewRow
                                                        row(0) = iamGroup.Arn
                                                        row(1) = iamGroup.CreateDate
                                                        row(2) = iamGroup.GroupId
                                                        row(3) = iamGroup.GroupName
                                                        row(4) = iamGroup.Path
                                                        row(5) = policy.PolicyArn
                                                        row(6) = policy.PolicyName
                                                        If m_AddFileName Then
                                                            Dim fileNameIndex As Integer = 0
                                                            For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                    fileNameIndex = bb
                                                                    Exit For
                                                                End If
                                                            Next
                                                            row(fileNameIndex) = fileName
                                                        End If

                                                        If m_AddImportDate Then
                                                            Dim importDateIndex As Integer = 0
                                                            For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                                If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                    importDateIndex = bb
                                                                    Exit For
                                                                End If
                                                            Next
                                                            row(importDateIndex) = DateTime.Now
                                                        End If

                                                        For ii = 0 To formulaColumns.Count - 1
                                                            Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                            For ll = 0 To lastColumn
                                                                If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                    row(ll) = formulaColumns(ii)
                                                                    Exit For
                                                                End If
                                                            Next
                                                        Next

                                                        m_Table.Rows.Add(row)
                                                    Next
                                                Next
                                            Else
                                                For Each policy As IAMJson.IAM_AttachedPolicy In iamGroup.AttachedManagedPolicies
                                                    Dim row As DataRow = m_Table.NewRow
                                                    row(0) = iamGroup.Arn
                                                    row(1) = iamGroup.CreateDate
                                                    row(2) = iamGroup.GroupId
                                                    row(3) = iamGroup.GroupName
                                                    row(4) = iamGroup.Path
                                                    row(5) = policy.PolicyArn
                                                    row(6) = policy.PolicyName
                                                    If m_AddFileName Then
                                                        Dim fileNameIndex As Integer = 0
                                                        For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                            If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                fileNameIndex = bb
                                                                Exit For
                                                            End If
                                                        Next
                                                        row(fileNameIndex) = fileName
                                                    End If

                                                    If m_AddImportDate Then
                                                        Dim importDateIndex As Integer = 0
                                                        For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                            If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                importDateIndex = bb
                                                                Exit For
                                                            End If
                                                        Next
                                                        row(importDateIndex) = DateTime.Now
                                                    End If

                                                    For ii = 0 To formulaColumns.Count - 1
                                                        Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                        For ll = 0 To lastColumn
                                                            If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                row(ll) = formulaColumns(ii)
                                                                Exit For
                                                            End If
                                                        Next
                                                    Next

                                                    m_Table.Rows.Add(row)
                                                Next
                                            End If
                                        Else
                                            ' No attached policies: one identical row per
                                            ' GroupPolicyList entry, with the policy cells empty.
                                            If iamGroup.GroupPolicyList.Count > 0 Then
                                                For Each groupPolicy As Object In iamGroup.GroupPolicyList
                                                    Dim row As DataRow = m_Table.NewRow
                                                    row(0) = iamGroup.Arn
                                                    row(1) = iamGroup.CreateDate
                                                    row(2) = iamGroup.GroupId
                                                    row(3) = iamGroup.GroupName
                                                    row(4) = iamGroup.Path
                                                    If m_AddFileName Then
                                                        Dim fileNameIndex As Integer = 0
                                                        For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                            If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                                fileNameIndex = bb
                                                                Exit For
                                                            End If
                                                        Next
                                                        row(fileNameIndex) = fileName
                                                    End If

                                                    If m_AddImportDate Then
                                                        Dim importDateIndex As Integer = 0
                                                        For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                            If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                                importDateIndex = bb
                                                                Exit For
                                                            End If
                                                        Next
                                                        row(importDateIndex) = DateTime.Now
                                                    End If

                                                    For ii = 0 To formulaColumns.Count - 1
                                                        Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                        For ll = 0 To lastColumn
                                                            If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                                row(ll) = formulaColumns(ii)
                                                                Exit For
                                                            End If
                                                        Next
                                                    Next

                                                    m_Table.Rows.Add(row)
                                                Next
                                            Else
                                                Dim row As DataRow = m_Table.NewRow
                                                row(0) = iamGroup.Arn
                                                row(1) = iamGroup.CreateDate
                                                row(2) = iamGroup.GroupId
                                                row(3) = iamGroup.GroupName
                                                row(4) = iamGroup.Path
                                                If m_AddFileName Then
                                                    Dim fileNameIndex As Integer = 0
                                                    For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                        If m_StruturedTable.Rows(bb)(0) = My.Resources.ColumnName Then
                                                            fileNameIndex = bb
                                                            Exit For
                                                        End If
                                                    Next
                                                    row(fileNameIndex) = fileName
                                                End If

                                                If m_AddImportDate Then
                                                    Dim importDateIndex As Integer = 0
                                                    For bb = 0 To m_StruturedTable.Rows.Count - 1
                                                        If m_StruturedTable.Rows(bb)(0) = My.Resources.ImportDate Then
                                                            importDateIndex = bb
                                                            Exit For
                                                        End If
                                                    Next
                                                    row(importDateIndex) = DateTime.Now
                                                End If

                                                For ii = 0 To formulaColumns.Count - 1
                                                    Dim lastColumn As Int32 = m_Table.Columns.Count - 1
                                                    For ll = 0 To lastColumn
                                                        If m_Table.Columns(ll).ColumnName = formulaColumns(ii) Then
                                                            row(ll) = formulaColumns(ii)
                                                            Exit For
                                                        End If
                                                    Next
                                                Next

                                                m_Table.Rows.Add(row)
                                            End If
                                        End If
                                    Next
                                Case My.Resources.ListRoles_Role
                                    ' Each role yields one row per action, per statement, per
                                    ' inline role policy. A statement with no actions, a policy
                                    ' with no statements, or a role with no policies still yields
                                    ' one row with the missing cells empty. For example, one
                                    ' policy whose first statement lists 3 actions and whose
                                    ' second lists none gives 3 + 1 = 4 rows. Role rows get no
                                    ' file name, import date or formula values.
                                    For Each role As IAMJson.IAM_Role In iamTemplate.RoleDetailList
                                            If role.RolePolicyList.Count > 0 Then
                                                For Each rolePolicy As IAMJson.IAM_RolePolicy In role.RolePolicyList
                                                    If rolePolicy.PolicyDocument.Statement.Count > 0 Then
                                                        For Each statement As IAMJson.IAM_Statement In rolePolicy.PolicyDocument.Statement
                                                            If statement.Action.Count > 0 Then
                                                                For Each stateAction As String In statement.Action
                                                                    Dim row As DataRow = m_Table.NewRow
                                                                    row(0) = role.Path
                                                                    row(1) = role.RoleName
                                                                    row(2) = role.RoleId
                                                                    row(3) = role.Arn
                                                                    row(4) = role.CreateDate
                                                                    ' AssumeRolePolicyDocument, RoleLastUsed and the
                                                                    ' first statement's Principal are dereferenced
                                                                    ' without checks, so the JSON must provide them or
                                                                    ' the import stops in the catch. Only the first
                                                                    ' assume-role statement fills positions 6 to 8.
                                                                    row(5) = role.AssumeRolePolicyDocument.Version
                                                                    If role.AssumeRolePolicyDocument.Statement.Count > 0 Then
                                                                        row(6) = role.AssumeRolePolicyDocument.Statement(0).Effect
                                                                        row(7) = role.AssumeRolePolicyDocument.Statement(0).Principal.Service
                                                                        row(8) = role.AssumeRolePolicyDocument.Statement(0).Action
                                                                    End If
                                                                    ' Position 9 is set to an empty string rather than
                                                                    ' left as DBNull.
                                                                    row(9) = ""
                                                                    row(10) = rolePolicy.PolicyName
                                                                    row(11) = rolePolicy.PolicyDocument.Version
                                                                    row(12) = statement.Sid
                                                                    row(13) = statement.Effect
                                                                    row(14) = stateAction
                                                                    row(15) = statement.Resource
                                                                    ' Positions 16 and 17 are skipped; 18 and 19 take
                                                                    ' the last-used date and region.
                                                                    row(18) = role.RoleLastUsed.LastUsedDate
                                                                    row(19) = role.RoleLastUsed.Region
                                                                    m_Table.Rows.Add(row)
                                                                Next
                                                            Else
                                                                Dim row As DataRow = m_Table.NewRow
                                                                row(0) = role.Path
                                                                row(1) = role.RoleName
                                                                row(2) = role.RoleId
                                                                row(3) = role.Arn
                                                                row(4) = role.CreateDate
                                                                row(5) = role.AssumeRolePolicyDocument.Version
                                                                If role.AssumeRolePolicyDocument.Statement.Count > 0 Then
                                                                    row(6) = role.AssumeRolePolicyDocument.Statement(0).Effect
                                                                    row(7) = role.AssumeRolePolicyDocument.Statement(0).Principal.Service
                                                                    row(8) = role.AssumeRolePolicyDocument.Statement(0).Action
                                                                End If
                                                                row(9) = ""
                                                                row(10) = rolePolicy.PolicyName
                                                                row(11) = rolePolicy.PolicyDocument.Version
                                                                row(12) = statement.Sid
                                                                row(13) = statement.Effect
                                                                row(15) = statement.Resource
                                                                row(18) = role.RoleLastUsed.LastUsedDate
                                                                row(19) = role.RoleLastUsed.Region
                                                                m_Table.Rows.Add(row)
                                                            End If
                                                        Next
                                                    Else
                                                        Dim row As DataRow = m_Table.NewRow
                                                        row(0) = role.Path
                                                        row(1) = role.RoleName
                                                        row(2) = role.RoleId
                                                        row(3) = role.Arn
                                                        row(4) = role.CreateDate
                                                        row(5) = role.AssumeRolePolicyDocument.Version
                                                        If role.AssumeRolePolicyDocument.Statement.Count > 0 Then
                                                            row(6) = role.AssumeRolePolicyDocument.Statement(0).Effect
                                                            row(7) = role.AssumeRolePolicyDocument.Statement(0).Principal.Service
                                                            row(8) = role.AssumeRolePolicyDocument.Statement(0).Action
                                                        End If
                                                        row(9) = ""
                                                        row(10) = rolePolicy.PolicyName
                                                        row(11) = rolePolicy.PolicyDocument.Version
                                                        row(18) = role.RoleLastUsed.LastUsedDate
                                                        row(19) = role.RoleLastUsed.Region
                                                        m_Table.Rows.Add(row)
                                                    End If
                                                Next
                                            Else
                                                Dim row As DataRow = m_Table.NewRow
                                                row(0) = role.Path
                                                row(1) = role.RoleName
                                                row(2) = role.RoleId
                                                row(3) = role.Arn
                                                row(4) = role.CreateDate
                                                row(5) = role.AssumeRolePolicyDocument.Version
                                                If role.AssumeRolePolicyDocument.Statement.Count > 0 Then
                                                    row(6) = role.AssumeRolePolicyDocument.Statement(0).Effect
                                                    row(7) = role.AssumeRolePolicyDocument.Statement(0).Principal.Service
                                                    row(8) = role.AssumeRolePolicyDocument.Statement(0).Action
                                                End If
                                                row(9) = ""
                                                row(18) = role.RoleLastUsed.LastUsedDate
                                                row(19) = role.RoleLastUsed.Region
                                                m_Table.Rows.Add(row)
                                            End If
                                    Next
                            End Select
                    End Select
            End Select


            ' Search shaping runs only for view searches. The table is filtered and sorted into a
            ' new table, columns that are not report fields are dropped, and the rest are
            ' reordered to report order, with the same rules as the search overload of
            ' ImportRecordsToTable.
            If forSearch Then
                Try
                    ' If setting the filter or sort throws, the error is logged,
                    ' Globals.FilteredView keeps its earlier value, and the unfiltered table
                    ' continues into the column trimming.
                    Globals.FilteredView = New DataView(m_Table) With {.RowFilter = Globals.SearchFilter, .Sort = Globals.SearchSort}
                    m_Table = Globals.FilteredView.ToTable
                Catch ex As Exception
                    Globals.CreateException(Globals.GeneralErrorType, "", My.Resources.Error1 & Globals.SearchFilter & My.Resources.ColonSpace & ex.Message, False, My.Resources.FileTableImport, My.Resources.System, 50654, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
                End Try

                Dim columnsToRemove As New List(Of String)
                For Each column As DataColumn In m_Table.Columns
                    Dim keepColumn As Boolean = False
                    For ii = 0 To view.ReportFields.Count - 1
                        If view.ReportFields(ii).Type = My.Resources.Formula Then
                            If column.ColumnName = My.Resources.ColFormula & view.ReportFields(ii).Field Then
                                keepColumn = True
                                Exit For
                            End If
                        Else
                            If column.ColumnName = view.ReportFields(ii).Field Then
                                keepColumn = True
                                Exit For
                            End If
                        End If
                    Next
                    If keepColumn = False Then
                        columnsToRemove.Add(column.ColumnName)
                    End If
                    keepColumn = False
                Next

                For i = 0 To columnsToRemove.Count - 1
                    m_Table.Columns.Remove(columnsToRemove(i))
                Next

                ' formulaPositions is empty when there is no structure, because formula columns
                ' are created only in the structure branch above.
                For ii = 0 To formulaColumns.Count - 1
                    m_Table.Columns(formulaColumns(ii)).SetOrdinal(formulaPositions(ii))
                Next

                For ii = 0 To view.ReportFields.Count - 1
                    If view.ReportFields(ii).Type <> My.Resources.Formula Then
                        m_Table.Columns(view.ReportFields(ii).Field).SetOrdinal(ii)
                    End If
                Next
            End If

        Catch ex As Exception
            Globals.LastErrorMessage = My.Resources.ERROR & vbCrLf & fileName & My.Resources.Record & recordCount & My.Resources.ColonSpace & ex.Message
            Globals.CreateException(Globals.GeneralErrorType, "", My.Resources.ERROR & vbCrLf & fileName & My.Resources.Record & recordCount & My.Resources.ColonSpace & ex.Message, False, My.Resources.FileTableImport, My.Resources.System, 50510, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Imports a file into a table shaped for a view search.
    ''' </summary>
    ''' <param name="ImportForSearch"></param>
    ''' <param name="AddUsage"></param>
    Public Sub ImportFileToTable(ByVal ImportForSearch As Boolean, Optional AddUsage As Boolean = False)
        ' Uses the same dispatch as ImportFileToTable(), but every file goes through the search
        ' overloads, so each file is filtered, trimmed and reordered for the view before the files
        ' are merged. m_MaxColLength is neither reset nor updated. After the import, a copy of the
        ' result is stored on the selected connection's DataFileInfo when both exist.
        Try
            If m_Templates <> "" Then
                Globals.CreateException(Globals.GeneralErrorType, "", " " & m_Templates, False, My.Resources.FileTableRead, My.Resources.Information, 50211, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
                Dim templateTables As List(Of DataTable) = TemplateImport.ImportTemplateFiles(m_Templates, m_MaxColLength, m_IncludeHeaders,
                                 m_FileSelection, m_Location, m_Locations, m_Directory, m_Delimited, m_Delimiter, m_StruturedTable, m_AddFileName, m_AddImportDate)
                m_Table = templateTables.Item(0)
                m_StruturedTable = templateTables.Item(1)
            Else
                Dim startRow As Integer = 0
                If m_IncludeHeaders Then
                    startRow = 1
                End If
                ' m_Table is replaced before the selection is checked. A selection matching none
                ' of the three cases therefore leaves an empty table, and that empty table is what
                ' gets copied to the connection.
                m_Table = New DataTable
                Dim selection As String = m_FileSelection
                Select Case selection
                    Case My.Resources.SingleFile
                        m_Table = New DataTable
                        If m_JSON Then
                            ImportJSONFile(m_Location, True)
                        Else
                            ImportRecordsToTable(ReadFileRecords(m_Location), startRow, m_Location, True)
                        End If
                    Case My.Resources.MultipleFiles
                        Dim mergedTable As New DataTable
                        ' Merging after per-file filtering means the search filter applies to each
                        ' file separately. Because each file has already been trimmed to the
                        ' view's fields, the merged columns line up, provided every file produces
                        ' them with the same types.
                        For i = 0 To m_Locations.Count - 1
                            If String.IsNullOrWhiteSpace(m_Locations(i)) Then Continue For
                            m_Table = New DataTable
                            If i = 0 Then
                                ImportRecordsToTable(ReadFileRecords(m_Locations(i)), startRow, m_Locations(i), True)
                                mergedTable = m_Table.Copy
                            Else
                                ImportRecordsToTable(ReadFileRecords(m_Locations(i)), startRow, m_Locations(i), True)
                                mergedTable.Merge(m_Table)
                            End If
                        Next
                        m_Table = mergedTable.Copy
                    Case My.Resources.Directory
                        m_Table = New DataTable()
                        Dim folder As New DirectoryInfo(m_Directory)
                        Dim files As FileInfo() = folder.GetFiles()
                        Dim mergedTable As New DataTable
                        Dim i As Integer = 0
                        For Each fileInfo As FileInfo In files
                            m_Table = New DataTable
                            If i = 0 Then
                                ImportRecordsToTable(ReadFileRecords(fileInfo.FullName), startRow, fileInfo.FullName, True)
                                mergedTable = m_Table.Copy
                            Else
                                ImportRecordsToTable(ReadFileRecords(fileInfo.FullName), startRow, fileInfo.FullName, True)
                                mergedTable.Merge(m_Table)
                            End If
                            i += 1
                        Next
                        m_Table = mergedTable.Copy
                End Select
            End If
            ' The stored value is a copy, so later changes to m_Table do not reach the
            ' connection's table. This step also runs after a failed import logged inside the
            ' readers, storing whatever rows were loaded.
            If Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection) IsNot Nothing Then
                If Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection).DataFileInfo IsNot Nothing Then
                    Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection).DataFileInfo.Table = m_Table.Copy
                End If
            End If
        Catch ex As Exception
            Globals.LastErrorMessage = My.Resources.ERROR & vbCrLf & Location & My.Resources.ErrorSeparator & ex.Message
            Globals.CreateException(Globals.GeneralErrorType, "", My.Resources.ERROR & vbCrLf & Location & My.Resources.ErrorSeparator & ex.Message, False, My.Resources.FileTableImportFile, My.Resources.System, 51920, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' This function will import a file and append it to the current structure.
    ''' </summary>
    Public Sub ImportFileToTableForAppend()
        ' Reads m_Location as plain lines and splits each one on a single character, without quote
        ' handling, building a table whose columns are all String. It does not use
        ' ReadFileRecords, ReturnDataType or m_MaxColLength, and it reads only the single-file
        ' location whatever the selection.
        Dim recordCount As Integer = 0
        Try
            m_Table = New DataTable
            Dim startRow As Integer = 0
            If m_IncludeHeaders Then
                startRow = 1
            End If
            ' The same tab-word conversion as ReadFileRecords, written back to m_Delimiter, so
            ' both methods see the real tab afterwards.
            If m_Delimiter = My.Resources.Tab Or m_Delimiter.ToUpper = My.Resources.TabUpper Then m_Delimiter = "" & vbTab & ""
            Dim lines As String() = System.IO.File.ReadAllLines(m_Location)
            ' CChar keeps only the first character of the delimiter. For example, with a delimiter
            ' of two pipes, the line a||b splits on each single pipe into a, an empty field and b,
            ' giving three fields instead of two. The column count comes from the first line, and
            ' an empty file makes First throw, which is logged with recordCount 0.
            Dim fieldCount As Integer = lines.First().Split(New Char() {CChar(m_Delimiter)}).Length
            Dim firstRecord As String() = lines(startRow).Split(New Char() {CChar(m_Delimiter)})
            Dim headerRecord As String() = lines(0).Split(New Char() {CChar(m_Delimiter)})
            If Not m_StruturedTable Is Nothing AndAlso m_StruturedTable.Rows.Count > 0 Then
                For bb = 0 To m_StruturedTable.Rows.Count - 1
                    m_Table.Columns.Add(New DataColumn(m_StruturedTable.Rows(bb)(0)))
                Next
            Else
                For b = 0 To fieldCount - 1
                    Dim columnName As String = ""
                    If m_IncludeHeaders Then
                        columnName = headerRecord(b)
                    Else
                        columnName = My.Resources.Column & b
                    End If
                    m_Table.Columns.Add(New DataColumn(columnName, GetType(String)))
                Next
            End If
            ' Blank lines are not skipped: an empty line splits into one empty field and becomes a
            ' row with only the first column set. Empty fields stay as empty strings here rather
            ' than becoming Nothing.
            For i As Integer = startRow To lines.Count - 1
                Dim fields As String() = lines(i).Split(New Char() {CChar(m_Delimiter)})
                Dim row As DataRow = m_Table.NewRow
                ' A line with more fields than columns makes ItemArray throw, ending the import at
                ' that line. A line with fewer fields leaves its remaining columns unset.
                row.ItemArray = fields
                ' Without a structure, the file-name and import-date columns are looked up by
                ' name among the table's columns.
                If m_AddFileName = True Then
                    Dim fileNameIndex As Integer = AddedFieldIndex(My.Resources.ColumnName)
                    ' Only the single path m_Location is written, since this method reads no other
                    ' file.
                    If fileNameIndex >= 0 Then row.Item(fileNameIndex) = m_Location
                End If

                If m_AddImportDate Then
                    Dim importDateIndex As Integer = AddedFieldIndex(My.Resources.ImportDate)
                    If importDateIndex >= 0 Then row.Item(importDateIndex) = DateTime.Now
                End If

                m_Table.Rows.Add(row)
                recordCount += 1
            Next
        Catch ex As Exception
            ' Only the log entry is written here; unlike the other import paths, this one does not
            ' update Globals.LastErrorMessage.
            Globals.CreateException(Globals.GeneralErrorType, "", My.Resources.ERROR & vbCrLf & m_Location & My.Resources.Record & recordCount & My.Resources.ColonSpace & ex.Message, False, My.Resources.FileTableImportFile, My.Resources.System, 50110, Globals.ConnectionManager.ReturnConnection(Globals.ConnectionManager.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Function that will look at a string data and determine the type by analyzing the string.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Private Function ReturnDataType(value As String) As String
        ' Decides a column type from one sample value. A value Decimal.TryParse accepts is
        ' Decimal; otherwise a value Date.TryParse accepts is Date; otherwise it is String. Both
        ' parses use the current culture. For example, 125 and -3 give Decimal, abc gives String,
        ' and an empty string or Nothing fails both parses and gives String. Because the decimal
        ' check comes first, a numeric-looking code such as 00123 is typed Decimal.
        Try
            Dim decimalValue As Decimal
            ' With default styles, Decimal.TryParse accepts thousands separators, a decimal point
            ' and a leading or trailing sign, but not currency symbols or exponents, so 1e5 falls
            ' through to the date check.
            If Decimal.TryParse(value, decimalValue) Then
                Return My.Resources.DecimalType
            Else
                Dim dateValue As Date
                If Date.TryParse(value, dateValue) Then
                    Return My.Resources.DateType
                End If
            End If
        Catch ex As Exception
        End Try
        ' Reached both when neither parse succeeds and after any exception in the block, so String
        ' is the fallback type.
        Return My.Resources.StringType
    End Function
End Class
End Namespace
