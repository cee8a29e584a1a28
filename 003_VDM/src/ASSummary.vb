' Holds export and print settings for four report outputs, presumably edited in a property grid.
' ASSummary, ASDetails, ASPivot and ASFinishedReport each own one options object for each of ten
' output formats, plus a target folder, a file name, a date format and flags for putting the date
' before or after the name. ASCombined instead holds section switches and an ordered list of
' strings. Every Clone starts from MemberwiseClone and then replaces each reference-typed member
' with its own copy, so editing a clone's nested settings leaves the source untouched. Attributes
' choose the grid editors, labels and expandable sub-objects.
Imports System.ComponentModel

''' <summary>
''' Settings for the summary output. The ten format objects are created with the instance, and the
''' string settings start as Nothing until something assigns them.
''' </summary>
Public Class ASSummary

#Region "  Properties  "

    ''' <summary>
    ''' Each format field is built by its initializer, so a new instance never starts with a Nothing
    ''' format object. Clone depends on this, because it calls Clone on every one of them without
    ''' checking.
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
    ''' These start as Nothing, not as empty strings, so code that reads them before they are set
    ''' receives Nothing.
    ''' </summary>
    Private m_ExportLocation As String
    Private m_FileName As String
    Private m_DateFormat As String

    Private m_AddDateAfter As Boolean
    Private m_AddDateBefore As Boolean
    Private m_Enabled As Boolean

    Private m_UsePreviewExport As Boolean

    Private m_DateValue As String = "@Date"
    <DisplayName("Date Value")> Public Property DateValue() As String
        Get
            Return m_DateValue
        End Get
        Set(ByVal value As String)
            m_DateValue = value
        End Set
    End Property

    ''' <summary>
    ''' A plain flag with a grid label. Nothing in this class reads it, so its effect depends
    ''' entirely on the code that consumes these settings.
    ''' </summary>
    <DisplayName("Use Preview Export")> Public Property UsePreviewExport() As Boolean
        Get
            Return m_UsePreviewExport
        End Get
        Set(ByVal value As Boolean)
            m_UsePreviewExport = value
        End Set
    End Property

    ''' <summary>
    ''' Returns an independent copy. Value-type and string fields are copied directly, and each of
    ''' the ten format objects is swapped for the result of its own Clone. If any format property
    ''' was set to Nothing, the matching line below throws NullReferenceException.
    ''' </summary>
    Public Function Clone() As ASSummary
        ' MemberwiseClone copies every field, but the format fields still point at the same
        ' objects as Me. The lines after this must run before the copy is handed out, or edits
        ' through the copy would change the original.
        Dim newObj As ASSummary = CType(Me.MemberwiseClone(), ASSummary)
        ' newObj.PDF still refers to Me's object here, so calling Clone on it produces a separate
        ' object, which is then stored back through the copy's setter.
        newObj.PDF = newObj.PDF.Clone
        newObj.HTML = newObj.HTML.Clone
        newObj.MHT = newObj.MHT.Clone
        newObj.RTF = newObj.RTF.Clone
        newObj.DOCX = newObj.DOCX.Clone
        newObj.XLS = newObj.XLS.Clone
        newObj.XLSX = newObj.XLSX.Clone
        newObj.CSV = newObj.CSV.Clone
        newObj.Text = newObj.Text.Clone
        newObj.Image = newObj.Image.Clone
        Return newObj
    End Function
    Public Sub New()
    End Sub

#End Region

