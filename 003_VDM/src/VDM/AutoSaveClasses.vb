' Holds the auto-save export settings for three kinds of output (details, pivot and finished
' report), each as a class a property grid can edit. Each class pairs shared naming fields (file
' name, folder, optional date text before or after the name) with one nested options object per
' export format. Clone gives a copy whose format objects are separate from the original's, so
' editing the copy leaves the source settings unchanged. ToString returns an empty string, so a
' parent grid row that holds one of these objects shows no summary text. Only the finished-report
' settings carry printing options.
Imports DevExpress.XtraPrinting

Namespace VDM
''' <summary>
''' Settings for the details output; unlike the other two classes, it presets the XLSX export
''' options in its constructor.
''' </summary>
Public Class ASDetails
    ''' <summary>
    ''' In VB, property initializers run right after MyBase.New, so the backing field _xlsx already
    ''' holds a new ASXLSX by the time the lines below touch its Options.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Options is cast to XlExportOptionsBase to reach RawDataMode and ShowGridLines; the cast
        ' fails at run time if Options is some other type.
        CType(_xlsx.Options, DevExpress.XtraPrinting.XlExportOptionsBase).RawDataMode = True
        ' Only the details XLSX options get these three presets; ASPivot and ASFinishedReport keep
        ' whatever defaults ASXLSX gives.
        _xlsx.Options.ExportType = DevExpress.Export.ExportType.WYSIWYG
        CType(_xlsx.Options, DevExpress.XtraPrinting.XlExportOptionsBase).ShowGridLines = True
        ' Sets the default through the backing field instead of an initializer; the other two
        ' classes get the same "Today" default from their property initializers.
        _dateValue = "Today"
    End Sub
    <ComponentModel.DisplayName("Date Value")>
    Public Property DateValue As String
    <ComponentModel.DisplayName("Use Preview Export")>
    Public Property UsePreviewExport As Boolean = False
    ''' <summary>
    ''' MemberwiseClone copies every field shallowly: strings and Booleans stay independent, but all
    ''' ten format objects would still be shared. Each is then replaced with its own Clone. A format
    ''' property set to Nothing makes this throw, since .Clone is called on it.
    ''' </summary>
    Public Shadows Function Clone() As ASDetails
        Clone = Me.MemberwiseClone
        ' The order of these ten lines does not matter; each swaps one reference on the new copy
        ' only, never on Me.
        Clone.PDF = Clone.PDF.Clone
        Clone.HTML = Clone.HTML.Clone
        Clone.MHT = Clone.MHT.Clone
        Clone.RTF = Clone.RTF.Clone
        Clone.DOCX = Clone.DOCX.Clone
        Clone.XLS = Clone.XLS.Clone
        Clone.XLSX = Clone.XLSX.Clone
        Clone.CSV = Clone.CSV.Clone
        Clone.Text = Clone.Text.Clone
        Clone.Image = Clone.Image.Clone
    End Function
    ''' <summary>
    ''' Empty text keeps the expandable row blank in a property grid; the nested values still show
    ''' when the row is expanded.
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = ""
    End Function
    Public Property Enabled As Boolean
    <System.ComponentModel.DisplayName("Add Date Format Before File Name")>
    Public Property AddDateBefore As Boolean
    <System.ComponentModel.DisplayName("Add Date Format After File Name")>
    Public Property AddDateAfter As Boolean
    ''' <summary>
    ''' Gives the grid DevExpress's format-string editor for the date pattern used by AddDateBefore
    ''' and AddDateAfter.
    ''' </summary>
    <System.ComponentModel.EditorAttribute(GetType(DevExpress.XtraReports.Design.FormatStringEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DateFormat As String
    Public Property FileName As String
    ''' <summary>
    ''' FolderNameEditor lets the grid pick the folder through a folder-browse dialog, so the value
    ''' is a directory path, not a file.
    ''' </summary>
    <System.ComponentModel.EditorAttribute(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property ExportLocation As String
    ''' <summary>
    ''' ExpandableObjectConverter lets the grid open this nested object and edit its own properties
    ''' in place; every format property below uses the same pair of attributes.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property Image As New ASImage
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property Text As New ASText
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property CSV As New ASCSV
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property XLSX As New ASXLSX
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property XLS As New ASXLS
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property DOCX As New ASDOCX
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property RTF As New ASRTF
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property MHT As New ASMHT
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property HTML As New ASHTML
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property PDF As New ASPDF
End Class
''' <summary>
''' Settings for the pivot output: the same fields as ASDetails, but with no constructor presets, so
''' DateValue gets "Today" from its initializer and XLSX keeps ASXLSX's defaults.
''' </summary>
Public Class ASPivot
    Public Sub New()
        MyBase.New()
    End Sub
    <ComponentModel.DisplayName("Date Value")>
    Public Property DateValue As String = "Today"
    <ComponentModel.DisplayName("Use Preview Export")>
    Public Property UsePreviewExport As Boolean = False
    ''' <summary>
    ''' Same deep copy as in ASDetails: shallow copy first, then a separate Clone for each of the
    ''' ten format objects.
    ''' </summary>
    Public Shadows Function Clone() As ASPivot
        Clone = Me.MemberwiseClone
        Clone.PDF = Clone.PDF.Clone
        Clone.HTML = Clone.HTML.Clone
        Clone.MHT = Clone.MHT.Clone
        Clone.RTF = Clone.RTF.Clone
        Clone.DOCX = Clone.DOCX.Clone
        Clone.XLS = Clone.XLS.Clone
        Clone.XLSX = Clone.XLSX.Clone
        Clone.CSV = Clone.CSV.Clone
        Clone.Text = Clone.Text.Clone
        Clone.Image = Clone.Image.Clone
    End Function
    ''' <summary>
    ''' Returns blank text for the same property-grid reason as in ASDetails.
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = ""
    End Function
    Public Property Enabled As Boolean
    <System.ComponentModel.DisplayName("Add Date Format Before File Name")>
    Public Property AddDateBefore As Boolean
    <System.ComponentModel.DisplayName("Add Date Format After File Name")>
    Public Property AddDateAfter As Boolean
    <System.ComponentModel.EditorAttribute(GetType(DevExpress.XtraReports.Design.FormatStringEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DateFormat As String
    Public Property FileName As String
    <System.ComponentModel.EditorAttribute(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property ExportLocation As String
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property Image As New ASImage
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property Text As New ASText
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property CSV As New ASCSV
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property XLSX As New ASXLSX
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property XLS As New ASXLS
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property DOCX As New ASDOCX
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property RTF As New ASRTF
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property MHT As New ASMHT
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property HTML As New ASHTML
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property PDF As New ASPDF
End Class
''' <summary>
''' DisplayName sets the label a property grid shows for this type. It is the only class with
''' printing options and the only one without UsePreviewExport.
''' </summary>
<System.ComponentModel.DisplayName("Finished Report")>
Public Class ASFinishedReport
    <ComponentModel.DisplayName("Date Value")>
    Public Property DateValue As String = "Today"
    ''' <summary>
    ''' Printer and EnablePrint are a string and a Boolean, so MemberwiseClone alone copies them;
    ''' only the format objects need their own Clone.
    ''' </summary>
    Public Shadows Function Clone() As ASFinishedReport
        Clone = Me.MemberwiseClone
        Clone.PDF = Clone.PDF.Clone
        Clone.HTML = Clone.HTML.Clone
        Clone.MHT = Clone.MHT.Clone
        Clone.RTF = Clone.RTF.Clone
        Clone.DOCX = Clone.DOCX.Clone
        Clone.XLS = Clone.XLS.Clone
        Clone.XLSX = Clone.XLSX.Clone
        Clone.CSV = Clone.CSV.Clone
        Clone.Text = Clone.Text.Clone
        Clone.Image = Clone.Image.Clone
    End Function
    ''' <summary>
    ''' The Printers converter from VDMSheduler governs how the grid shows and converts the printer
    ''' name; the value is stored as plain text.
    ''' </summary>
    <System.ComponentModel.Category("Printing")>
    <System.ComponentModel.TypeConverter(GetType(VDMSheduler.Printers))>
    Public Property Printer As String
    ''' <summary>
    ''' Category groups this with Printer under a "Printing" heading in the grid; it is kept apart
    ''' from Enabled, which covers the file exports.
    ''' </summary>
    <System.ComponentModel.Category("Printing")>
    <System.ComponentModel.DisplayName("Print Enabled")>
    Public Property EnablePrint As Boolean
    ''' <summary>
    ''' Blank text, as in the other two classes, so the grid row for this object shows no summary.
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = ""
    End Function
    Public Property Enabled As Boolean
    <System.ComponentModel.DisplayName("Add Date Format Before File Name")>
    Public Property AddDateBefore As Boolean
    <System.ComponentModel.DisplayName("Add Date Format After File Name")>
    Public Property AddDateAfter As Boolean
    <System.ComponentModel.EditorAttribute(GetType(DevExpress.XtraReports.Design.FormatStringEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DateFormat As String
    Public Property FileName As String
    <System.ComponentModel.EditorAttribute(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property ExportLocation As String
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property Image As New ASImage
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property Text As New ASText
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property CSV As New ASCSV
    ''' <summary>
    ''' The XLSX options here start with ASXLSX's defaults; raw-data mode, WYSIWYG export and grid
    ''' lines are preset only for ASDetails.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property XLSX As New ASXLSX
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property XLS As New ASXLS
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property DOCX As New ASDOCX
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property RTF As New ASRTF
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property MHT As New ASMHT
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property HTML As New ASHTML
    ''' <summary>
    ''' Like each format property above, this starts as a new instance per settings object, which
    ''' Clone relies on when it calls PDF.Clone.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <ComponentModel.TypeConverter(GetType(ComponentModel.ExpandableObjectConverter))>
    Public Property PDF As New ASPDF
End Class
End Namespace
