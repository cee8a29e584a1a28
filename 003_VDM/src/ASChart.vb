' Groups the export settings for one chart: ten format-specific option objects, plus a shared file
' name, export folder, date-stamping options and an enabled flag. Apart from Clone, which copies
' the whole group, and ToString, every member just stores and returns a value. The attributes
' affect only how a property grid labels and edits the properties. Nested format objects show as
' expandable groups, and the date format and folder properties open dedicated editors.
Imports System.Windows.Forms.Design
Imports DevExpress.XtraReports.Design
Imports System.ComponentModel

Public Class ASChart

    ''' <summary>
    ''' Each format object is created with the instance, so a new ASChart has none set to Nothing.
    ''' If a setter later stores Nothing, Clone raises a NullReferenceException when it reaches that
    ''' member.
    ''' </summary>
    Private m_PDF As New ASPDF
    Private m_HTML As New ASHTML
    Private m_MHT As New ASMHT
    Private m_RTF As New ASRTF
    Private m_DOCX As New ASDOCX
    Private m_XLS As New ASXLS
    Private m_XLSX As New ASXLSX
    Private m_CSV As New ASCSV
    Private m_Text As New ASText
    Private m_Image As New ASImage

    ''' <summary>
    ''' These four strings have no initializer, so they are Nothing until assigned. Code that reads
    ''' them should handle Nothing, not only an empty string.
    ''' </summary>
    Private m_ExportLocation As String
    Private m_FileName As String
    Private m_DateFormat As String
    ''' <summary>
    ''' Both flags default to False and are independent, so nothing here prevents them from being
    ''' True together.
    ''' </summary>
    Private m_AddDateAfter As Boolean
    Private m_AddDateBefore As Boolean
    Private m_Enabled As Boolean
    Private m_DateValue As String = "@Date"

    <DisplayName("Date Value")>
    Public Property DateValue As String
        Get
            Return m_DateValue
        End Get
        Set(ByVal value As String)
            m_DateValue = value
        End Set
    End Property

    ''' <summary>
    ''' Within this function the name Clone is the return variable, so Clone.PDF reads the copy's
    ''' property instead of recursing. MemberwiseClone copies the strings and Booleans but leaves
    ''' the copy pointing at the original's ten format objects, so each is then replaced by the
    ''' result of its own Clone.
    ''' </summary>
    Function Clone() As ASChart
        'First make a new object
        Clone = DirectCast(MemberwiseClone(), ASChart)
        'Now make sure you also clone all properties of the settings

        Clone.PDF = Clone.PDF.Clone
        Clone.HTML = Clone.HTML.Clone
        Clone.MHT = Clone.MHT.Clone
        Clone.RTF = Clone.RTF.Clone
        Clone.DOCX = Clone.DOCX.Clone
        Clone.XLS = Clone.XLS.Clone
        Clone.XLSX = Clone.XLSX.Clone
        Clone.CSV = Clone.CSV.Clone
        Clone.Text = Clone.Text.Clone
        ' After this last replacement, edits to a format object on the copy stay off the original,
        ' provided each format type's Clone returns a separate object.
        Clone.Image = Clone.Image.Clone
    End Function


    ''' <summary>
    ''' An empty string means any display that falls back on ToString, such as the value cell of an
    ''' expandable property in a grid, shows blank text instead of the type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ""
    End Function


    Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
        Set(ByVal Value As Boolean)
            m_Enabled = Value
        End Set
    End Property

    <DisplayName("Add Date Format Before File Name")>
    Property AddDateBefore() As Boolean
        Get
            Return m_AddDateBefore
        End Get
        Set(ByVal Value As Boolean)
            m_AddDateBefore = Value
        End Set
    End Property

    <DisplayName("Add Date Format After File Name")>
    Property AddDateAfter() As Boolean
        Get
            Return m_AddDateAfter
        End Get
        Set(ByVal Value As Boolean)
            m_AddDateAfter = Value
        End Set
    End Property

    ''' <summary>
    ''' A property grid opens the format-string editor for this value; the text is stored exactly as
    ''' entered, without validation.
    ''' </summary>
    <Editor(GetType(FormatStringEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Property DateFormat() As String
        Get
            Return m_DateFormat
        End Get
        Set(ByVal Value As String)
            m_DateFormat = Value
        End Set
    End Property
    Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal Value As String)
            m_FileName = Value
        End Set
    End Property

    ''' <summary>
    ''' In a property grid this opens a folder picker; the path is stored as given, with no check
    ''' that the folder exists.
    ''' </summary>
    <Editor(GetType(FolderNameEditor), GetType(Drawing.Design.UITypeEditor))>
    Property ExportLocation() As String
        Get
            Return m_ExportLocation
        End Get
        Set(ByVal Value As String)
            m_ExportLocation = Value
        End Set
    End Property

    ''' <summary>
    ''' ExpandableObjectConverter shows the image options as a nested group in a property grid, and
    ''' EditorBrowsable Always keeps the property in code completion. Each format property below
    ''' carries the same pair of attributes.
    ''' </summary>
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Property Image() As ASImage
        Get
            Return m_Image
        End Get
        Set(ByVal Value As ASImage)
            m_Image = Value
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Property Text() As ASText
        Get
            Return m_Text
        End Get
        Set(ByVal Value As ASText)
            m_Text = Value
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Property CSV() As ASCSV
        Get
            Return m_CSV
        End Get
        Set(ByVal Value As ASCSV)
            m_CSV = Value
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Property XLSX() As ASXLSX
        Get
            Return m_XLSX
        End Get
        Set(ByVal Value As ASXLSX)
            m_XLSX = Value
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Property XLS() As ASXLS
        Get
            Return m_XLS
        End Get
        Set(ByVal Value As ASXLS)
            m_XLS = Value
        End Set
    End Property


    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Property DOCX() As ASDOCX
        Get
            Return m_DOCX
        End Get
        Set(ByVal Value As ASDOCX)
            m_DOCX = Value
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Property RTF() As ASRTF
        Get
            Return m_RTF
        End Get
        Set(ByVal Value As ASRTF)
            m_RTF = Value
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Property MHT() As ASMHT
        Get
            Return m_MHT
        End Get
        Set(ByVal Value As ASMHT)
            m_MHT = Value
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Property HTML() As ASHTML
        Get
            Return m_HTML
        End Get
        Set(ByVal Value As ASHTML)
            m_HTML = Value
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Property PDF() As ASPDF
        Get
            Return m_PDF
        End Get
        Set(ByVal Value As ASPDF)
            m_PDF = Value
        End Set
    End Property

End Class