#Region "  Functions  "

    ''' <summary>
    ''' An empty string means any display that calls ToString, such as a grid row or list showing
    ''' this object, shows blank text instead of the class name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ""
    End Function

#End Region

    Public Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
        Set(ByVal value As Boolean)
            m_Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' This flag and AddDateAfter are stored separately. Nothing here stops both from being True,
    ''' so consumers must decide what happens in that case.
    ''' </summary>
    <DisplayName("Add Date Format Before File Name")> Public Property AddDateBefore() As Boolean
        Get
            Return m_AddDateBefore
        End Get
        Set(ByVal value As Boolean)
            m_AddDateBefore = value
        End Set
    End Property

    <DisplayName("Add Date Format After File Name")> Public Property AddDateAfter() As Boolean
        Get
            Return m_AddDateAfter
        End Get
        Set(ByVal value As Boolean)
            m_AddDateAfter = value
        End Set
    End Property

    ''' <summary>
    ''' The DevExpress FormatStringEditor gives the grid a format-string picker for this value. The
    ''' value is stored as typed, with no check that it is a valid date format.
    ''' </summary>
    <Editor(GetType(DevExpress.XtraReports.Design.FormatStringEditor), _
     GetType(System.Drawing.Design.UITypeEditor))> Public Property DateFormat() As String
        Get
            Return m_DateFormat
        End Get
        Set(ByVal value As String)
            m_DateFormat = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal value As String)
            m_FileName = value
        End Set
    End Property

    ''' <summary>
    ''' FolderNameEditor shows a folder browse dialog in the grid. The stored path is not checked
    ''' for existence or a trailing separator.
    ''' </summary>
    <Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property ExportLocation() As String
        Get
            Return m_ExportLocation
        End Get
        Set(ByVal value As String)
            m_ExportLocation = value
        End Set
    End Property

    ''' <summary>
    ''' ExpandableObjectConverter lets the grid expand this nested object so its own properties can
    ''' be edited in place. EditorBrowsable(Always) only affects code-editor listings.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter)), _
    EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property Image() As ASImage
        Get
            Return m_Image
        End Get
        Set(ByVal value As ASImage)
            ' Assigning here replaces the whole nested object instead of editing it. Assigning
            ' Nothing is accepted, but a later Clone call would then fail on this member.
            m_Image = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
    EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property Text() As ASText
        Get
            Return m_Text
        End Get
        Set(ByVal value As ASText)
            m_Text = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
         EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property CSV() As ASCSV
        Get
            Return m_CSV
        End Get
        Set(ByVal value As ASCSV)
            m_CSV = value
        End Set
    End Property

    ''' <summary>
    ''' All ten format properties follow the same pattern: an expandable nested object with a plain
    ''' getter and setter, and each one is copied separately in Clone.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter)), _
      EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property XLSX() As ASXLSX
        Get
            Return m_XLSX
        End Get
        Set(ByVal value As ASXLSX)
            m_XLSX = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property XLS() As ASXLS
        Get
            Return m_XLS
        End Get
        Set(ByVal value As ASXLS)
            m_XLS = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property DOCX() As ASDOCX
        Get
            Return m_DOCX
        End Get
        Set(ByVal value As ASDOCX)
            m_DOCX = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property RTF() As ASRTF
        Get
            Return m_RTF
        End Get
        Set(ByVal value As ASRTF)
            m_RTF = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
    EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property MHT() As ASMHT
        Get
            Return m_MHT
        End Get
        Set(ByVal value As ASMHT)
            m_MHT = value
        End Set
    End Property


    <TypeConverter(GetType(ExpandableObjectConverter)), _
    EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property HTML() As ASHTML
        Get
            Return m_HTML
        End Get
        Set(ByVal value As ASHTML)
            m_HTML = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
   EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property PDF() As ASPDF
        Get
            Return m_PDF
        End Get
        Set(ByVal value As ASPDF)
            m_PDF = value
        End Set
    End Property

End Class

''' <summary>
''' Settings for one combined output. It has no format objects: it holds four section switches, a
''' list naming the sections in order, and file and date settings like the other classes.
''' </summary>
Public Class ASCombined

#Region "  Properties  "

    Private m_ExportLocation As String
    Private m_FileName As String
    Private m_DateFormat As String

    Private m_AddDateAfter As Boolean
    Private m_AddDateBefore As Boolean

    ''' <summary>
    ''' These booleans all start as False. Each section switch is just a stored flag, and nothing in
    ''' this class ties it to the Order list.
    ''' </summary>
    Private m_Enabled As Boolean
    Private m_Details As Boolean
    Private m_Summary As Boolean
    Private m_Pivot As Boolean
    Private m_Chart As Boolean

    ''' <summary>
    ''' The list starts empty instead of Nothing, so callers can add entries straight away. The
    ''' setter can still replace it with Nothing.
    ''' </summary>
    Private m_Order As New List(Of String)
    Private m_FName As String

    ''' <summary>
    ''' This flag belongs to the combined output and is separate from any XLSX options object in the
    ''' other classes.
    ''' </summary>
    Private m_ShowGridLines As Boolean

    Public Property ShowGridLines As Boolean
        Get
            Return m_ShowGridLines
        End Get
        Set(ByVal value As Boolean)
            m_ShowGridLines = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Copies the strings and booleans by MemberwiseClone, then gives the copy a fresh list.
    ''' Without that step both objects would share one list, and reordering in one would reorder the
    ''' other.
    ''' </summary>
    Public Function Clone() As ASCombined
        Dim newObj As ASCombined = CType(Me.MemberwiseClone(), ASCombined)
        ' The new list holds the same string references in the same order. That is enough for
        ' independence because strings cannot change. If m_Order is Nothing, the copy also keeps
        ' Nothing.
        If m_Order IsNot Nothing Then newObj.m_Order = New List(Of String)(m_Order)
        Return newObj
    End Function

