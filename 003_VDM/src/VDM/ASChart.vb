' Holds the export settings for a chart: where to write the output, under what file name, and
' whether and how to add a date to that name. It also has an on/off switch and one options object
' for each output format. The format objects are created with every instance and shown as
' expandable properties, so a property grid can list their own settings beneath this object. Clone
' first copies every field with MemberwiseClone. It then swaps each format object for what that
' object's own Clone returns, so the copy does not hold the original's format objects.
Imports System.ComponentModel

Namespace VDM
Public Class ASChart
    ''' <summary>
    ''' Backs the PDF property even though the field name does not say so; _DocumentProvider below
    ''' likewise backs HTML.
    ''' </summary>
    Private _ContentProvider As ASPDF = New ASPDF
    Private _DocumentProvider As ASHTML = New ASHTML
    Private _MHTProvider As ASMHT = New ASMHT
    Private _RTFProvider As ASRTF = New ASRTF
    Private _DOCXProvider As ASDOCX = New ASDOCX
    Private _XLSProvider As ASXLS = New ASXLS
    Private _XLSXProvider As ASXLSX = New ASXLSX
    Private _CSVProvider As ASCSV = New ASCSV
    Private _TextProvider As ASText = New ASText
    ''' <summary>
    ''' Each of these ten format objects is created anew for every instance, so two separately
    ''' constructed charts never share them.
    ''' </summary>
    Private _ImageProvider As ASImage = New ASImage

    Private _ExportLocation As String
    Private _FileName As String
    Private _DateFormat As String
    Private _AddDateAfter As Boolean
    Private _AddDateBefore As Boolean
    Private _Enabled As Boolean

    ''' <summary>
    ''' Starts as an empty string, while the other string fields stay Nothing until they are set.
    ''' </summary>
    Private _DateValue As String = ""

    <System.ComponentModel.DisplayName("Date Value")>
    Public Property DateValue() As String
        Get
            Return _DateValue
        End Get
        Set(ByVal value As String)
            _DateValue = value
        End Set
    End Property

    Public Function Clone() As ASChart
        ' MemberwiseClone copies the Booleans by value and the strings by reference, which is
        ' harmless because strings cannot change; the format objects are still shared at this
        ' point.
        Dim t As ASChart = MemberwiseClone()
        ' Each step calls Clone through the property's current value, so every format property
        ' must hold an object when Clone runs.
        t.PDF = t.PDF.Clone
        t.HTML = t.HTML.Clone
        t.MHT = t.MHT.Clone
        t.RTF = t.RTF.Clone
        t.DOCX = t.DOCX.Clone
        t.XLS = t.XLS.Clone
        t.XLSX = t.XLSX.Clone
        t.CSV = t.CSV.Clone
        t.Text = t.Text.Clone
        ' The list above covers all ten formats; a format left out would stay shared between the
        ' copy and the original.
        t.Image = t.Image.Clone

        Return t
    End Function
    Public Overrides Function ToString() As String
        ' The empty string replaces the default type name wherever this object is turned into
        ' text, such as a property grid value cell.
        Return ""
    End Function
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property
    ''' <summary>
    ''' AddDateBefore and AddDateAfter are independent flags; nothing here stops both from being
    ''' True at once.
    ''' </summary>
    <System.ComponentModel.DisplayName("Add Date Format Before File Name")>
    Public Property AddDateBefore() As Boolean
        Get
            Return _AddDateBefore
        End Get
        Set(ByVal value As Boolean)
            _AddDateBefore = value
        End Set
    End Property
    <System.ComponentModel.DisplayName("Add Date Format After File Name")>
    Public Property AddDateAfter() As Boolean
        Get
            Return _AddDateAfter
        End Get
        Set(ByVal value As Boolean)
            _AddDateAfter = value
        End Set
    End Property
    ''' <summary>
    ''' The DevExpress format string editor lets the format be picked in a property grid; the text
    ''' is stored as given, with no check that it is a valid format.
    ''' </summary>
    <System.ComponentModel.Editor(GetType(DevExpress.XtraReports.Design.FormatStringEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DateFormat() As String
        Get
            Return _DateFormat
        End Get
        Set(ByVal value As String)
            _DateFormat = value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property
    ''' <summary>
    ''' FolderNameEditor shows a folder browser in the property grid; the chosen path is stored as
    ''' plain text and not checked here.
    ''' </summary>
    <System.ComponentModel.Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property ExportLocation() As String
        Get
            Return _ExportLocation
        End Get
        Set(ByVal value As String)
            _ExportLocation = value
        End Set
    End Property
    ''' <summary>
    ''' ExpandableObjectConverter lets a property grid expand the format object to show its own
    ''' settings under this row; the setter stores any value, including Nothing.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property Image() As ASImage
        Get
            Return _ImageProvider
        End Get
        Set(ByVal value As ASImage)
            _ImageProvider = value
        End Set
    End Property
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property Text() As ASText
        Get
            Return _TextProvider
        End Get
        Set(ByVal value As ASText)
            _TextProvider = value
        End Set
    End Property
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property CSV() As ASCSV
        Get
            Return _CSVProvider
        End Get
        Set(ByVal value As ASCSV)
            _CSVProvider = value
        End Set
    End Property
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property XLSX() As ASXLSX
        Get
            Return _XLSXProvider
        End Get
        Set(ByVal value As ASXLSX)
            _XLSXProvider = value
        End Set
    End Property
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property XLS() As ASXLS
        Get
            Return _XLSProvider
        End Get
        Set(ByVal value As ASXLS)
            _XLSProvider = value
        End Set
    End Property
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property DOCX() As ASDOCX
        Get
            Return _DOCXProvider
        End Get
        Set(ByVal value As ASDOCX)
            _DOCXProvider = value
        End Set
    End Property
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property RTF() As ASRTF
        Get
            Return _RTFProvider
        End Get
        Set(ByVal value As ASRTF)
            _RTFProvider = value
        End Set
    End Property
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property MHT() As ASMHT
        Get
            Return _MHTProvider
        End Get
        Set(ByVal value As ASMHT)
            _MHTProvider = value
        End Set
    End Property
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property HTML() As ASHTML
        Get
            Return _DocumentProvider
        End Get
        Set(ByVal value As ASHTML)
            _DocumentProvider = value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes _ContentProvider, the field created as a new ASPDF.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always), TypeConverter(GetType(ExpandableObjectConverter))>
    Public Property PDF() As ASPDF
        Get
            Return _ContentProvider
        End Get
        Set(ByVal value As ASPDF)
            _ContentProvider = value
        End Set
    End Property
End Class
End Namespace