#Region "  Functions  "

    Public Overrides Function ToString() As String
        Return ""
    End Function

#End Region
    ''' <summary>
    ''' FName is stored separately from FileName. No code shown here connects or syncs the two
    ''' values.
    ''' </summary>
    Public Property FName As String
        Get
            Return m_FName
        End Get
        Set(ByVal value As String)
            m_FName = value
        End Set
    End Property
    Public Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
        Set(ByVal value As Boolean)
            m_Enabled = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the live list, so a caller that adds, removes or reorders entries changes
    ''' this object's state directly without going through the setter.
    ''' </summary>
    Public Property Order() As List(Of String)
        Get
            Return m_Order
        End Get
        Set(ByVal value As List(Of String))
            m_Order = value
        End Set
    End Property

    ''' <summary>
    ''' Details, Summary, Pivot and Chart are independent flags. Any combination, including all
    ''' False, is accepted here.
    ''' </summary>
    Public Property Details() As Boolean
        Get
            Return m_Details
        End Get
        Set(ByVal value As Boolean)
            m_Details = value
        End Set
    End Property
    Public Property Summary() As Boolean
        Get
            Return m_Summary
        End Get
        Set(ByVal value As Boolean)
            m_Summary = value
        End Set
    End Property

    Public Property Pivot() As Boolean
        Get
            Return m_Pivot
        End Get
        Set(ByVal value As Boolean)
            m_Pivot = value
        End Set
    End Property

    Public Property Chart() As Boolean
        Get
            Return m_Chart
        End Get
        Set(ByVal value As Boolean)
            m_Chart = value
        End Set
    End Property

    ''' <summary>
    ''' As in the other classes, the before-date and after-date flags are not mutually exclusive in
    ''' this code.
    ''' </summary>
    <DisplayName("Add Date Format Before File Name")> Public Property AddDateBefore() As Boolean
        Get
            Return m_AddDateBefore
        End Get
        Set(ByVal value As Boolean)
            m_AddDateBefore = value
        End Set
    End Property

    <DisplayName("Add Date Format After File Name")> Public Property AddDateAfter() As Boolean
        Get
            Return m_AddDateAfter
        End Get
        Set(ByVal value As Boolean)
            m_AddDateAfter = value
        End Set
    End Property

    <Editor(GetType(DevExpress.XtraReports.Design.FormatStringEditor), _
     GetType(System.Drawing.Design.UITypeEditor))> Public Property DateFormat() As String
        Get
            Return m_DateFormat
        End Get
        Set(ByVal value As String)
            m_DateFormat = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal value As String)
            m_FileName = value
        End Set
    End Property

    <Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property ExportLocation() As String
        Get
            Return m_ExportLocation
        End Get
        Set(ByVal value As String)
            m_ExportLocation = value
        End Set
    End Property

End Class

''' <summary>
''' Settings for the details output. It matches ASSummary member for member, but its constructor
''' also presets the XLSX options.
''' </summary>
Public Class ASDetails

#Region "  Properties  "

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

    Private m_ExportLocation As String
    Private m_FileName As String
    Private m_DateFormat As String

    Private m_AddDateAfter As Boolean
    Private m_AddDateBefore As Boolean
    Private m_Enabled As Boolean

    Private m_UsePreviewExport As Boolean

    Private m_DateValue As String = "@Date"
    <DisplayName("Date Value")> Public Property DateValue() As String
        Get
            Return m_DateValue
        End Get
        Set(ByVal value As String)
            m_DateValue = value
        End Set
    End Property

    <DisplayName("Use Preview Export")> Public Property UsePreviewExport() As Boolean
        Get
            Return m_UsePreviewExport
        End Get
        Set(ByVal value As Boolean)
            m_UsePreviewExport = value
        End Set
    End Property

    ''' <summary>
    ''' The field initializers have already created m_XLSX when this body runs, so its Options can
    ''' be set safely. Among the classes here, only ASDetails sets these three XLSX options. The
    ''' others keep whatever ASXLSX starts with.
    ''' </summary>
    Public Sub New()
        ' These assignments change the object the constructor created. If the XLSX property is
        ' later given a different object, these presets do not carry over to it.
        Me.m_XLSX.Options.RawDataMode = True
        ' The export type comes from the DevExpress.Export.ExportType enumeration and is set to
        ' WYSIWYG for this output's default.
        Me.m_XLSX.Options.ExportType = DevExpress.Export.ExportType.WYSIWYG
        Me.m_XLSX.Options.ShowGridLines = True
    End Sub

    ''' <summary>
    ''' MemberwiseClone does not run the constructor, so the copy's XLSX settings come from the
    ''' cloned object's current options, not from the presets in Sub New.
    ''' </summary>
    Public Function Clone() As ASDetails
        Dim newObj As ASDetails = CType(Me.MemberwiseClone(), ASDetails)
        newObj.PDF = newObj.PDF.Clone
        newObj.HTML = newObj.HTML.Clone
        newObj.MHT = newObj.MHT.Clone
        newObj.RTF = newObj.RTF.Clone
        newObj.DOCX = newObj.DOCX.Clone
        newObj.XLS = newObj.XLS.Clone
        ' The XLSX object is cloned like the others. Whether its Options carry over to the copy
        ' depends on ASXLSX.Clone.
        newObj.XLSX = newObj.XLSX.Clone
        newObj.CSV = newObj.CSV.Clone
        newObj.Text = newObj.Text.Clone
        newObj.Image = newObj.Image.Clone
        Return newObj
    End Function

#End Region

#Region "  Functions  "

    Public Overrides Function ToString() As String
        Return ""
    End Function

#End Region

    Public Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
        Set(ByVal value As Boolean)
            m_Enabled = value
        End Set
    End Property

    <DisplayName("Add Date Format Before File Name")> Public Property AddDateBefore() As Boolean
        Get
            Return m_AddDateBefore
        End Get
        Set(ByVal value As Boolean)
            m_AddDateBefore = value
        End Set
    End Property

    <DisplayName("Add Date Format After File Name")> Public Property AddDateAfter() As Boolean
        Get
            Return m_AddDateAfter
        End Get
        Set(ByVal value As Boolean)
            m_AddDateAfter = value
        End Set
    End Property

    <Editor(GetType(DevExpress.XtraReports.Design.FormatStringEditor), _
    GetType(System.Drawing.Design.UITypeEditor))> Public Property DateFormat() As String
        Get
            Return m_DateFormat
        End Get
        Set(ByVal value As String)
            m_DateFormat = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal value As String)
            m_FileName = value
        End Set
    End Property

    <Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property ExportLocation() As String
        Get
            Return m_ExportLocation
        End Get
        Set(ByVal value As String)
            m_ExportLocation = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
    EditorBrowsable(EditorBrowsableState.Always)> Public Property Image() As ASImage
        Get
            Return m_Image
        End Get
        Set(ByVal value As ASImage)
            m_Image = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
       EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property Text() As ASText
        Get
            Return m_Text
        End Get
        Set(ByVal value As ASText)
            m_Text = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
         EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property CSV() As ASCSV
        Get
            Return m_CSV
        End Get
        Set(ByVal value As ASCSV)
            m_CSV = value
        End Set
    End Property

    ''' <summary>
    ''' Replacing XLSX through this setter discards the constructor's RawDataMode, ExportType and
    ''' ShowGridLines presets unless the new object has them too.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter)), _
        EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property XLSX() As ASXLSX
        Get
            Return m_XLSX
        End Get
        Set(ByVal value As ASXLSX)
            m_XLSX = value
        End Set
    End Property


    <TypeConverter(GetType(ExpandableObjectConverter)), _
      EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property XLS() As ASXLS
        Get
            Return m_XLS
        End Get
        Set(ByVal value As ASXLS)
            m_XLS = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
      EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property DOCX() As ASDOCX
        Get
            Return m_DOCX
        End Get
        Set(ByVal value As ASDOCX)
            m_DOCX = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
    EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property RTF() As ASRTF
        Get
            Return m_RTF
        End Get
        Set(ByVal value As ASRTF)
            m_RTF = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
   EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property MHT() As ASMHT
        Get
            Return m_MHT
        End Get
        Set(ByVal value As ASMHT)
            m_MHT = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
   EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property HTML() As ASHTML
        Get
            Return m_HTML
        End Get
        Set(ByVal value As ASHTML)
            m_HTML = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
     EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property PDF() As ASPDF
        Get
            Return m_PDF
        End Get
        Set(ByVal value As ASPDF)
            m_PDF = value
        End Set
    End Property

End Class

''' <summary>
''' Settings for the pivot output. It matches ASSummary member for member, with the same ten format
''' objects, file settings and preview-export flag.
''' </summary>
Public Class ASPivot

#Region "  Properties  "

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

    Private m_ExportLocation As String
    Private m_FileName As String
    Private m_DateFormat As String

    Private m_AddDateAfter As Boolean
    Private m_AddDateBefore As Boolean
    Private m_Enabled As Boolean

    Private m_UsePreviewExport As Boolean

    Private m_DateValue As String = "@Date"
    <DisplayName("Date Value")> Public Property DateValue() As String
        Get
            Return m_DateValue
        End Get
        Set(ByVal value As String)
            m_DateValue = value
        End Set
    End Property

    <DisplayName("Use Preview Export")> Public Property UsePreviewExport() As Boolean
        Get
            Return m_UsePreviewExport
        End Get
        Set(ByVal value As Boolean)
            m_UsePreviewExport = value
        End Set
    End Property

    Public Function Clone() As ASPivot
        ' MemberwiseClone is called without parentheses here. In Visual Basic that is the same
        ' call as in the other Clone methods.
        Dim newObj As ASPivot = CType(Me.MemberwiseClone, ASPivot)
        newObj.PDF = newObj.PDF.Clone
        newObj.HTML = newObj.HTML.Clone
        newObj.MHT = newObj.MHT.Clone
        newObj.RTF = newObj.RTF.Clone
        newObj.DOCX = newObj.DOCX.Clone
        newObj.XLS = newObj.XLS.Clone
        newObj.XLSX = newObj.XLSX.Clone
        newObj.CSV = newObj.CSV.Clone
        newObj.Text = newObj.Text.Clone
        newObj.Image = newObj.Image.Clone
        Return newObj
    End Function

#End Region

#Region "  Functions  "

    Public Overrides Function ToString() As String
        Return ""
    End Function

#End Region

    Public Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
        Set(ByVal value As Boolean)
            m_Enabled = value
        End Set
    End Property

    <DisplayName("Add Date Format Before File Name")> Public Property AddDateBefore() As Boolean
        Get
            Return m_AddDateBefore
        End Get
        Set(ByVal value As Boolean)
            m_AddDateBefore = value
        End Set
    End Property

    <DisplayName("Add Date Format After File Name")> Public Property AddDateAfter() As Boolean
        Get
            Return m_AddDateAfter
        End Get
        Set(ByVal value As Boolean)
            m_AddDateAfter = value
        End Set
    End Property

    <Editor(GetType(DevExpress.XtraReports.Design.FormatStringEditor), _
    GetType(System.Drawing.Design.UITypeEditor))> Public Property DateFormat() As String
        Get
            Return m_DateFormat
        End Get
        Set(ByVal value As String)
            m_DateFormat = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal value As String)
            m_FileName = value
        End Set
    End Property

    <Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property ExportLocation() As String
        Get
            Return m_ExportLocation
        End Get
        Set(ByVal value As String)
            m_ExportLocation = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
    EditorBrowsable(EditorBrowsableState.Always)> Public Property Image() As ASImage
        Get
            Return m_Image
        End Get
        Set(ByVal value As ASImage)
            m_Image = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
       EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property Text() As ASText
        Get
            Return m_Text
        End Get
        Set(ByVal value As ASText)
            m_Text = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
         EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property CSV() As ASCSV
        Get
            Return m_CSV
        End Get
        Set(ByVal value As ASCSV)
            m_CSV = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
        EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property XLSX() As ASXLSX
        Get
            Return m_XLSX
        End Get
        Set(ByVal value As ASXLSX)
            m_XLSX = value
        End Set
    End Property


    <TypeConverter(GetType(ExpandableObjectConverter)), _
      EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property XLS() As ASXLS
        Get
            Return m_XLS
        End Get
        Set(ByVal value As ASXLS)
            m_XLS = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
      EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property DOCX() As ASDOCX
        Get
            Return m_DOCX
        End Get
        Set(ByVal value As ASDOCX)
            m_DOCX = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
    EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property RTF() As ASRTF
        Get
            Return m_RTF
        End Get
        Set(ByVal value As ASRTF)
            m_RTF = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
   EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property MHT() As ASMHT
        Get
            Return m_MHT
        End Get
        Set(ByVal value As ASMHT)
            m_MHT = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
   EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property HTML() As ASHTML
        Get
            Return m_HTML
        End Get
        Set(ByVal value As ASHTML)
            m_HTML = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
     EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property PDF() As ASPDF
        Get
            Return m_PDF
        End Get
        Set(ByVal value As ASPDF)
            m_PDF = value
        End Set
    End Property

End Class

''' <summary>
''' Settings for the finished report. The class has the same format objects and file settings as the
''' other outputs, plus printing options, and has no preview-export flag. DisplayName sets the label
''' a designer or grid shows for the type.
''' </summary>
<DisplayName("Finished Report")> Public Class ASFinishedReport

#Region "  Properties  "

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

    Private m_ExportLocation As String
    Private m_FileName As String
    Private m_DateFormat As String

    Private m_AddDateAfter As Boolean
    Private m_AddDateBefore As Boolean
    Private m_Enabled As Boolean

    ''' <summary>
    ''' The printer name starts as Nothing and the print switch as False, so a new instance does not
    ''' print until both are set.
    ''' </summary>
    Private m_Printer As String
    Private m_EnablePrint As Boolean

    Private m_DateValue As String = "@Date"
    <DisplayName("Date Value")> Public Property DateValue() As String
        Get
            Return m_DateValue
        End Get
        Set(ByVal value As String)
            m_DateValue = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same rule as the other Clone methods. The Printer string and EnablePrint flag
    ''' are carried over by MemberwiseClone with no extra step, because neither is a mutable
    ''' reference.
    ''' </summary>
    Public Function Clone() As ASFinishedReport
        Dim newObj As ASFinishedReport = CType(Me.MemberwiseClone, ASFinishedReport)
        newObj.PDF = newObj.PDF.Clone
        newObj.HTML = newObj.HTML.Clone
        newObj.MHT = newObj.MHT.Clone
        newObj.RTF = newObj.RTF.Clone
        newObj.DOCX = newObj.DOCX.Clone
        newObj.XLS = newObj.XLS.Clone
        newObj.XLSX = newObj.XLSX.Clone
        newObj.CSV = newObj.CSV.Clone
        newObj.Text = newObj.Text.Clone
        newObj.Image = newObj.Image.Clone
        Return newObj
    End Function

    ''' <summary>
    ''' GlobalVars.Printers is set as this property's TypeConverter, so the grid edits the stored
    ''' string through that converter rather than the default string handling. Category groups this
    ''' property with EnablePrint under one heading.
    ''' </summary>
    <Category("Printing"), TypeConverter(GetType(GlobalVars.Printers))> _
    Public Property Printer() As String
        Get
            Return m_Printer
        End Get
        Set(ByVal value As String)
            m_Printer = value
        End Set
    End Property
    ''' <summary>
    ''' Both printing properties share the "Printing" category. This flag is stored apart from
    ''' Enabled, so printing and exporting can be switched independently.
    ''' </summary>
    <Category("Printing"), DisplayName("Print Enabled")> Public Property EnablePrint() As Boolean
        Get
            Return m_EnablePrint
        End Get
        Set(ByVal value As Boolean)
            m_EnablePrint = value
        End Set
    End Property

#End Region

#Region "  Functions  "

    Public Overrides Function ToString() As String
        Return ""
    End Function

#End Region

    Public Sub New()

    End Sub

    Public Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
        Set(ByVal value As Boolean)
            m_Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Same unchecked pair of date-position flags as in the other output classes.
    ''' </summary>
    <DisplayName("Add Date Format Before File Name")> Public Property AddDateBefore() As Boolean
        Get
            Return m_AddDateBefore
        End Get
        Set(ByVal value As Boolean)
            m_AddDateBefore = value
        End Set
    End Property

    <DisplayName("Add Date Format After File Name")> Public Property AddDateAfter() As Boolean
        Get
            Return m_AddDateAfter
        End Get
        Set(ByVal value As Boolean)
            m_AddDateAfter = value
        End Set
    End Property

    <Editor(GetType(DevExpress.XtraReports.Design.FormatStringEditor), _
    GetType(System.Drawing.Design.UITypeEditor))> Public Property DateFormat() As String
        Get
            Return m_DateFormat
        End Get
        Set(ByVal value As String)
            m_DateFormat = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal value As String)
            m_FileName = value
        End Set
    End Property

    ''' <summary>
    ''' The folder is chosen with FolderNameEditor and stored as a plain string. It is not checked
    ''' against the Printer setting or the file system.
    ''' </summary>
    <Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property ExportLocation() As String
        Get
            Return m_ExportLocation
        End Get
        Set(ByVal value As String)
            m_ExportLocation = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
    EditorBrowsable(EditorBrowsableState.Always)> Public Property Image() As ASImage
        Get
            Return m_Image
        End Get
        Set(ByVal value As ASImage)
            m_Image = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
       EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property Text() As ASText
        Get
            Return m_Text
        End Get
        Set(ByVal value As ASText)
            m_Text = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
         EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property CSV() As ASCSV
        Get
            Return m_CSV
        End Get
        Set(ByVal value As ASCSV)
            m_CSV = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
        EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property XLSX() As ASXLSX
        Get
            Return m_XLSX
        End Get
        Set(ByVal value As ASXLSX)
            m_XLSX = value
        End Set
    End Property


    <TypeConverter(GetType(ExpandableObjectConverter)), _
      EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property XLS() As ASXLS
        Get
            Return m_XLS
        End Get
        Set(ByVal value As ASXLS)
            m_XLS = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
      EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property DOCX() As ASDOCX
        Get
            Return m_DOCX
        End Get
        Set(ByVal value As ASDOCX)
            m_DOCX = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
    EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property RTF() As ASRTF
        Get
            Return m_RTF
        End Get
        Set(ByVal value As ASRTF)
            m_RTF = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
   EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property MHT() As ASMHT
        Get
            Return m_MHT
        End Get
        Set(ByVal value As ASMHT)
            m_MHT = value
        End Set
    End Property

    <TypeConverter(GetType(ExpandableObjectConverter)), _
   EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property HTML() As ASHTML
        Get
            Return m_HTML
        End Get
        Set(ByVal value As ASHTML)
            m_HTML = value
        End Set
    End Property

    ''' <summary>
    ''' PDF is the last of the ten expandable format properties. Like the others, it must not be
    ''' left as Nothing when Clone is called.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter)), _
     EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property PDF() As ASPDF
        Get
            Return m_PDF
        End Get
        Set(ByVal value As ASPDF)
            m_PDF = value
        End Set
    End Property

End Class
